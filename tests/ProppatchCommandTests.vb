Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A web mode server of its own on 8070 (service on 8071), its data under /tmp/obtavia-pp.
''' </summary>
Public Class ProppatchFixture
    Implements IDisposable
    ''' <summary>
    ''' One server shared by every test of the "proppatch" collection; its constructor wipes this
    ''' data folder and waits until the server answers.
    ''' </summary>
    Public ReadOnly Server As New Server(8070, "/tmp/obtavia-pp", servicePort:=8071)

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("proppatch")>
Public Class ProppatchCollection
    Implements ICollectionFixture(Of ProppatchFixture)
End Class

''' <summary>
''' The PROPPATCH commands: an encrypted value in set/prop, the answer a 500 with a text body.
''' </summary>
<Collection("proppatch")>
Public Class ProppatchCommandTests
    Const Data As String = "/tmp/obtavia-pp"
    Const Docs As String = Data & "/dav/active/C1/P100/docs"
    Const Reviews As String = Data & "/review/reviews/"
    Const Attachments As String = Data & "/attach/attachments/"
    Private ReadOnly server As Server

    ''' <summary>
    ''' xUnit makes a new instance per test, so the folders are recreated if needed and the four
    ''' files rewritten, while files that earlier tests added stay.
    ''' </summary>
    Public Sub New(fixture As ProppatchFixture)
        server = fixture.Server
        For Each d In {Docs, Data & "/dav/active/C1/P200", Data & "/dav/archive/C1/P300"}
            Directory.CreateDirectory(d)
        Next
        ' These 18 bytes are the size the Search test expects; "banana" also occurs in P200 and in
        ' the archived P300 for the all-projects search.
        File.WriteAllText(Docs & "/notes.txt", "hello banana world")
        File.WriteAllText(Docs & "/plan.pdf", "%PDF-1.4 stand-in")
        File.WriteAllText(Data & "/dav/active/C1/P200/other.txt", "banana split")
        File.WriteAllText(Data & "/dav/archive/C1/P300/old.txt", "old banana")
    End Sub

    ''' <summary>What a caller does: TripleDES ECB PKCS7, key the MD5 of SecurityKey, Base64.</summary>
    Private Shared Function Encrypt(text As String) As String
        ' MD5 gives a 16-byte key, a length TripleDES accepts; ECB takes no IV, so equal text
        ' always gives equal Base64.
        Using md5 As MD5 = MD5.Create(), tdes As TripleDES = TripleDES.Create()
            tdes.Key = md5.ComputeHash(Encoding.UTF8.GetBytes("obtavia-dev-key"))
            tdes.Mode = CipherMode.ECB
            tdes.Padding = PaddingMode.PKCS7
            Dim bytes = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(tdes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function

    Private Function Command(url As String, name As String, value As String) As Reply
        ' The command name becomes the element tag unescaped, so it must be a valid XML name; the
        ' Base64 text needs no escaping.
        Dim body = "<?xml version=""1.0""?><d:propertyupdate xmlns:d=""DAV:""><d:set><d:prop><" & name & ">" & Encrypt(value) & "</" & name & "></d:prop></d:set></d:propertyupdate>"
        Return server.Send("PROPPATCH", url, {"DORLEMEXAuthentication: T-admin", "Content-Type: text/xml"}, body)
    End Function

    ''' <summary>
    ''' Returns an answer's "*"-separated items, sorted, after checking its prefix and closing
    ''' colon: "SearchList=b|x*a|y*:" gives "a|y b|x", and "AttachmentList=:" gives "".
    ''' </summary>
    Private Shared Function Items(body As String, prefix As String) As String
        Assert.StartsWith(prefix, body)
        Assert.EndsWith(":", body)
        Dim list = body.Substring(prefix.Length, body.Length - prefix.Length - 1)
        Return String.Join(" ", list.Split({"*"c}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub DeliverableCopiesTheFileAndMakesItsReviewFile()
        ' Fields 12 and 34 pick Reviews/12/34; the command answers 500 with its result as the
        ' body, copies the file under source/ with its path below the project, and adds review
        ' file 1.txt.
        Dim reply = Command("/active/C1/P100/docs/notes.txt", "Deliverable", "12|34")
        Assert.Equal(500, reply.Status)
        Assert.Equal("DeliverableFileString=txt]] FileCount=1}}", reply.Body)
        Assert.Equal("hello banana world", File.ReadAllText(Reviews & "12/34/source/docs/notes.txt"))
        Assert.Equal("hello banana world", File.ReadAllText(Reviews & "12/34/1.txt"))
    End Sub

    <Fact>
    Public Sub DeliverableOnAFolderIsAnOrdinaryProppatch()
        ' A URL ending in "/" is a folder, where the property is stored like any other and a 207
        ' multistatus comes back.
        Dim reply = Command("/active/C1/P100/docs/", "Deliverable", "12|35")
        Assert.Equal(207, reply.Status)
        Assert.Contains("<D:status>HTTP/1.1 200 OK</D:status>", reply.Body)
    End Sub

    <Fact>
    Public Sub DeliverableOnAPdfStopsAtTheRefusedLicence()
        ' A PDF gets its source copy but no review file; GetFiles does not look into source/, so
        ' the record's folder itself holds no file.
        Dim reply = Command("/active/C1/P100/docs/plan.pdf", "Deliverable", "14|1")
        Assert.Equal(500, reply.Status)
        Assert.Equal("ReviewErrors||DeliverableFileString=]] FileCount=-1}}", reply.Body)
        Assert.True(File.Exists(Reviews & "14/1/source/docs/plan.pdf"))
        Assert.Empty(Directory.GetFiles(Reviews & "14/1"))
    End Sub

    <Fact>
    Public Sub UrlReviewStopsAtTheRefusedScreenshotOrMakesNoImages()
        ' With true the answer is FileCount=-1 and 15/1 stays empty; with false the file string is
        ' the URL, and 15/2 is made but empty, as GetFileSystemEntries throws on a missing folder.
        Dim captured = Command("/active/C1/P100/docs/notes.txt", "Deliverable", "15|1|http://example.com/|true")
        Assert.Equal(500, captured.Status)
        Assert.Equal("DeliverableFileString=]] FileCount=-1}}", captured.Body)
        Assert.Empty(Directory.GetFileSystemEntries(Reviews & "15/1"))

        Dim skipped = Command("/active/C1/P100/docs/notes.txt", "Deliverable", "15|2|http://example.com/|false")
        Assert.Equal("DeliverableFileString=http://example.com/]] FileCount=1}}", skipped.Body)
        Assert.Empty(Directory.GetFileSystemEntries(Reviews & "15/2"))
    End Sub

    <Fact>
    Public Sub ClearDeliverableRemovesTheReviewOrTheWholeRecord()
        Command("/active/C1/P100/docs/notes.txt", "Deliverable", "13|1")
        Command("/active/C1/P100/docs/notes.txt", "Deliverable", "13|2")

        ' A nonzero second field clears one review and keeps its sibling; 0 removes the whole
        ' record folder.
        Command("/active/C1/P100/docs/notes.txt", "ClearDeliverable", "13|1")
        Assert.False(Directory.Exists(Reviews & "13/1"))
        Assert.True(File.Exists(Reviews & "13/2/1.txt"))

        Command("/active/C1/P100/docs/notes.txt", "ClearDeliverable", "13|0")
        Assert.False(Directory.Exists(Reviews & "13"))
    End Sub

    <Fact>
    Public Sub AttachmentsListsTheFilesOfTheRecordsFolders()
        ' Task_5_old also matches "Task|5" while Other_5 does not; the é in a name checks the
        ' answer's encoding.
        For Each f In {"Task_5/résumé.doc", "Task_5_old/y.txt", "Other_5/z.txt"}
            Directory.CreateDirectory(Path.GetDirectoryName(Attachments & f))
            File.WriteAllText(Attachments & f, f)
        Next
        Dim reply = Command("/active/C1/P100/", "Attachments", "Task|5")
        Assert.Equal(500, reply.Status)
        ' The answer has one byte a character (code page 1252), so a non-ASCII name keeps its end.
        Assert.Equal("Task_5_old|y.txt Task_5|résumé.doc", Items(Encoding.GetEncoding(1252).GetString(reply.Bytes), "AttachmentList="))
        Assert.Equal("AttachmentList=:", Command("/active/C1/P100/", "Attachments", "None|9").Body)
    End Sub

    <Fact>
    Public Sub TotalSizeAnswersTheDavAndAttachmentBytes()
        ' Sums every file's length below a folder, subfolders included; the expected answer covers
        ' the whole dav folder, not just the URL's project.
        Dim size = Function(d As String) Directory.GetFiles(d, "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
        Dim reply = Command("/active/C1/P100/", "TotalSize", "")
        Assert.Equal(500, reply.Status)
        Assert.Equal("TotalSize=" & size(Data & "/dav") & "#" & size(Attachments) & ":", reply.Body)
    End Sub

    <Fact>
    Public Sub SearchAnswersPathNameTicksAndSize()
        ' False searches only the URL's project, so other.txt and old.txt are missing; each hit
        ' gives its path below the dav folder, lower-cased with backslashes, then its name, UTC
        ' last-write ticks and size.
        Dim reply = Command("/active/C1/P100/", "Search", "banana~False")
        Assert.Equal(500, reply.Status)
        Dim ticks = File.GetLastWriteTimeUtc(Docs & "/notes.txt").Ticks
        Assert.Equal("SearchList=active\c1\p100\docs\notes.txt|notes.txt|" & ticks & "|18:", reply.Body)
        Directory.CreateDirectory(Docs & "/o'neil")
        File.WriteAllText(Docs & "/o'neil/q.txt", "cherry")
        Assert.Contains("o'neil\q.txt|q.txt|", Command("/active/C1/P100/docs/o'neil/", "Search", "cherry~False").Body)
    End Sub

    <Theory>
    <InlineData("banana~True", "notes.txt old.txt other.txt")>
    <InlineData("qwxz~True", "")>
    Public Sub SearchCoversAllProjectsOrFindsNothing(value As String, names As String)
        Dim body = Command("/active/C1/P100/", "Search", value).Body
        Assert.Equal(names, String.Join(" ", Items(body, "SearchList=").Split(" "c).Where(Function(s) s <> "").Select(Function(s) s.Split("|"c)(1)).OrderBy(Function(s) s)))
    End Sub
End Class
