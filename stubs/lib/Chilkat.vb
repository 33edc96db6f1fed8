' Stand-in for the Chilkat zip component (Chilkat.Zip, Chilkat.Global): a small working replacement written from this project's callers.
' It zips for real with System.IO.Compression; UnlockBundle answers False (no unlock code is made or checked).
Imports System.IO.Compression

Namespace Global.Chilkat

    Public Class Zip
        Private _zipPath As String
        Private ReadOnly _excluded As New List(Of String)
        Private ReadOnly _entries As New List(Of KeyValuePair(Of String, String)) ' entry name, disk file

        Public Property TempDir As String
        Public Property AppendFromDir As String
        Public Property LastErrorText As String = ""

        ''' <summary>Starts a new zip to be written at this path (used exactly as given).</summary>
        Public Function NewZip(zipPath As String) As Boolean
            _zipPath = zipPath
            _entries.Clear()
            LastErrorText = ""
            Return Not String.IsNullOrEmpty(zipPath)
        End Function

        ''' <summary>Leaves this disk folder (and everything under it) out of AppendFiles.</summary>
        Public Sub ExcludeDir(dirPath As String)
            Dim n As String = Norm(dirPath)
            If n.Length > 0 AndAlso Not _excluded.Contains(n) Then _excluded.Add(n)
        End Sub

        Private Shared Function Norm(p As String) As String
            If p Is Nothing Then Return ""
            Dim s As String = p.Replace("\"c, "/"c)
            While s.Contains("//")
                s = s.Replace("//", "/")
            End While
            Return s.TrimEnd("/"c).ToLowerInvariant()
        End Function

        Private Function IsExcluded(dir As String) As Boolean
            Dim n As String = Norm(dir)
            For Each e As String In _excluded
                If n = e OrElse n.StartsWith(e & "/") Then Return True
            Next
            Return False
        End Function

        ''' <summary>Collects the files under AppendFromDir that match the pattern, skipping excluded folders.</summary>
        Public Function AppendFiles(pattern As String, recurse As Boolean) As Boolean
            Try
                If String.IsNullOrEmpty(AppendFromDir) OrElse Not Directory.Exists(AppendFromDir) Then
                    LastErrorText = "AppendFromDir does not exist: " & AppendFromDir
                    Return False
                End If
                If String.IsNullOrEmpty(pattern) Then pattern = "*"
                Dim root As String = New DirectoryInfo(AppendFromDir).FullName
                Dim pending As New Stack(Of String)
                pending.Push(root)
                While pending.Count > 0
                    Dim dir As String = pending.Pop()
                    If IsExcluded(dir) Then Continue While
                    For Each f As String In Directory.GetFiles(dir, pattern)
                        If _zipPath IsNot Nothing AndAlso Norm(f) = Norm(Path.GetFullPath(_zipPath)) Then Continue For
                        Dim rel As String = f.Substring(root.Length).Replace("\"c, "/"c).TrimStart("/"c)
                        _entries.Add(New KeyValuePair(Of String, String)(rel, f))
                    Next
                    If recurse Then
                        For Each d As String In Directory.GetDirectories(dir)
                            pending.Push(d)
                        Next
                    End If
                End While
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Writes the collected files to the zip path.</summary>
        Public Function WriteZipAndClose() As Boolean
            Try
                If String.IsNullOrEmpty(_zipPath) Then
                    LastErrorText = "NewZip was not called"
                    Return False
                End If
                Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(_zipPath))
                If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                Using fs As New FileStream(_zipPath, FileMode.Create, FileAccess.Write)
                    Using za As New ZipArchive(fs, ZipArchiveMode.Create)
                        For Each kv As KeyValuePair(Of String, String) In _entries
                            Dim entry As ZipArchiveEntry = za.CreateEntry(kv.Key, CompressionLevel.Optimal)
                            entry.LastWriteTime = File.GetLastWriteTime(kv.Value)
                            Using src As New FileStream(kv.Value, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Using dst As Stream = entry.Open()
                                    src.CopyTo(dst)
                                End Using
                            End Using
                        Next
                    End Using
                End Using
                _entries.Clear()
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function
    End Class

    ''' <summary>Library-wide unlock: the stand-in makes and checks no unlock code, so it answers False.</summary>
    Public Class [Global]
        Public Function UnlockBundle(code As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
