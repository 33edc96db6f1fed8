' Decides whether a new folder may be created by checking addFolder rights on the parent folder.
' Paths under ~/attachments use the root "~" rights instead.
Imports System.IO
Imports ITHit.WebDAV.Server

Public Class MkcolHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)

        initRequest()
        Dim relativePath As String = DORLEMEX.getRelativePath()
        Dim security As SecurityItem
        ' Attachment folders take their rights from the root entry "~", not from their own parent.
        If relativePath.ToLower.StartsWith("~/attachments") Then
            security = sec.getSecurityForPath("", "~")
        Else
            Dim projPath As ProjectPath = DORLEMEX.getProjectPath("")
            relativePath = projPath.path
            Dim i As Integer = relativePath.LastIndexOf("/")
            ' Drops one trailing slash, then cuts at the last slash: "proj/docs/new/" becomes
            ' "proj/docs/new", so the parent is "proj/docs"; a path with no slash gives an empty
            ' parent.
            If i >= 0 And i = relativePath.Length - 1 Then
                relativePath = relativePath.Substring(0, i)
            End If
            Dim parentPath As String = ""
            i = relativePath.LastIndexOf("/")
            If i >= 0 And i < relativePath.Length Then
                parentPath = relativePath.Substring(0, i)
            End If
            security = sec.getSecurityForPath("", parentPath)
        End If
        If security.addFolder Then
            process = True
        Else
            forbidden = True
        End If
        ' The base handler runs in every case; it reads the process and forbidden flags set above.
        MyBase.ProcessRequest(request, response, item)

    End Sub

End Class
