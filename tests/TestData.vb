Imports System.Diagnostics

''' <summary>
''' Files on the server's disk, the login header and the service stand-in's console log.
''' </summary>
Public Module TestData
    Public Function Ticket(value As String) As String
        Return "DORLEMEXAuthentication: " & value
    End Function

    ''' <summary>
    ''' Writes a file under the server's DAV folder (relative path with "/") and returns its full path.
    ''' </summary>
    Public Function PutFile(server As Server, relative As String, Optional text As String = "hello") As String
        Dim full As String = Path.Combine(server.DataDir, "dav", relative)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, text)
        Return full
    End Function

    Public Function DavPath(server As Server, relative As String) As String
        Return Path.Combine(server.DataDir, "dav", relative)
    End Function

    Public Function ServiceLog(server As Server) As String
        Using s As New FileStream(Path.Combine(server.DataDir, "logs", "service.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(s)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Runs curl (used for Digest log-in as a user would); returns the HTTP status it printed.
    ''' </summary>
    Public Function Curl(args As String) As Integer
        Return CInt(Server.Run("curl", "-s -o /dev/null -w %{http_code} " & args))
    End Function
End Module
