' Stand-in for the ITHit WebDAV engine's logger (ITHit.WebDAV.Logger): a small working replacement written from this project's callers.
Imports System.Text

Namespace Global.ITHit.WebDAV.Logger

    Public Enum LogLevel
        All = 0
        Debug = 1
        Info = 2
        Warn = 3
        [Error] = 4
        Fatal = 5
        Off = 6
    End Enum

    ''' <summary>Appends "LEVEL text" lines to LogFile when the level is at or above Level; rolls the file at 5 MB to .1 .. .MaxBackups.</summary>
    Public Class FileLogger
        Private Shared ReadOnly gate As New Object()
        Private Const MaxSize As Long = 5L * 1024 * 1024

        Public Shared Property Level As LogLevel = LogLevel.Info
        Public Shared Property LogFile As String = ""
        Public Shared Property MaxBackups As Integer = 10

        Public Shared Sub WriteMessage(text As String, level As LogLevel)
            Dim file As String = LogFile
            If String.IsNullOrEmpty(file) OrElse FileLogger.Level = LogLevel.Off OrElse level = LogLevel.Off OrElse level < FileLogger.Level Then Return
            SyncLock gate
                Try
                    Dim fi As New FileInfo(file)
                    If fi.Exists AndAlso fi.Length > MaxSize Then Roll(file)
                    IO.File.AppendAllText(file, level.ToString().ToUpperInvariant() & " " & text & Environment.NewLine, Encoding.UTF8)
                Catch
                    ' Logging never breaks a request.
                End Try
            End SyncLock
        End Sub

        Private Shared Sub Roll(file As String)
            Dim n As Integer = MaxBackups
            If n <= 0 Then
                IO.File.Delete(file)
                Return
            End If
            If IO.File.Exists(file & "." & n) Then IO.File.Delete(file & "." & n)
            For i As Integer = n - 1 To 1 Step -1
                If IO.File.Exists(file & "." & i) Then IO.File.Move(file & "." & i, file & "." & (i + 1))
            Next
            IO.File.Move(file, file & ".1")
        End Sub
    End Class
End Namespace
