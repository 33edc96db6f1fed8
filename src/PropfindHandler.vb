Imports ITHit.WebDAV.Server

Public Class PropfindHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        ' Without an item the engine answers 404; otherwise the view right decides.
        If item Is Nothing Then
            process = True
        Else
            ' Folders pass an empty file name and files their own name. Either way the view right
            ' is viewFolder, even for a single file.
            Dim security As SecurityItem = sec.getSecurityForPath(If(TypeOf item Is IFolder, "", item.Name), "~")
            If security.viewFolder Then
                process = True
            Else
                forbidden = True
            End If
        End If
        ' This is reached on every branch, after process or forbidden has been set.
        MyBase.ProcessRequest(request, response, item)
    End Sub

End Class
