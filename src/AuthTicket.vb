Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Tickets read in DB mode. A v2 ticket is "v2." + Base64Url(JSON payload) + "." +
''' Base64Url(HMAC-SHA256 of the text before the second dot, keyed with the AuthTicketSecret
''' setting). The payload holds uk (user key), ck (company key), scope, exp (Unix seconds, UTC)
''' and extra (a bound path, may be empty).
''' </summary>
Public Class AuthTicket
    Private Const PREFIX As String = "v2."

    Public Class Claims
        Public UserKey As Long
        Public CompanyKey As Long
        Public Scope As String = ""
        Public Extra As String = ""
    End Class

    Public Shared Function IsV2(token As String) As Boolean
        Return token IsNot Nothing AndAlso token.StartsWith(PREFIX)
    End Function

    ''' <summary>
    ''' True, with claims filled, when the signature is right, the ticket has not expired and its
    ''' scope is one of the comma-separated scopes.
    ''' </summary>
    Public Shared Function TryParseV2(token As String, scopes As String, ByRef claims As Claims) As Boolean
        Try
            Dim u As New Utilities
            Dim secret As String = u.GetAppSetting("AuthTicketSecret")
            If secret.Length = 0 OrElse Not IsV2(token) Then Return False
            Dim parts() As String = token.Split("."c)
            If parts.Length <> 3 Then Return False
            Dim signature As Byte()
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(secret))
                signature = hmac.ComputeHash(Encoding.UTF8.GetBytes(parts(0) & "." & parts(1)))
            End Using
            Dim given As Byte() = fromBase64Url(parts(2))
            If given.Length <> signature.Length Then Return False
            Dim diff As Integer = 0
            For i As Integer = 0 To signature.Length - 1
                diff = diff Or (given(i) Xor signature(i))
            Next
            If diff <> 0 Then Return False

            Dim payload As JObject = JObject.Parse(Encoding.UTF8.GetString(fromBase64Url(parts(1))))
            Dim expires As Long = u.OverrideBlank(CStr(payload("exp")), CLng(0), "")
            If DateTimeOffset.UtcNow.ToUnixTimeSeconds() >= expires Then Return False
            Dim scope As String = u.OverrideBlank(CStr(payload("scope")))
            If Not scopes.Split(","c).Any(Function(s) s.Trim() = scope) Then Return False

            claims = New Claims With {
                .UserKey = u.OverrideBlank(CStr(payload("uk")), CLng(0), ""),
                .CompanyKey = u.OverrideBlank(CStr(payload("ck")), CLng(0), ""),
                .Scope = scope,
                .Extra = u.OverrideBlank(CStr(payload("extra")))}
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function fromBase64Url(text As String) As Byte()
        text = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(text.PadRight(text.Length + (4 - text.Length Mod 4) Mod 4, "="c))
    End Function

    ''' <summary>
    ''' True for a stamp (UTC ticks) within 15 minutes of the current UTC time, the window a freshly
    ''' minted ticket is given.
    ''' </summary>
    Public Shared Function IsServerStamp(ts As Long) As Boolean
        Return Math.Abs(DateTime.UtcNow.Ticks - ts) <= TimeSpan.FromMinutes(15).Ticks
    End Function

    ''' <summary>
    ''' Old-format tickets are accepted until the AuthTicketLegacyUntil date (inclusive); with no
    ''' date set they are accepted.
    ''' </summary>
    Public Shared Function LegacyAllowed(kind As String, userKey As Long, companyKey As Long) As Boolean
        Dim u As New Utilities
        Dim untilText As String = u.GetAppSetting("AuthTicketLegacyUntil")
        If untilText.Length = 0 Then Return True
        Dim untilDate As Date
        If Not Date.TryParse(untilText, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, untilDate) Then Return False
        Return DateTime.UtcNow.Date <= untilDate.Date
    End Function

End Class
