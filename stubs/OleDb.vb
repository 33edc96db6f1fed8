' Stand-in for the Windows Indexing Service reached through OleDb ("Provider=MSIDXS.1"), compiled
' into the project so that it wins over System.Data's OleDb (not implemented on Mono). It runs the
' query's SCOPE('DEEP TRAVERSAL OF "folder"', ...) (a quote in a quoted text doubled), FREETEXT, CONTAINS and FileName LIKE terms
' over the files on disk and returns the selected columns Path, FileName, Write and Size.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Public ReadOnly ConnectionString As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Open does nothing in this stub, unlike System.Data's OleDbConnection, which connects to
        ''' the provider named in the connection string.
        ''' </summary>
        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly query As String

        ''' <summary>
        ''' The connection argument is ignored here; System.Data's OleDbCommand keeps it, and its
        ''' ExecuteReader throws when that connection is not open.
        ''' </summary>
        Public Sub New(query As String, connection As OleDbConnection)
            Me.query = query
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim scopes As MatchCollection = Regex.Matches(query, "'DEEP TRAVERSAL OF ""((?:[^""']|'')*)""'", RegexOptions.IgnoreCase)
            Dim freeText As Match = Regex.Match(query, "FREETEXT\('((?:[^']|'')*)'\)", RegexOptions.IgnoreCase)
            Dim contains As Match = Regex.Match(query, "CONTAINS\('""((?:[^""'])*)\*?""'\)", RegexOptions.IgnoreCase)
            Dim nameLike As Match = Regex.Match(query, "FileName LIKE '%((?:[^']|'')*)%'", RegexOptions.IgnoreCase)
            Dim words() As String = unquote(freeText).ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim prefix As String = unquote(contains).TrimEnd("*"c).ToLower()
            Dim namePart As String = unquote(nameLike).ToLower()

            Dim rows As New List(Of Object())
            For Each scope As Match In scopes
                Dim root As String = scope.Groups(1).Value.Replace("''", "'")
                Dim dir As String = root.Replace("\", "/")
                If Not Directory.Exists(dir) Then Continue For
                For Each file As String In Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
                    Dim info As New FileInfo(file)
                    Dim found As Boolean = (nameLike.Success AndAlso info.Name.ToLower().Contains(namePart))
                    If Not found AndAlso (words.Length > 0 OrElse prefix.Length > 0) Then
                        Dim content As String = IO.File.ReadAllText(file).ToLower()
                        Dim contentWords() As String = Regex.Split(content, "\W+")
                        found = words.Any(Function(w) contentWords.Contains(w)) OrElse (prefix.Length > 0 AndAlso contentWords.Any(Function(w) w.StartsWith(prefix)))
                    End If
                    If found Then
                        Dim relative As String = info.FullName.Substring(Path.GetFullPath(dir).TrimEnd("/"c).Length).TrimStart("/"c).Replace("/", "\")
                        rows.Add(New Object() {root.TrimEnd("\"c) & "\" & relative, info.Name, info.LastWriteTimeUtc, info.Length})
                    End If
                Next
            Next
            Return New OleDbDataReader(rows)
        End Function

        Private Shared Function unquote(m As Match) As String
            Return If(m.Success, m.Groups(1).Value.Replace("''", "'"), "")
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly rows As List(Of Object())
        Private index As Integer = -1

        Friend Sub New(rows As List(Of Object()))
            Me.rows = rows
        End Sub

        Public Function Read() As Boolean
            index += 1
            Return index < rows.Count
        End Function

        ''' <summary>
        ''' Always 4 in this stub, whatever the query selects; System.Data reports the result's own
        ''' column count.
        ''' </summary>
        Public ReadOnly Property FieldCount As Integer
            Get
                Return 4
            End Get
        End Property

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return rows(index)(i)
            End Get
        End Property
    End Class

End Namespace
