Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Shares the "web" collection's server and data folder with other classes, so each test works in
''' folders of its own name.
''' </summary>
<Collection("web")>
Public Class FileJobTests
    Private ReadOnly server As Server
    ''' <summary>
    ''' The tests treat T-alice as a user with rights in P100, T-bob as one with fewer, and T-admin
    ''' as a broader one.
    ''' </summary>
    Private ReadOnly alice As String = Ticket("T-alice")
    Private ReadOnly project As String = "/active/C1/P100/"
    ''' <summary>
    ''' An exclusive write LOCK request body, reused by the delete and lock tests.
    ''' </summary>
    Private ReadOnly lockBody As String = "<?xml version=""1.0""?><D:lockinfo xmlns:D=""DAV:""><D:lockscope><D:exclusive/></D:lockscope><D:locktype><D:write/></D:locktype><D:owner>alice</D:owner></D:lockinfo>"

    Public Sub New(fixture As WebFixture)
        server = fixture.Server
    End Sub

    ''' <summary>A fresh folder in the project with one file, a.txt.</summary>
    Private Function folder(name As String) As String
        ' Deleting first removes anything left from an earlier run, so the folder holds only
        ' a.txt; PutFile creates the folder again along with the file.
        Dim dir As String = DavPath(server, "active/C1/P100/" & name)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        PutFile(server, "active/C1/P100/" & name & "/a.txt")
        Return dir
    End Function

    <Fact>
    Public Sub BrowseListsOnlyStatusFoldersAtTheRoot()
        ' Content put outside the status folders and loose at the root, to check that alice's root
        ' listing hides both.
        PutFile(server, "other/x.txt")
        PutFile(server, "root.txt")
        Dim root As String = server.Send("PROPFIND", "/", {alice, "Depth: 1"}).Body
        Assert.Contains("<D:href>/active/</D:href>", root)
        Assert.DoesNotContain("/other/", root)
        Assert.DoesNotContain("root.txt", root)
        ' ServerVersion must equal the version of the assembly that holds Utilities.
        Assert.Contains("<D:ServerVersion>" & GetType(Utilities).Assembly.GetName().Version.ToString() & "</D:ServerVersion>", root)
        Assert.Contains("<D:ServerOptions>|0|-|0|-</D:ServerOptions>", root)
        ' The T-open ticket sees the non-status folder that alice's listing hides.
        Assert.Contains("/other/", server.Send("PROPFIND", "/", {Ticket("T-open"), "Depth: 1"}).Body)
        folder("browse")
        Assert.Contains(project & "browse/a.txt", server.Send("PROPFIND", project & "browse/", {alice, "Depth: 1"}).Body)
        ' A missing folder answers 404, not an empty listing.
        Assert.Equal(404, server.Send("PROPFIND", project & "missing/", {alice, "Depth: 1"}).Status)
    End Sub

    <Fact>
    Public Sub DownloadSendsTheFileAsAnAttachmentUnlessEmbedded()
        folder("dl")
        Dim reply = server.Send("GET", project & "dl/a.txt", {alice})
        Assert.Equal("hello", reply.Body)
        Assert.Equal("text/plain", reply.Headers("Content-Type"))
        Assert.Equal("attachment; filename=""a.txt""", reply.Headers("Content-Disposition"))
        ' embed=1 drops the Content-Disposition header, and a .pdf is served without it as well.
        Assert.Null(server.Send("GET", project & "dl/a.txt?embed=1", {alice}).Headers("Content-Disposition"))
        PutFile(server, "active/C1/P100/dl/b.pdf", "%PDF")
        Assert.Null(server.Send("GET", project & "dl/b.pdf", {alice}).Headers("Content-Disposition"))
        ' The range is inclusive: bytes 1 to 3 of "hello" are "ell", sent as 206.
        Dim part = server.Send("GET", project & "dl/a.txt", {alice, "Range: bytes=1-3"})
        Assert.Equal(206, part.Status)
        Assert.Equal("ell", part.Body)
        PutFile(server, "active/C1/P100/secret/s.txt")
        ' A folder in the project without rights for alice answers 403 on GET.
        Assert.Equal(403, server.Send("GET", project & "secret/s.txt", {alice}).Status)
    End Sub

    <Fact>
    Public Sub ImageWithWidthComesBackAsThumbnail()
        Dim image As String = DavPath(server, "active/C1/P100/img/pic.png")
        Directory.CreateDirectory(Path.GetDirectoryName(image))
        ' Writes a 200x100 PNG straight to disk; asking for width=40 must return a 40-pixel-wide
        ' JPEG.
        Using bmp As New Drawing.Bitmap(200, 100)
            bmp.Save(image, Drawing.Imaging.ImageFormat.Png)
        End Using
        Using thumb = Drawing.Image.FromStream(New MemoryStream(server.Send("GET", project & "img/pic.png?width=40", {alice}).Bytes))
            Assert.Equal(40, thumb.Width)
            Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, thumb.RawFormat.Guid)
        End Using
    End Sub

    <Fact>
    Public Sub ProjectFolderDownloadsAsZipWithoutDeniedFolders()
        ' A temp entry backdated two hours; after the zip download it must be gone.
        Dim old As String = Path.Combine(server.DataDir, "temp", "stale")
        Directory.CreateDirectory(old)
        Directory.SetCreationTime(old, Now.AddHours(-2))
        Directory.SetLastWriteTime(old, Now.AddHours(-2))
        PutFile(server, "active/C1/P100/zipped/z.txt")
        PutFile(server, "active/C1/P100/secret/s.txt")
        ' GET on a project folder returns the whole folder as a zip.
        Dim reply = server.Send("GET", project, {alice})
        Assert.Equal("application/x-zip-compressed", reply.Headers("Content-Type"))
        Using zip As New ZipArchive(New MemoryStream(reply.Bytes))
            Dim names = zip.Entries.Select(Function(e) e.FullName).ToList()
            Assert.Contains("zipped/z.txt", names)
            ' Folders alice may not see, such as secret, are left out of the zip.
            Assert.DoesNotContain(names, Function(n) n.StartsWith("secret"))
        End Using
        Assert.False(Directory.Exists(old))
        ' The status folder /active/ itself cannot be downloaded: 403.
        Assert.Equal(403, server.Send("GET", "/active/", {alice}).Status)
    End Sub

    <Fact>
    Public Sub UploadNeedsRightsAndRefusesRestrictedTypes()
        Dim dir As String = folder("up")
        ' The first PUT creates the file with 201; the second overwrites it with 200.
        Assert.Equal(201, server.Send("PUT", project & "up/new.txt", {alice}, "new content").Status)
        Assert.Equal("new content", File.ReadAllText(Path.Combine(dir, "new.txt")))
        Assert.Equal(200, server.Send("PUT", project & "up/new.txt", {alice}, "second").Status)
        ' T-bob gets 405 on the existing file and 403 on a new one, and the file keeps alice's
        ' content.
        Assert.Equal(405, server.Send("PUT", project & "up/new.txt", {Ticket("T-bob")}, "bob").Status)
        Assert.Equal(403, server.Send("PUT", project & "up/bob.txt", {Ticket("T-bob")}, "bob").Status)
        Assert.Equal("second", File.ReadAllText(Path.Combine(dir, "new.txt")))
        ' A .exe upload is refused with 403 even for alice, so the folder keeps only a.txt and
        ' new.txt.
        Assert.Equal(403, server.Send("PUT", project & "up/evil.exe", {alice}, "MZ").Status)
        Assert.Equal({"a.txt", "new.txt"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' Through the temp file an upload resumes too: each part names the bytes received so far (acl).
        Assert.Equal(308, server.Send("PUT", project & "up/two.txt?acl=5", {alice, "Content-Range: bytes 0-4/10"}, "01234").Status)
        ' The first part reaches 5 of 10 bytes and gets 308; this part brings acl to the full
        ' length 10 and completes with 200.
        Assert.Equal(200, server.Send("PUT", project & "up/two.txt?acl=10", {alice, "Content-Range: bytes 5-9/10"}, "56789").Status)
        Assert.Equal("0123456789", File.ReadAllText(Path.Combine(dir, "two.txt")))
        ' A temp name too long for the disk is an error, not an empty file.
        Assert.Equal(409, server.Send("PUT", project & "up/" & New String("n"c, 236), {alice}, "x").Status)
    End Sub

    <Fact>
    Public Sub PostOfMultipartFormStoresFileAndRecordsAttachments()
        Dim dir As String = folder("post")
        Dim body As String = "--XyZ" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""p.txt""" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "posted!" & vbCrLf & "--XyZ--" & vbCrLf
        Dim form As String() = {alice, "Content-Type: multipart/form-data; boundary=XyZ"}
        ' acl=7 equals the length of "posted!", the file part in the body.
        Assert.Equal(201, server.Send("POST", project & "post/p.txt?acl=7", form, body).Status)
        Assert.Equal("posted!", File.ReadAllText(Path.Combine(dir, "p.txt")))
        ' The attachment folder must exist before the POST.
        Directory.CreateDirectory(Path.Combine(server.DataDir, "attach", "attachments", "Contract_42"))
        Assert.Equal(201, server.Send("POST", "/attachments/Contract_42/p.txt?acl=7", form, body).Status)
        ' The service log records entity, key, file, folder, size 7 and user 1 for the attachment.
        Assert.Contains("ATTACHMENT Contract 42 p.txt Contract_42 7 by 1", ServiceLog(server))
        ' %26 in the URL is decoded, so the recorded name is a&b.txt.
        Assert.Equal(201, server.Send("POST", "/attachments/Contract_42/a%26b.txt?acl=7", form, body).Status)
        Assert.Contains("ATTACHMENT Contract 42 a&b.txt", ServiceLog(server))
        ' A PUT over an attachment replaces it with the shorter content.
        Assert.Equal(200, server.Send("PUT", "/attachments/Contract_42/p.txt", {alice}, "short").Status)
        Assert.Equal("short", File.ReadAllText(Path.Combine(server.DataDir, "attach", "attachments", "Contract_42", "p.txt")))
    End Sub

    <Fact>
    Public Sub MkcolCreatesFoldersOnlyWhereAllowed()
        ' A unique name so the MKCOL always meets a free path.
        Assert.Equal(201, server.Send("MKCOL", project & "made" & Guid.NewGuid().ToString("N"), {alice}).Status)
        folder("existing")
        ' MKCOL on an existing folder answers 405.
        Assert.Equal(405, server.Send("MKCOL", project & "existing", {alice}).Status)
        Dim admin As String = Ticket("T-admin")
        ' Even the admin cannot make an arbitrary root folder, but archive may be created again
        ' after it is deleted.
        Assert.Equal(405, server.Send("MKCOL", "/foo", {admin}).Status)
        Directory.Delete(DavPath(server, "archive"), True)
        Assert.Equal(201, server.Send("MKCOL", "/archive", {admin}).Status)
        Assert.True(Directory.Exists(DavPath(server, "archive")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesProjectItemsButKeepsLockedOnes()
        Dim dir As String = folder("del")
        PutFile(server, "active/C1/P100/del/keep.txt")
        Assert.Equal(204, server.Send("DELETE", project & "del/a.txt", {alice}).Status)
        Assert.False(File.Exists(Path.Combine(dir, "a.txt")))
        ' keep.txt is locked before the folder delete, and sub/gone.txt is added.
        server.Send("LOCK", project & "del/keep.txt", {alice}, lockBody)
        PutFile(server, "active/C1/P100/del/sub/gone.txt")
        ' The folder delete answers 207 with a 423 for the locked file: keep.txt stays while sub
        ' is removed.
        Dim partialReply = server.Send("DELETE", project & "del", {alice})
        Assert.Equal(207, partialReply.Status)
        Assert.Contains("423", partialReply.Body)
        Assert.True(File.Exists(Path.Combine(dir, "keep.txt")))
        Assert.False(Directory.Exists(Path.Combine(dir, "sub")))
        PutFile(server, "root.txt")
        ' Files at the root cannot be deleted, even by the admin: 405, and the file stays.
        Assert.Equal(405, server.Send("DELETE", "/root.txt", {Ticket("T-admin")}).Status)
        Assert.True(File.Exists(DavPath(server, "root.txt")))
    End Sub

    <Fact>
    Public Sub DeletedAttachmentFolderIsBackedUp()
        Dim attachment As String = Path.Combine(server.DataDir, "attach", "attachments", "Order_7")
        Directory.CreateDirectory(attachment)
        File.WriteAllText(Path.Combine(attachment, "f.txt"), "kept")
        ' Deleting an attachment folder moves its content to attach/folderBackup under the same
        ' name.
        Assert.Equal(204, server.Send("DELETE", "/attachments/Order_7", {Ticket("T-admin")}).Status)
        Assert.False(Directory.Exists(attachment))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(server.DataDir, "attach", "folderBackup", "Order_7", "f.txt")))
    End Sub

    <Fact>
    Public Sub CopyFilesAndFoldersDeepShallowAndOntoItself()
        Dim dir As String = folder("cp")
        PutFile(server, "active/C1/P100/cp/sub/d.txt")
        ' Builds a Destination header pointing back at this server's project.
        Dim dest = Function(p As String) "Destination: http://127.0.0.1:" & server.Port & project & p
        Assert.Equal(201, server.Send("COPY", project & "cp/a.txt", {alice, dest("cp/b.txt")}).Status)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(dir, "b.txt")))
        ' With Overwrite: F, a copy onto the existing b.txt answers 412.
        Assert.Equal(412, server.Send("COPY", project & "cp/a.txt", {alice, dest("cp/b.txt"), "Overwrite: F"}).Status)
        ' The default depth copies the subfolder as well.
        server.Send("COPY", project & "cp", {alice, dest("cpdeep")})
        Assert.True(File.Exists(DavPath(server, "active/C1/P100/cpdeep/sub/d.txt")))
        ' Depth 0 copies the folder with a.txt but without the sub folder.
        server.Send("COPY", project & "cp", {alice, dest("cpflat"), "Depth: 0"})
        Assert.True(File.Exists(DavPath(server, "active/C1/P100/cpflat/a.txt")))
        Assert.False(Directory.Exists(DavPath(server, "active/C1/P100/cpflat/sub")))
        ' A copy into its own subfolder is made once and does not recurse into the new copy.
        server.Send("COPY", project & "cp/sub/", {alice, dest("cp/sub/sub")})
        Assert.True(File.Exists(Path.Combine(dir, "sub", "sub", "d.txt")))
        Assert.False(Directory.Exists(Path.Combine(dir, "sub", "sub", "sub")))
        ' Counts the temp entries so the copy onto itself can be checked to leave none behind.
        Dim temp As Integer = Directory.GetFileSystemEntries(Path.Combine(server.DataDir, "temp")).Length
        ' Copying cp into cp/sub/cp answers 207 and places a.txt in the copy.
        Assert.Equal(207, server.Send("COPY", project & "cp/", {alice, dest("cp/sub/cp")}).Status)
        Assert.True(File.Exists(Path.Combine(dir, "sub", "cp", "a.txt")))
        Assert.Equal(temp, Directory.GetFileSystemEntries(Path.Combine(server.DataDir, "temp")).Length)
        ' T-bob may not copy in this folder: 403.
        Assert.Equal(403, server.Send("COPY", project & "cp/a.txt", {Ticket("T-bob"), dest("cp/c.txt")}).Status)
    End Sub

    <Fact>
    Public Sub MoveRenamesAndMergesFolders()
        Dim dir As String = folder("mv")
        Dim dest = Function(p As String) "Destination: http://127.0.0.1:" & server.Port & project & p
        ' A MOVE within the folder is a rename, 201; T-bob's MOVE gets 403.
        Assert.Equal(201, server.Send("MOVE", project & "mv/a.txt", {alice, dest("mv/renamed.txt")}).Status)
        Assert.True(File.Exists(Path.Combine(dir, "renamed.txt")))
        Assert.Equal(403, server.Send("MOVE", project & "mv/renamed.txt", {Ticket("T-bob"), dest("mv/bob.txt")}).Status)
        folder("mvtarget")
        PutFile(server, "active/C1/P100/mvsource/s.txt", "moved")
        PutFile(server, "active/C1/P100/mvsource/deep/d.txt", "deep")
        ' Moving onto an existing folder merges: the source is gone, the target keeps a.txt and
        ' gains s.txt and deep/d.txt.
        Assert.True(server.Send("MOVE", project & "mvsource", {alice, dest("mvtarget")}).Status < 300)
        Assert.False(Directory.Exists(DavPath(server, "active/C1/P100/mvsource")))
        Assert.Equal("moved", File.ReadAllText(DavPath(server, "active/C1/P100/mvtarget/s.txt")))
        Assert.Equal("deep", File.ReadAllText(DavPath(server, "active/C1/P100/mvtarget/deep/d.txt")))
        Assert.True(File.Exists(DavPath(server, "active/C1/P100/mvtarget/a.txt")))
    End Sub

    <Fact>
    Public Sub LockTokenIsNeededToWriteUntilUnlocked()
        Dim dir As String = folder("lk")
        Dim url As String = project & "lk/a.txt"
        Dim locked = server.Send("LOCK", url, {alice, "Timeout: Second-600"}, lockBody)
        Assert.Equal(200, locked.Status)
        ' The Lock-Token header holds <token>; trimming the angle brackets leaves the bare token
        ' for the If and Lock-Token headers below.
        Dim token As String = locked.Headers("Lock-Token").Trim("<"c, ">"c)
        Assert.Equal(423, server.Send("PUT", url, {alice}, "no token").Status)
        ' A second LOCK without the token answers 423.
        Assert.Equal(423, server.Send("LOCK", url, {alice}, lockBody).Status)
        Assert.Equal(200, server.Send("PUT", url, {alice, "If: (<" & token & ">)"}, "with token").Status)
        Assert.Equal("with token", File.ReadAllText(Path.Combine(dir, "a.txt")))
        ' A LOCK with the If token and no body refreshes the timeout: 200.
        Assert.Equal(200, server.Send("LOCK", url, {alice, "If: (<" & token & ">)", "Timeout: Second-900"}).Status)
        Assert.Equal(204, server.Send("UNLOCK", url, {alice, "Lock-Token: <" & token & ">"}).Status)
        Assert.Equal(200, server.Send("PUT", url, {alice}, "free").Status)
        ' A LOCK on a missing name creates an empty file and answers 201.
        Assert.Equal(201, server.Send("LOCK", project & "lk/null.txt", {alice}, lockBody).Status)
        Assert.Equal(0, New FileInfo(Path.Combine(dir, "null.txt")).Length)
        ' The lock goes with a deleted file: a new file of that name is free.
        Dim relock As String = server.Send("LOCK", url, {alice}, lockBody).Headers("Lock-Token")
        Assert.Equal(204, server.Send("DELETE", url, {alice, "If: (" & relock & ")"}).Status)
        Assert.Equal(201, server.Send("PUT", url, {alice}, "new").Status)
        ' A copy onto itself into a folder locked by another answers the lock.
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        ' The admin locks sub at depth 0; alice's copy of lk into lk/sub/lk then reports 423 in
        ' the body.
        server.Send("LOCK", project & "lk/sub", {Ticket("T-admin"), "Depth: 0"}, lockBody)
        Assert.Contains("423", server.Send("COPY", project & "lk/", {alice, "Destination: http://127.0.0.1:" & server.Port & project & "lk/sub/lk"}).Body)
    End Sub

    <Fact>
    Public Sub CustomPropertiesAreSetSeenAndRemoved()
        folder("props")
        Dim url As String = project & "props/a.txt", moved As String = project & "props/b.txt"
        Dim setBody As String = "<?xml version=""1.0""?><D:propertyupdate xmlns:D=""DAV:"" xmlns:Z=""urn:z""><D:set><D:prop><Z:color>red</Z:color></D:prop></D:set></D:propertyupdate>"
        ' Sets color in the urn:z namespace; a plain PROPFIND returns it.
        Assert.Equal(207, server.Send("PROPPATCH", url, {alice}, setBody).Status)
        Assert.Contains(">red</color>", server.Send("PROPFIND", url, {alice, "Depth: 0"}).Body)
        Dim named As String = "<?xml version=""1.0""?><D:propfind xmlns:D=""DAV:"" xmlns:Z=""urn:z""><D:prop><Z:color/></D:prop></D:propfind>"
        ' A PROPFIND that names the property also returns it.
        Assert.Contains(">red</color>", server.Send("PROPFIND", url, {alice, "Depth: 0"}, named).Body)
        ' Properties move with the file.
        Assert.Equal(201, server.Send("MOVE", url, {alice, "Destination: http://127.0.0.1:" & server.Port & moved}).Status)
        Assert.Contains(">red</color>", server.Send("PROPFIND", moved, {alice, "Depth: 0"}).Body)
        ' The same body with D:remove and an empty value removes the property.
        server.Send("PROPPATCH", moved, {alice}, setBody.Replace("D:set", "D:remove").Replace(">red<", "><"))
        Assert.DoesNotContain(">red<", server.Send("PROPFIND", moved, {alice, "Depth: 0"}).Body)
    End Sub

    <Fact>
    Public Sub CompanyFolderAndSubFolderPathSettingsServeTheSameJobs()
        ' A separate server with UseCompanyKey on, on port 8050 with service port 8051; it must be
        ' disposed before the next server takes the same ports.
        Using company As New Server(8050, "/tmp/obtavia-settings", New Dictionary(Of String, String) From {{"UseCompanyKey", "true"}}, servicePort:=8051)
            ' The file lies under a leading "1" folder on disk but is served at the plain /active
            ' path.
            PutFile(company, "1/active/C1/P100/docs/r.txt", "company one")
            Assert.Contains("/active/C1/P100/docs/", company.Send("PROPFIND", "/active/C1/P100/", {alice, "Depth: 1"}).Body)
            Assert.Equal("company one", company.Send("GET", "/active/C1/P100/docs/r.txt", {alice}).Body)
        End Using
        ' SubFolderPath adds a /webdav prefix to every URL, NoTempFile writes uploads without the
        ' temp file, and an empty DAVTempPath is set.
        Dim settings As New Dictionary(Of String, String) From {{"SubFolderPath", "webdav"}, {"NoTempFile", "true"}, {"DAVTempPath", ""}}
        Using other As New Server(8050, "/tmp/obtavia-settings", settings, servicePort:=8051)
            PutFile(other, "active/C1/P100/docs/r.txt", "sub folder")
            Dim root As String = other.Send("PROPFIND", "/webdav/", {alice, "Depth: 1"}).Body
            Assert.Contains("<D:href>/webdav/active/</D:href>", root)
            ' With these settings ServerVersion reads Not applicable.
            Assert.Contains("<D:ServerVersion>Not applicable</D:ServerVersion>", root)
            Assert.Contains("/webdav/active/C1/P100/docs/", other.Send("PROPFIND", "/webdav/active/C1/P100/", {alice, "Depth: 1"}).Body)
            Assert.Equal("sub folder", other.Send("GET", "/webdav/active/C1/P100/docs/r.txt", {alice}).Body)
            ' Without the temp file an upload resumes: each part names the bytes received so far (acl).
            Assert.Equal(308, other.Send("PUT", "/webdav/active/C1/P100/docs/two.txt?acl=5", {alice, "Content-Range: bytes 0-4/10"}, "01234").Status)
            Assert.Equal(200, other.Send("PUT", "/webdav/active/C1/P100/docs/two.txt?acl=10", {alice, "Content-Range: bytes 5-9/10"}, "56789").Status)
            ' The second part brings acl to 10 of 10, and the file holds both parts in order.
            Assert.Equal("0123456789", File.ReadAllText(DavPath(other, "active/C1/P100/docs/two.txt")))
            ' A part that ends before the bytes it names was cut off.
            Assert.Equal(308, other.Send("PUT", "/webdav/active/C1/P100/docs/cut.txt?acl=7", {alice, "Content-Range: bytes 0-4/10"}, "01234").Status)
            ' No DAVTempPath allows no folder beside the DAV ones.
            Assert.Equal(405, other.Send("PUT", "/webdav/rogue.txt", {Ticket("T-admin")}, "x").Status)
            ' The DELETE under the prefix answers 204.
            Assert.Equal(204, other.Send("DELETE", "/webdav/active/C1/P100/docs/r.txt", {alice}).Status)
            PutFile(other, "active/C1/P100/fold/f.txt")
            ' The MOVE under the prefix answers 201, and the service log records
            ' updateSecurityPath with the new path.
            Assert.Equal(201, other.Send("MOVE", "/webdav/active/C1/P100/fold", {alice, "Destination: http://127.0.0.1:8050/webdav/active/C1/P100/moved"}).Status)
            Assert.False(Directory.Exists(DavPath(other, "active/C1/P100/fold")))
            Assert.Contains("CALL updateSecurityPath {""projectNumber"":""P100"",""newPath"":""moved""", ServiceLog(other))
        End Using
    End Sub

    <Fact>
    Public Sub PathRulesKeepRequestsInsideTheirFolders()
        Dim admin As String = Ticket("T-admin")
        ' Encoded dots cannot climb out of the DAV folders: 404.
        Assert.Equal(404, server.Send("GET", "/active/%2E%2E/%2E%2E/%2E%2E/logs/dav.log", {admin}).Status)
        Directory.CreateDirectory(DavPath(server, "active2"))
        ' active2 is not a status folder, so the admin's PUT gets 405, and the test expects f.txt
        ' to remain empty on disk.
        Assert.Equal(405, server.Send("PUT", "/active2/f.txt", {admin}, "x").Status)
        Assert.Equal("", File.ReadAllText(DavPath(server, "active2/f.txt")))
        ' alice gets 403 for the same file.
        Assert.Equal(403, server.Send("GET", "/active2/f.txt", {alice}).Status)
        PutFile(server, "active/loose.txt")
        ' A file directly under /active/ cannot be deleted, even by the admin: 405, and the file
        ' stays.
        Assert.Equal(405, server.Send("DELETE", "/active/loose.txt", {admin}).Status)
        Assert.True(File.Exists(DavPath(server, "active/loose.txt")))
    End Sub
End Class
