Imports System.IO
Imports System.Web
Imports ITHit.WebDAV.Logger

Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Server.ResumableUpload

Public Class Resource
    Inherits HierarchyItem
    Implements IResumableUpload, IUploadProgress, IResource

    Private u As New Utilities()

    Private _contentLength As Long = -1
    Private thumbnail As System.Drawing.Image
    Private DORLEMEX As DORLEMEXInterface
    Private tempUploadName As String = ""

    Public Sub New(file As System.IO.FileInfo, engine As WDEngine)
        MyBase.New(file, engine)
        DORLEMEX = engine.DORLEMEX
        ' create thumbnail if this is an image file. 
        Dim t As String = file.Extension.Replace(".", "").ToUpper
        Select Case t
            ' Only handle a few specific image types: 
            Case "JPG", "JPEG", "BMP", "EMF", "EXIF", "GIF", "ICO", "PNG", "TIFF", "WMF"
                Dim height As Integer = u.OverrideBlank(HttpContext.Current.Request.QueryString("height"), 0, "")
                Dim width As Integer = u.OverrideBlank(HttpContext.Current.Request.QueryString("width"), 0, "")
                If height > 0 Or width > 0 Then createThumbnail(height, width)
        End Select
    End Sub


    ''' <summary>
    ''' Returns resource content type.
    ''' </summary>
    Public ReadOnly Property ContentType As String Implements IResource.ContentType
        Get
            Return If(MimeType.GetMimeType(fileSystemInfo.Extension), "application/octet-stream")
        End Get
    End Property
    ''' <summary>
    ''' Returns resource length in bytes.
    ''' </summary>
    ''' <remarks>Used to calculate Content-Length HTTP header.</remarks>
    Public ReadOnly Property ContentLength As Long Implements IResource.ContentLength
        Get
            If _contentLength < 0 Then

                Dim fileInfo As FileInfo = fileSystemInfo

                Return fileInfo.Length
            Else
                Return _contentLength
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes file content to output stream.
    ''' </summary>
    Public Function WriteToStream(output As Stream, startIndex As Long, count As Long) As Response.WebDAVResponse Implements IResource.WriteToStream


        ' Prevent the script from timing out if the file is huge. 
        HttpContext.Current.Server.ScriptTimeout = Integer.MaxValue

        Dim fileInfo As FileInfo = fileSystemInfo


        Dim buffer As Byte() = New Byte(bufSize - 1) {}


        Using file = fileInfo.Open(FileMode.Open, FileAccess.Read, FileShare.Read)

            If _contentLength >= 0 Then
                ' send the thumbnail instead of the file
                thumbnail.Save(output, System.Drawing.Imaging.ImageFormat.Jpeg)
                If Not thumbnail Is Nothing Then
                    thumbnail.Dispose()
                End If
                Return New Response.OkResponse()
            End If

            file.Seek(startIndex, SeekOrigin.Begin)
            Dim readBytes As Integer = -1
            Do Until readBytes = 0

                Try
                    ' Read the number of bytes from the file 
                    ' equals buffer length or less.
                    readBytes = file.Read(buffer, _
                                            0, _
                                            If(count > bufSize, bufSize, CInt(count)))

                    ' End of file reached.
                    If readBytes > 0 Then
                        ' Write the buffer content to the output stream. 
                        output.Write(buffer, 0, readBytes)


                    End If
                Catch ex As HttpException

                    Return New Response.OkResponse()

                Catch ex As Exception

                    Return New Response.OkResponse()
                End Try

                ' Bytes count left for sending to the output stream.
                count -= readBytes

            Loop
        End Using

        Return New Response.OkResponse()
    End Function
    Private Sub createThumbnail(height As Integer, width As Integer)
        Dim file As FileInfo = fileSystemInfo

        Using fs = file.Open(FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim b As System.Drawing.Bitmap
            Try
                b = New System.Drawing.Bitmap(fs)
                Dim m As MemoryStream
                If (height = 0 Or width = 0) And b.Width > 0 Then
                    Dim hw As Double = b.Height / b.Width
                    If height = 0 Then height = width * hw
                    If width = 0 Then width = height / hw
                End If

                thumbnail = b.GetThumbnailImage(width, height, Nothing, Nothing)
                ' we'll tell the download routine how many bytes we have in this file. 
                m = New MemoryStream
                thumbnail.Save(m, System.Drawing.Imaging.ImageFormat.Jpeg)
                _contentLength = m.Length
                m = Nothing

            Catch ex As Exception

            Finally
                If Not (IsNothing(b)) Then
                    b.Dispose()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Called when file is re-written.
    ''' Writes file content from input stream.
    ''' </summary>
    Public Function SaveFromStream(content As Stream, contentType As String) As Response.WebDAVResponse Implements IResource.SaveFromStream
        Throw New NotImplementedException("We implement IResumableUpload so this method should not be called.")
    End Function

    Public Overrides Function Delete() As Response.WebDAVResponse Implements IResource.Delete
        If ClientHasToken = False Then Return New Response.LockedResponse()

        Dim fullPath As String = fileSystemInfo.FullName
        writeMessage("Resource Delete fullPath: " + fullPath, LogLevel.Debug)

        If deleteIsAllowed(fullPath, DORLEMEX) = False Then
            writeMessage("Returning Not Allowed: Resource class Delete()", LogLevel.Debug)
            Return New Response.NotAllowedResponse()
        End If

        fileSystemInfo.Delete()

        Return New Response.NoContentResponse()
    End Function


    ''' <summary>
    ''' See <see cref="IResource.MoveTo"/>
    ''' </summary>
    Public Overrides Function MoveTo(folder As IFolder, destName As String) As Response.WebDAVResponse Implements IResource.MoveTo
        If ClientHasToken() = False Then Return New Response.LockedResponse()


        Dim parentFolder As Folder = CType(folder, Folder)


        If System.IO.Directory.Exists(parentFolder.GetFullPath) = False Then
            Return New Response.ConflictResponse()
        End If

        Dim fullPath As String = IO.Path.Combine(parentFolder.GetFullPath, destName)
        Dim modPath As String = fullPath.ToLower
        writeMessage("Resource MoveTo fullPath: " + modPath, LogLevel.Debug)
        If pathIsAllowed(modPath, DORLEMEX) = False Then
            writeMessage("Returning Not Allowed: Resource Class MoveTo()", LogLevel.Debug)
            Return New Response.NotAllowedResponse
        End If
        Try
            If Not System.IO.File.Exists(fullPath) Then
                System.IO.File.Move(fileSystemInfo.FullName, fullPath)
                Return New Response.CreatedResponse()
            Else
                System.IO.File.Delete(fullPath)
                System.IO.File.Move(fileSystemInfo.FullName, fullPath)
                Return New Response.NoContentResponse()
            End If

        Catch ex As IOException
            writeMessage(ex.ToString, LogLevel.Debug)
            Return New Response.ConflictResponse()
        End Try

    End Function


    ''' <summary>
    ''' See <see cref="IResource.CopyTo"/>
    ''' </summary>
    Public Overrides Function CopyTo(folder As IFolder, destName As String, deep As Boolean) As Response.WebDAVResponse Implements IResource.CopyTo
        writeMessage("Begin Resource CopyTo", LogLevel.Debug)
        Dim parentFolder As Folder = CType(folder, Folder)
        If parentFolder Is Nothing OrElse Not Directory.Exists(parentFolder.GetFullPath()) Then
            writeMessage("Resource CopyTo return ConflictResponse", LogLevel.Debug)
            Return New Response.ConflictResponse()
        End If

        Dim fullPath As String = IO.Path.Combine(parentFolder.GetFullPath(), destName)
        Dim modPath As String = fullPath.ToLower
        If pathIsAllowed(modPath, DORLEMEX) = False Then
            writeMessage("Resource CopyTo return NotAllowedResponse", LogLevel.Debug)
            Return New Response.NotAllowedResponse()
        End If

        Try
            If System.IO.File.Exists(fullPath) Then
                Dim cur As New Resource(New System.IO.FileInfo(fullPath), engine)
                If cur.ClientHasToken = False Then
                    writeMessage("Resource CopyTo return LockedResponse", LogLevel.Debug)
                    Return New Response.LockedResponse()
                End If
                System.IO.File.Delete(fullPath)
                System.IO.File.Copy(fileSystemInfo.FullName, fullPath)
                ' Since we are overwriting a file, the locks should get deleted just in case it is in the list. 
                Dim ads As New NtfsStreamsEngine.AlternateDataStreamInfo(fullPath, "Locks")

                ads.Delete()
                writeMessage("Resource CopyTo return NoContentResponse", LogLevel.Debug)
                Return New Response.NoContentResponse()

            ElseIf Directory.Exists(fullPath) Then
                ' Replace a folder with the same name. 
                System.IO.Directory.Delete(fullPath)
                System.IO.File.Copy(fileSystemInfo.FullName, fullPath)

                Dim ads As New NtfsStreamsEngine.AlternateDataStreamInfo(fullPath, "Locks")
                ads.Delete()
                writeMessage("Resource CopyTo return NoContentResponse", LogLevel.Debug)
                Return New Response.NoContentResponse()
            Else

                System.IO.File.Copy(fileSystemInfo.FullName, fullPath)

                Dim ads As New NtfsStreamsEngine.AlternateDataStreamInfo(fullPath, "Locks")
                ads.Delete()
                writeMessage("Resource CopyTo return CreatedResponse", LogLevel.Debug)
                Return New Response.CreatedResponse()
            End If
        Catch ex As IOException
            writeMessage(ex.ToString, LogLevel.Debug)
            writeMessage("Resource CopyTo return ConflictResponse", LogLevel.Debug)

            Return New Response.ConflictResponse()
        End Try

    End Function

    ''' <summary>
    ''' Writes file content from input stream.
    ''' </summary>
    Public Function SaveFromStream(startIndex As Long, totalContentLength As Long, content As Stream, contentType As String) As Response.WebDAVResponse Implements IResumableUpload.SaveFromStream

        ' Prevent the script from timing out if the file is huge. 
        HttpContext.Current.Server.ScriptTimeout = Integer.MaxValue

        If ClientHasToken() = False Then
            writeMessage("returning Locked response", LogLevel.Debug)
            Return New Response.LockedResponse()
        End If

        Try

            Dim fullPath As String = GetFullPath()

            If startIndex = 0 Then
                ' this is (presumably) a new file checkin. Check for Security to update the file
                Dim hierarchyList As Hashtable = engine.hierarchyList
                If hierarchyList.Contains(fullPath) Then
                    Dim hli As HierarchyListItem = hierarchyList.Item(fullPath)
                    If hli Is Nothing OrElse hli.type <> "file" OrElse hli.exists = False Then

                    Else
                        ' update existing file:
                        Dim secItem As SecurityItem = DORLEMEX.sec.getSecurityForPath("", "~")
                        If secItem.updateFile Then

                        Else
                            writeMessage("Returning Not Allowed: Resource class SaveFromStream() #1", LogLevel.Debug)
                            Return New Response.NotAllowedResponse
                        End If
                    End If
                End If

            End If

            If pathIsAllowed(fullPath.ToLower, DORLEMEX) = False Then
                writeMessage("Returning Not Allowed: Resource Class SaveFromStream() #2", LogLevel.Debug)
                Return New Response.NotAllowedResponse
            End If

            Dim readLen As Long = WriteContent(content, contentType, totalContentLength, startIndex)
            writeMessage("read bytes: " + readLen.ToString, LogLevel.Debug)

            ' increment the startIndex
            startIndex = startIndex + readLen

            ' the actual number of bytes received
            Dim actualCL As Long = IIf(DORLEMEX.actualContentLength = 0, totalContentLength, DORLEMEX.actualContentLength)

            writeMessage("currentBytes: " + startIndex.ToString + ". actualCL: " + actualCL.ToString, LogLevel.Debug)
            If startIndex = actualCL Then
                ' Completed upload of the file. 
                writeMessage("tempUploadName: " + tempUploadName, LogLevel.Debug)
                If tempUploadName.Length > 0 Then
                    Dim actualFilePath As String = fileSystemInfo.FullName
                    writeMessage("actualFilePath: " + actualFilePath, LogLevel.Debug)
                    If tempUploadName <> actualFilePath Then
                        ' Copy over the file, then drop the temp file: Mono's File.Replace is a rename that loses
                        ' the replaced file's streams (locks, properties), which ReplaceFile keeps on NTFS.
                        Try
                            writeMessage("Renaming temp file: " + tempUploadName + " to " + actualFilePath, LogLevel.Debug)
                            System.IO.File.Copy(tempUploadName, actualFilePath, True)
                            System.IO.File.Delete(tempUploadName)
                        Catch ex As Exception
                            writeMessage("Error renaming temp file: " + tempUploadName + " to " + actualFilePath + ". Message: " + ex.Message, LogLevel.Debug)
                            Return New Response.ConflictResponse()

                        End Try


                        Try
                            writeMessage("Creating FileInfo object for " + actualFilePath, LogLevel.Debug)
                            Dim fileInfo = New FileInfo(actualFilePath)

                            ' replace the fileInfo in the engine:
                            engine.uploadedFile = fileInfo


                        Catch ex As Exception
                            writeMessage("Error creating FileInfo object for " + actualFilePath + ". Message: " + ex.Message, LogLevel.Debug)

                        End Try


                    End If

                End If


            ElseIf startIndex < actualCL Then
                ' the file has been cancelled. Delete the temp file, if one was used
                writeMessage("Deleting temp file: " + tempUploadName, LogLevel.Debug)
                If tempUploadName.Length > 0 Then System.IO.File.Delete(tempUploadName)

            End If

            ' returning IncompleteResponse if not all read.
            If startIndex < totalContentLength Then
                writeMessage("returing Incomplete response", LogLevel.Debug)
                Return New Response.ResumeIncompleteResponse()
            End If

            ' returning OkResponse if read at least some bytes.
            If readLen > 0 Then
                writeMessage("returning OK response", LogLevel.Debug)
                Return New Response.OkResponse()
            End If

            ' returning NoContent response.
            writeMessage("returning No Content response", LogLevel.Debug)
            Return New Response.NoContentResponse()

        Catch ex As Exception
            writeMessage("Error in SaveFromStream. Message: " + ex.Message, LogLevel.Debug)
            Return New Response.ConflictResponse()
        End Try


    End Function

    Public Function CancelUpload() As Response.WebDAVResponse Implements IResumableUpload.CancelUpload

        If ClientHasToken() = False Then Return New Response.LockedResponse()

        Return New Response.OkResponse()


    End Function


    ''' <summary>
    ''' Physical file last write date UTC.
    ''' </summary>
    ReadOnly Property LastChunkSaved() As DateTime Implements IResumableUpload.LastChunkSaved

        Get
            If System.IO.File.Exists(fileSystemInfo.FullName) Then
                Dim fi As New System.IO.FileInfo(fileSystemInfo.FullName)
                Return fi.LastWriteTimeUtc
            Else
                Return Nothing
            End If

        End Get

    End Property

    ''' <summary>
    ''' Physical file length - current upload progress.
    ''' Returns 0 if resumable upload is not in progress. 
    ''' </summary>
    ReadOnly Property BytesUploaded() As Long Implements IResumableUpload.BytesUploaded

        Get
            ' Returning the file length... 
            Return ContentLength

        End Get

    End Property

    ''' <summary>
    ''' Total upload content length. 
    ''' Returns 0 if resumable upload is not in progress.
    ''' </summary>
    ReadOnly Property TotalContentLength() As Long Implements IResumableUpload.TotalContentLength

        Get

            ' Get the temp uploaded length if it exists... 
            Dim text As String = GetAlternateStreamText("TotalContentLength")

            If text Is Nothing Then Return 0

            Return Long.Parse(text)

        End Get

    End Property

    ''' <summary>
    ''' True if uploading chunks should be checked in after write unlock. False by default.
    ''' </summary>
    Public Property CheckInOnFileComplete() As Boolean Implements IResumableUpload.CheckInOnFileComplete
        Get
            Dim text As String = GetAlternateStreamText("CheckinOnFileComplete")
            If text Is Nothing Then Return False
            Return Boolean.Parse(text)
        End Get
        Set(value As Boolean)
            RewriteStream("CheckinOnFileComplete", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Returns a collection containing this resource as the only element.
    ''' </summary>
    Public ReadOnly Property UploadProgress As IResumableUpload() Implements IUploadProgress.UploadProgress
        Get
            Dim uploads As New List(Of IResumableUpload)
            uploads.Add(Me)
            Return uploads.ToArray
        End Get
    End Property
    Public Function WriteContent(content As Stream, contentType As String, totalLength As Long, startIndex As Long) As Long
        Dim actualPath As String
        Dim readLen As Long = 0

        actualPath = fileSystemInfo.FullName
        Dim restrictedList As String = restrictedFileTypes


        If DORLEMEX.isAttachment = False And noTempFile = False Then
            ' save the upload file to a temp file until the stream completes. Many executables like virus scanners will "lock up" the file which would cause a "Permission Denied" error
            ' during the duration of the upload.
            tempUploadName = actualPath + "_" + DORLEMEX.userKey.ToString + "_" + Now.Ticks.ToString + ".tmp"
            engine.tempUploadName = tempUploadName
            ' A resumed part starts from what the earlier parts stored in the file.
            If startIndex > 0 AndAlso File.Exists(actualPath) Then File.Copy(actualPath, tempUploadName, True)
            actualPath = tempUploadName
        End If

        Dim fileInfo As New FileInfo(actualPath)
        Dim extension As String = fileSystemInfo.Extension
        If restrictedList.Length > 0 Then
            Dim ar() As String = Split(restrictedList, "|")
            Dim s As String
            For Each s In ar
                If s = extension Then
                    engine.uploadError = True
                    Return 0
                End If
            Next
        End If

        ' Replace the uploadedFile object in the engine with the new path, in case the tempUploadName has switched. 
        engine.uploadedFile = fileInfo


        RewriteStream(actualPath, "TotalContentLength", If(totalLength >= 0, totalLength.ToString, Nothing))
        ' Open the file on server for writing while allowing others to read it.
        ' Supposed to help resolve locking issues with some servers, and prevent permission denied errors at the end of upload...
        Using fs As FileStream = fileInfo.Open(FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)


            If fs.Length < startIndex Then
                ' Specified start index exceeds the current file length. 
                ' Missing part not uploaded. 
                Return 0
            End If

            ' Set the stream position to the defined start index to resume upload with.
            fs.Seek(startIndex, SeekOrigin.Begin)
            ' Bytes past the start index belong to an older upload.
            fs.SetLength(startIndex)

            ' Creating the buffer for reading chunks from the request stream.
            Dim buffer As Byte() = New Byte(bufSize - 1) {}


            Dim bytesRead As Integer = -1

            ' Reading data by bufSize chunks.
            Do Until bytesRead = 0

                bytesRead = content.Read(buffer, 0, bufSize)

                If bytesRead > 0 Then

                    fs.Write(buffer, 0, bytesRead)
                    fs.Flush()
                    readLen = readLen + bytesRead
                End If

            Loop
        End Using


        Return readLen

    End Function


End Class
