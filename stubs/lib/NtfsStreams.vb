' Stand-in for NtfsStreamsEngine (NTFS alternate data streams): a small working replacement written from this project's callers.
' Linux has no NTFS streams, so each stream's text is kept in a store folder outside the served folders:
' appSetting "StreamStorePath", or <temp>/ntfs-streams when blank. File name = SHA1 hex of the item's normalised full path + "." + stream name.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.NtfsStreamsEngine

    Public Class AlternateDataStreamInfo
        Private ReadOnly _file As String

        Public Sub New(path As String, streamName As String)
            _file = IO.Path.Combine(StoreFolder(), KeyOf(path) & "." & SafeName(streamName))
        End Sub

        ''' <summary>The disk file holding this stream's text.</summary>
        Public ReadOnly Property StoreFile As String
            Get
                Return _file
            End Get
        End Property

        Public Shared Function StoreFolder() As String
            Dim p As String = Nothing
            Try
                p = ConfigurationManager.AppSettings("StreamStorePath")
            Catch
            End Try
            If String.IsNullOrWhiteSpace(p) Then
                p = IO.Path.Combine(IO.Path.GetTempPath(), "ntfs-streams")
            ElseIf p.StartsWith("~") AndAlso System.Web.Hosting.HostingEnvironment.IsHosted Then
                p = System.Web.Hosting.HostingEnvironment.MapPath(p)
            End If
            Return p
        End Function

        Private Shared Function KeyOf(path As String) As String
            Dim s As String = If(path, "").Replace("\"c, "/"c)
            While s.Contains("//")
                s = s.Replace("//", "/")
            End While
            If s.Length > 1 Then s = s.TrimEnd("/"c)
            Using sha As SHA1 = SHA1.Create()
                Dim h As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(s))
                Return BitConverter.ToString(h).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        Private Shared Function SafeName(name As String) As String
            Dim s As String = If(name, "")
            For Each c As Char In IO.Path.GetInvalidFileNameChars()
                s = s.Replace(c, "_"c)
            Next
            Return s
        End Function

        ''' <summary>Reads the stream; a missing stream throws Win32Exception (2, file not found).</summary>
        Public Function OpenText() As StreamReader
            If Not File.Exists(_file) Then Throw New Win32Exception(2, "The alternate data stream does not exist.")
            Return New StreamReader(New FileStream(_file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), Encoding.UTF8)
        End Function

        ''' <summary>Creates or truncates the stream for writing.</summary>
        Public Function OpenWrite() As FileStream
            Directory.CreateDirectory(IO.Path.GetDirectoryName(_file))
            Return New FileStream(_file, FileMode.Create, FileAccess.Write, FileShare.Read)
        End Function

        ''' <summary>Removes the stream; nothing happens when it does not exist.</summary>
        Public Sub Delete()
            If File.Exists(_file) Then File.Delete(_file)
        End Sub
    End Class
End Namespace
