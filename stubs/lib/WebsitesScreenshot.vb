' Stand-in for the WebsitesScreenshot browser renderer (a licensed component): written from this project's callers.
' No licence key is made or checked: every capture answers LicenseRefused.

Namespace Global.WebsitesScreenshot
    Public Class WebsitesScreenshot
        Implements IDisposable

        Public Enum Result
            Captured
            LicenseRefused
        End Enum

        Public Sub New(key As String)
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
