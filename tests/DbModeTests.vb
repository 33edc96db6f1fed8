Imports System.Security.Cryptography
Imports System.Text
Imports MySqlConnector

''' <summary>
''' The back end in DB mode (issue 4): a copy of the web root with the DORLEMEX connection string set,
''' no service, and its own rows in the MariaDB stand-in (stubs/db/schema.sql).
''' </summary>
Public Class DbFixture
    Implements IDisposable
    ''' <summary>
    ''' Connection used by the fixture, by every Sql call and by the Server itself, so the tests
    ''' read and write the same rows the server sees.
    ''' </summary>
    Public Const ConnectionString As String = "Server=127.0.0.1;Port=3306;Database=dorlemex;User ID=obtavia;Password=obtavia"
    Public Const UserID As String = "dbtest-carol"
    Public Const Password As String = "carol-pass"
    ''' <summary>
    ''' UserKey and CompanyKey are written into the Users and WebDavSecurity rows and signed into
    ''' every ticket below; a ticket with other keys would match none of these rows.
    ''' </summary>
    Public Const UserKey As Long = 4101
    Public Const CompanyKey As Long = 4100
    Public Const DataDir As String = "/tmp/obtavia-db"
    ''' <summary>
    ''' The project folder on disk under DataDir; over HTTP the tests reach it as /active/C1/P100/
    ''' and then check files here directly.
    ''' </summary>
    Public Const Project As String = DataDir & "/dav/active/C1/P100"
    Public ReadOnly Server As Server

    Public Sub New()
        ' The server is built first, then the rows. The deletes match on UserID or UserKey and on
        ' CompanyKey, so leftovers from an earlier run are cleared and the user insert cannot meet
        ' a duplicate.
        Server = New Server(8090, DataDir, settings:=Nothing, connectionString:=ConnectionString, servicePort:=0)
        Sql("DELETE FROM Users WHERE UserID = @p0 OR UserKey = @p1", UserID, UserKey)
        ' Table names come only from this fixed list, and each delete is limited to CompanyKey, so
        ' rows of other companies stay.
        For Each table In {"WebDavSecurity", "Attachments", "WebDavLog"}
            Sql("DELETE FROM " & table & " WHERE CompanyKey = @p0", CompanyKey)
        Next
        ' The password is stored in the Encrypt format, not as plain text; the Digest tests log in
        ' with the plain Password constant.
        Sql("INSERT INTO Users (UserID, Password, UserKey, CompanyKey) VALUES (@p0, @p1, @p2, @p3)", UserID, Encrypt(Password), UserKey, CompanyKey)
        ' The project root may only be viewed; docs and below carry every right but the last row.
        For Each row In {New Object() {"", 0}, New Object() {"docs", 1}, New Object() {"docs/rows", 1}, New Object() {"docs/rows/deep", 0}}
            ' @p3 fills all seven write columns, so the single 0 or 1 in each row turns them on or
            ' off together, while ViewFolder is 1 in every row.
            Sql("INSERT INTO WebDavSecurity (CompanyKey, UserKey, ProjectNumber, Path, ViewFolder, AddFolder, AddFile, UpdateFile, DeleteFile, DeleteFolder, RenameMoveFolder, RenameMoveFile) " &
                "VALUES (@p0, @p1, 'P100', @p2, 1, @p3, @p3, @p3, @p3, @p3, @p3, @p3)", CompanyKey, UserKey, row(0), row(1))
        Next
        ' Creating the deepest folder also creates docs and docs/rows, so the two file writes that
        ' follow need no more folders.
        Directory.CreateDirectory(Project & "/docs/rows/deep")
        File.WriteAllText(Project & "/docs/a.txt", "hello")
        File.WriteAllText(Project & "/docs/rows/r.txt", "r")
        ' The Project_42 attachment folder must exist before the POST test sends a file into it.
        Directory.CreateDirectory(DataDir & "/attach/attachments/Project_42")
    End Sub

    ''' <summary>
    ''' Runs parameterized SQL (values as @p0, @p1, ...) and returns the rows it reads.
    ''' </summary>
    Public Shared Function Sql(text As String, ParamArray args As Object()) As List(Of Object())
        ' Each row is an array of column values in reader order; a statement that returns no rows,
        ' such as DELETE or INSERT, gives an empty list.
        Dim rows As New List(Of Object())
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New MySqlCommand(text, conn)
                For i = 0 To args.Length - 1
                    ' Parameters are named by position: args(0) becomes @p0, args(1) becomes @p1,
                    ' so the SQL text must use exactly these names.
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' A VB array bound is the last index, so FieldCount - 1 makes FieldCount
                        ' slots; a new array for each row keeps rows from sharing storage.
                        Dim values(r.FieldCount - 1) As Object
                        r.GetValues(values)
                        rows.Add(values)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    Public Shared Function Setting(key As String) As String
        Dim config As New System.Xml.XmlDocument
        config.Load(Path.Combine(Server.RepoRoot, "src", "Web.config"))
        ' Finds the appSettings add element whose key attribute matches and returns its value, so
        ' tickets are built from the values in the project's Web.config.
        Return CType(config.SelectSingleNode("//appSettings/add[@key='" & key & "']"), System.Xml.XmlElement).GetAttribute("value")
    End Function

    ''' <summary>
    ''' TripleDES (ECB, PKCS7) keyed with the MD5 of SecurityKey, as Base64: the legacy ticket and
    ''' stored password format.
    ''' </summary>
    Public Shared Function Encrypt(text As String) As String
        Using md5 As New MD5CryptoServiceProvider, des As New TripleDESCryptoServiceProvider
            ' The 16-byte MD5 digest of SecurityKey serves as a two-key TripleDES key.
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(Setting("SecurityKey")))
            des.Mode = CipherMode.ECB
            des.Padding = PaddingMode.PKCS7
            Dim data As Byte() = Encoding.UTF8.GetBytes(text)
            ' The whole text is encrypted as one final block; PKCS7 pads to 8-byte blocks, so
            ' "abc" (3 bytes) becomes 8 bytes, which is 12 Base64 characters.
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    ''' <summary>
    ''' A v2 ticket for the test user: "v2." + Base64Url(payload) + "." + Base64Url(HMAC-SHA256).
    ''' </summary>
    Public Shared Function V2(scope As String, Optional extra As String = "", Optional expiresIn As Integer = 3600, Optional secret As String = Nothing) As String
        ' exp is Unix seconds; for example expiresIn:=-5 gives a ticket that expired five seconds
        ' ago, and extra carries a bound path, or stays empty.
        Dim payload As String = "{""uk"":" & UserKey & ",""ck"":" & CompanyKey & ",""scope"":""" & scope & """,""exp"":" &
            (DateTimeOffset.UtcNow.ToUnixTimeSeconds() + expiresIn) & ",""extra"":""" & extra & """}"
        Dim head As String = "v2." & Base64Url(Encoding.UTF8.GetBytes(payload))
        ' A secret argument replaces the AuthTicketSecret setting so a test can sign with the
        ' wrong key; the MAC covers the whole head, "v2." prefix included.
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(If(secret, Setting("AuthTicketSecret"))))
            Return head & "." & Base64Url(hmac.ComputeHash(Encoding.UTF8.GetBytes(head)))
        End Using
    End Function

    Private Shared Function Base64Url(data As Byte()) As String
        ' Strips the = padding and maps + to - and / to _, so "ab+/c=" becomes "ab-_c".
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' A legacy ticket stamp: UTC ticks, minutes from now.
    ''' </summary>
    Public Shared Function Stamp(minutes As Double) As Long
        ' Ticks are 100-nanosecond units of UTC now plus the minutes; -60 gives a stamp one hour
        ' old, and 20 gives one twenty minutes ahead.
        Return DateTime.UtcNow.AddMinutes(minutes).Ticks
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs once, after every class in the "db" collection has finished, and stops the shared
        ' server.
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit makes one DbFixture for all classes in the "db" collection and does not run them in
''' parallel with each other, so they can share port 8090 and the rows.
''' </summary>
<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class

<Collection("db")>
Public Class DbModeTests
    Private ReadOnly server As Server
    ''' <summary>
    ''' Relative URL of the project folder, which maps to DbFixture.Project on disk.
    ''' </summary>
    Private Const P As String = "/active/C1/P100/"

    Public Sub New(fixture As DbFixture)
        server = fixture.Server
    End Sub

    Private Shared Function Ticket(token As String) As String()
        ' Wraps the token as a one-element header array that can be passed straight to Send.
        Return {"DORLEMEXAuthentication: " & token}
    End Function

    Private Shared Function Legacy(fields As String) As String
        Return DbFixture.Encrypt(fields)
    End Function

    Private Function Query(url As String, token As String, Optional method As String = "PROPFIND") As Reply
        ' Sends the token as the a query parameter instead of a header; escaping keeps Base64
        ' characters such as + and = intact.
        Return server.Send(method, url & "?a=" & Uri.EscapeDataString(token), {"Depth: 0"})
    End Function

    ''' <summary>
    ''' Answers the server's Digest challenge (RFC 2617, MD5, qop auth) for the request.
    ''' </summary>
    Private Function SendDigest(method As String, url As String, user As String, password As String) As Reply
        ' The first request carries no credentials and only collects the challenge; realm, nonce
        ' and opaque are read from its quoted fields.
        Dim challenge As String = server.Send(method, url).Headers("WWW-Authenticate")
        Dim field = Function(name As String) RegularExpressions.Regex.Match(challenge, name & "=""([^""]*)""").Groups(1).Value
        Dim md5Hex = Function(s As String)
                         Using md5 As New MD5CryptoServiceProvider
                             Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(s))).Replace("-", "").ToLower()
                         End Using
                     End Function
        Dim realm As String = field("realm"), nonce As String = field("nonce"), cnonce As String = "0a4f113b"
        ' HA1 = md5(user:realm:password), HA2 = md5(method:uri), response =
        ' md5(HA1:nonce:00000001:cnonce:auth:HA2), all in lowercase hex; the uri must be the same
        ' url the request is sent to.
        Dim response As String = md5Hex(md5Hex(user & ":" & realm & ":" & password) & ":" & nonce & ":00000001:" & cnonce & ":auth:" & md5Hex(method & ":" & url))
        Return server.Send(method, url, {"Authorization: Digest username=""" & user & """, realm=""" & realm & """, nonce=""" & nonce &
            """, uri=""" & url & """, qop=auth, nc=00000001, cnonce=""" & cnonce & """, response=""" & response & """, opaque=""" & field("opaque") & """"})
    End Function

    ''' <summary>A refused ticket is not authorized: nothing is served.</summary>
    Private Shared Sub AssertRefused(reply As Reply)
        ' Only the body is checked, not the status, so any refusal passes as long as neither the
        ' file text nor a listing is served.
        Assert.DoesNotContain("hello", reply.Body)
        Assert.DoesNotContain("multistatus", reply.Body)
    End Sub

    Private Shared Sub AssertDigestChallenge(reply As Reply)
        Assert.Equal(401, reply.Status)
        Assert.StartsWith("Digest ", reply.Headers("WWW-Authenticate"))
    End Sub

    Private Shared Function RowPaths(prefix As String) As String()
        ' LIKE prefix% matches the folder and everything below it, and ORDER BY fixes the order
        ' for array comparison, for example docs/moved before docs/moved/deep.
        Return DbFixture.Sql("SELECT Path FROM WebDavSecurity WHERE CompanyKey = @p0 AND Path LIKE @p1 ORDER BY Path", DbFixture.CompanyKey, prefix & "%").
            Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ' ---- one test per job of issue 4

    <Fact>
    Public Sub Job1_V2TicketLogsIn()
        ' Depth 1 lists the project's children, so docs/ appears only if the ticket got through to
        ' the listing.
        Dim reply = server.Send("PROPFIND", P, {"Depth: 1", "DORLEMEXAuthentication: " & DbFixture.V2("webdav")})
        Assert.Equal(207, reply.Status)
        Assert.Contains("/active/C1/P100/docs/", reply.Body)
    End Sub

    <Fact>
    Public Sub Job2_LegacyTicketLogsIn()
        ' A four-field legacy ticket (webdav, user, company, stamp) stamped one day ago (-60 * 24
        ' minutes) still opens the file.
        Dim reply = server.Send("GET", P & "docs/a.txt", Ticket(Legacy("webdav|" & DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(-60 * 24))))
        Assert.Equal(200, reply.Status)
        Assert.Equal("hello", reply.Body)
    End Sub

    <Fact>
    Public Sub Job3_DigestLogsInAgainstTheUserRow()
        ' The server checks the Digest answer against the Users row the fixture inserted, using
        ' the plain password.
        Dim reply = SendDigest("GET", P & "docs/a.txt", DbFixture.UserID, DbFixture.Password)
        Assert.Equal(200, reply.Status)
        Assert.Equal("hello", reply.Body)
    End Sub

    <Fact>
    Public Sub Job4_RightsComeFromTheSecurityRows()
        Dim token = Ticket(DbFixture.V2("webdav"))
        ' docs carries every right, so the PUT creates the file; the project root row allows
        ' viewing only, so the second PUT gets 403 and leaves no file on disk.
        Assert.Equal(201, server.Send("PUT", P & "docs/granted.txt", token, "x").Status)
        Assert.Equal(403, server.Send("PUT", P & "refused.txt", token, "x").Status)
        Assert.False(File.Exists(DbFixture.Project & "/refused.txt"))
    End Sub

    <Fact>
    Public Sub Job5_WriteAddsLogRowWithMethodUrlUserAndStatus()
        ' A unique URL makes the log query below match only this request, even when the table
        ' holds rows from earlier runs.
        Dim url As String = P & "docs/logged-" & Guid.NewGuid().ToString("N")
        Assert.Equal(201, server.Send("MKCOL", url, Ticket(DbFixture.V2("webdav"))).Status)
        Dim rows = DbFixture.Sql("SELECT Method, CompanyKey, UserKey, ResponseCode FROM WebDavLog WHERE URL = @p0", url)
        Assert.Single(rows)
        ' Convert.ToString turns numeric columns into text so the row can be compared with strings
        ' such as "201".
        Assert.Equal({"MKCOL", CStr(DbFixture.CompanyKey), CStr(DbFixture.UserKey), "201"}, rows(0).Select(Function(v) Convert.ToString(v)).ToArray())
    End Sub

    ' ---- the rules they rest on

    <Fact>
    Public Sub V2BadSignatureExpiredOrForeignScopeFallThroughToDigest()
        ' Each ticket fails a different check: wrong signing key, expiry five seconds ago, or a
        ' scope other than webdav. Each one gets a Digest challenge instead of access.
        AssertDigestChallenge(server.Send("PROPFIND", P, Ticket(DbFixture.V2("webdav", secret:="not-the-secret"))))
        AssertDigestChallenge(server.Send("PROPFIND", P, Ticket(DbFixture.V2("webdav", expiresIn:=-5))))
        AssertDigestChallenge(server.Send("PROPFIND", P, Ticket(DbFixture.V2("admin"))))
    End Sub

    <Fact>
    Public Sub V2WebdavserverScopeGetsEveryRightOnlyFromTheHeader()
        Dim token = DbFixture.V2("webdavserver")
        Assert.Equal(201, server.Send("MKCOL", P & "fromheader", Ticket(token)).Status)
        ' The same webdavserver token sent in the query has only the rows' rights, and the project
        ' root row allows viewing only, so MKCOL there gets 403.
        Assert.Equal(403, Query(P & "fromquery", token, "MKCOL").Status)
    End Sub

    <Fact>
    Public Sub V2BoundPathAllowsOnlyItsNodeReadOnly()
        ' The extra field binds the ticket to one file: it may read that file, the PUT is refused,
        ' and the disk content is checked unchanged.
        Dim bound = Ticket(DbFixture.V2("link", "active/C1/P100/docs/a.txt"))
        Assert.Equal("hello", server.Send("GET", P & "docs/a.txt", bound).Body)
        Assert.Equal(403, server.Send("PUT", P & "docs/a.txt", bound, "changed").Status)
        Assert.Equal("hello", File.ReadAllText(DbFixture.Project & "/docs/a.txt"))
        ' A ticket bound to the docs folder does not reach a file inside it.
        AssertRefused(server.Send("GET", P & "docs/a.txt", Ticket(DbFixture.V2("link", "active/C1/P100/docs"))))
    End Sub

    <Fact>
    Public Sub LegacyHeaderRefusesFutureStampAndTwoFieldsWhichTheQueryAccepts()
        ' Stamped 20 minutes ahead: the header refuses it, while a stamp 10 minutes ahead still
        ' passes below.
        Dim ahead As String = Legacy("webdav|" & DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(20))
        ' Three-part layout without a stamp or scope, only user and company.
        Dim twoFields As String = Legacy(DbFixture.UserKey & "|" & DbFixture.CompanyKey)
        For Each token In {ahead, twoFields}
            AssertRefused(server.Send("PROPFIND", P, {"Depth: 0", "DORLEMEXAuthentication: " & token}))
            ' Sent in the query, the same two tokens are accepted with a 207 listing.
            Assert.Equal(207, Query(P, token).Status)
        Next
        ' Within the window a header stamp passes, in either layout.
        Assert.Equal(207, server.Send("PROPFIND", P, {"Depth: 0", "DORLEMEXAuthentication: " & Legacy("webdav|" & DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(10))}).Status)
        ' Three-field layout (user, company, stamp) an hour old is accepted from the header.
        Assert.Equal(207, server.Send("PROPFIND", P, {"Depth: 0", "DORLEMEXAuthentication: " & Legacy(DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(-60))}).Status)
    End Sub

    <Fact>
    Public Sub LegacyServerStampGetsEveryRightAnOldStampTheRows()
        ' A three-field ticket stamped now may create a folder at the project root, where the row
        ' grants only viewing; a four-field webdav ticket an hour old is held to the rows and gets
        ' 403.
        Dim fresh As String = Legacy(DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(0))
        Dim old As String = Legacy("webdav|" & DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(-60))
        Assert.Equal(201, server.Send("MKCOL", P & "stamped", Ticket(fresh)).Status)
        Assert.Equal(403, server.Send("MKCOL", P & "unstamped", Ticket(old)).Status)
    End Sub

    <Fact>
    Public Sub LegacyBoundPathAllowsOnlyItsNodeInBothLayouts()
        Dim stamp As Long = DbFixture.Stamp(-60)
        ' Five fields: the one after the stamp is the bound path, here a single file, which can be
        ' read.
        Dim fiveFields As String = Legacy("webdav|" & DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & stamp & "|active/C1/P100/docs/a.txt")
        Assert.Equal("hello", server.Send("GET", P & "docs/a.txt", Ticket(fiveFields)).Body)
        ' Six fields: the path again follows the stamp, here the docs folder; x and y only fill
        ' the layout.
        Dim sixFields As String = Legacy(DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & stamp & "|active/C1/P100/docs|x|y")
        ' The bound folder itself can be listed, but a GET of a file inside it is refused.
        Assert.Equal(207, server.Send("PROPFIND", P & "docs", {"Depth: 0", "DORLEMEXAuthentication: " & sixFields}).Status)
        AssertRefused(server.Send("GET", P & "docs/a.txt", Ticket(sixFields)))
    End Sub

    <Fact>
    Public Sub LegacyTicketsRefusedAfterTheCutoffDate()
        ' A second server on its own port and data folder, with AuthTicketLegacyUntil set; the
        ' fixture server keeps its own settings.
        Dim settings As New Dictionary(Of String, String) From {{"AuthTicketLegacyUntil", "2020-01-01"}}
        Using cutoff As New Server(8091, "/tmp/obtavia-db-cutoff", settings, DbFixture.ConnectionString, servicePort:=0)
            Dim token As String = Legacy(DbFixture.UserKey & "|" & DbFixture.CompanyKey & "|" & DbFixture.Stamp(-60))
            AssertRefused(cutoff.Send("PROPFIND", "/active/", {"Depth: 0", "DORLEMEXAuthentication: " & token}))
            ' The same cutoff server still accepts a v2 ticket, so only the legacy format is shut
            ' off.
            Assert.Equal(207, cutoff.Send("PROPFIND", "/active/", {"Depth: 0", "DORLEMEXAuthentication: " & DbFixture.V2("webdav")}).Status)
        End Using
    End Sub

    <Fact>
    Public Sub DigestWrongPasswordOrUnknownUserGetsAnotherChallenge()
        ' A wrong password and an unknown user both get a fresh challenge rather than any other
        ' status.
        AssertDigestChallenge(SendDigest("GET", P & "docs/a.txt", DbFixture.UserID, "wrong-pass"))
        AssertDigestChallenge(SendDigest("GET", P & "docs/a.txt", "dbtest-nobody", DbFixture.Password))
    End Sub

    <Fact>
    Public Sub MoveCopyDeleteKeepSecurityRowsInStep()
        Dim token = Ticket(DbFixture.V2("webdav"))
        ' MOVE renames the security rows with the folder: only docs/moved and docs/moved/deep
        ' remain, and nothing stays under docs/rows.
        Assert.Equal(201, server.Send("MOVE", P & "docs/rows", {token(0), "Destination: http://127.0.0.1:8090" & P & "docs/moved"}).Status)
        Assert.Equal({"docs/moved", "docs/moved/deep"}, RowPaths("docs/moved"))
        Assert.Empty(RowPaths("docs/rows"))
        ' COPY may answer 201 or 207; it copies the files and adds rows for the copy while the
        ' source rows remain.
        Assert.InRange(server.Send("COPY", P & "docs/moved", {token(0), "Destination: http://127.0.0.1:8090" & P & "docs/copied"}).Status, 201, 207)
        Assert.True(File.Exists(DbFixture.Project & "/docs/copied/r.txt"))
        Assert.Equal({"docs/copied", "docs/copied/deep"}, RowPaths("docs/copied"))
        ' DELETE drops the copy's rows and leaves the two rows of docs/moved.
        Assert.Equal(204, server.Send("DELETE", P & "docs/copied", token).Status)
        Assert.Empty(RowPaths("docs/copied"))
        Assert.Equal(2, RowPaths("docs/moved").Length)
    End Sub

    <Fact>
    Public Sub PostIntoAttachmentsAddsAnAttachmentRow()
        Dim body As String = "--b0undary" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""posted.txt""" & vbCrLf &
            "Content-Type: text/plain" & vbCrLf & vbCrLf & "attached" & vbCrLf & "--b0undary--" & vbCrLf
        ' The boundary named in the Content-Type header must match the b0undary markers in the
        ' body.
        Dim reply = server.Send("POST", "/attachments/Project_42/posted.txt", {"DORLEMEXAuthentication: " & DbFixture.V2("webdav"), "Content-Type: multipart/form-data; boundary=b0undary"}, body)
        Assert.Equal(201, reply.Status)
        Dim rows = DbFixture.Sql("SELECT AssociatedEntity, EntityKey, AddedBy, FileName, Path, Size FROM Attachments WHERE CompanyKey = @p0", DbFixture.CompanyKey)
        Assert.Single(rows)
        ' The folder name Project_42 gives AssociatedEntity Project and EntityKey 42; Size 8 is
        ' the byte length of "attached".
        Assert.Equal({"Project", "42", CStr(DbFixture.UserKey), "posted.txt", "Project_42", "8"}, rows(0).Select(Function(v) Convert.ToString(v)).ToArray())
    End Sub
End Class
