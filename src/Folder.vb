Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Server.Response
Imports ITHit.WebDAV.Logger
Imports System.IO
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Diagnostics

''' <summary>
''' A directory-backed WebDAV folder. Listings are filtered at the main project folder. Create, copy
''' and move check the per-company path rules, and copy, move and delete keep the security records
''' in step.
''' </summary>
Public Class Folder
    Inherits HierarchyItem
    Implements IFolder, IFolderLock

    Private DORLEMEX As DORLEMEXInterface

    ' Constructor.
    Public Sub New(directory As IO.DirectoryInfo, engine As WDEngine)
        MyBase.New(directory, engine)

        Me.DORLEMEX = engine.DORLEMEX
    End Sub

    ''' <summary>
    ''' Returns all folders and files that currently exist in the directory.
    ''' Does not include subdirectories.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Children As IHierarchyItem() Implements IFolder.Children
        Get
            Dim resultList As New List(Of IHierarchyItem)

            Dim directoryInfo As DirectoryInfo = Me.fileSystemInfo

            Dim u As New Utilities
            ' Both sides get a trailing backslash and are lowercased, so C:\Dav and c:\dav\ match.
            Dim isMainProjectFolder As Boolean = (u.EndsWith(directoryInfo.FullName, IO.Path.DirectorySeparatorChar).ToLower = u.EndsWith(IO.Path.GetFullPath(Common.DAVFilePath(DORLEMEX)), IO.Path.DirectorySeparatorChar).ToLower)

            For Each fsi As FileSystemInfo In directoryInfo.GetFileSystemInfos()

                If TypeOf fsi Is IO.DirectoryInfo Then
                    ' Under the main project folder, only the active and archive folders are
                    ' listed unless the company is open. Files there are always hidden, whatever
                    ' the company.
                    If isMainProjectFolder And Not Common.isOpenCompany(DORLEMEX.companyKey) Then
                        'we don't want to display any other folders under the main project folder except active and archive
                        If (fsi.Name.ToLower = Common.ACTIVE_FOLDER.ToLower Or fsi.Name.ToLower = Common.ARCHIVE_FOLDER) Then
                            resultList.Add(New Folder(fsi, engine))
                        End If
                    Else
                        resultList.Add(New Folder(fsi, engine))
                    End If
                Else
                    'we don't want to display any files under the main project folder
                    If Not isMainProjectFolder Then
                        resultList.Add(New Resource(fsi, engine))
                    End If

                End If
            Next

            Return resultList.ToArray()
        End Get
    End Property


    ''' <summary>
    ''' Creates new resource in the current folder. 
    ''' </summary>
    ''' <param name="name">New resource name.</param>
    ''' <returns></returns>
    Public Function CreateResource(name As String) As WebDAVResponse Implements IFolder.CreateResource

        ' This is checked before any disk change.
        If ClientHasToken = False Then
            Return New LockedResponse
        End If

        If Not isChildName(name) Then
            Return New NotAllowedResponse
        End If

        writeMessage("CreateResource fileSystemInfo.FullName: " & Me.fileSystemInfo.FullName, LogLevel.Debug)
        Dim fileName As String = IO.Path.Combine(Me.fileSystemInfo.FullName, name)
        writeMessage("CreateResource fileName: " & fileName, LogLevel.Debug)
        ' FileMode.CreateNew throws if the file already exists, so an existing file is never
        ' truncated here.
        Dim stream As FileStream = New FileStream(fileName, FileMode.CreateNew)
        stream.Close()
      
        Return New CreatedResponse()
    End Function

    ''' <summary>
    ''' Creates new folder inside the current folder. 
    ''' </summary>
    ''' <param name="name">New folder name.</param>
    ''' <returns></returns>
    Public Function CreateFolder(name As String) As WebDAVResponse Implements IFolder.CreateFolder

        If ClientHasToken = False Then
            Return New LockedResponse
        End If

        If Not isChildName(name) Then
            Return New NotAllowedResponse
        End If

        Dim d As IO.DirectoryInfo = Me.fileSystemInfo

        Dim u As New Utilities
        Dim path As String = d.FullName.ToLower
        writeMessage("CreateFolder fullPath: " & path, LogLevel.Debug)
        ' Outside the allowed paths, only four folders may be created, all directly under the DAV
        ' root. archivePath holds the ACTIVE_FOLDER path, and mainArchivePath, attachmentsPath and
        ' reviewsPath hold archive, attachments and reviews. The comparison is lowercase on both
        ' sides.
        If Common.pathIsAllowed(path, DORLEMEX) = False Then
            Dim newFolderPath As String = u.EndsWith(path, IO.Path.DirectorySeparatorChar) & name
            newFolderPath = newFolderPath.ToLower
            writeMessage("CreateFolder newFolderPath: " & newFolderPath, LogLevel.Debug)

            Dim archivePath As String = u.OverrideBlank(u.EndsWith(IO.Path.GetFullPath(Common.DAVFilePath(DORLEMEX)), IO.Path.DirectorySeparatorChar) & Common.ACTIVE_FOLDER).ToLower
            Dim mainArchivePath As String = u.OverrideBlank(u.EndsWith(IO.Path.GetFullPath(Common.DAVFilePath(DORLEMEX)), IO.Path.DirectorySeparatorChar) & "archive").ToLower
            Dim attachmentsPath As String = u.OverrideBlank(u.EndsWith(IO.Path.GetFullPath(Common.DAVFilePath(DORLEMEX)), IO.Path.DirectorySeparatorChar) & "attachments").ToLower
            Dim reviewsPath As String = u.OverrideBlank(u.EndsWith(IO.Path.GetFullPath(Common.DAVFilePath(DORLEMEX)), IO.Path.DirectorySeparatorChar) & "reviews").ToLower
            If newFolderPath = archivePath Or newFolderPath = mainArchivePath Or newFolderPath = attachmentsPath Or newFolderPath = reviewsPath Then
                writeMessage("OK to create the folder: " & newFolderPath, LogLevel.Debug)
            Else
                writeMessage("Not allowed to create the folder: " & newFolderPath, LogLevel.Debug)
                Return New NotAllowedResponse
            End If

        End If
        ' An existing subdirectory is not an error here, so callers get Created for it too.
        d.CreateSubdirectory(name)



        Return New CreatedResponse()
    End Function

    ''' <summary>
    ''' Creates new lock-null resource in the current folder. 
    ''' </summary>
    ''' <param name="name">New resource name.</param>
    ''' <param name="lockInfo">Lock information. Current lock must be applied to a resource.</param>
    ''' <returns></returns>
    Public Function CreateLockNull(name As String, ByRef lockInfo As LockInfo) As WebDAVResponse Implements IFolderLock.CreateLockNull


        If ClientHasToken = False Then
            Return New LockedResponse
        End If

        If Not isChildName(name) Then
            Return New NotAllowedResponse
        End If

        Dim fileName As String = IO.Path.Combine(Me.fileSystemInfo.FullName, name)

        ' This creates an empty file, replacing any file of that name, so the lock has an item to
        ' attach to.
        File.Create(fileName).Close()
        Dim resource As Resource = New Resource(New IO.FileInfo(fileName), engine)

        resource.Lock(lockInfo)

        Return New CreatedResponse()


    End Function

    ''' <summary>
    ''' Deletes current folder with its content. Deletes only locked items if folder contents 
    ''' is not locked by the client. Returns list of locked contents that are not deleted if deletion failed.
    ''' </summary>
    Public Overrides Function Delete() As WebDAVResponse Implements IFolder.Delete

        Dim clientLockTokens = engine.Request.ClientLockTokens
        Dim path As String = fileSystemInfo.FullName

        Dim results As ItemResponse() ' names of resources that can not be deleted. 
        ' This runs before the backup and before anything is removed.
        If Common.deleteIsAllowed(path, DORLEMEX) = False Then
            writeMessage("Returning Not Allowed: FolderClass Delete()", LogLevel.Debug)
            Return New NotAllowedResponse
        End If

        Dim u As New Utilities
        'make a copy of the project's Attachments folder before the project is deleted
        If u.OverrideBlank(u.GetAppSetting("BackupDeletedAttachmentFolder"), False, "") Then
            Try
                ' This is a case-sensitive prefix match against the company's attachment path.
                If path.StartsWith(Common.attachmentFilePath(DORLEMEX.companyKey)) Then
                    Dim attBackupPath As String = u.EndsWith(Common.DAVFilePath(DORLEMEX), "\") & "folderBackup"
                    If u.FolderExists(attBackupPath, True) Then
                        Dim di As New DirectoryInfo(attBackupPath)
                        Dim dest As New Folder(di, engine)
                        ' The deep copy keeps the folder's own name under folderBackup in the DAV
                        ' root.
                        Me.CopyTo(dest, Me.Name, True)
                    End If
                End If
            Catch ex As Exception
                'don't worry if this doesn't work
            End Try
        End If
        ' The list holds only items that could not be deleted.
        results = DeletePartial(Me, clientLockTokens).ToArray()

        If results.Length > 0 Then
            Dim response = New MultistatusResponse()
            response.AddResponses(results)

            ' The security record is removed only if the multistatus still reports success.
            If response.IsSuccess Then
                'delete path in security table
                deleteSecurityPath(GetFullPath())

            End If
            Return response
        Else
            'delete path in security table
            deleteSecurityPath(GetFullPath())
            Return New NoContentResponse()
        End If
    End Function

    ''' <summary>
    ''' Moves current folder to the specified folder with the new name. Can also be used to rename current folder.
    ''' </summary>
    ''' <param name="folder">Destination folder.</param>
    ''' <param name="destName">Destination folder new name.</param>
    ''' <returns></returns>
    Public Overrides Function MoveTo(folder As IFolder, destName As String) As WebDAVResponse Implements IFolder.MoveTo

        If ClientHasToken = False Then
            Return New LockedResponse
        End If

        ' The destination must be a Folder. This conversion throws otherwise.
        Dim f As Folder = folder
        If Not f.isChildName(destName) Then
            Return New NotAllowedResponse
        End If
        'destination path
        Dim destFileName As String = IO.Path.Combine(f.GetFullPath(), destName)
        Dim fileNameDAV = f.GetHierarchyPath + "/" + destName
        Dim path As String = destFileName.ToLower
        writeMessage("Folder MoveTo fullPath: " & path, LogLevel.Debug)
        If Common.pathIsAllowed(path, DORLEMEX) = False Then
            writeMessage("Returning Not Allowed: FolderClass MoveTo()", LogLevel.Debug)
            Return New NotAllowedResponse
        End If

        Dim result As MultistatusResponse = New MultistatusResponse() 'for return result

        Dim copyResult As WebDAVResponse ' names of resources that can not be copied
        Dim di As DirectoryInfo
        'check if the file already exists
        If IO.File.Exists(destFileName) Then
            'if so, delete
            IO.File.Delete(destFileName)
            copyResult = folder.CreateFolder(destName)
            If Not copyResult.IsSuccess Then
                result.AddResponses(New ItemResponse() {New ItemResponse(fileNameDAV, copyResult)})
            End If
        End If

        'check if the folder already exists
        If Not (IO.Directory.Exists(destFileName)) Then
            copyResult = folder.CreateFolder(destName)
            If Not copyResult.IsSuccess Then
                result.AddResponses(New ItemResponse() {New ItemResponse(fileNameDAV, copyResult)})
            End If
        Else
            ' An existing folder is merged into. NoContent counts as success, so the hierarchy is
            ' still moved.
            copyResult = New NoContentResponse()
        End If

        'if we created a new folder, need to move its hierarchy
        If copyResult.IsSuccess Then
            di = TryCast(fileSystemInfo, IO.DirectoryInfo)
            Dim destDirectory As New IO.DirectoryInfo(destFileName)
            ' The records are copied first: moving the source deletes it, and its records with it.
            updateSecurityPath(GetFullPath(), destFileName, True)
            result.AddResponses(MoveFoldersStructure(di, destDirectory))
        End If

        ' Entries exist only for failures.
        If result.Responses.Length > 0 Then
            Return result
        Else
            ' Nothing failed, so copyResult is either Created or NoContent.
            Return copyResult
        End If
    End Function

    ''' <summary>
    ''' Copies current folder to the specified folder with the new name. Can be used to create a new folder.
    ''' </summary>
    ''' <param name="folder">Destination folder.</param>
    ''' <param name="destName">Destination folder new name.</param>
    ''' <param name="deep">True if folder must be copied with its children.</param>
    ''' <returns></returns>
    Public Overrides Function CopyTo(folder As IFolder, destName As String, deep As Boolean) As WebDAVResponse Implements IFolder.CopyTo
        writeMessage("Begin CopyTo", LogLevel.Debug)

        ' A destination that is not a Folder throws ArgumentNullException instead of getting an
        ' error response.
        Dim f As Folder = TryCast(folder, Folder)

        If f Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If Not f.isChildName(destName) Then
            Return New NotAllowedResponse
        End If


        'destination path
        Dim destFileName As String = IO.Path.Combine(f.GetFullPath(), destName)

        'get destfilename in WebDav format
        Dim fileNameDAV As String = ""
        ' If GetHierarchyPath fails, fileNameDAV stays empty. It only labels item responses.
        Try
            fileNameDAV = f.GetHierarchyPath + "/" + destName
        Catch ex As Exception

        End Try

        Dim path As String = destFileName.ToLower
        writeMessage("Folder CopyTo fullPath: " & path, LogLevel.Debug)
        If Common.pathIsAllowed(path, DORLEMEX) = False Then
            writeMessage("Returning Not Allowed: FolderClass CopyTo()", LogLevel.Debug)
            Return New NotAllowedResponse
        End If

        Dim result As MultistatusResponse = New MultistatusResponse() 'for return result

        'get full path to the current destination folder(without destName)
        Dim fullPath As String = GetFullPath()

        'a copy onto self (within the same project path and name) goes through a temp folder
        If copyOntoSelf(fullPath, destFileName) Then

            Dim u As New Utilities
            ' A GUID name keeps concurrent copies apart inside the shared temp directory.
            Dim tempFolder As String = System.Guid.NewGuid().ToString()

            'copy to temp folder first
            'get temp folder path
            Dim tempPath As String = u.GetAppSetting("DAVTempPath")

            'copy from source folder to temp folder
            Dim dir As New DirectoryInfo(u.EndsWith(tempPath, "\"))
            Dim folderToCopy As New Folder(dir, engine)
            ' Copying into a folder inside itself goes through the temp folder, so the copy never
            ' reads its own output.
            Dim tempResult As WebDAVResponse = Me.CopyTo(folderToCopy, tempFolder, True)

            'copy from temp folder to destination folder
            dir = New DirectoryInfo(u.EndsWith(u.EndsWith(tempPath, "\") & tempFolder, "\"))
            folderToCopy = New Folder(dir, engine)
            ' The move deletes the temp folder once everything has moved. What fails is answered.
            If tempResult.IsSuccess Then tempResult = folderToCopy.MoveTo(f, destName)
            If Not tempResult.IsSuccess Then result.AddResponses(If(TryCast(tempResult, MultistatusResponse)?.Responses, {New ItemResponse(fileNameDAV, tempResult)}))
        Else

            Dim di As DirectoryInfo

            'check if the folder already exists
            If Not (IO.Directory.Exists(destFileName)) Then
                ' The folder is created only when missing. Its response is recorded whether or not
                ' it succeeded.
                result.AddResponses(New ItemResponse() {New ItemResponse(fileNameDAV, folder.CreateFolder(destName))})
            End If

            di = TryCast(fileSystemInfo, IO.DirectoryInfo)
            If di IsNot Nothing Then
                ' A deep copy recurses into subfolders. Otherwise only top-level files are copied.
                If deep Then
                    ' If folder is targeted to copy with its child structure.
                    result.AddResponses(CopyFoldersStructure(di, New IO.DirectoryInfo(destFileName)))
                Else
                    ' Else if folder is targeted to copy only the child files.
                    result.AddResponses(CopyAllFilesFromFolder(di, New IO.DirectoryInfo(destFileName)))
                End If
            End If
        End If

        ' isCopy True keeps the original records. They are written only when every item succeeded.
        If result.IsSuccess Then
            'update path in security table and check Projects path is the same if different not call just update debug file
            updateSecurityPath(GetFullPath(), destFileName, True)
        End If

        writeMessage("End copyTo", LogLevel.Debug)
        Return result
    End Function

    ''' <summary>
    ''' The name is accepted only if the resolved child path's parent is exactly this folder,
    ''' compared case-insensitively. With base C:\p, "x" gives C:\p\x and passes, "..\x" gives C:\x
    ''' and fails, and "a\b" has parent C:\p\a and fails.
    ''' </summary>
    Private Function isChildName(name As String) As Boolean
        Dim basePath As String = IO.Path.GetFullPath(Me.fileSystemInfo.FullName).TrimEnd(IO.Path.DirectorySeparatorChar)
        Dim childPath As String = IO.Path.GetFullPath(IO.Path.Combine(basePath & "\", name))
        Dim parentPath As String = IO.Path.GetDirectoryName(childPath)
        Return parentPath IsNot Nothing AndAlso String.Equals(parentPath.TrimEnd(IO.Path.DirectorySeparatorChar), basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only when dest lies under src and both end in the same last non-empty segment, compared
    ''' case-insensitively. Empty segments from trailing backslashes are skipped. C:\p\a to C:\p\a\a
    ''' is true, and C:\p\a to C:\p\a\b is false.
    ''' </summary>
    Private Function copyOntoSelf(src As String, dest As String) As Boolean
        Dim isSelf As Boolean = True
        If dest.ToLower.StartsWith(src.ToLower & IO.Path.DirectorySeparatorChar) = False Then
            isSelf = False
        Else
            'Get last folder names from the two paths, compare them
            Dim srcArray() As String = src.Split(IO.Path.DirectorySeparatorChar)
            Dim destArray() As String = dest.Split(IO.Path.DirectorySeparatorChar)
            Dim i As Integer = srcArray.Length - 1
            Dim element As String
            Dim srcLastFolder As String = ""
            Dim destLastFolder As String = ""
            While i >= 0
                element = srcArray(i)
                If element.Length > 0 Then
                    'found first element from end
                    srcLastFolder = element
                    Exit While
                End If
                i -= 1
            End While
            i = destArray.Length - 1
            While i >= 0
                element = destArray(i)
                If element.Length > 0 Then
                    'found first element from end
                    destLastFolder = element
                    Exit While
                End If
                i -= 1
            End While
            If srcLastFolder.ToLower <> destLastFolder.ToLower Then
                isSelf = False
            End If

        End If

        Return isSelf
    End Function

    ''' <summary>
    ''' Both paths are mapped to project paths with forward slashes. Records are touched only within
    ''' one project number. Errors are logged and never thrown, so the file operation's result
    ''' stands.
    ''' </summary>
    Private Sub updateSecurityPath(originalPath As String, newPath As String, isCopy As Boolean)
        Try

            Dim ppOriginal As ProjectPath = DORLEMEX.getProjectPath(originalPath.Replace("\", "/"))
            Dim ppNew As ProjectPath = DORLEMEX.getProjectPath(newPath.Replace("\", "/"))
            If ppOriginal.projectNumber.ToLower = ppNew.projectNumber.ToLower Then
                writeMessage("About to call updateSecurityPath", LogLevel.Debug)
                DORLEMEX.updateSecurityPath(ppOriginal.projectNumber, ppOriginal.path, ppNew.path, isCopy)
            Else
                writeMessage("Projects are different, will not call updateSecurityPath", LogLevel.Debug)
            End If

        Catch ex As Exception
            writeMessage("Error in updateSecurityPath: " & ex.Message, LogLevel.Debug)
        End Try

    End Sub

    ''' <summary>
    ''' Errors are swallowed silently, so the delete response does not depend on the security store.
    ''' </summary>
    Private Sub deleteSecurityPath(path As String)
        Try

            Dim pp As ProjectPath = DORLEMEX.getProjectPath(path.Replace("\", "/"))
            DORLEMEX.sec.deletePath(pp.projectNumber, pp.path)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Files are copied first, then each subfolder is created through CreateFolder and copied
    ''' recursively. Every item's response is recorded, successes included.
    ''' </summary>
    Private Overloads Function CopyFoldersStructure(sourceFolder As IO.DirectoryInfo, destFolder As IO.DirectoryInfo) As ItemResponse()
        writeMessage("Begin CopyFoldersStructure", LogLevel.Debug)

        Dim resultList = New List(Of ItemResponse)
        Dim directories = sourceFolder.GetDirectories()

        resultList.AddRange(CopyAllFilesFromFolder(sourceFolder, destFolder))

        Dim destinationFolder As Folder = New Folder(destFolder, engine)

        For Each directoryInfo As IO.DirectoryInfo In directories

            'we will validate the folder rule inside CreateFolder
            Dim nextTargetFolder = IO.Path.Combine(destFolder.FullName, directoryInfo.Name)

            Dim DAVfileName = destinationFolder.GetHierarchyPath + "/" + directoryInfo.Name
            resultList.Add(New ItemResponse(DAVfileName, destinationFolder.CreateFolder(directoryInfo.Name)))

            resultList.AddRange(CopyFoldersStructure(directoryInfo, New IO.DirectoryInfo(nextTargetFolder)))
        Next

        writeMessage("End CopyFoldersStructure", LogLevel.Debug)
        Return resultList.ToArray()
    End Function

    Private Overloads Function CopyAllFilesFromFolder(sourceFolder As IO.DirectoryInfo, destFolder As IO.DirectoryInfo) As ItemResponse()
        writeMessage("Begin CopyAllFilesFromFolder", LogLevel.Debug)

        Dim resultList = New List(Of ItemResponse)
        Dim files As IO.FileInfo() = sourceFolder.GetFiles()
        Dim destinationFolder As IFolder = New Folder(destFolder, engine)

        For Each fileInfo As IO.FileInfo In files
            Dim resource = New Resource(fileInfo, engine)
            resultList.Add(New ItemResponse(resource.GetHierarchyPath(), resource.CopyTo(destinationFolder, fileInfo.Name, False)))
        Next

        writeMessage("End CopyAllFilesFromFolder", LogLevel.Debug)
        Return resultList.ToArray()
    End Function

    ''' <summary>
    ''' Files are moved first, then each subfolder is recreated through CreateFolder, so the path
    ''' rules and the lock check apply at every level. Only failures are recorded. The source is
    ''' deleted only when no failure was collected, including failures from nested calls, so a
    ''' partial move leaves the source in place. Subfolders are deleted before their parents because
    ''' of the recursion.
    ''' </summary>
    Private Overloads Function MoveFoldersStructure(sourceFolder As IO.DirectoryInfo, destFolder As IO.DirectoryInfo) As ItemResponse()
        Dim resultList = New List(Of ItemResponse)
        Dim directories = sourceFolder.GetDirectories()

        resultList.AddRange(MoveAllFilesFromFolder(sourceFolder, destFolder))

        Dim destinationFolder As Folder = New Folder(destFolder, engine)

        For Each directoryInfo As IO.DirectoryInfo In directories
            Dim nextTargetFolder = IO.Path.Combine(destFolder.FullName, directoryInfo.Name)

            'we will validate the folder rule inside CreateFolder
            Dim DAVfileName = destinationFolder.GetHierarchyPath + "/" + directoryInfo.Name
            Dim cfResult As WebDAVResponse = destinationFolder.CreateFolder(directoryInfo.Name)
            If Not cfResult.IsSuccess Then resultList.Add(New ItemResponse(DAVfileName, cfResult))

            resultList.AddRange(MoveFoldersStructure(directoryInfo, New IO.DirectoryInfo(nextTargetFolder)))
        Next

        'delete initial folder if all folders structure is moved
        Dim folderMoved As Boolean = True

        For Each item As ItemResponse In resultList
            If Not item.Response.IsSuccess Then
                folderMoved = False
                Exit For
            End If
        Next

        ' Delete also checks deleteIsAllowed and removes the source's security record.
        If folderMoved Then
            Dim f As New Folder(sourceFolder, engine)
            Dim result As WebDAVResponse = f.Delete()
            If Not result.IsSuccess Then
                resultList.Add(New ItemResponse(f.GetHierarchyPath(), result))
            End If
        End If

        Return resultList.ToArray()
    End Function

    ''' <summary>
    ''' Only failed moves are returned, so an empty array means every file moved.
    ''' </summary>
    Private Overloads Function MoveAllFilesFromFolder(sourceFolder As IO.DirectoryInfo, destFolder As IO.DirectoryInfo) As ItemResponse()
        Dim resultList = New List(Of ItemResponse)
        Dim files = sourceFolder.GetFiles()
        Dim destinationFolder As IFolder = New Folder(destFolder, engine)

        For Each fileInfo As IO.FileInfo In files
            Dim resource = New Resource(fileInfo, engine)
            Dim DAVfileName = resource.GetHierarchyPath()
            Dim result As WebDAVResponse = resource.MoveTo(destinationFolder, fileInfo.Name)

            If Not result.IsSuccess Then
                resultList.Add(New ItemResponse(DAVfileName, result))
            End If
        Next

        Return resultList.ToArray()
    End Function

    ' Deletes all locked resources and folders.
    Private Function DeletePartial(folder As Folder, clientLockTokens As StringCollection) As List(Of ItemResponse)
        Dim resultList = New List(Of ItemResponse)

        ' Recursively delete child items.
        For Each item As IHierarchyItem In folder.Children

            Dim subFolder As Folder = TryCast(item, Folder)
            If subFolder IsNot Nothing Then
                ' Delete items from subfolder.
                resultList.AddRange(DeletePartial(subFolder, clientLockTokens))

            Else


                If Not TypeOf item Is Folder Then


                    ' If item is locked by the client - delete it.
                    Dim hierarchyItem As HierarchyItem = item
                    Dim locks = hierarchyItem.ActiveLocks

                    If locks.Length = 0 OrElse ClientHasLocks(locks, clientLockTokens) Then
                        Dim deleteResult As WebDAVResponse = hierarchyItem.Delete()
                        If Not deleteResult.IsSuccess Then resultList.Add(New ItemResponse(hierarchyItem.GetHierarchyPath(), deleteResult))
                    Else
                        resultList.Add(New ItemResponse(hierarchyItem.GetHierarchyPath(), New LockedResponse()))
                    End If
                End If

            End If
        Next

        Dim ls = folder.ActiveLocks
        If ls.Length = 0 OrElse ClientHasLocks(ls, clientLockTokens) Then
            ' If folder is not locked by the client or all resources in folder are locked - delete it.
            If folder.Children.Length = 0 Then folder.fileSystemInfo.Delete()
        Else
            resultList.Add(New ItemResponse(folder.GetHierarchyPath(), New LockedResponse()))
        End If

        Return resultList
    End Function

    ''' <summary>
    ''' True only when each lock has a matching client token. An empty lock array returns True.
    ''' </summary>
    Private Shared Function ClientHasLocks(locks As LockInfo(), clientLockTokens As StringCollection) As Boolean

        For Each lockInfo As LockInfo In locks
            Dim hasLock As Boolean = False

            For Each clientLockToken As String In clientLockTokens
                If clientLockToken = lockInfo.Token Then
                    hasLock = True
                    Exit For
                End If
            Next

            If Not hasLock Then Return False

        Next

        Return True
    End Function


End Class
