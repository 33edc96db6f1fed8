Imports System.Diagnostics
Imports System.Text

''' <summary>
''' Starts the back end the way the README does (start.sh, nginx on 127.0.0.1) and sends it requests.
''' Each server runs a copy of the web root whose Web.config names its own data folder and service
''' port, so a ./start.sh left running on 8080 keeps its data.
''' </summary>
Public Class Server
    Implements IDisposable

    ''' <summary>
    ''' Found by walking up from the test binaries to the folder holding start.sh; every build and
    ''' file copy starts from there.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = findRoot()
    Public ReadOnly Port As Integer
    Public ReadOnly DataDir As String
    Public ReadOnly WebRoot As String
    Private proc As Process

    ''' <summary>
    ''' Steps run in order: the data folder and web root are wiped, the build runs once, bin and two
    ''' files are copied, Web.config is rewritten, then start.sh runs and the constructor polls. A
    ''' second server on the same port reuses and wipes the same web root.
    ''' </summary>
    Public Sub New(port As Integer, dataDir As String, Optional settings As Dictionary(Of String, String) = Nothing, Optional connectionString As String = Nothing, Optional servicePort As Integer = 0, Optional serviceData As String = Nothing)
        Me.Port = port
        Me.DataDir = dataDir
        If Directory.Exists(dataDir) Then Directory.Delete(dataDir, True)
        WebRoot = Path.Combine(Path.GetTempPath(), "obtavia-root-" & port)
        If Directory.Exists(WebRoot) Then Directory.Delete(WebRoot, True)
        Build()
        copyDir(Path.Combine(RepoRoot, "src", "bin"), Path.Combine(WebRoot, "bin"))
        For Each name In {"Global.asax", "MimeTypes.xml"}
            File.Copy(Path.Combine(RepoRoot, "src", name), Path.Combine(WebRoot, name))
        Next
        Dim config As New Xml.XmlDocument
        config.Load(Path.Combine(RepoRoot, "src", "Web.config"))
        For Each node As Xml.XmlElement In config.SelectNodes("//appSettings/add")
            ' A textual swap in every appSettings value: for dataDir "/tmp/obtavia-pp",
            ' "/tmp/obtavia/applogs" becomes "/tmp/obtavia-pp/applogs", and ":8081/" takes the
            ' service port, which is ":0/" when none is given.
            node.SetAttribute("value", node.GetAttribute("value").Replace("/tmp/obtavia", dataDir).Replace(":8081/", ":" & servicePort & "/"))
            ' Explicit settings override after the swap; a key with no add element is not added.
            If settings IsNot Nothing AndAlso settings.ContainsKey(node.GetAttribute("key")) Then node.SetAttribute("value", settings(node.GetAttribute("key")))
        Next
        If connectionString IsNot Nothing Then CType(config.SelectSingleNode("//connectionStrings/add"), Xml.XmlElement).SetAttribute("connectionString", connectionString)
        config.Save(Path.Combine(WebRoot, "Web.config"))
        ' UseShellExecute must be False for EnvironmentVariables to apply.
        Dim psi As New ProcessStartInfo("bash", Path.Combine(RepoRoot, "start.sh")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("PORT") = port.ToString()
        psi.EnvironmentVariables("WEB_ROOT") = WebRoot
        psi.EnvironmentVariables("DATA_DIR") = dataDir
        psi.EnvironmentVariables("SERVICE_PORT") = servicePort.ToString()
        If serviceData IsNot Nothing Then psi.EnvironmentVariables("SERVICE_DATA") = serviceData
        proc = Process.Start(psi)
        ' Polls every 500 ms for up to 120 s; exceptions while the server is still starting are
        ' swallowed, and a status other than 200 keeps the loop waiting.
        Dim until As Date = Now.AddSeconds(120)
        Do
            Threading.Thread.Sleep(500)
            Try
                If Send("GET", "/?version=1").Status = 200 Then Exit Do
            Catch ex As Exception
            End Try
            If Now > until Then Throw New Exception("the server did not start on port " & port)
        Loop
    End Sub

    Private Shared built As Boolean

    ''' <summary>Builds the back end once a test run, before the first server copies its bin folder.</summary>
    Public Shared Sub Build()
        ' The lock on the type and the shared flag make concurrent fixtures build only once per
        ' process.
        SyncLock GetType(Server)
            If built Then Return
            Run("dotnet", "build """ & Path.Combine(RepoRoot, "src", "ObtaVia.vbproj") & """ -nologo -v q")
            built = True
        End SyncLock
    End Sub

    Public Shared Function Run(file As String, args As String) As String
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            ' Output is read to its end before WaitForExit, so a child that fills the pipe cannot
            ' block; Curl parses this output as a status.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Sub copyDir(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            ' Copies without overwriting, which works because the web root was deleted first.
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(source)
            copyDir(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Private Shared Function findRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "start.sh"))
            ' BaseDirectory ends in "/", and GetDirectoryName("/r/bin/") returns "/r/bin";
            ' trimming first makes each step go up one folder.
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    ''' <summary>
    ''' Sends a request; headers as "Name: value" strings. A refused request is answered, not thrown.
    ''' </summary>
    Public Function Send(method As String, url As String, Optional headers As String() = Nothing, Optional body As Object = Nothing) As Reply
        Dim req As HttpWebRequest = WebRequest.Create("http://127.0.0.1:" & Port & url)
        req.Method = method
        req.AllowAutoRedirect = False
        req.Timeout = 60000
        req.KeepAlive = False
        For Each h In If(headers, New String() {})
            ' Splits at the first colon only. Content-Type and Range are restricted headers on
            ' HttpWebRequest and must be set through its properties; "bytes=2-5" becomes
            ' AddRange(2, 5).
            Dim i As Integer = h.IndexOf(":"c)
            Dim name As String = h.Substring(0, i).Trim(), value As String = h.Substring(i + 1).Trim()
            Select Case name.ToLower
                Case "content-type" : req.ContentType = value
                Case "range"
                    Dim r() As String = value.Replace("bytes=", "").Split("-"c)
                    req.AddRange(CLng(r(0)), CLng(r(1)))
                Case Else : req.Headers.Add(name, value)
            End Select
        Next
        If body IsNot Nothing Then
            ' A Byte() body is sent as is; any other body is sent as UTF-8 text.
            Dim data As Byte() = If(TypeOf body Is Byte(), body, Encoding.UTF8.GetBytes(CStr(body)))
            req.ContentLength = data.Length
            Using s = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        ElseIf method <> "GET" AndAlso method <> "HEAD" AndAlso method <> "OPTIONS" Then
            ' Other methods without a body, such as MKCOL or PUT, send an explicit zero length.
            req.ContentLength = 0
        End If
        Dim resp As HttpWebResponse
        Try
            resp = req.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = ex.Response
        End Try
        Using ms As New MemoryStream
            resp.GetResponseStream().CopyTo(ms)
            resp.Close()
            Return New Reply With {.Status = resp.StatusCode, .Bytes = ms.ToArray(), .Headers = resp.Headers}
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the bash process started for start.sh and waits up to 20 s.
        Run("kill", "-TERM " & proc.Id)
        proc.WaitForExit(20000)
    End Sub
End Class

''' <summary>
''' Body decodes the bytes as UTF-8; an answer in another encoding must be read from Bytes, as the
''' Attachments test does.
''' </summary>
Public Class Reply
    Public Status As Integer
    Public Bytes As Byte()
    Public Headers As WebHeaderCollection
    Public ReadOnly Property Body As String
        Get
            Return Encoding.UTF8.GetString(Bytes)
        End Get
    End Property
End Class
