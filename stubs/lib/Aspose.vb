' Stand-in for Aspose.Pdf (License, Facades.PdfConverter): written from this project's callers.
' No licence file is made: SetLicense always refuses, so PDF page images stop there.

Namespace Global.Aspose.Pdf
    Public Class License
        Public Sub SetLicense(licenseName As String)
            Throw New InvalidOperationException("Aspose.Pdf licence refused by the stand-in: no licence is available (" & licenseName & ").")
        End Sub
    End Class
End Namespace

Namespace Global.Aspose.Pdf.Facades
    ''' <summary>Plain stand-in: converts nothing (it is never reached past the licence).</summary>
    Public Class PdfConverter
        Public Sub BindPdf(path As String)
        End Sub
        Public Sub DoConvert()
        End Sub
        Public Function HasNextImage() As Boolean
            Return False
        End Function
        Public Sub GetNextImage(path As String, format As System.Drawing.Imaging.ImageFormat)
            Throw New InvalidOperationException("No page image: the PdfConverter stand-in renders nothing.")
        End Sub
        Public Sub Close()
        End Sub
    End Class
End Namespace
