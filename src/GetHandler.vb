Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Logger
Imports System.Web
Imports System.Data.SqlClient
Imports System.Reflection.Assembly


Imports com.TheSilentGroup.Fluorine
Imports com.TheSilentGroup.Fluorine.Conversion
Imports System.IO


Public Class GetHandler
    Inherits DORLEMEXMethodHandler

    Public Sub New()
    End Sub

    Public Overrides Sub ProcessRequest(request As ITHit.WebDAV.Server.Request, response As ITHit.WebDAV.Server.IResponse, item As ITHit.WebDAV.Server.IHierarchyItem)
        initRequest()
        If item Is Nothing Then
            process = True
        ElseIf TypeOf item Is IFolder Then
            Try
                ' Stale temp folders are cleared on every folder GET.
                cleanupTempFolders()
                Dim folderSec As SecurityItem = sec.getSecurityForPath("", "~")
                'check if user has permissions to get the folder
                If folderSec.viewFolder Then

                    Dim fld As Folder = item
                    Dim sourcePath As String = fld.GetFullPath

                    'get the project from the sourcePath
                    Dim pp As ProjectPath = DORLEMEX.getProjectPath(fld.Path)
                    ' Without a project number, the folder is forbidden unless the company is
                    ' open. An open company gets neither a zip nor forbidden.
                    If pp.projectNumber <> "" Then
                        'allow get folder which is within project path
                        'create temp path
                        Dim tempPath = u.GetAppSetting("DAVTempPath")
                        Dim zip As New Chilkat.Zip
                        Dim gb As New Chilkat.Global
                        gb.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
                        zip.TempDir = tempPath
                        'for each call create new temp folder
                        Dim newTempPath = u.EndsWith(tempPath, "\") & System.Guid.NewGuid.ToString

                        'create new temp folder for each call
                        If Directory.Exists(newTempPath) = False Then Directory.CreateDirectory(newTempPath)

                        'create file in temp folder, the same name as current folder with zip extension, any file will be added to zip file
                        Dim tmpZip As String = newTempPath & "\" & fld.Name & ".zip"
                        ' Each request zips into its own GUID folder, so concurrent downloads of
                        ' folders with the same name do not clash.
                        zip.NewZip(tmpZip)

                        'exclude deny folders from zip
                        Dim sl As SecurityList = sec.getSecurityList
                        ' Folders excluded for this user under the project path are left out of
                        ' the archive.
                        Dim excludeList = sl.getFolderExcludedList(pp.path)
                        For Each si As SecurityItem In excludeList
                            zip.ExcludeDir(DORLEMEX.buildProjectPath(pp, si.path))
                        Next

                        'append all files in selected folder
                        zip.AppendFromDir = sourcePath
                        'add all files in zip folder
                        If zip.AppendFiles("*", True) = False Then
                            ' Failures are only logged. The zip is still transmitted.
                            writeMessage("Chilkat AppendFiles Zip error: " & zip.LastErrorText, LogLevel.Debug)
                        End If

                        'write zip content into a new zip file 
                        If zip.WriteZipAndClose() = False Then
                            writeMessage("Chilkat WriteZipAndClose Zip error: " & zip.LastErrorText, LogLevel.Debug)
                        End If

                        'write file content into reposense
                        HttpContext.Current.Response.ContentType = "application/x-zip-compressed"
                        HttpContext.Current.Response.AppendHeader(
                    "Content-Disposition", "attachment; filename=""" & fld.Name & ".zip""")

                        'return zip file as Response
                        HttpContext.Current.Response.TransmitFile(tmpZip)

                    Else
                        If Not Common.isOpenCompany(DORLEMEX.companyKey) Then
                            forbidden = True
                        End If
                    End If

                End If
            Catch ex As Exception
                ' Exceptions are only logged, and neither process nor forbidden is set.
                writeMessage("Error zipping file", LogLevel.Debug)
            End Try
        Else
            'get the resource
            Dim fileSec As SecurityItem = sec.getSecurityForPath(item.Name, "~")
            ' The view right on the item governs files as well as folders.
            If fileSec.viewFolder Then
                process = True
                'do we need to embed these file types in the browser?
                'or do we need to download the file?
                If Common.embed = False Then


                    'check embed override
                    Dim embedOverride As String = u.OverrideBlank(u.GetAppSetting("EmbedOverride"))
                    Dim isOverride As Boolean = False
                    If embedOverride.Length > 0 Then
                        ' The trailing comma lets the last entry match a comma, ext and a comma. With
                        ' "pdf,doc", a.pdf finds ",pdf," and is embedded.
                        If Not embedOverride.EndsWith(",") Then embedOverride = embedOverride & ","


                        'if needed parse extension of item.Name which is fileName
                        Dim lastDot As Integer = item.Name.LastIndexOf(".")
                        ' lastDot > 0 skips names that start with their only dot.
                        If lastDot > 0 And lastDot < item.Name.Length Then
                            'extension is after last dot to the end of item.Name
                            Dim ext As String = item.Name.Substring(lastDot + 1)
                            'separate ext by , and iterate through these extensions from embedOverride to check if current extension is included
                            Dim i As Integer = ("," & embedOverride.ToLower).IndexOf("," & ext.ToLower & ",")
                            If Not i < 0 Then
                                isOverride = True
                            End If
                        End If
                    End If

                    ' Without an override, the file is forced to download under its own name.
                    If Not isOverride Then HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=""" & item.Name & """")

                End If

            Else
                forbidden = True
            End If
        End If



        ' The base handler always runs, with process and forbidden as set above.
        MyBase.ProcessRequest(request, response, item)
    End Sub

    ''' <summary>
    ''' Deletes temp subfolders created more than 30 minutes ago. This includes the per-request zip
    ''' folders and CopyTo's temp folders. Any error ends the pass silently, leaving later folders
    ''' for the next GET.
    ''' </summary>
    Private Sub cleanupTempFolders()
        'delete temp folders older than 30 minutes
        Try
            Dim tempPath = u.GetAppSetting("DAVTempPath")
            'get temp folders
            Dim folderPaths() As String = Directory.GetDirectories(tempPath)
            For Each path As String In folderPaths
                Dim dtFolder As Date = Directory.GetCreationTime(path)
                If DateDiff(DateInterval.Minute, dtFolder, Now) > 30 Then
                    Directory.Delete(path, True)
                End If
            Next
        Catch ex As Exception

        End Try


    End Sub

End Class
