' Stand-in for FluorineFx's ASObject (com.TheSilentGroup.Fluorine): a plain case-sensitive Hashtable, written from this project's callers.

Namespace Global.com.TheSilentGroup.Fluorine
    ''' <summary>A name/value object: a Hashtable (case-sensitive keys; a missing key reads as Nothing).</summary>
    <Serializable>
    Public Class ASObject
        Inherits Hashtable
        Public Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace

Namespace Global.com.TheSilentGroup.Fluorine.Conversion
    ''' <summary>Placeholder so that "Imports com.TheSilentGroup.Fluorine.Conversion" resolves; the project uses nothing here.</summary>
    Public NotInheritable Class ConversionPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace
