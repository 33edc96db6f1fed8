Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Logger
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports Aspose.Pdf
Imports Aspose.Pdf.Facades
Imports System.CodeDom.Compiler
Imports System.Drawing.Imaging


''' <summary>
''' Answers WebDAV PROPPATCH requests by reading the property-update XML body and treating certain
''' property names as commands rather than properties to store. The commands cover review
''' deliverables, attachment listings, storage totals and full-text search. ProcessRequest parses
''' the request, dispatches each property element, and writes command results straight into the
''' response body with a text prefix naming the result. Unrecognised input, errors and a missing
''' item set the inherited process flag. Deliverable work flows through createReviewFiles, which
''' picks convertPDF, convertWebsite or a plain copy and formats the outcome with createFileString.
''' The reviewErrors field collects failures from those helpers across calls.
''' </summary>
Public Class ProppatchHandler
    Inherits DORLEMEXMethodHandler
    ''' <summary>
    ''' Set by any review-file step that fails, and reported as a "ReviewErrors||" prefix on the
    ''' Deliverable reply; it is cleared only at the start of createReviewFiles, not per request.
    ''' </summary>
    Dim reviewErrors As Boolean = False

    ''' <summary>
    ''' Every branch, including error paths, ends by calling the base ProcessRequest, so command
    ''' output written here always precedes whatever the base handler does.
    ''' </summary>
    Public Overrides Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
        initRequest()
        ' With no target item there is nothing to act on, so the body is not parsed at all.
        If item Is Nothing Then
            process = True
        Else
            Try
                Dim propertyUpdateDoc As New XmlDocument()
                ' The whole request body is read as one XML document; malformed XML throws and
                ' lands in the outer Catch, which sets process.
                propertyUpdateDoc.LoadXml(New StreamReader(request.InputStream).ReadToEnd())
                Dim xmlNamespaceManager As New XmlNamespaceManager(propertyUpdateDoc.NameTable)
                xmlNamespaceManager.AddNamespace("d", "DAV:")
                xmlNamespaceManager.AddNamespace("dorlemex", "dorlemex")

                ' If d:propertyupdate, d:set or d:prop is absent, SelectSingleNode returns Nothing
                ' and the next call throws, which the outer Catch turns into process = True.
                Dim propertyUpdateNode As XmlNode = propertyUpdateDoc.SelectSingleNode("d:propertyupdate", xmlNamespaceManager)
                Dim setNode As XmlNode = propertyUpdateNode.SelectSingleNode("d:set", xmlNamespaceManager)
                Dim propertyNode As XmlNode = setNode.SelectSingleNode("d:prop", xmlNamespaceManager)
                ' Each child of d:prop is handled in document order, so one request carrying
                ' several command properties writes several results one after another into the
                ' same response.
                For Each prop As XmlNode In propertyNode.ChildNodes
                    ' XmlNode.Name is the qualified name, so a command element only matches here
                    ' when it has no prefix, for example when it sits in a default namespace.
                    Select Case prop.Name
                        Case "ClearDeliverable"
                            Dim byteString As String = prop.InnerText
                            ' The payload is handed to u.Decrypt and the result must split on "|"
                            ' into exactly two fields, recordID and reviewID; anything else is
                            ' ignored silently.
                            If u.OverrideBlank(byteString).Length > 0 Then
                                Dim arrString() As String = u.Decrypt(byteString, True).Split("|"c)
                                If arrString.Length = 2 Then
                                    Dim recordID As Long = u.OverrideBlank(arrString(0), 0L, "")
                                    Dim reviewID As Long = u.OverrideBlank(arrString(1), 0L, "")
                                    If recordID > 0 Then
                                        Dim deliverablePath As String
                                        ' A positive reviewID targets a single review folder such
                                        ' as ...\12\34, while reviewID 0 targets the whole record
                                        ' folder ...\12 and so removes every review under it.
                                        If reviewID > 0 Then
                                            deliverablePath = u.EndsWith(reviewFilePath(DORLEMEX.companyKey), "\") & recordID.ToString() & "\" & reviewID.ToString()
                                        Else
                                            deliverablePath = u.EndsWith(reviewFilePath(DORLEMEX.companyKey), "\") & recordID.ToString()
                                        End If
                                        If u.FolderExists(deliverablePath) Then
                                            ' The delete is recursive, so all files and subfolders
                                            ' under the chosen path go with it.
                                            Directory.Delete(deliverablePath, True)
                                        End If

                                    End If
                                End If
                            End If

                        Case "Deliverable"
                            writeMessage("Processing Deliverable", LogLevel.Debug)
                            Dim rtnString As String = ""
                            Dim byteString As String = prop.InnerText
                            If u.OverrideBlank(byteString).Length > 0 Then
                                ' Fields are recordID|reviewID[|reviewType|imageCapture]; the
                                ' third field doubles as the source location when it is not "X".
                                Dim deliverableString As String = u.Decrypt(byteString, True)
                                Dim arrString() As String = deliverableString.Split("|"c)
                                Dim reviewType As String = "X"
                                If arrString.Length >= 2 Then
                                    Dim recordID As Long = u.OverrideBlank(arrString(0), 0L, "")
                                    Dim reviewID As Long = u.OverrideBlank(arrString(1), 0L, "")
                                    Dim imageCaptureRequested As Boolean = True
                                    ' A three-field payload leaves reviewType at "X" and image
                                    ' capture on, so only four or more fields can select the URL
                                    ' branch or turn capture off.
                                    If arrString.Length >= 4 Then
                                        imageCaptureRequested = u.OverrideBlank(arrString(3), True, "")
                                        reviewType = arrString(2)
                                    End If
                                    ' Both IDs must be positive; for example "12|34" builds the
                                    ' review folder from reviewFilePath plus the segments 12 and
                                    ' 34.
                                    If recordID > 0 And reviewID > 0 Then
                                        Dim reviewPath As String = u.EndsWith(reviewFilePath(DORLEMEX.companyKey), "\") & recordID.ToString() & "\" & reviewID.ToString()
                                        If u.FolderExists(reviewPath, True) Then
                                            ' reviewType "X" means the source is the WebDAV
                                            ' resource this request targets; any other value is
                                            ' used as a location passed to createReviewFiles with
                                            ' isURL True.
                                            If arrString.Length = 2 Or reviewType = "X" Then
                                                Dim sourcePath As String = u.EndsWith(reviewPath, "\") & "source"
                                                If u.FolderExists(sourcePath, True) Then
                                                    ' When the item is a folder or other non-resource,
                                                    ' nothing is copied and process is set, which also
                                                    ' suppresses the reply written below.
                                                    If Not TypeOf item Is IResource Then
                                                        process = True
                                                    Else
                                                        Dim fileItem As Resource = DirectCast(item, Resource)
                                                        If fileItem Is Nothing Then
                                                            writeMessage("fileItem is nothing", LogLevel.Debug)
                                                        End If
                                                        ' The physical path is DAVFilePath for the current
                                                        ' context joined with the item's path after
                                                        ' removeSubFolderPath strips its leading part.
                                                        Dim copyFilePath As String = u.EndsWith(DAVFilePath(DORLEMEX), "\") & removeSubFolderPath(DORLEMEX, fileItem.Path, "/")

                                                        writeMessage("Check if file exists. copyFilePath = " & copyFilePath, LogLevel.Debug)
                                                        Dim fileExists As Boolean
                                                        Dim sourceFilePath As String

                                                        Try
                                                            fileExists = File.Exists(copyFilePath)
                                                            If fileExists Then
                                                                writeMessage("The file does exist. copyFilePath = " & copyFilePath, LogLevel.Debug)

                                                                Dim sourcePathDir As String = u.EndsWith(sourcePath, "\") & DORLEMEX.sec.getProjectPath(fileItem.Name).Replace("/", "\")


                                                                Try
                                                                    ' Any failure preparing this folder is only logged,
                                                                    ' so the copy below still runs.
                                                                    u.FolderExists(sourcePathDir, True)
                                                                Catch ex As Exception
                                                                    writeMessage("Error creating folder: " & sourcePathDir, LogLevel.Debug)
                                                                End Try

                                                                sourceFilePath = u.EndsWith(sourcePath, "\") & DORLEMEX.sec.getProjectPath("").Replace("/", "\")

                                                                writeMessage("About to copy the file. copyFilePath = " & copyFilePath & ". sourceFilePath = " & sourceFilePath, LogLevel.Debug)


                                                                ' Overwrite is enabled, so a previous source file at
                                                                ' this location is replaced.
                                                                File.Copy(copyFilePath, sourceFilePath, True)

                                                                writeMessage("Copy file complete", LogLevel.Debug)


                                                                If imageCaptureRequested = True Then
                                                                    ' With capture off, the reply still reports one
                                                                    ' file, for example createFileString(1, "XX") gives
                                                                    ' "XX]] FileCount=1}}".
                                                                    rtnString = createReviewFiles(reviewPath, sourceFilePath, False)
                                                                Else
                                                                    rtnString = createFileString(1, "XX")
                                                                    writeMessage("generate images skipped", LogLevel.Debug)
                                                                End If

                                                                writeMessage("createReviewFiles complete", LogLevel.Debug)


                                                            Else
                                                                writeMessage("File does not exist: " & copyFilePath, LogLevel.Debug)
                                                            End If
                                                        Catch ex As Exception
                                                            writeMessage("Error while checking to see if file exists: " & ex.Message, LogLevel.Debug)
                                                            ' Any exception in the copy or conversion steps
                                                            ' above is logged and flagged here rather than
                                                            ' aborting the loop over properties.
                                                            reviewErrors = True
                                                        End Try
                                                    End If

                                                End If
                                            Else
                                                ' This value is not checked, so whatever the third
                                                ' field holds is passed on as the URL to capture.
                                                Dim sourceFilePath As String = u.OverrideBlank(arrString(2))
                                                If imageCaptureRequested = True Then
                                                    rtnString = createReviewFiles(reviewPath, sourceFilePath, True)
                                                Else
                                                    rtnString = createFileString(1, sourceFilePath)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' The reply is written only when process is still False; for
                                ' example rtnString "png|png]] FileCount=2}}" gives
                                ' "DeliverableFileString=png|png]] FileCount=2}}".
                                If Not process Then
                                    Dim returnString As String = "DeliverableFileString=" & rtnString
                                    If reviewErrors Then
                                        returnString = "ReviewErrors" & "||" & returnString
                                    End If
                                    ' Command results are always sent with status 500 in this
                                    ' handler, with the payload carried in the body.
                                    response.StatusCode = 500
                                    response.OutputStream.Write(u.ByteString(returnString), 0, returnString.Length)

                                End If

                            End If

                        Case "Attachments"
                            Dim byteString As String = prop.InnerText
                            If u.OverrideBlank(byteString).Length > 0 Then
                                ' Payload is libraryRecordName|libraryRecordID; extra fields are
                                ' ignored.
                                Dim arrString() As String = u.Decrypt(byteString, True).Split("|"c)
                                If arrString.Length >= 2 Then
                                    Dim libraryRecordName As String = u.OverrideBlank(arrString(0))
                                    Dim libraryRecordID As Long = u.OverrideBlank(arrString(1), 0L, "")
                                    Dim attachmentPath As String = u.EndsWith(attachmentFilePath(DORLEMEX.companyKey), "\") & "attachments"
                                    ' Name "Doc" with ID 7 gives the search pattern "Doc_7*",
                                    ' which matches any folder whose name begins with Doc_7; an
                                    ' empty name gives "*" and lists every attachment folder.
                                    Dim fileItemName As String = IIf(libraryRecordName.Length = 0, "", libraryRecordName & "_" & libraryRecordID.ToString())
                                    Dim attachmentFilePaths() As String = Directory.GetDirectories(attachmentPath, fileItemName & "*")
                                    Dim rtnString As String = ""

                                    For x As Integer = 0 To attachmentFilePaths.Length - 1
                                        Dim attachmentFiles() As String = Directory.GetFiles(attachmentFilePaths(x))
                                        For y As Integer = 0 To attachmentFiles.Length - 1
                                            Dim fullPath As String = u.OverrideBlank(attachmentFiles(y))
                                            ' A path ending in a separator yields an empty display
                                            ' name rather than an exception.
                                            Dim lastSlashIndex As Integer = fullPath.LastIndexOf(IO.Path.DirectorySeparatorChar)
                                            Dim displayName As String
                                            If lastSlashIndex >= 0 And lastSlashIndex + 1 < fullPath.Length Then
                                                displayName = fullPath.Substring(lastSlashIndex + 1)
                                            Else
                                                displayName = ""
                                            End If
                                            If rtnString.Length > 0 Then
                                                rtnString &= "*"
                                            End If
                                            ' Each entry is the folder path with the attachments
                                            ' root stripped, then "|" and the file name; entries
                                            ' are joined with "*".
                                            rtnString &= u.OverrideBlank(attachmentFilePaths(x)).Replace(u.EndsWith(attachmentPath, IO.Path.DirectorySeparatorChar), "") & "|" & displayName
                                        Next
                                    Next
                                    writeMessage("AttachmentList rtnString: " & rtnString, LogLevel.Debug)
                                    response.StatusCode = 500
                                    ' The count passed equals the character length of the text:
                                    ' "AttachmentList=" is 15 characters plus the trailing ":"
                                    ' gives 16.
                                    response.OutputStream.Write(u.ByteString("AttachmentList=" & rtnString & ":"), 0, rtnString.Length + 16)

                                End If
                            End If

                        Case "TotalSize"
                            ' The reply is the DAV storage size, then "#", then the attachments
                            ' folder size.
                            Dim rtnString As String = u.FolderSize(DAVFilePath(DORLEMEX)).ToString & "#"

                            Dim attachmentPath As String = u.EndsWith(attachmentFilePath(DORLEMEX.companyKey), "\") & "attachments"
                            rtnString &= u.FolderSize(attachmentPath).ToString
                            writeMessage("TotalSize: " & rtnString, LogLevel.Debug)
                            response.StatusCode = 500
                            ' "TotalSize=" is 10 characters and the trailing ":" makes 11.
                            response.OutputStream.Write(u.ByteString("TotalSize=" & rtnString & ":"), 0, rtnString.Length + 11)

                        Case "Search"
                            Dim byteString As String = prop.InnerText
                            If u.OverrideBlank(byteString).Length > 0 Then
                                ' This payload splits on "~" rather than "|": the search text,
                                ' then the all-projects flag.
                                Dim arrString() As String = u.Decrypt(byteString, True).Split("~"c)
                                If arrString.Length >= 2 Then
                                    Dim searchText As String = u.OverrideBlank(arrString(0))
                                    Dim searchAllProjects As Boolean = u.OverrideBlank(arrString(1), False, "")
                                    ' The current item's path, after removeSubFolderPath, scopes
                                    ' the search when all-projects is off.
                                    Dim searchResults = search(searchText, searchAllProjects, removeSubFolderPath(DORLEMEX, item.Path, "/"))
                                    Dim rtnString As String = ""
                                    For x As Integer = 0 To searchResults.Length - 1
                                        If rtnString.Length > 0 Then
                                            rtnString &= "*"
                                        End If
                                        ' Each result becomes path|fileName|dateModified|fileSize,
                                        ' with the date as .NET ticks; results are joined with
                                        ' "*".
                                        rtnString &= u.OverrideBlank(searchResults(x)("path")) & "|" & u.OverrideBlank(searchResults(x)("fileName")) & "|" & u.OverrideBlank(searchResults(x)("dateModified"), 0L, "").ToString() & "|" & u.OverrideBlank(searchResults(x)("fileSize"), 0L, "").ToString()
                                    Next
                                    writeMessage("Search rtnString: " & rtnString, LogLevel.Debug)
                                    response.StatusCode = 500
                                    ' "SearchList=" is 11 characters plus ":" gives 12.
                                    response.OutputStream.Write(u.ByteString("SearchList=" & rtnString & ":"), 0, rtnString.Length + 12)
                                End If
                            End If

                        Case Else
                            ' Any other property name leaves handling to the base class by setting
                            ' process.
                            process = True
                    End Select

                Next
            Catch ex As Exception
                writeMessage("ProppatchHandler error: " & ex.Message, LogLevel.Debug)
                process = True
            End Try
        End If
        MyBase.ProcessRequest(request, response, item)
    End Sub
    ''' <summary>
    ''' The query uses the Indexing Service OLE DB provider; the connection is opened before the
    ''' Try, so a failure to open propagates to ProcessRequest's Catch.
    ''' </summary>
    Private Function search(searchText As String, searchAllProjects As Boolean, projectFolderPath As String) As Array
        Dim oOLEDBConnection As New OleDbConnection("Provider=MSIDXS.1")
        oOLEDBConnection.Open()
        Dim searchQueryText As String = "SELECT Path, FileName, Write, Size FROM "
        Dim indexingServer As String = u.GetAppSetting("IndexingServer")
        If indexingServer.Length > 0 Then
            ' A server name is joined to the catalog with ".", for example server "srv" and the
            ' default catalog give "srv.CMDAFILES..SCOPE(...)".
            indexingServer &= "."
        End If
        Dim indexingCatalog As String = u.GetAppSetting("IndexingCatalog")
        If indexingCatalog.Length = 0 Then
            indexingCatalog = "CMDAFILES"
        End If
        searchQueryText &= indexingServer & indexingCatalog & ".."
        Dim winBasePath As String = u.EndsWith(u.GetAppSetting("IndexingPath"), "\")
        ' When UseCompanyKey is set, each company's files are looked for under a subfolder named
        ' by its key.
        If u.OverrideBlank(u.GetAppSetting("UseCompanyKey"), False, "") Then
            winBasePath &= u.EndsWith(DORLEMEX.companyKey.ToString(), "\")
        End If
        If searchAllProjects Then
            ' All-projects scope searches two trees, the active folder and "archive", both under
            ' the base path.
            searchQueryText &= "SCOPE('DEEP TRAVERSAL OF """ & winBasePath & ACTIVE_FOLDER & """', 'DEEP TRAVERSAL OF """ & winBasePath & "archive""')"
        Else
            searchQueryText &= "SCOPE('DEEP TRAVERSAL OF """ & u.DBSafe(winBasePath & projectFolderPath.Replace("/", "\")) & """')"
        End If
        ' A row matches if the text hits the free-text index, appears anywhere in the file name,
        ' or is a prefix of an indexed word.
        searchQueryText &= " WHERE (FREETEXT('" & u.DBSafe(searchText) & "') OR FileName LIKE '%" & u.DBSafe(searchText) & "%' OR CONTAINS('""" & u.DBSafe(searchText) & "*""'))"

        writeMessage("Search SQL Query: " & searchQueryText, LogLevel.Debug)

        Dim sql As New OleDbCommand(searchQueryText, oOLEDBConnection)

        Try
            Dim reader As OleDbDataReader = sql.ExecuteReader()
            Dim searchResults As New ArrayList
            While reader.Read()
                If reader.FieldCount >= 2 Then
                    Dim o1 As New com.TheSilentGroup.Fluorine.ASObject
                    ' Paths are lowercased and stripped of the lowercased base path, so results
                    ' are relative to it and always lower case.
                    o1("path") = u.OverrideBlank(reader(0)).ToLower().Replace(winBasePath.ToLower(), "")
                    o1("fileName") = u.OverrideBlank(reader(1))
                    Try
                        ' A row whose Write value cannot be converted to Date simply has no
                        ' dateModified entry.
                        o1("dateModified") = CType(reader(2), Date).Ticks
                    Catch ex As Exception
                    End Try
                    o1("fileSize") = reader(3)
                    searchResults.Add(o1)
                End If
            End While
            writeMessage("Search result count: " & searchResults.Count, LogLevel.Debug)

            ' The Finally block still closes the connection after this Return.
            Return searchResults.ToArray
        Catch ex As Exception
            writeMessage("Error in search: " & ex.Message, LogLevel.Debug)
        Finally
            oOLEDBConnection.Close()
        End Try
        ' Reached only after an exception, so a failed query looks the same as a search with no
        ' hits.
        Return New ArrayList().ToArray
    End Function

    Private Function createReviewFiles(reviewPath As String, sourceFilePath As String, isURL As Boolean) As String
        Try
            ' Clearing here means a failure flagged before this call, such as in the copy step, is
            ' lost when the call succeeds.
            reviewErrors = False
            writeMessage("Calling Directory.GetFiles on " & reviewPath, LogLevel.Debug)
            Dim files() As String = Directory.GetFiles(reviewPath)
            writeMessage("File count = " & files.Length, LogLevel.Debug)
            ' New output files are numbered after the files already present, for example three
            ' existing files mean numbering starts at 4; subfolders such as source are not
            ' counted.
            Dim nextFileNumber As Integer = files.Length + 1
            Dim pageCount As Integer = 0
            If isURL Then
                pageCount = convertWebsite(reviewPath, sourceFilePath, nextFileNumber)
                ' A failed capture returns -1, and createFileString then gives "]] FileCount=-1}}"
                ' with no file types.
                Return createFileString(pageCount, "png")
            End If
            writeMessage("Source file is not a URL", LogLevel.Debug)
            Dim lastPeriodIndex As Integer = sourceFilePath.LastIndexOf(".")
            ' A path with no period, or ending in one, falls through and returns an empty string.
            If lastPeriodIndex >= 0 And lastPeriodIndex + 1 < sourceFilePath.Length Then
                Dim sourceFileExtension As String = sourceFilePath.Substring(lastPeriodIndex + 1)
                writeMessage("Source file extension: " & sourceFileExtension, LogLevel.Debug)
                Select Case sourceFileExtension.ToUpper
                    Case "PDF"
                        writeMessage("About to convert PDF. ReviewPath = " & reviewPath & ". SourceFilePath = " & sourceFilePath & ". NextFileNumber = " & nextFileNumber, LogLevel.Debug)
                        pageCount = convertPDF(reviewPath, sourceFilePath, nextFileNumber)
                        writeMessage("Convert PDF complete. PageCount = " & pageCount.ToString(), LogLevel.Debug)
                        Return createFileString(pageCount, "png")
                    Case Else
                        Try
                            writeMessage("Starting file copy. SourcePath = " & sourceFilePath & " Dest = " & u.EndsWith(reviewPath, "\") & nextFileNumber & "." & sourceFileExtension, LogLevel.Debug)
                            ' The copy keeps the original extension casing, for example
                            ' report.DOCX becomes 4.DOCX, and does not overwrite an existing file.
                            File.Copy(sourceFilePath, u.EndsWith(reviewPath, "\") & nextFileNumber & "." & sourceFileExtension)
                            writeMessage("File copy complete.", LogLevel.Debug)
                        Catch ex As Exception
                            reviewErrors = True
                            writeMessage(ex.Message, LogLevel.Debug)
                        End Try
                        ' The reply claims one file even when the copy failed; reviewErrors
                        ' carries the failure instead.
                        Return createFileString(1, sourceFileExtension.ToLower)
                End Select

            End If
            Return ""

        Catch ex As Exception
            writeMessage("Error creating review files: " & ex.Message, LogLevel.Debug)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Repeats fileType once per file joined by "|", for example (3, "png") gives "png|png|png]]
    ''' FileCount=3}}"; a count of zero or less produces no types.
    ''' </summary>
    Private Function createFileString(fileCount As Integer, fileType As String) As String
        Dim rtnString As String = ""
        For x As Integer = 1 To fileCount
            If rtnString.Length > 0 Then
                rtnString &= "|" & fileType
            Else
                rtnString &= fileType
            End If
        Next
        Return rtnString & "]] FileCount=" & fileCount & "}}"
    End Function

    Private Function convertPDF(reviewPath As String, sourceFilePath As String, nextFileNumber As Integer) As Integer
        Dim pdfConverter As Aspose.Pdf.Facades.PdfConverter = Nothing
        Dim currentFileNumber As Integer = -1
        Try
            Dim PdfLicense As New Aspose.Pdf.License()
            ' The license file is looked up by a relative name, so it depends on the process
            ' working directory.
            PdfLicense.SetLicense("Aspose.Pdf.lic")
            pdfConverter = New Aspose.Pdf.Facades.PdfConverter()
            pdfConverter.BindPdf(sourceFilePath)
            pdfConverter.DoConvert()
            Dim fileNumber As Integer = nextFileNumber
            While pdfConverter.HasNextImage()
                ' Each page image is saved as a consecutive number, for example starting at 4 for
                ' three pages writes 4.png, 5.png and 6.png.
                pdfConverter.GetNextImage(u.EndsWith(reviewPath, "\") & fileNumber.ToString() & ".png", ImageFormat.Png)
                fileNumber += 1
            End While
            ' The page count is how far numbering advanced, 7 minus 4 giving 3 in that example; -1
            ' marks an exception.
            currentFileNumber = fileNumber - nextFileNumber
        Catch ex As Exception
            writeMessage("Error converting PDF: " & ex.Message, LogLevel.Debug)
            reviewErrors = True
        Finally
            If pdfConverter IsNot Nothing Then
                pdfConverter.Close()
            End If
            pdfConverter = Nothing
        End Try
        Return currentFileNumber
    End Function

    ''' <summary>
    ''' Saves the source image as a single PNG at nextFileNumber and returns 1, or -1 when loading
    ''' or saving throws; the exception is not logged.
    ''' </summary>
    Private Function convertImage(reviewPath As String, sourceFilePath As String, nextFileNumber As Integer) As Integer
        Dim img As System.Drawing.Image = Nothing
        Dim currentFileNumber As Integer = -1
        Try
            img = System.Drawing.Image.FromFile(sourceFilePath)

            img.Save(u.EndsWith(reviewPath, "\") & nextFileNumber.ToString() & ".png", ImageFormat.Png)
            currentFileNumber = 1
        Catch ex As Exception

        Finally
            If img IsNot Nothing Then
                img.Dispose()
            End If
            img = Nothing
        End Try
        Return currentFileNumber
    End Function

    ''' <summary>
    ''' Captures the page at url into one PNG at nextFileNumber and returns 1; a non-captured result
    ''' or an exception returns -1, and neither path sets reviewErrors.
    ''' </summary>
    Private Function convertWebsite(reviewPath As String, url As String, nextFileNumber As Integer) As Integer
        Dim pageNumber As Integer = -1
        Try
            Using screenshot As New WebsitesScreenshot.WebsitesScreenshot("YOUR_LICENSE_KEY")
                With screenshot
                    Dim Result As WebsitesScreenshot.WebsitesScreenshot.Result = .CaptureWebpage(url)
                    If Result = WebsitesScreenshot.WebsitesScreenshot.Result.Captured Then
                        .SaveImage(u.EndsWith(reviewPath, "\") & nextFileNumber.ToString() & ".png")
                        pageNumber = 1
                    Else
                        ' The WebsiteScreenshot failed. Handle error.
                        writeMessage("Result not Captured: " & CInt(Result), LogLevel.Debug)
                    End If
                End With
            End Using
        Catch ex As Exception
            writeMessage("Error in convertWebsite: " & ex.Message, LogLevel.Debug)
        End Try
        Return pageNumber
    End Function


End Class
