Imports System.IO
Imports ITHit.WebDAV.Server
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.Text
Imports ITHit.WebDAV.Server.Response
Imports System.ComponentModel
Imports ITHit.WebDAV.Logger

''' <summary>
''' Base for files and folders. Custom properties and locks are kept as XML in the NTFS alternate
''' data streams "Properties" and "Locks" of the item itself.
''' </summary>
Public MustInherit Class HierarchyItem
    Implements IHierarchyItem, ILock
    ''' <summary>
    ''' 1048576 bytes = 1024 * 1024, one MiB.
    ''' </summary>
    Protected Shared bufSize As Integer = 1048576
    Protected fileSystemInfo As FileSystemInfo
    Protected engine As WDEngine
    Private repositoryPath As String


    Public Sub New(fileSystemInfo As FileSystemInfo, engine As WDEngine)
        Me.fileSystemInfo = fileSystemInfo
        Me.engine = engine
        ' The trailing backslash is trimmed so that the length marks where the item's relative
        ' part starts in Parent and GetHierarchyPath.
        repositoryPath = Common.DAVFilePath(engine.DORLEMEX).TrimEnd("\"c)
    End Sub

    Public MustOverride Function Delete() As WebDAVResponse Implements IHierarchyItem.Delete

    Protected Sub writeMessage(message As String, Optional level As LogLevel = LogLevel.DEBUG)
        If engine IsNot Nothing Then
            Common.writeMessage(message, engine.DORLEMEX, level)
        Else
            Common.writeMessage(message, Nothing, level)
        End If
    End Sub

    Public ReadOnly Property Name As String Implements IHierarchyItem.Name
        Get
            Return fileSystemInfo.Name
        End Get
    End Property

    Public ReadOnly Property Created As Date Implements IHierarchyItem.Created
        Get
            Return fileSystemInfo.CreationTimeUtc
        End Get
    End Property

    Public ReadOnly Property Modified As Date Implements IHierarchyItem.Modified
        Get
            Return fileSystemInfo.LastWriteTimeUtc
        End Get
    End Property

    Public ReadOnly Property Parent As IFolder Implements IHierarchyItem.Parent
        Get
            Dim itemPath As String = fileSystemInfo.FullName.TrimEnd("\"c)
            Dim index As Integer = itemPath.LastIndexOf("\"c)
            ' With root "D:\dav" (length 6), "D:\dav\a\b.txt" gives "D:\dav\a" and "D:\dav\a"
            ' gives "D:\dav". For the root itself the last backslash is at 2, so only the root has
            ' no parent.
            If index > repositoryPath.Length - 1 Then
                itemPath = itemPath.Remove(index)
                Dim fi As New DirectoryInfo(itemPath)
                Return New Folder(fi, engine)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable Function CopyTo(folder As IFolder, destName As String, deep As Boolean) As WebDAVResponse Implements IHierarchyItem.CopyTo
        Return New NotAllowedResponse()
    End Function

    Public Overridable Function MoveTo(folder As IFolder, destName As String) As WebDAVResponse Implements IHierarchyItem.MoveTo
        Return New NotAllowedResponse()
    End Function

    Public Function GetProperties(ByRef props() As [Property]) As WebDAVResponse Implements IHierarchyItem.GetProperties
        writeMessage("HierarchyItem, GetProperties", LogLevel.DEBUG)
        If props Is Nothing Then
            writeMessage("HierarchyItem, GetProperties: Props is nothing", LogLevel.DEBUG)
            writeMessage("HierarchyItem, GetProperties: Path = " & [Path], LogLevel.DEBUG)
            ' For the root with no property list requested, only ServerOptions and ServerVersion
            ' are returned and stored custom properties are not read.
            If [Path] = "" Or [Path] = subFolderPath Then
                ' Upper bound 1, so two slots.
                Dim myProps(1) As [Property]
                ' Add the options property
                Dim myOptions As New FolderOptions
                Dim p As [Property]
                p = New [Property]
                p.Name = "ServerOptions"
                p.Namespace = "DAV:"
                p.Value = myOptions.optionsString
                myProps(0) = p
                writeMessage("HierarchyItem, GetProperties: Property added: " & p.Name & "=" & p.Value, LogLevel.DEBUG)
                Try
                    ' Add the version property
                    p = New [Property]
                    p.Name = "ServerVersion"
                    p.Namespace = "DAV:"
                    ' When the repository is served under a subfolder, the real version is not
                    ' reported.
                    p.Value = IIf(subFolderPath.Length > 0, "Not applicable", serverVersion)
                    myProps(1) = p
                    writeMessage("HierarchyItem, GetProperties: Property added: " & p.Name & "=" & p.Value, LogLevel.DEBUG)
                Catch ex As Exception

                End Try
                props = myProps
                Return New OkResponse
            End If
        End If
        Dim data As String = GetAlternateStreamText("Properties")
        If String.IsNullOrEmpty(data) Then
            ' Value is not set.
            Return New OkResponse()
        End If

        ' Deserialize retrieved value.
        Dim res As Object = Deserialize(data, GetType(List(Of [Property])))
        If res Is Nothing Then
            Return New OkResponse()
        End If
        Dim pds As List(Of [Property]) = DirectCast(res, List(Of [Property]))

        ' With no request list, every stored property is returned. Otherwise only requested
        ' entries matching on both name and namespace are replaced, and unmatched ones keep their
        ' incoming value.
        If props Is Nothing Then
            props = pds.ToArray()
        Else
            For Each custProp As [Property] In pds
                For i As Integer = 0 To props.Length - 1
                    If custProp.Name = props(i).Name AndAlso custProp.Namespace = props(i).Namespace Then
                        props(i) = custProp
                        Exit For
                    End If
                Next
            Next
        End If

        Return New OkResponse()
    End Function

    Public Function GetPropertyNames(ByRef props() As [Property]) As WebDAVResponse Implements IHierarchyItem.GetPropertyNames

        Dim data As String = GetAlternateStreamText("Properties")
        If String.IsNullOrEmpty(data) Then
            ' Value is not set.
            Return New OkResponse()
        End If

        ' Deserialize retrieved value.
        Dim res As Object = Deserialize(data, GetType(List(Of [Property])))
        If res Is Nothing Then
            Return New OkResponse()
        End If
        Dim pds As List(Of [Property]) = DirectCast(res, List(Of [Property]))

        props = pds.ToArray()

        Return New OkResponse()
    End Function

    Public Overridable Function UpdateProperties(setProps() As [Property], delProps() As [Property]) As WebDAVResponse Implements IHierarchyItem.UpdateProperties
        ' Refused when the item holds any active lock and none of the client's tokens matches it.
        If Not ClientHasToken Then
            Return New LockedResponse()
        End If

        ' Deserialize retrieved value.
        Dim streamText As String = GetAlternateStreamText("Properties")
        Dim pds As List(Of [Property])
        If Not String.IsNullOrEmpty(streamText) Then
            Dim res As Object = Deserialize(streamText, GetType(List(Of [Property])))
            ' Unreadable XML yields an empty list, so saving replaces the stored content with only
            ' the properties set here.
            pds = If(res IsNot Nothing, DirectCast(res, List(Of [Property])), New List(Of [Property])())
        Else
            pds = New List(Of [Property])()
        End If

        Dim multiResp As New MultipropResponse()

        If setProps IsNot Nothing Then
            ' First, add or modify properties.
            For Each setProp As [Property] In setProps

                ' Set up flag.
                Dim found As Boolean = False

                ' Check if the property is already in list.
                For i As Integer = 0 To pds.Count - 1
                    If pds(i).Name = setProp.Name AndAlso pds(i).Namespace = setProp.Namespace Then

                        ' Update value.
                        pds(i) = setProp

                        ' Set flag
                        found = True

                        ' No need to search any more.
                        Exit For
                    End If
                Next

                ' Check if we need to add new property.
                If Not found Then
                    ' Add new property.
                    pds.Add(setProp)
                End If

                ' Every set property is reported as OK.
                multiResp.AddResponses(New PropResponse() {New PropResponse(setProp, New OkResponse())})
            Next
        End If
        If delProps IsNot Nothing Then
            ' Then remove properties.
            For Each delProp As [Property] In delProps

                Dim found As Boolean = False

                For i As Integer = 0 To pds.Count - 1

                    ' Only the first match is removed; leaving the loop right after RemoveAt
                    ' avoids the index shift.
                    If pds(i).Name = delProp.Name AndAlso pds(i).Namespace = delProp.Namespace Then
                        ' Property found. Remove it.
                        pds.RemoveAt(i)
                        ' Add to response.
                        multiResp.AddResponses(New PropResponse() {New PropResponse(delProp, New OkResponse())})

                        ' Set flag.
                        found = True

                        ' No need to check other properties. Exit from inner loop.
                        Exit For
                    End If
                Next

                ' Process the case where the deleting property is not in the list.
                If Not found Then
                    ' We should add status if we need to delete this property
                    ' but we cannot find it.
                    multiResp.AddResponses(New PropResponse() {New PropResponse(delProp, New OkResponse())})
                End If
            Next
        End If

        ' Serialize the property list and save it.
        If (Not setProps Is Nothing AndAlso setProps.Length > 0) OrElse (Not delProps Is Nothing AndAlso delProps.Length > 0) Then
            ' The stream is rewritten only if at least one set or delete was requested, even when
            ' nothing changed.
            RewriteStream("Properties", Serialize(pds))
        End If
        Return multiResp
    End Function

    Public Overridable ReadOnly Property [Path] As String Implements IHierarchyItem.Path
        Get
            Return GetHierarchyPath()
        End Get
    End Property

#Region "Lock"

    ' Get active locks.
    Public ReadOnly Property ActiveLocks As LockInfo() Implements ILock.ActiveLocks
        Get
            ' Expired locks are dropped from the returned array only; the stream is not rewritten
            ' here.
            Dim streamText As String = GetAlternateStreamText("Locks")
            If String.IsNullOrEmpty(streamText) Then
                ' Upper bound -1 gives an empty array.
                Return New LockInfo(-1) {}
            End If
            Dim res As Object = Deserialize(streamText, GetType(List(Of Pair)))
            If res Is Nothing Then
                Return New LockInfo(-1) {}
            End If
            Dim pairs As List(Of Pair) = DirectCast(res, List(Of Pair))

            ' Remove expired locks.
            RemoveExpired(pairs)

            ' Return active locks.
            Dim locks(pairs.Count - 1) As LockInfo
            For i As Integer = 0 To locks.Length - 1
                Dim li As LockInfo = pairs(i).LockInfo
                ' Date.MaxValue marks a lock without expiry, reported as timeout -1.
                If pairs(i).DateTime = Date.MaxValue Then
                    li.Timeout = -1L
                Else
                    ' Remaining seconds: ticks are 100 ns, 10,000,000 per second, so 900,000,000
                    ' ticks left gives 90. The division is rounded to the nearest whole number.
                    li.Timeout = CLng((pairs(i).DateTime.Ticks - Date.Now.Ticks) / 10000000)
                End If
                locks(i) = li
            Next
            Return locks
        End Get
    End Property

    ' Lock item.
    Public Function Lock(ByRef lockInfo As LockInfo) As WebDAVResponse Implements ILock.Lock

        ' A shared request is refused only if some existing lock is exclusive; an exclusive
        ' request is refused if any lock exists.
        If ItemHasLock(lockInfo.Shared) Then
            Return New LockedResponse()
        End If

        ' Deep locks on folders are refused.
        If lockInfo.Deep AndAlso TypeOf Me Is IFolder Then
            Return New NotImplementedResponse()
        End If


        ' Set lock token.
        lockInfo.Token = Guid.NewGuid().ToString()

        ' Get serialized list from alternate stream.
        Dim streamText As String = GetAlternateStreamText("Locks")
        Dim pairs As List(Of Pair)
        If Not String.IsNullOrEmpty(streamText) Then
            Dim res As Object = Deserialize(streamText, GetType(List(Of Pair)))
            pairs = If(res IsNot Nothing, DirectCast(res, List(Of Pair)), New List(Of Pair)())
        Else
            pairs = New List(Of Pair)()
        End If

        ' Remove expired locks.
        RemoveExpired(pairs)

        ' Add new lock to list.
        pairs.Add(New Pair(lockInfo, If(lockInfo.Timeout >= 0L, Date.Now.AddSeconds(lockInfo.Timeout), Date.MaxValue)))

        ' Serialize the property list and save it.
        RewriteStream("Locks", Serialize(pairs))
        Return New OkResponse()
    End Function

    ' Refresh lock.
    Public Function RefreshLock(ByRef lockInfo As LockInfo) As WebDAVResponse Implements ILock.RefreshLock

        ' Get serialized list from alternate stream.
        Dim streamText As String = GetAlternateStreamText("Locks")
        Dim pairs As List(Of Pair)
        If Not String.IsNullOrEmpty(streamText) Then
            Dim res As Object = Deserialize(streamText, GetType(List(Of Pair)))
            pairs = If(res IsNot Nothing, DirectCast(res, List(Of Pair)), New List(Of Pair)())
        Else
            pairs = New List(Of Pair)()
        End If


        ' Expired entries are not dropped before this search, so a stored lock past its expiry can
        ' still be found and refreshed.
        Dim existingLock As New LockInfo()

        Dim i As Integer = 0
        While i < pairs.Count
            If lockInfo.Token = pairs(i).LockInfo.Token Then
                existingLock = pairs(i).LockInfo
                Exit While
            End If
            i += 1
        End While

        If i = pairs.Count Then

            ' Unknown token.
            Return New PreconditionFailedResponse()
        End If

        ' Update the owner information and 'depth' option.
        lockInfo.Owner = existingLock.Owner
        ' Owner, scope and depth come from the stored lock; only the requested timeout is taken
        ' from the client.
        lockInfo.Shared = existingLock.Shared
        lockInfo.Deep = existingLock.Deep

        ' Refresh lock.
        pairs.RemoveAt(i)
        ' The refreshed lock moves to the end of the list.
        pairs.Add(New Pair(lockInfo, If(lockInfo.Timeout >= 0L, Date.Now.AddSeconds(lockInfo.Timeout), Date.MaxValue)))

        ' Serialize the property list and save it.
        RewriteStream("Locks", Serialize(pairs))

        Return New OkResponse()
    End Function


    ' Unlock item.
    Public Function Unlock(lockToken As String) As WebDAVResponse Implements ILock.Unlock

        ' Get serialized list from alternate stream.
        Dim streamText As String = GetAlternateStreamText("Locks")
        Dim pairs As List(Of Pair)
        If Not String.IsNullOrEmpty(streamText) Then
            Dim res As Object = Deserialize(streamText, GetType(List(Of Pair)))
            pairs = If(res IsNot Nothing, DirectCast(res, List(Of Pair)), New List(Of Pair)())
        Else
            pairs = New List(Of Pair)()
        End If

        ' Find the lock to remove.
        Dim i As Integer = 0
        While i < pairs.Count

            ' Find the lock by a lock token.
            If pairs(i).LockInfo.Token = lockToken Then
                ' Lock is found. Remove it.
                Exit While
            End If

            i += 1
        End While

        If i = pairs.Count Then

            ' Lock token is not found. Possibly this lock has expired.
            Return New PreconditionFailedResponse()
        End If

        pairs.RemoveAt(i)

        ' If removing expired locks empties the list, an empty list is still written and the
        ' stream is kept.
        If pairs.Count > 0 Then
            ' Remove expired locks.
            RemoveExpired(pairs)
            ' Serialize the property list and save it.
            RewriteStream("Locks", Serialize(pairs))
        Else
            ' We've removed the last lock. Delete the 'Locks' stream as we don't need it any longer.
            Dim nf As New NtfsStreamsEngine.AlternateDataStreamInfo(Me.fileSystemInfo.FullName, "Locks")
            ' The stream is deleted rather than left empty, so later reads find no stream at all.
            nf.Delete()
        End If

        ' Success is 204 No Content.
        Return New NoContentResponse()
    End Function

    ' Removes expired locks from the list.
    Private Sub RemoveExpired(ByRef list As List(Of Pair))
        If list.Count = 0 Then
            Return
        End If

        ' Run the loop backwards to prevent missing any item when one is removed.
        Dim i As Integer = list.Count - 1
        While i >= 0
            ' A lock whose expiry equals the current time counts as expired.
            If list(i).DateTime <= Date.Now Then
                list.RemoveAt(i)
            End If
            i -= 1
        End While
    End Sub

    ''' <summary>
    ''' XmlSerializer needs the public parameterless constructor and public fields to store and
    ''' restore this type.
    ''' </summary>
    Public Class Pair
        Public LockInfo As LockInfo
        Public [DateTime] As Date
        Public Sub New()
        End Sub
        Public Sub New(li As LockInfo, dt As Date)
            LockInfo = li
            [DateTime] = dt
        End Sub
    End Class

#End Region

    Friend Function GetFullPath() As String
        Return fileSystemInfo.FullName.TrimEnd(IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' With root "D:\dav", "D:\dav\a\b.txt" gives "a/b.txt" and the root gives "". Under a
    ''' subfolder the root maps to subFolderPath, which GetProperties relies on to detect the root.
    ''' </summary>
    Friend Function GetHierarchyPath() As String
        Dim folderPos As Integer = repositoryPath.Length

        ' Get the last item on url path
        If GetFullPath().Length > folderPos Then
            ' Skips the backslash that follows the repository path.
            folderPos += 1
        End If
        writeMessage("GetHierarchyPath Me.GetFullPath: " & GetFullPath())

        Dim s As String = GetFullPath().Remove(0, folderPos).Replace("\"c, "/"c)
        Dim u As New Utilities
        If subFolderPath.Length > 0 Then
            If s.Length > 0 Then
                s = u.EndsWith(subFolderPath, "/") + s
            Else
                s = subFolderPath
            End If
        End If
        Return s
    End Function

    ' Serializes an object of type List(Of Property) or List(Of Pair).
    Friend Shared Function Serialize(list As Object) As String
        If list Is Nothing Then
            Throw New ArgumentNullException("list")
        End If

        ' The runtime type decides the XML root element, so Deserialize must be given the same
        ' list type that was written.
        Dim ser As New XmlSerializer(list.GetType())
        Dim sb As New System.Text.StringBuilder()
        Using writer As New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
            ser.Serialize(writer, list)
            Return sb.ToString()
        End Using
    End Function

    ' Deserializes an object of the given type.
    Friend Shared Function Deserialize(xmlString As String, targetType As Type) As Object
        ' Empty text and malformed XML both return Nothing instead of throwing; callers treat
        ' Nothing as no stored data.
        If String.IsNullOrEmpty(xmlString) Then
            Return Nothing
        End If

        Try

            Using reader As New StringReader(xmlString)
                Dim ser As New XmlSerializer(targetType)
                Return ser.Deserialize(reader)
            End Using
        Catch ex As Exception
            Common.writeMessage(ex.ToString, Nothing, LogLevel.ERROR)
            Common.writeMessage("Invalid XML from NTFS stream:", Nothing, LogLevel.DEBUG)
            Common.writeMessage(xmlString, Nothing, LogLevel.DEBUG)
            Common.writeMessage("End of XML", Nothing, LogLevel.DEBUG)
            Return Nothing
        End Try
    End Function

    ' Returns the text stored in the alternate stream named streamName or null.
    Protected Function GetAlternateStreamText(streamName As String) As String
        Dim streamText As String = Nothing
        ' A missing stream surfaces as Win32Exception and yields Nothing; other exceptions reach
        ' the caller.
        Try
            Dim nf As New NtfsStreamsEngine.AlternateDataStreamInfo(Me.fileSystemInfo.FullName, streamName)
            Using sr As StreamReader = nf.OpenText()
                streamText = sr.ReadToEnd()
            End Using
        Catch ex As Win32Exception
            ' Alternate data stream does not exist.
        End Try
        Return streamText
    End Function


    ' Removes an existing alternate stream and rewrites it with new content.
    Protected Shared Sub RewriteStream(filePath As String, streamName As String, newContent As String)
        ' The stream is deleted before being recreated; passing Nothing leaves it deleted.
        Dim nf As New NtfsStreamsEngine.AlternateDataStreamInfo(filePath, streamName)

        ' Remove existing alternate stream.
        nf.Delete()

        If newContent IsNot Nothing Then
            ' Recreates the alternate stream and copies to it new content.
            Using stream As FileStream = nf.OpenWrite()
                ' Encoding.UTF8.GetBytes writes no byte order mark.
                Dim propsBytes() As Byte = Encoding.UTF8.GetBytes(newContent)
                stream.Write(propsBytes, 0, propsBytes.Length)
            End Using
        End If
    End Sub


    Protected Sub RewriteStream(streamName As String, newContent As String)
        RewriteStream(Me.fileSystemInfo.FullName, streamName, newContent)
    End Sub

    ' Indicates whether client provided a lock token
    Friend ReadOnly Property ClientHasToken() As Boolean

        Get
            ' Get all active locks of the item.
            Dim lockInfos() As LockInfo = Me.ActiveLocks

            ' Return true if no lock has been set. There is no need to do additional checks.
            If lockInfos.Length = 0 Then
                ' Any single matching token is enough. Only this item's own locks are compared.
                Return True
            End If

            ' Get the list of lock tokens provided by the client.
            Dim lockTokens As System.Collections.Specialized.StringCollection = engine.Request.ClientLockTokens
            For Each clientLockToken As String In lockTokens

                For i As Integer = 0 To lockInfos.Length - 1

                    If clientLockToken = lockInfos(i).Token Then
                        Return True
                    End If
                Next
            Next

            ' Item has at least one lock and client did not provide at least
            ' one lock token of ancestor. User does not have 'write' permissions.
            Return False
        End Get
    End Property

    Protected Function ItemHasLock(skipShared As Boolean) As Boolean
        Dim locks() As LockInfo = Me.ActiveLocks
        If locks.Length = 0 Then
            Return False
        End If
        Dim sharedLocks As Boolean = True
        For Each activeLock As LockInfo In locks
            If Not activeLock.Shared Then
                sharedLocks = False
                Exit For
            End If
        Next
        ' With skipShared True, the result is True only if some lock is exclusive. With skipShared
        ' False, any lock counts.
        Return (Not skipShared OrElse Not sharedLocks)
    End Function

End Class
