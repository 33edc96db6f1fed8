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
        Assert.True(File.Exists(Path.Combine(server.DataDir, "applogs", "dav.log")))
    End Sub

    <Fact>
    Public Sub OptionsAndCrossDomainNeedNoLogin()
        Dim options = server.Send("OPTIONS", "/")
        Assert.Equal(200, options.Status)
        Assert.Contains("2", options.Headers("DAV"))
        Assert.Contains("<allow-access-from domain=""*"" />", server.Send("GET", "/crossdomain.xml").Body)
    End Sub

    <Fact>
    Public Sub PropfindWithoutLoginGetsDigestChallenge()
        Dim reply = server.Send("PROPFIND", "/", {"Depth: 1"})
        Assert.Equal(401, reply.Status)
        Assert.StartsWith("Digest ", reply.Headers("WWW-Authenticate"))
    End Sub
End Class
