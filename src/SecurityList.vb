''' <summary>
''' All the security rows of a user in one project.
''' </summary>
Public Class SecurityList
    Private items As New List(Of SecurityItem)

    Public Sub New(rows As Array)
        For Each row As Object In rows
            items.Add(New SecurityItem(row))
        Next
    End Sub

    ''' <summary>
    ''' The folders under path (a project path, "" for the project itself) that the user may not view.
    ''' </summary>
    Public Function getFolderExcludedList(path As String) As SecurityItem()
        Dim parent As String = path.Replace("\", "/").Trim("/"c).ToLower
        Return items.Where(Function(si)
                               Dim p As String = si.path.Replace("\", "/").Trim("/"c).ToLower
                               Return Not si.viewFolder AndAlso p.Length > 0 AndAlso (parent.Length = 0 OrElse p.StartsWith(parent & "/"))
                           End Function).ToArray()
    End Function
End Class
