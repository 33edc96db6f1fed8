' Stand-in for FluorineFx's ASObject (com.TheSilentGroup.Fluorine): a plain case-sensitive Hashtable, written from this project's callers.

Namespace Global.com.TheSilentGroup.Fluorine
    ''' <summary>A name/value object: a Hashtable (case-sensitive keys; a missing key reads as Nothing).</summary>
    Public Class ASObject
        Inherits Hashtable
    End Class
End Namespace
