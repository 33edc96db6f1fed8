' Stand-in for NtfsStreamsEngine (NTFS alternate data streams): a small working replacement written from this project's callers.
' Linux has no NTFS streams, so each stream is kept in the item itself as the extended attribute "user.<stream name>"
' (libc getxattr, setxattr, removexattr), and it is deleted and moved with the item as NTFS streams are.
' Two differences: Mono's File.Copy copies no extended attributes, so a copy does not carry its properties as a
' Windows copy carries streams; and all of one file's attributes must fit the file system's limit (about 4 KB on ext4).
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Global.NtfsStreamsEngine

    Public Class AlternateDataStreamInfo
        Private ReadOnly _path As String
        Private ReadOnly _name As String

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function getxattr(path As String, name As String, value As Byte(), size As IntPtr) As IntPtr
        End Function

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function setxattr(path As String, name As String, value As Byte(), size As IntPtr, flags As Integer) As Integer
        End Function

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function removexattr(path As String, name As String) As Integer
        End Function

        ''' <summary>Paths may come with "\" as elsewhere under MONO_IOMAP; libc needs "/".</summary>
        Public Sub New(path As String, streamName As String)
            _path = path.Replace("\"c, "/"c)
            _name = "user." & streamName
        End Sub

        ''' <summary>Reads the stream; a missing stream throws Win32Exception.</summary>
        Public Function OpenText() As StreamReader
            Dim size As Long = getxattr(_path, _name, Nothing, IntPtr.Zero).ToInt64()
            If size < 0 Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            Dim value(CInt(size) - 1) As Byte
            size = getxattr(_path, _name, value, New IntPtr(value.Length)).ToInt64()
            If size < 0 Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            Return New StreamReader(New MemoryStream(value, 0, CInt(size)), Encoding.UTF8)
        End Function

        ''' <summary>Returns a stream whose content becomes the attribute when it is closed.</summary>
        Public Function OpenWrite() As FileStream
            Return New AttributeWriter(Me)
        End Function

        ''' <summary>Removes the stream; nothing happens when it does not exist.</summary>
        Public Sub Delete()
            removexattr(_path, _name)
        End Sub

        ''' <summary>As on NTFS, writing a stream of a missing file makes the file, empty.</summary>
        Private Sub Store(value As Byte())
            If Not IO.File.Exists(_path) AndAlso Not Directory.Exists(_path) Then IO.File.Create(_path).Dispose()
            If setxattr(_path, _name, value, New IntPtr(value.Length), 0) <> 0 Then
                Throw New IOException("Cannot store " & _name & " on " & _path, New Win32Exception(Marshal.GetLastWin32Error()))
            End If
        End Sub

        ''' <summary>A temporary file that hands its content to the attribute when it is closed, then goes.</summary>
        Private Class AttributeWriter
            Inherits FileStream
            Private ReadOnly target As AlternateDataStreamInfo

            Public Sub New(target As AlternateDataStreamInfo)
                MyBase.New(IO.Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite)
                Me.target = target
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                Dim file As String = Name
                Try
                    If disposing AndAlso CanRead Then
                        Flush()
                        Dim value(CInt(Length) - 1) As Byte
                        Position = 0
                        Read(value, 0, value.Length)
                        target.Store(value)
                    End If
                Finally
                    MyBase.Dispose(disposing)
                    If disposing Then IO.File.Delete(file)
                End Try
            End Sub
        End Class
    End Class
End Namespace
