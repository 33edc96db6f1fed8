' Central configuration and path rules for a WebDAV file store, backed by a `Utilities` object
' that reads app settings. It resolves the default, attachment, review and archive folders, each
' optionally placed under a per-company subfolder. It decides whether a request may read or delete
' a path by lowercasing and fully resolving both the path and each allowed root, then testing
' containment. It also removes a configured subfolder segment from paths, writes log lines through
' the ITHit WebDAV file logger, caches MIME types from an XML file in application state, and
' sanitizes file names. Every setting property builds a new `Utilities` and rereads its setting on
' each access; only the MIME list is cached.
Imports System
Imports System.Web
Public Module Common
    Public Const ChilkatZip As String = "CHILKAT_ZIP_UNLOCK_CODE"
    Public Const ChilkatCrypt As String = "CHILKAT_CRYPT_UNLOCK_CODE"
    Public Const ChilkatMHT As String = "CHILKAT_MHT_UNLOCK_CODE"
    Public Const ChilkatSMIME As String = "CHILKAT_SMIME_UNLOCK_CODE"
    Public Const ChilkatCharset As String = "CHILKAT_CHARSET_UNLOCK_CODE"
    Public Const ChilkatMail As String = "CHILKAT_MAIL_UNLOCK_CODE"
    Public Const ChilkatWebMail As String = "CHILKAT_WEBMAIL_UNLOCK_CODE"
    Public Const ChilkatXML As String = "CHILKAT_XML_UNLOCK_CODE"

    ''' <summary>
    ''' Folder names appended under a base path. `ARCHIVE_FOLDER` feeds `archiveFilePath` and both
    ''' access checks, and `REVIEW_FOLDER` feeds `reviewFilePath`.
    ''' </summary>
    Public Const ARCHIVE_FOLDER As String = "archive"
    Public Const ATTACHMENT_FOLDER As String = "attachments"
    Public Const REVIEW_FOLDER As String = "reviews"

    ''' <summary>
    ''' Chooses the base folder from the `DORLEMEX` flags and calls the folder helpers with no
    ''' company key, so each one returns its configured path or the `DAVFilePath` setting. The
    ''' company folder is added here, once.
    ''' </summary>
    Public Function DAVFilePath(ByRef DORLEMEX As DORLEMEXInterface) As String
        Dim U As New Utilities
        'Get pathname
        Dim fPath As String = ""
        ' The checks run in a fixed order, so when several flags are set the attachment folder
        ' wins over review, and review wins over archive.
        If DORLEMEX.isAttachment Then
            fPath = attachmentFilePath()
        ElseIf DORLEMEX.isReview Then
            fPath = reviewFilePath()
        ElseIf DORLEMEX.isArchive Then
            fPath = archiveFilePath()
        Else
            fPath = U.OverrideBlank(U.GetAppSetting("DAVFilePath"))
        End If

        'Append company key folder
        If U.OverrideBlank(U.GetAppSetting("UseCompanyKey"), False) Then
            ' When `UseCompanyKey` is on, the company key becomes a subfolder. For example, key 42
            ' places everything in a folder named 42 under the chosen base.
            fPath = U.EndsWith(fPath, "\") & U.EndsWith(DORLEMEX.companyKey.ToString, "\")
        End If

        ' `CreateDirectory` builds any missing parent folders too. Every caller, including the
        ' access checks, can therefore create folders on disk.
        If Not IO.Directory.Exists(fPath) Then
            IO.Directory.CreateDirectory(fPath)
        End If
        Return fPath
    End Function

    ''' <summary>
    ''' Name of the working-files folder under the DAV path. The access checks use it to build the
    ''' "active" root.
    ''' </summary>
    Public ACTIVE_FOLDER As String = "active"
    Public embed As Boolean = False
    ''' <summary>
    ''' With a positive company key, builds base, then the company folder, then "archive". For
    ''' example, with key 7, `UseCompanyKey` on and `ArchiveFilePath` blank, the result is the
    ''' `DAVFilePath` setting, then 7, then archive. With a key of 0 or below, it returns
    ''' `ArchiveFilePath` or the DAV path as it stands, with neither the company folder nor
    ''' "archive" added.
    ''' </summary>
    Public Function archiveFilePath(Optional companyKey As Long = 0) As String
        Dim U As New Utilities
        'Get Pathname
        Dim fPath As String = ""
        If companyKey > 0 Then
            'Get the standard path
            fPath = U.GetAppSetting("ArchiveFilePath")
            ' A blank `ArchiveFilePath` setting falls back to the DAV path.
            If fPath.Length = 0 Then
                fPath = U.EndsWith(U.OverrideBlank(U.GetAppSetting("DAVFilePath")), "\")
            End If
            'Append company key folder
            If U.OverrideBlank(U.GetAppSetting("UseCompanyKey"), False) Then
                fPath = U.EndsWith(fPath, "\") & U.EndsWith(companyKey.ToString, "\")
            End If
            fPath = U.EndsWith(fPath, "\") & ARCHIVE_FOLDER
        Else
            'we have a company already selected so return that path
            fPath = U.OverrideBlank(U.GetAppSetting("ArchiveFilePath"), U.EndsWith(U.OverrideBlank(U.GetAppSetting("DAVFilePath")), "\"))
        End If
        Return fPath
    End Function

    ''' <summary>
    ''' Same rules as `archiveFilePath`, using the `ReviewFilePath` setting and the "reviews" folder
    ''' name.
    ''' </summary>
    Public Function reviewFilePath(Optional companyKey As Long = 0) As String
        Dim U As New Utilities
        'Get Pathname
        Dim fPath As String = ""
        If companyKey > 0 Then
            'Get the standard path
            fPath = U.GetAppSetting("ReviewFilePath")
            If fPath.Length = 0 Then
                fPath = U.EndsWith(U.OverrideBlank(U.GetAppSetting("DAVFilePath")), "\")
            End If
            'Append company key folder
            If U.OverrideBlank(U.GetAppSetting("UseCompanyKey"), False) Then
                fPath = U.EndsWith(fPath, "\") & U.EndsWith(companyKey.ToString, "\")
            End If
            fPath = U.EndsWith(fPath, "\") & REVIEW_FOLDER
        Else
            'we have a company already selected so return that path
            fPath = U.OverrideBlank(U.GetAppSetting("ReviewFilePath"), U.EndsWith(U.OverrideBlank(U.GetAppSetting("DAVFilePath")), "\"))
        End If
        Return fPath
    End Function

    ''' <summary>
    ''' Unlike archive and review, no folder name is ever appended. The base is `AttachmentFilePath`
    ''' or the DAV path.
    ''' </summary>
    Public Function attachmentFilePath(Optional companyKey As Long = 0) As String
        Dim U As New Utilities
        Dim fPath As String = U.OverrideBlank(U.GetAppSetting("AttachmentFilePath"), U.EndsWith(U.OverrideBlank(U.GetAppSetting("DAVFilePath")), "\"))
        ' The company folder is added only when a positive key is given and `UseCompanyKey` is on.
        ' `DAVFilePath` calls this without a key and adds the company folder itself.
        If companyKey > 0 Then
            'Append company key folder
            If U.OverrideBlank(U.GetAppSetting("UseCompanyKey"), False) Then
                fPath = U.EndsWith(fPath, "\") & U.EndsWith(companyKey.ToString, "\")
            End If
        End If
        Return fPath
    End Function

    ''' <summary>
    ''' Reading is allowed when the request belongs to the open company. Otherwise the path must
    ''' fall under the active, archive, attachment, review or temp root, after all of them are
    ''' normalized.
    ''' </summary>
    Public Function pathIsAllowed(fullPath As String, ByRef DORLEMEX As DORLEMEXInterface) As Boolean
        'User can access files in the active and archived (company) folder
        If isOpenCompany(DORLEMEX.companyKey) Then
            Return True 'only allow open mode to get everything
        End If

        Dim U As New Utilities
        ' `DAVFilePath` depends on the `DORLEMEX` flags. When `isAttachment` is set, the "active"
        ' and "archive" roots are therefore built under the attachment base, not the default DAV
        ' path.
        Dim activePath As String = U.OverrideBlank(U.EndsWith(DAVFilePath(DORLEMEX), "\") & ACTIVE_FOLDER).ToLower
        Dim archivePath As String = U.OverrideBlank(U.EndsWith(DAVFilePath(DORLEMEX), "\") & ARCHIVE_FOLDER).ToLower
        ' If `DAVTempPath` is blank, `isUnderFolder` returns False for it, so the temp root grants
        ' nothing.
        Dim tempPath As String = U.GetAppSetting("DAVTempPath").ToLower
        ' Resolves ".." segments before the prefix test. An unparsable path becomes "", which
        ' matches no root, so the request is denied.
        fullPath = normalizePath(fullPath)
        If isUnderFolder(fullPath, activePath) _
        Or isUnderFolder(fullPath, archivePath) _
        Or isUnderFolder(fullPath, attachmentFilePath(DORLEMEX.companyKey).ToLower) _
        Or isUnderFolder(fullPath, reviewFilePath(DORLEMEX.companyKey).ToLower) _
        Or isUnderFolder(fullPath, tempPath) _
        Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Deletion is allowed anywhere under the attachment, review and temp roots. Under active or
    ''' archive, it is allowed only for files inside a project folder.
    ''' </summary>
    Public Function deleteIsAllowed(fullPath As String, ByRef DORLEMEX As DORLEMEXInterface) As Boolean
        'user can only delete files from the attachment or temp folder
        Dim U As New Utilities
        Dim activePath As String = U.OverrideBlank(U.EndsWith(DAVFilePath(DORLEMEX), "\") & ACTIVE_FOLDER).ToLower
        Dim archivePath As String = U.OverrideBlank(U.EndsWith(DAVFilePath(DORLEMEX), "\") & ARCHIVE_FOLDER).ToLower
        fullPath = normalizePath(fullPath)
        ' These roots are built without a company key, so they are the configured bases and not
        ' per-company folders.
        If isUnderFolder(fullPath, attachmentFilePath().ToLower) _
        Or isUnderFolder(fullPath, reviewFilePath().ToLower) _
        Or isUnderFolder(fullPath, U.GetAppSetting("DAVTempPath").ToLower) _
        Then
            Return True
        End If

        ' `fullPath` is already lowercased here. The project lookup receives it in lowercase with
        ' forward slashes, for example "d:/dav/active/p1/a.txt".
        If isUnderFolder(fullPath, activePath) Or isUnderFolder(fullPath, archivePath) Then
            'Allow deletion of file in a project folder
            Dim pp As ProjectPath = DORLEMEX.getProjectPath(fullPath.Replace("\", "/"))
            ' An empty project number means the file is not inside a project, and execution falls
            ' through to deny.
            If pp.projectNumber <> "" Then
                Return True
            End If
        End If



        Return False

    End Function


    ''' <summary>
    ''' `GetFullPath` resolves relative parts against the process's current directory. For example,
    ''' "D:\dav\active\..\x" becomes "d:\dav\x". Any exception yields "".
    ''' </summary>
    Private Function normalizePath(path As String) As String
        Try
            Return IO.Path.GetFullPath(path).ToLower()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Treats `fullPath` as inside `folderPath` when it equals the folder or starts with the folder
    ''' plus a separator. `fullPath` must already be normalized and lowercased by `normalizePath`.
    ''' </summary>
    Private Function isUnderFolder(fullPath As String, folderPath As String) As Boolean
        If String.IsNullOrEmpty(folderPath) Then Return False
        Dim basePath As String
        Try
            ' Trimming the trailing separator makes "d:\dav\active\" and "d:\dav\active" compare
            ' the same.
            basePath = IO.Path.GetFullPath(folderPath).TrimEnd(IO.Path.DirectorySeparatorChar).ToLower()
        Catch ex As Exception
            Return False
        End Try
        If fullPath.Length = 0 Then Return False
        ' Requiring the separator stops "d:\dav\active2\x" from counting as inside
        ' "d:\dav\active". An ordinal comparison is enough because both sides are lowercased.
        Return fullPath = basePath OrElse fullPath.StartsWith(basePath & IO.Path.DirectorySeparatorChar, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' `OpenCompanyKey` defaults to 0 when unset, so in that case a company key of 0 is treated as
    ''' the open company.
    ''' </summary>
    Public Function isOpenCompany(companyKey As Long) As Boolean
        Return companyKey = openCompanyKey
    End Function

    Public ReadOnly Property openCompanyKey As Long
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("OpenCompanyKey"), 0)
        End Get
    End Property


    Public ReadOnly Property logFilePath As String
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("LogFile"))
        End Get
    End Property

    Public ReadOnly Property isDebug As Boolean
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("Debug"), False)
        End Get
    End Property

    Public ReadOnly Property noTempFile As Boolean
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("NoTempFile"), False)
        End Get
    End Property

    Public ReadOnly Property connectionString As String
        Get
            Dim U As New Utilities
            Return U.GetConnectionString()
        End Get
    End Property

    Public ReadOnly Property DORLEMEXUrl As String
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("DORLEMEXUrl"))
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 30 minutes when the setting is blank.
    ''' </summary>
    Public ReadOnly Property userTokenExpireMinutes As Integer
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("UserTokenExpireMinutes"), 30)
        End Get
    End Property

    ''' <summary>
    ''' Returns True whenever `SubFolderPath` is set, whatever `SkipVersionCheck` says.
    ''' </summary>
    Public ReadOnly Property skipVersionCheck As Boolean
        Get
            If subFolderPath.Length > 0 Then
                Return True
            End If
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("SkipVersionCheck"), False)
        End Get
    End Property

    ''' <summary>
    ''' Lowercased so it can be compared against lowercased path segments.
    ''' </summary>
    Public ReadOnly Property subFolderPath As String
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("SubFolderPath")).ToLower
        End Get
    End Property

    Public ReadOnly Property restrictedFileTypes As String
        Get
            Dim U As New Utilities
            Return U.OverrideBlank(U.GetAppSetting("RestrictedFileType"))
        End Get
    End Property

    ''' <summary>
    ''' Removes every segment equal to `subFolderPath`, and drops empty segments, from a
    ''' delimiter-separated path. The DAV path prefix, if present, is split off first and put back
    ''' afterwards. For example, with sub folder "sub", "/Sub/docs/a.txt" becomes "docs/a.txt", and
    ''' the leading slash is lost with the empty segment.
    ''' </summary>
    Public Function removeSubFolderPath(ByRef DORLEMEX As DORLEMEXInterface, path As String, Optional delimiter As String = "/") As String
        'If there is no sub folder path, return the path as it stands
        If subFolderPath.Length > 0 Then

            Try
                Dim U As New Utilities
                Dim p As String = path
                Dim defaultPath As String = DAVFilePath(DORLEMEX).ToLower
                ' The prefix test ignores case, and the prefix added back afterwards is the
                ' lowercased DAV path. The rest of the path keeps its original casing.
                Dim addBackDavPath As Boolean = p.ToLower.StartsWith(defaultPath)
                If addBackDavPath Then
                    If p.Length > defaultPath.Length Then
                        p = p.Substring(defaultPath.Length)
                    Else
                        p = ""
                    End If
                End If

                ' `String.Split` takes characters, so the delimiter string is converted to a
                ' character here.
                Dim parts() As String = p.Split(delimiter) 'we are dealing with relative paths.
                Dim items As New ArrayList
                Dim newParts() As String
                For Each item As String In parts
                    If item.Length > 0 Then
                        ' The comparison ignores case. Segments that only contain the sub folder
                        ' name as part of a longer name are kept.
                        If item.ToLower <> subFolderPath.ToLower Then
                            items.Add(item)
                        End If
                    End If

                Next
                newParts = items.ToArray(GetType(String))
                p = Join(newParts, delimiter)
                If addBackDavPath Then
                    ' The DAV prefix is rejoined with the platform directory separator, whatever
                    ' delimiter the rest of the path uses.
                    p = U.EndsWith(defaultPath, IO.Path.DirectorySeparatorChar) & p
                End If
                Return U.OverrideBlank(p)
            Catch ex As Exception
                ' On any failure this returns "" instead of the original path, after logging at
                ' Error level.
                writeMessage("Error in removeSubFolderPath: " & ex.Message, DORLEMEX, ITHit.WebDAV.Logger.LogLevel.Error)
                Return ""
            End Try

        End If

        Return path

    End Function

    Public ReadOnly Property serverVersion As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version().ToString()
        End Get
    End Property


    ''' <summary>
    ''' Builds a readable multi-line dump of all request headers.
    ''' </summary>
    Public Function httpHeadersToString(ByVal request As HttpRequest) As String
        Return convertHeadersToString(request.Headers)
    End Function

    ''' <summary>
    ''' For each header, writes a "Key:" line followed by one indented "Value n:" line per value,
    ''' all separated by CRLF. For example, Accept with two values gives one key line and the lines
    ''' "Value 0" and "Value 1".
    ''' </summary>
    Private Function convertHeadersToString(ByVal coll As System.Collections.Specialized.NameValueCollection) As String
        Dim sb As String = ""
        Dim headerKeys() As String = coll.AllKeys
        ' Iterate headers in the collection.
        For keyIndex As Integer = 0 To headerKeys.GetUpperBound(0)

            sb += ("Key: " & headerKeys(keyIndex) & vbCrLf)

            ' Iterate headers with multiple values in the collection.
            Dim headerValues() As String = coll.GetValues(keyIndex)

            For currentIndex As Integer = 0 To headerValues.GetUpperBound(0)
                sb += ("    Value " & currentIndex & ": " & headerValues(currentIndex) & vbCrLf)
            Next currentIndex
        Next keyIndex

        Return sb
    End Function


    ''' <summary>
    ''' Messages at Debug level are written only when the `Debug` setting is on. All other levels
    ''' are always written. Each line starts with the current time.
    ''' </summary>
    Public Sub writeMessage(message As String, DORLEMEX As DORLEMEXInterface, Optional level As ITHit.WebDAV.Logger.LogLevel = ITHit.WebDAV.Logger.LogLevel.Debug)
        If level <> ITHit.WebDAV.Logger.LogLevel.Debug Or isDebug Then
            If DORLEMEX IsNot Nothing Then
                ' A non-empty `logKey` is placed between the timestamp and the message, so lines
                ' from one request can be grouped.
                If DORLEMEX.logKey <> Guid.Empty Then
                    ITHit.WebDAV.Logger.FileLogger.WriteMessage(Now.ToString & " " & DORLEMEX.logKey.ToString & " --> " & message, level)
                Else
                    ITHit.WebDAV.Logger.FileLogger.WriteMessage(Now.ToString & " " & message, level)
                End If

            Else
                ITHit.WebDAV.Logger.FileLogger.WriteMessage(Now.ToString & " " & message, level)
            End If
        End If

    End Sub

    ''' <summary>
    ''' One extension-to-MIME-type pair, read from the `ext` and `mimeType` attributes.
    ''' </summary>
    Public Class MimeTypeItem
        Public extension As String
        Public mimeType As String
        Public Sub New(extension As String, mimeType As String)
            Me.extension = extension
            Me.mimeType = mimeType
        End Sub
    End Class

    ''' <summary>
    ''' Loads MimeTypes.xml from the application root once and stores the array in application state
    ''' under "MimeTypes". Later calls return the stored array.
    ''' </summary>
    Public Function getMimeTypes() As MimeTypeItem()
        Dim app As HttpApplicationState = HttpContext.Current.Application

        If app("MimeTypes") Is Nothing Then
            'Load the mime types into the application.

            Try
                Dim U As New Utilities
                Dim folderPath As String = HttpContext.Current.Server.MapPath("~")
                Dim xDoc As New System.Xml.XmlDocument
                xDoc.Load(U.EndsWith(folderPath, "\") & "MimeTypes.xml")
                Dim docEle As System.Xml.XmlNode
                docEle = xDoc.SelectSingleNode("MimeTypes")
                Dim nodeList As System.Xml.XmlNodeList = docEle.ChildNodes
                ' The array is sized from the child count of the `MimeTypes` root element, giving
                ' one item per child node in document order.
                Dim itemList(nodeList.Count - 1) As MimeTypeItem
                Dim cntr As Integer = 0
                For Each nde As System.Xml.XmlNode In nodeList
                    itemList(cntr) = New MimeTypeItem(U.XMLGetAttrValue(nde, "ext"), U.XMLGetAttrValue(nde, "mimeType"))
                    cntr += 1
                Next

                app("MimeTypes") = itemList
                Return itemList
            Catch ex As Exception
                writeMessage("Error loading MIME types: " & ex.Message, Nothing, ITHit.WebDAV.Logger.LogLevel.Error)
                ' If loading fails, a single mp4 entry is cached instead, so the file is not read
                ' again until the application restarts.
                Dim items(0) As MimeTypeItem
                items(0) = New MimeTypeItem("mp4", "video/mp4")
                app("MimeTypes") = items
                Return items
            End Try
        Else
            Try
                writeMessage("MIME Types already in application variable.", Nothing, ITHit.WebDAV.Logger.LogLevel.Debug)
                ' `TryCast` yields `Nothing` if the stored value is not a `MimeTypeItem` array.
                Return TryCast(app("MimeTypes"), MimeTypeItem())
            Catch ex As Exception
                writeMessage("Error loading MIME types: " & ex.Message, Nothing, ITHit.WebDAV.Logger.LogLevel.Debug)
                Dim items = New ArrayList
                Return items.ToArray(GetType(MimeTypeItem))
            End Try
        End If

    End Function

    ''' <summary>
    ''' Replaces every character other than ASCII letters, digits, underscore, dot and hyphen with
    ''' an underscore, then collapses runs of dots. For example, "my file..txt" becomes
    ''' "my_file.txt".
    ''' </summary>
    Public Function safeFileName(fileName As String) As String
        Dim retVal As String = System.Text.RegularExpressions.Regex.Replace(fileName, "[^a-zA-Z0-9_.-]", "_")
        retVal = replaceMultipleDots(retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Finds the first ".." and measures the run of dots there. It replaces every occurrence of
    ''' exactly that many dots with one dot, then repeats until no ".." remains.
    ''' </summary>
    Private Function replaceMultipleDots(fileName As String) As String
        Dim idx As Integer = fileName.IndexOf("..")
        If idx < 0 Then Return fileName
        Dim lastIdx As Integer = fileName.Length
        ' If the dots run to the end of the string, `lastIdx` stays at the length, so the run is
        ' counted to the end.
        For lx = idx To fileName.Length - 1
            If fileName.Substring(lx, 1) <> "." Then
                lastIdx = lx
                Exit For
            End If
        Next
        Dim cntr As Integer = lastIdx - idx
        Dim replaceStr As String = New String(".", cntr)
        ' Each pass shortens the string, so the recursion ends. For example, "a...b..c" becomes
        ' "a.b..c", then "a.b.c". With "a..b....c", the first pass turns the four dots into two,
        ' and the next pass finishes the collapse.
        Return replaceMultipleDots(fileName.Replace(replaceStr, "."))
    End Function

End Module
