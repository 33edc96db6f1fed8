Imports System.Web
Imports ITHit.WebDAV.Logger
Imports com.TheSilentGroup.Fluorine

Public Class Security
    Dim u As New Utilities
    Dim userKey As Long
    Dim companyKey As Long
    Dim DORLEMEX As DORLEMEXInterface
    ''' <summary>
    ''' Set only by init; when True, getSecurityForPath returns a full-rights SecurityItem without
    ''' any path checks or DORLEMEX lookup.
    ''' </summary>
    Dim fromDORLEMEX As Boolean = False

    Public Sub New(ByVal DORLEMEX As DORLEMEXInterface)
        Me.DORLEMEX = DORLEMEX
    End Sub
    Dim _pp As ProjectPath
    Public ReadOnly Property pp As ProjectPath
        Get
            Return _pp
        End Get
    End Property
    Private Sub writeMessage(message As String, Optional level As LogLevel = LogLevel.Debug)
        Common.writeMessage(message, DORLEMEX, level)

    End Sub

    ''' <summary>
    ''' Call this before getSecurityForPath, getProjectPath or getSecurityList, because they all
    ''' read pp. Without a projPath, a new ProjectPath is created.
    ''' </summary>
    Public Sub init(userKey As Long, companyKey As Long, Optional projPath As ProjectPath = Nothing, Optional fromDORLEMEX As Boolean = False)

        Me.userKey = userKey
        Me.companyKey = companyKey
        Me.fromDORLEMEX = fromDORLEMEX
        If projPath IsNot Nothing Then
            _pp = projPath
        Else
            _pp = New ProjectPath
        End If

    End Sub
    ''' <summary>
    ''' There are three outcomes: full rights when fromDORLEMEX is set, rights worked out from the
    ''' request URL for non-project folders, or the first row DORLEMEX.getSecurity returns for the
    ''' project path.
    ''' </summary>
    Public Function getSecurityForPath(Optional ByVal fileName As String = "", Optional ByVal path As String = "~") As SecurityItem
        If fromDORLEMEX Then Return New SecurityItem(True)

        Dim tempSec As Array ' temp array to hold the security values
        Dim secObject As ASObject
        Dim secItem As SecurityItem

        ' determine if you are in the root WebDAV folder - handled differently from project folders.

        If path = "~" And pp.projectNumber = "" Then
            writeMessage("Security: NOT a project folder")

            Dim appPath As String = HttpContext.Current.Request.ApplicationPath.ToLower
            Dim localPath As String = HttpContext.Current.Request.Url.LocalPath.ToLower
            appPath = removeSubFolderPath(DORLEMEX, appPath, "/")
            localPath = removeSubFolderPath(DORLEMEX, localPath, "/")
            ' These two lines give both values the same "/" form. For example, appPath "/" with
            ' localPath "" becomes localPath "/", so relativePath ends up "" and counts as the
            ' server root.
            If appPath = "/" And localPath = "" Then localPath = "/"
            If localPath = "/" And appPath = "" Then appPath = "/"
            writeMessage("Security: appPath = " + appPath)

            writeMessage("Security: localPath = " + localPath)


            ' For example, appPath "/dav" and localPath "/dav/archive/x" give relativePath
            ' "/archive/x". The leading slash is dropped to get "archive/x", so firstFolder is
            ' "archive".
            If localPath.IndexOf(appPath) >= 0 Then
                If Not localPath.Length < appPath.Length Then
                    Dim relativePath As String = localPath.Substring(appPath.Length)

                    writeMessage("Security: relativePath = " + relativePath)
                    If relativePath.Length > 0 Then
                        If relativePath.Substring(0, 1) = "/" Then
                            If relativePath.Length = 1 Then
                                relativePath = ""
                            Else
                                relativePath = relativePath.Substring(1)
                            End If
                        End If
                    End If
                    If relativePath = "" Then
                        writeMessage("Security: It is the root of the WebDAV server, viewFolder is the only right.")
                        secItem = New SecurityItem(Nothing)
                        secItem.viewFolder = True
                    Else
                        Dim firstFolder As String = relativePath.Split("/"c)(0)
                        ' Any other first folder leaves secItem as Nothing, and the return below
                        ' then gives SecurityItem(Nothing).
                        If firstFolder = "attachments" Or firstFolder = "reviews" Or firstFolder = ACTIVE_FOLDER Or firstFolder = "archive" Then
                            writeMessage("Security: It is one of the special folders, all rights except deleteFile and deleteFolder")
                            secItem = New SecurityItem(True)
                            secItem.deleteFile = False
                            secItem.deleteFolder = False

                        End If
                    End If

                End If
            End If

            ' IIf evaluates both arguments, so a SecurityItem(Nothing) is constructed even when
            ' secItem is already set.
            Return IIf(secItem Is Nothing, New SecurityItem(Nothing), secItem)


        End If

        ' In the project branch, "~" means the project's own path, and any trailing fileName is
        ' cut off before the lookup.
        If path = "~" Then path = pp.path
        path = removeFileName(path, fileName)
        tempSec = DORLEMEX.getSecurity(pp.projectNumber, path)

        ' Only the first returned row is used. If nothing is returned, secObject stays Nothing and
        ' the SecurityItem is built from Nothing.
        If tempSec.Length > 0 Then
            writeMessage("In getSecurityForPath. viewFolder = " + u.DBBool(u.OverrideBlank(tempSec(0)("ViewFolder"), 0, "")).ToString)
            secObject = tempSec(0)
        End If

        secItem = New SecurityItem(secObject)

        Return secItem
    End Function
    Public Function getProjectPath(Optional ByVal fileName As String = "") As String
        Dim path As String
        path = removeFileName(pp.path, fileName)
        Return path

    End Function

    Public Function getSecurityList() As SecurityList
        ' Passes Nothing for the path, unlike getSecurityForPath, which passes a specific folder.
        Return New SecurityList(DORLEMEX.getSecurity(pp.projectNumber, Nothing))
    End Function
    Public Function removeFileName(ByVal path As String, Optional ByVal fileName As String = "") As String

        ' This removes fileName.Length characters from the end without checking that path ends
        ' with fileName. For example, "/a/b.txt" with "b.txt" gives "/a/". If fileName is longer
        ' than path, Substring throws, the exception is swallowed, and path comes back unchanged.
        If fileName.Length > 0 Then

            Try
                path = path.Substring(0, path.Length - fileName.Length)

            Catch ex As Exception

            End Try

        End If
        Return path
    End Function
    Public Sub updatePath(projectNumber As String, originalPath As String, newPath As String, isCopy As Boolean)
        ' Backslashes become forward slashes, so LastIndexOf("/") below finds the file name in
        ' either style.
        originalPath = u.OverrideBlank(originalPath).Replace("\", "/")
        newPath = u.OverrideBlank(newPath).Replace("\", "/")
        If newPath.Length > 0 Then newPath = u.EndsWith(newPath, "/")
        Dim filename As String
        ' For example, originalPath "docs/a.txt" gives filename "a.txt", and newPath "archive/"
        ' becomes "archive/a.txt". With no slash at all, the whole originalPath is taken as the
        ' name.
        Dim i As Integer = originalPath.LastIndexOf("/")
        If i >= 0 And i <= originalPath.Length Then
            filename = originalPath.Substring(i + 1)
        Else
            filename = originalPath
        End If

        newPath = newPath + filename

        DORLEMEX.updateSecurityPath(projectNumber, originalPath, newPath, isCopy)
    End Sub
    Public Sub deletePath(projectNumber As String, path As String)
        path = u.OverrideBlank(path).Replace("\", "/")

        ' Only the backslashes are converted; no file name is appended here, unlike updatePath.
        DORLEMEX.deleteSecurityPath(projectNumber, path)

    End Sub
End Class
