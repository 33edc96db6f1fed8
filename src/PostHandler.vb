Imports System.IO
Imports System.Web
Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Logger

''' <summary>
''' POST and PUT. A new file needs the add right in its folder; Resource checks the update right
''' of an existing one. A restricted file type is refused and leaves no file; an upload into
''' ~/attachments/&lt;entity&gt;_&lt;key&gt;/ is recorded as an attachment.
''' </summary>
Public Class PostHandler
    Inherits DORLEMEXMethodHandler

    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        If item Is Nothing Then
            Dim projPath As ProjectPath = DORLEMEX.getProjectPath("")
            If sec.getSecurityForPath(projPath.fileName, "~").addFile Then process = True Else forbidden = True
        Else
            process = True
        End If
        MyBase.ProcessRequest(request, response, item)
        If Not process Then Return

        If engine.uploadError Then
            writeMessage("PostHandler: restricted file type refused", LogLevel.Info)
            ' Files that did not exist before this request are removed again.
            For Each entry As DictionaryEntry In engine.hierarchyList
                Dim hli As HierarchyListItem = entry.Value
                If hli.type = "file" AndAlso Not hli.exists AndAlso File.Exists(entry.Key) Then File.Delete(entry.Key)
            Next
            HttpContext.Current.Response.StatusCode = 403
        ElseIf DORLEMEX.isAttachment AndAlso engine.uploadedFile IsNot Nothing AndAlso HttpContext.Current.Response.StatusCode < 300 Then
            Dim attachmentFolder As String = DORLEMEX.getAttachmentPath()
            Dim i As Integer = attachmentFolder.LastIndexOf("_")
            If i > 0 Then
                Dim uploaded As New FileInfo(engine.uploadedFile.FullName)
                DORLEMEX.addAttachment(attachmentFolder.Substring(0, i), u.OverrideBlank(attachmentFolder.Substring(i + 1), CLng(0), ""), attachmentFolder, uploaded.Name, uploaded.Length)
            End If
        End If
    End Sub

End Class
