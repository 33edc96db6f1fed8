Imports ITHit.WebDAV.Server

Public Class DeleteHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        ' Without an item the engine answers 404; a folder needs deleteFolder, a file deleteFile.
        If item Is Nothing Then
            process = True
        ElseIf TypeOf item Is IFolder Then
            ' Folder rights are looked up with an empty file name, so the entry for the path
            ' itself decides.
            If sec.getSecurityForPath("", "~").deleteFolder Then process = True Else forbidden = True
        Else
            ' File rights are looked up with the item's name as the file name.
            If sec.getSecurityForPath(item.Name, "~").deleteFile Then process = True Else forbidden = True
        End If
        ' This is reached on every branch, after process or forbidden has been set.
        MyBase.ProcessRequest(request, response, item)
    End Sub

End Class
