' Stand-in for the WebsitesScreenshot browser renderer (a licensed component): written from this project's callers.
' No licence key is made or checked: every capture answers LicenseRefused.

Namespace Global.WebsitesScreenshot
    Public Class WebsitesScreenshot
        Implements IDisposable

        Public Enum Result
            Captured = 0
            Failed = 1
            Timeout = 2
            LicenseRefused = 3
        End Enum

        Private ReadOnly _key As String

        Public Sub New(key As String)
            _key = key
        End Sub

        Public Function CaptureWebpage(url As String) As Result
            Return Result.LicenseRefused
        End Function

        Public Sub SaveImage(path As String)
            Throw New InvalidOperationException("Nothing was captured: the WebsitesScreenshot stand-in refuses every capture.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
