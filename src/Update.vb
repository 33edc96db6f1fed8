Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports ITHit.WebDAV.Logger

''' <summary>
''' Fetches the update package (a zip, Base64 in the "content" field) from the DORLEMEX service and
''' unpacks it over the application folder. Any failure gives False.
''' </summary>
Public Class Update
    Private u As New Utilities

    Public Function getUpdate() As Boolean
        Try
            ' EndsWith adds "/" only when it is missing, so a base URL with or without a trailing
            ' slash gives the same endpoint.
            Dim url As String = u.EndsWith(Common.DORLEMEXUrl, "/") & "services/WebDAV.aspx"
            ' The timeout is 180000 ms, three minutes. httpPostXML gives "" when the call fails.
            Dim resp As ASObject = New WJsonSerializer().DeserializeObject(u.httpPostXML(url, "m=getUpdate&params={}&a=", 180000, "POST", "application/x-www-form-urlencoded; charset=UTF-8"))
            ' A missing or blank content field returns False before anything is written to disk.
            If resp Is Nothing OrElse u.OverrideBlank(resp("content")).Length = 0 Then Return False
            Dim appFolder As String = HttpRuntime.AppDomainAppPath
            Using archive As New ZipArchive(New MemoryStream(Convert.FromBase64String(resp("content"))))
                For Each entry As ZipArchiveEntry In archive.Entries
                    ' Entry paths are joined under the application root, so folders in the archive
                    ' map to subfolders there.
                    Dim target As String = Path.Combine(appFolder, entry.FullName)
                    ' An entry with an empty Name is a directory entry, whose FullName ends in a
                    ' slash.
                    If entry.Name.Length = 0 Then
                        Directory.CreateDirectory(target)
                    Else
                        ' The parent folder is created before extraction, and True overwrites
                        ' files that already exist.
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        entry.ExtractToFile(target, True)
                    End If
                Next
            End Using
            Common.writeMessage("Update unpacked into " & appFolder, Nothing, LogLevel.Info)
            Return True
        Catch ex As Exception
            ' Any exception while fetching, decoding or unpacking is logged and gives False. Files
            ' extracted before the failure stay in place.
            Common.writeMessage("Update failed: " & ex.Message, Nothing, LogLevel.Error)
            Return False
        End Try
    End Function

End Class
