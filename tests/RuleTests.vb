''' <summary>
''' The path rules the jobs rest on, called in-process (no settings: the defaults apply).
''' </summary>
Public Class RuleTests

    <Theory>
    <InlineData("~/archive/C1/P100/docs/x.pdf", "archive", "C1", "P100", "docs/x.pdf")>
    <InlineData("~/active/C1/P100", "active", "C1", "P100", "")>
    <InlineData("~/active/C1", "active", "", "", "")>
    <InlineData("http://host/x/active/C2/P7/a.txt", "active", "C2", "P7", "a.txt")>
    Public Sub ProjectPathIsParsedAfterTheStatusFolder(path As String, status As String, client As String, project As String, rest As String)
        Dim dorlemex As New DORLEMEXInterface
        Dim pp As ProjectPath = dorlemex.getProjectPath(path)
        ' Whatever precedes the status folder, "~/" or a full URL, is skipped; with default
        ' FolderOptions the project number is the whole folder name, so projectFolderName and
        ' projectNumber both equal project, and a path stopping at the client leaves both empty.
        Assert.Equal({status, client, project, project, rest}, {dorlemex.statusFolder, pp.clientID, pp.projectFolderName, pp.projectNumber, pp.path})
    End Sub

    <Fact>
    Public Sub AttachmentAndReviewPathsHaveNoProject()
        Dim dorlemex As New DORLEMEXInterface
        ' Below attachments the next segment is the attachment key, so the later C1/P1 segments
        ' give no project number.
        Dim pp As ProjectPath = dorlemex.getProjectPath("~/attachments/Contract_42/active/C1/P1/a.txt")
        Assert.True(dorlemex.isAttachment)
        Assert.False(dorlemex.isAttachmentRoot)
        Assert.Equal("", pp.projectNumber)
        Assert.Equal("Contract_42", dorlemex.getAttachmentPath("~/attachments/Contract_42/a.txt"))
        Dim review As New DORLEMEXInterface
        review.getProjectPath("~/reviews/")
        Assert.True(review.isReview AndAlso review.isReviewRoot)
    End Sub

    <Fact>
    Public Sub FolderOptionsTakeTheProjectNumberBeforeTheSeparator()
        ' The default option returns the whole name; NUMBER_NAME cuts at the separator, a dash by
        ' default, and SEPARATOR_SPACE_DASH makes " - " the separator.
        Dim options As New FolderOptions
        Assert.Equal("P100-Job", options.getProjectNumber("P100-Job"))
        options.projectFolder = FolderOptions.ProjectOption.NUMBER_NAME
        Assert.Equal("P100", options.getProjectNumber("P100-Job"))
        options.projectSeparator = FolderOptions.SEPARATOR_SPACE_DASH
        Assert.Equal("P100", options.getProjectNumber("P100 - Job"))
    End Sub
End Class
