Imports ITHit.WebDAV.Server

Public Class CopyHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        ' Without a source item the engine answers; a copy needs the add right at the destination.
        If item Is Nothing Then
            process = True
        Else
            ' A missing Destination header becomes "", so the project path is then resolved from
            ' an empty string.
            Dim destination As String = u.OverrideBlank(request.Headers("destination"))
            Dim projPath As ProjectPath = DORLEMEX.getProjectPath(destination)
            ' The file name is stripped from the destination project path, so rights are read for
            ' the folder the copy lands in.
            Dim destPath As String = sec.removeFileName(projPath.path, projPath.fileName)
            Dim security As SecurityItem = sec.getSecurityForPath("", destPath)
            ' Copying a folder needs addFolder there; copying a file needs addFile.
            If If(TypeOf item Is IFolder, security.addFolder, security.addFile) Then
                process = True
            Else
                forbidden = True
            End If
        End If
        MyBase.ProcessRequest(request, response, item)
    End Sub

End Class
