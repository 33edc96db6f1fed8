''' <summary>
''' Maps a WebDAV request path onto a location under the configured DAV folder on disk, and returns
''' a Folder, Resource or LockNull item to the WebDAV engine. It returns Nothing when the path
''' leaves that folder or nothing exists there. GetHierarchyItem builds the disk path, removes any
''' sub-folder prefix and query string, and checks containment with isWithinBase. It then probes for
''' a directory, then a file, then a file with "+" read as a space. Each probe records the
''' normalised path, its kind and whether it exists in a table exposed through hierarchyList. The
''' DORLEMEX field feeds every log call and the base-path lookup, so the handler assigns it before
''' the engine runs.
''' </summary>
Public Class WDEngine
    Inherits ITHit.WebDAV.Server.Engine


    Private u As New Utilities
    Public DORLEMEX As DORLEMEXInterface
    Public uploadedFile As IO.FileInfo
    Public tempUploadName As String
    Public uploadError As Boolean = False


    ''' <summary>
    ''' Sends log output through Common.writeMessage with this engine's DORLEMEX instance, at Info
    ''' level unless told otherwise.
    ''' </summary>
    Private Sub writeMessage(ByVal message As String, _
    Optional ByVal level As ITHit.WebDAV.Logger.LogLevel = ITHit.WebDAV.Logger.LogLevel.Info)
        Common.writeMessage(message, DORLEMEX, level)
    End Sub

    Public Overrides Function GetHierarchyItem(ByVal path As String) As ITHit.WebDAV.Server.IHierarchyItem
        writeMessage("Url  path = " & path) 'Requested path http://localhost/WebDAV/AnotherFolder
        ' The base path always ends in a backslash, and it serves both as the prefix for the
        ' request path and as the root for the containment checks.
        Dim basePath As String = u.EndsWith(Common.DAVFilePath(DORLEMEX), "\") ' c:\Data\ActiveFolder\
        Dim fullPath As String = basePath
        ' In a VB literal "\\" is two backslashes, so "/Docs/a.txt" on base "c:\Data\" becomes
        ' "c:\Data\\\Docs\\a.txt". addHierarchyItemToList collapses these doubled separators
        ' before using the path as a key.
        fullPath = fullPath & path.Replace("/", "\\")
        If Common.subFolderPath.Length > 0 Then
            writeMessage("SubFolderPath: " & Common.subFolderPath)
            writeMessage("Full path before: " & fullPath)
            fullPath = Common.removeSubFolderPath(DORLEMEX, fullPath, "\")
        End If
        writeMessage("Disc path = " & fullPath)
        ' Everything from the first "?" onward is cut off, so only the file-system part is probed
        ' on disk.
        Dim q As Integer = fullPath.IndexOf("?"c)
        Dim qs As String = ""
        If q > 0 Then
            qs = fullPath.Substring(q)
            fullPath = fullPath.Substring(0, q)
        End If

        ' Both the literal path and its "+"-as-space variant must resolve inside the base, because
        ' the file probes below may open either one. GetFullPath resolves ".." segments before the
        ' comparison.
        If Not isWithinBase(basePath, fullPath) OrElse Not isWithinBase(basePath, fullPath.Replace("+", " ")) Then
            writeMessage("path is outside the DAV folder: " & fullPath)
            writeMessage("returning Nothing")
            Return Nothing
        End If

        Dim folder As New IO.DirectoryInfo(fullPath)
        If folder.Exists Then
            writeMessage("directory exists: " & fullPath)
            addHierarchyItemToList(fullPath, "folder", True)
            writeMessage("after addHierarchyItemToList")
            Return New Folder(folder, Me)
        Else
            writeMessage("directory does not exist: " & fullPath)
            'see if it is a file.

            Dim file As New IO.FileInfo(fullPath) ' c:\Data\ActiveFolder\MyFile.txt
            If file.Exists Then
                writeMessage("file exists: " & fullPath)
                addHierarchyItemToList(fullPath, "file", True)
                writeMessage("after addHierarchyItemToList")
                ' Files with the Temporary attribute are returned as LockNull items instead of
                ' ordinary resources.
                If (file.Attributes And IO.FileAttributes.Temporary) <> CType(0, IO.FileAttributes) Then
                    writeMessage("returning LockNull")
                    Return (New LockNull(file, Me))
                Else
                    writeMessage("returning new resource file")
                    Return (New Resource(file, Me))
                End If
            Else

                'see if the error is due to a "+" in the folder path
                file = New IO.FileInfo(fullPath.Replace("+", " "))
                If file.Exists Then
                    writeMessage("file exists after + replace: " & fullPath)
                    addHierarchyItemToList(fullPath, "file", True)
                    writeMessage("after addHierarchyItemToList")
                    If (file.Attributes And IO.FileAttributes.Temporary) <> CType(0, IO.FileAttributes) Then
                        writeMessage("returning LockNull")
                        Return (New LockNull(file, Me))
                    Else
                        writeMessage("returning new resource file")
                        Return (New Resource(file, Me))
                    End If
                Else
                    writeMessage("file does not exists")
                    ' A path that matched nothing is recorded as a missing file, whatever kind the
                    ' client expected.
                    addHierarchyItemToList(fullPath, "file", False)
                    writeMessage("after addHierarchyItemToList")
                    writeMessage("returning Nothing")
                    Return Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Both paths get exactly one trailing separator, so base "c:\Data" rejects "c:\DataOld\x",
    ''' because "c:\DataOld\x\" does not start with "c:\Data\". The comparison ignores case. An
    ''' empty base falls back to the current directory, and any exception from GetFullPath counts as
    ''' outside.
    ''' </summary>
    Private Function isWithinBase(ByVal basePath As String, ByVal candidate As String) As Boolean
        Try
            If String.IsNullOrEmpty(basePath) Then basePath = "."
            Dim root As String = IO.Path.GetFullPath(basePath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim target As String = IO.Path.GetFullPath(candidate).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides ReadOnly Property License() As String
        Get
            Return "<?xml version='1.0' encoding='utf-8'?><License><Data><Product>IT Hit WebDAV Server .Net v2</Product><LicensedTo><![CDATA[Sample Licensee]]></LicensedTo><Quantity>1</Quantity><IssueDate><![CDATA[Monday, May 02, 2011]]></IssueDate><ExpirationDate><![CDATA[]]></ExpirationDate><Type>Redistribution</Type></Data><Signature><![CDATA[YOUR_LICENSE_SIGNATURE]]></Signature></License>"
        End Get
    End Property



    ''' <summary>
    ''' Keyed by normalised full path with HierarchyListItem values; it lives only as long as this
    ''' engine instance, which the handler creates anew for each request.
    ''' </summary>
    Private _hierarchyItemList As New System.Collections.Hashtable
    Public ReadOnly Property hierarchyList() As System.Collections.Hashtable
        Get
            Return _hierarchyItemList
        End Get
    End Property
    ''' <summary>
    ''' Replacing "\\\" and then "\\" with "\" and applying GetFullPath makes the spelling variants
    ''' produced above share one key. The first record for a path wins, so a later call cannot
    ''' change its exists flag. Any failure is swallowed and simply leaves no entry.
    ''' </summary>
    Private Sub addHierarchyItemToList(ByVal fullPath As String, ByVal type As String, ByVal exists As Boolean)
        Try
            fullPath = fullPath.Replace("\\\", "\")
            fullPath = fullPath.Replace("\\", "\")
            fullPath = IO.Path.GetFullPath(fullPath)
            If Not _hierarchyItemList.Contains(fullPath) Then
                _hierarchyItemList.Add(fullPath, New HierarchyListItem(type, exists))
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class

''' <summary>
''' Holds the kind passed in ("folder" or "file") and whether the path was found on disk.
''' </summary>
Public Class HierarchyListItem
    Public type As String
    Public exists As Boolean
    Public Sub New(ByVal type As String, ByVal exists As Boolean)
        Me.type = type
        Me.exists = exists
    End Sub
End Class
