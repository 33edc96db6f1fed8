' Checks rights for a WebDAV move before the base handler runs. For folders and files alike, the
' rename or move right is read from the root "~" entry. When source and destination share the same
' parent path, the request counts as a rename and is allowed. Otherwise the destination's
' addFolder or addFile right decides.
Imports System.IO
Imports ITHit.WebDAV.Server
Imports System.Web

Public Class MoveHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        ' With no source item there is nothing to check, so the request is passed on for
        ' processing.
        If item Is Nothing Then
            process = True
        Else
            ' The destination comes from the Destination request header and is resolved through
            ' getProjectPath.
            Dim destination As String = u.OverrideBlank(request.Headers("destination"))
            Dim projPath As ProjectPath = DORLEMEX.getProjectPath(destination)
            If TypeOf (item) Is IFolder Then
                ' A folder renamed within the same parent is allowed; a move needs add rights at the destination
                Dim srcPath As String = sec.getProjectPath("")
                srcPath = sec.removeFileName(srcPath, item.Name)
                Dim destPath As String = projPath.path
                destPath = sec.removeFileName(projPath.path, projPath.fileName)
                ' Folder rename/move rights are checked only at the root "~", not at the folder's
                ' own location.
                Dim security As SecurityItem = sec.getSecurityForPath("", "~")
                If security.renameMoveFolder Then
                    ' Equal parent paths mean only the name changes, so no add right at the
                    ' destination is required.
                    If srcPath = destPath Then
                        process = True
                    Else
                        security = sec.getSecurityForPath("", destPath)
                        If security.addFolder Then
                            process = True
                        Else
                            forbidden = True
                        End If
                    End If
                Else
                    forbidden = True
                End If
            Else
                ' A file renamed within the same parent is allowed; a move needs add rights at the destination
                Dim srcPath As String = sec.getProjectPath(item.Name)
                Dim destFileName As String = projPath.fileName
                Dim destPath As String = sec.removeFileName(projPath.path, destFileName)
                ' The file's rename/move right is looked up by its name at the root "~" entry.
                Dim security As SecurityItem = sec.getSecurityForPath(item.Name, "~")
                If security.renameMoveFile Then
                    If srcPath = destPath Then
                        process = True
                    Else
                        security = sec.getSecurityForPath("", destPath)
                        If security.addFile Then
                            process = True
                        Else
                            forbidden = True
                        End If
                    End If
                Else
                    forbidden = True
                End If
            End If
        End If
        ' Processing is left to the base handler, which acts on the process and forbidden flags.
        MyBase.ProcessRequest(request, response, item)
    End Sub

End Class
