Imports com.TheSilentGroup.Fluorine

''' <summary>
''' The rights of one path: True gives every right, Nothing none, a security row (ASObject) its
''' columns.
''' </summary>
Public Class SecurityItem
    Public viewFolder As Boolean
    Public addFolder As Boolean
    Public addFile As Boolean
    Public updateFile As Boolean
    Public deleteFile As Boolean
    Public deleteFolder As Boolean
    Public renameMoveFolder As Boolean
    Public renameMoveFile As Boolean
    Public path As String = ""

    ''' <summary>
    ''' Any other argument leaves the fields at their defaults: every right False and path "".
    ''' </summary>
    Public Sub New(row As Object)
        Dim u As New Utilities
        If TypeOf row Is Boolean Then
            ' The one Boolean is copied to all eight rights, and path stays "".
            viewFolder = row : addFolder = row : addFile = row : updateFile = row
            deleteFile = row : deleteFolder = row : renameMoveFolder = row : renameMoveFile = row
        ElseIf TypeOf row Is ASObject Then
            ' DBBool accepts "1", "-1" or "true" in any case; anything else, including blank or
            ' DBNull, is False, so "0" denies.
            viewFolder = u.DBBool(row("ViewFolder"))
            addFolder = u.DBBool(row("AddFolder"))
            addFile = u.DBBool(row("AddFile"))
            updateFile = u.DBBool(row("UpdateFile"))
            deleteFile = u.DBBool(row("DeleteFile"))
            deleteFolder = u.DBBool(row("DeleteFolder"))
            renameMoveFolder = u.DBBool(row("RenameMoveFolder"))
            renameMoveFile = u.DBBool(row("RenameMoveFile"))
            ' A blank or DBNull Path becomes "".
            path = u.OverrideBlank(row("Path"))
        End If
    End Sub
End Class
