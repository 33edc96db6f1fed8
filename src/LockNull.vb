' Represents a placeholder item that exists only because of a lock, so it refuses copy, move,
' delete and property updates with a not-allowed response. Converting it to a folder or a resource
' needs only the lock check inherited from HierarchyItem. The conversion methods return Created
' without touching the file system in this class.
Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Server.Response
Imports System.IO

Public Class LockNull
    Inherits HierarchyItem
    Implements ILockNull

    Public Sub New(fileSystemInfo As FileSystemInfo, engine As WDEngine)
        MyBase.New(fileSystemInfo, engine)
    End Sub

    Public Overrides Function CopyTo(folder As IFolder, destName As String, deep As Boolean) As WebDAVResponse
        Return New NotAllowedResponse()
    End Function

    Public Overrides Function MoveTo(folder As IFolder, destName As String) As WebDAVResponse
        Return New NotAllowedResponse()
    End Function

    Public Overrides Function UpdateProperties(setProps() As [Property], delProps() As [Property]) As WebDAVResponse
        Return New NotAllowedResponse()
    End Function

    Public Function ConvertToFolder() As WebDAVResponse Implements ILockNull.ConvertToFolder
        ' ClientHasToken is true when the item has no active lock or the request carries one of
        ' its tokens; otherwise Locked is returned.
        If Not ClientHasToken Then
            Return New LockedResponse()
        End If
        Return New CreatedResponse()
    End Function

    Public Function ConvertToResource() As WebDAVResponse Implements ILockNull.ConvertToResource
        If Not ClientHasToken Then
            Return New LockedResponse()
        End If
        Return New CreatedResponse()
    End Function

    Public Overrides Function Delete() As WebDAVResponse
        Return New NotAllowedResponse()
    End Function

End Class
