''' <summary>
''' Checks the shared web-mode server without a login: the version query answers with the Utilities
''' assembly's version, start-up creates the log file and its folder and logs one start, OPTIONS and
''' crossdomain.xml need no ticket, and PROPFIND without one gets a Digest challenge. It shares the
''' "web" collection's server with WebModeTests, so the single start entry holds only while no test
''' restarts the application.
''' </summary>
<Collection("web")>
Public Class StartTests
    Private ReadOnly server As Server

    Public Sub New(fixture As WebFixture)
        server = fixture.Server
    End Sub

    <Fact>
    Public Sub VersionAnswersTheAssemblyVersion()
        Dim reply = server.Send("GET", "/?version=1")
        Assert.Equal("WebDAV Server Version: " & GetType(Utilities).Assembly.GetName().Version.ToString(), reply.Body)
    End Sub

    <Fact>
    Public Sub StartMakesTheLogFileFolder()
        Dim log As String = Path.Combine(server.DataDir, "applogs", "dav.log")
        Assert.True(File.Exists(log))
        ' Web.config already allows double escaping, so it is not written again and the application does not restart.
        server.Send("GET", "/?version=1")
        Assert.Single(File.ReadAllLines(log).Where(Function(l) l.Contains("Application starting")))
    End Sub

    <Fact>
    Public Sub OptionsAndCrossDomainNeedNoLogin()
        Dim options = server.Send("OPTIONS", "/")
        Assert.Equal(200, options.Status)
        Assert.Contains("2", options.Headers("DAV"))
        Assert.Contains("<allow-access-from domain=""127.0.0.1"" />", server.Send("GET", "/crossdomain.xml").Body)
    End Sub

    <Fact>
    Public Sub PropfindWithoutLoginGetsDigestChallenge()
        Dim reply = server.Send("PROPFIND", "/", {"Depth: 1"})
        Assert.Equal(401, reply.Status)
        Assert.StartsWith("Digest ", reply.Headers("WWW-Authenticate"))
    End Sub
End Class
