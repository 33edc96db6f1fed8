Imports System.IO.Compression
Imports System.Text.RegularExpressions

<Collection("web")>
Public Class WebModeTests
    Private ReadOnly server As Server

    Public Sub New(fixture As WebFixture)
        server = fixture.Server
        ' Rewrites readme.txt with "hello" before each test.
        PutFile(server, "active/C1/P100/docs/readme.txt")
    End Sub

    <Fact>
    Public Sub TicketIsTakenFromHeaderQueryAndCookie()
        Dim url As String = "/active/C1/P100/"
        ' One ticket is accepted three ways, as a header, as query parameter a and as a cookie; an
        ' unknown ticket gets 401 with a Digest challenge.
        Assert.Contains("/active/C1/P100/docs/", server.Send("PROPFIND", url, {Ticket("T-alice"), "Depth: 1"}).Body)
        Assert.Equal(207, server.Send("PROPFIND", url & "?a=T-alice", {"Depth: 1"}).Status)
        Assert.Equal(207, server.Send("PROPFIND", url, {"Cookie: DORLEMEXAuthentication=T-alice", "Depth: 1"}).Status)
        Dim refused = server.Send("PROPFIND", url, {Ticket("T-unknown"), "Depth: 1"})
        Assert.Equal(401, refused.Status)
        Assert.StartsWith("Digest ", refused.Headers("WWW-Authenticate"))
    End Sub

    <Fact>
    Public Sub AcceptedTicketIsCached()
        server.Send("GET", "/active/C1/P100/docs/readme.txt?a=T-bob")
        ' Counts verifyTicket calls for T-bob after one GET has certainly verified it; a second
        ' GET must leave the count unchanged, so the accepted ticket is reused rather than checked
        ' again.
        Dim calls As Integer = Regex.Matches(ServiceLog(server), "CALL verifyTicket \{""ticket"":""T-bob"",""fromHeader"":""False""").Count
        Assert.Equal("hello", server.Send("GET", "/active/C1/P100/docs/readme.txt?a=T-bob").Body)
        Assert.Equal(calls, Regex.Matches(ServiceLog(server), "CALL verifyTicket \{""ticket"":""T-bob"",""fromHeader"":""False""").Count)
    End Sub

    <Fact>
    Public Sub PathBoundTicketReadsOnlyItsNode()
        Dim node As String = "/active/C1/P100/docs/readme.txt"
        ' A ticket bound to one file reads it with Depth 0 and GET, gets no multistatus for its
        ' folder, and is refused a PUT, which leaves the file unchanged.
        Assert.Equal(207, server.Send("PROPFIND", node, {Ticket("T-alice-node"), "Depth: 0"}).Status)
        Assert.Equal("hello", server.Send("GET", node, {Ticket("T-alice-node")}).Body)
        Assert.DoesNotContain("multistatus", server.Send("PROPFIND", "/active/C1/P100/docs/", {Ticket("T-alice-node"), "Depth: 1"}).Body)
        Assert.Equal(403, server.Send("PUT", node, {Ticket("T-alice-node")}, "changed").Status)
        Assert.Equal("hello", File.ReadAllText(DavPath(server, "active/C1/P100/docs/readme.txt")))
    End Sub

    <Fact>
    Public Sub RightsComeFromAllAccessOrTheServiceRows()
        ' T-admin and T-alice may create folders in P100 and T-bob may not, with no folder left
        ' behind; secret/ is closed to T-alice but open to T-admin.
        Assert.Equal(201, server.Send("MKCOL", "/active/C1/P100/byadmin", {Ticket("T-admin")}).Status)
        Assert.Equal(201, server.Send("MKCOL", "/active/C1/P100/byalice", {Ticket("T-alice")}).Status)
        Assert.Equal(403, server.Send("MKCOL", "/active/C1/P100/bybob", {Ticket("T-bob")}).Status)
        Assert.False(Directory.Exists(DavPath(server, "active/C1/P100/bybob")))
        PutFile(server, "active/C1/P100/secret/s.txt")
        Assert.Equal(403, server.Send("PROPFIND", "/active/C1/P100/secret/", {Ticket("T-alice"), "Depth: 1"}).Status)
        Assert.Equal(207, server.Send("PROPFIND", "/active/C1/P100/secret/", {Ticket("T-admin"), "Depth: 1"}).Status)
    End Sub

    <Fact>
    Public Sub DigestIsCheckedByTheService()
        ' The leading space keeps the curl options and the method apart after concatenation.
        Dim url As String = " -X PROPFIND http://127.0.0.1:" & server.Port & "/active/C1/P100/"
        Assert.Equal(207, Curl("--digest -u alice:alice-pass" & url))
        Assert.Equal(401, Curl("--digest -u alice:wrong" & url))
    End Sub

    <Fact>
    Public Sub WriteRequestsAreLoggedWithUserAndStatus()
        ' A fresh name per run, since the service log keeps the lines of every test.
        Dim name As String = "logged" & Guid.NewGuid().ToString("N")
        Assert.Equal(201, server.Send("MKCOL", "/active/C1/P100/" & name, {Ticket("T-alice")}).Status)
        server.Send("GET", "/active/C1/P100/docs/readme.txt?n=" & name, {Ticket("T-alice")})
        Dim log As String = ServiceLog(server)
        ' The request key ties the MKCOL's request, user and response lines together; the
        ' read-only GET of the same test must not appear in the log.
        Dim key As String = Regex.Match(log, "LOG request (\S+) MKCOL /active/C1/P100/" & name).Groups(1).Value
        Assert.NotEqual("", key)
        Assert.Contains("LOG user " & key & " 1", log)
        Assert.Contains("LOG response " & key & " 201", log)
        Assert.DoesNotContain("GET /active/C1/P100/docs/readme.txt", log)
        Using r As New StreamReader(New FileStream(Path.Combine(server.DataDir, "applogs", "dav.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Contains("Request HTTP Method: MKCOL; File Path: /active/C1/P100/" & name, r.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub StartChecksTheVersionAndUpdatesWhenItDiffers()
        ' The fixture server's start already asked for the version and, finding it current,
        ' fetched no update.
        Assert.Contains("CALL checkVersion", ServiceLog(server))
        Assert.DoesNotContain("CALL getUpdate", ServiceLog(server))

        Dim dataDir As String = Path.Combine(Path.GetTempPath(), "obtavia-update-data")
        Directory.CreateDirectory(dataDir)
        Dim package As String = Path.Combine(dataDir, "update.zip")
        File.Delete(package)
        Using zip = ZipFile.Open(package, ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("marker.txt").Open())
                w.Write("updated")
            End Using
        End Using
        Dim data As String = File.ReadAllText(Path.Combine(Server.RepoRoot, "stubs", "DorlemexService", "service-data.json"))
        ' Plain text replacements on the service data: a different required version and a package
        ' name make the next server download update.zip, whose marker.txt lands in its web root.
        data = data.Replace("""requiredVersion"": ""1.0.4.9""", """requiredVersion"": ""0.0.0.1""").Replace("""updatePackage"": """"", """updatePackage"": ""update.zip""")
        File.WriteAllText(Path.Combine(dataDir, "service-data.json"), data)
        Dim settings As New Dictionary(Of String, String)
        ' Both servers use the same ports, data folder and web root; the first is disposed before
        ' the second starts, and the second's constructor wipes them.
        Using updated As New Server(8060, "/tmp/obtavia-update", settings, servicePort:=8061, serviceData:=Path.Combine(dataDir, "service-data.json"))
            Assert.Equal("updated", File.ReadAllText(Path.Combine(updated.WebRoot, "marker.txt")))
        End Using
        ' The same dictionary, now with SkipVersionCheck, overrides Web.config; the fresh service
        ' log then shows no version check, and no marker appears.
        settings("SkipVersionCheck") = "true"
        Using skipped As New Server(8060, "/tmp/obtavia-update", settings, servicePort:=8061, serviceData:=Path.Combine(dataDir, "service-data.json"))
            Assert.DoesNotContain("CALL checkVersion", ServiceLog(skipped))
            Assert.False(File.Exists(Path.Combine(skipped.WebRoot, "marker.txt")))
        End Using
    End Sub
End Class
