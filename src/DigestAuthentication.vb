Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports com.TheSilentGroup.Fluorine
Imports ITHit.WebDAV.Logger

''' <summary>
''' HTTP Digest login (RFC 2617, MD5, qop auth). Without a valid Authorization header the request
''' is answered 401 with a challenge; the nonces issued are kept in the application state. DB mode
''' checks the response against the user row, web mode hands the header to the service.
''' </summary>
Public Class DigestAuthentication
    ''' <summary>
    ''' The challenge sends this realm, but expectedResponse hashes whatever realm the client sends
    ''' back.
    ''' </summary>
    Private Const REALM As String = "DORLEMEX WebDAV"
    ''' <summary>
    ''' Each nonce stays valid for this many minutes after its challenge, whatever requests use it
    ''' in that time.
    ''' </summary>
    Private Const NONCE_MINUTES As Integer = 60
    Private u As New Utilities
    Private request As HttpRequest
    Private response As HttpResponse
    Private application As HttpApplicationState
    ''' <summary>
    ''' checked makes check and any challenge run once per instance; later reads of authenticated
    ''' return _authenticated.
    ''' </summary>
    Private checked As Boolean = False
    Private _authenticated As Boolean = False

    ''' <summary>
    ''' check reads the mode from this object and then fetches the user row or verifies through it,
    ''' so it must be set before authenticated is first read.
    ''' </summary>
    Public DORLEMEX As DORLEMEXInterface
    Public userKey As Long
    Public companyKey As Long
    ''' <summary>
    ''' This is filled only in web mode, from the service's callback field.
    ''' </summary>
    Public callbackTicket As String = ""

    Public Sub New(request As HttpRequest, response As HttpResponse, application As HttpApplicationState)
        Me.request = request
        Me.response = response
        Me.application = application
    End Sub

    ''' <summary>
    ''' On the first read a failed check also writes the 401 challenge; further reads on the same
    ''' instance do not challenge again.
    ''' </summary>
    Public ReadOnly Property authenticated As Boolean
        Get
            If Not checked Then
                checked = True
                _authenticated = check()
                If Not _authenticated Then challenge()
            End If
            Return _authenticated
        End Get
    End Property

    Private Function check() As Boolean
        Dim header As String = u.OverrideBlank(request.Headers("Authorization"))
        ' The scheme is matched case-insensitively, and Substring(7) drops "Digest " with its
        ' space.
        If Not header.StartsWith("Digest ", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim fields As Dictionary(Of String, String) = parseHeader(header.Substring(7))
        ' Only these three fields are required; realm, uri, nc and cnonce fall back to "" through
        ' getField.
        If Not fields.ContainsKey("username") OrElse Not fields.ContainsKey("nonce") OrElse Not fields.ContainsKey("response") Then Return False
        If Not nonceIsValid(fields("nonce")) Then
            Common.writeMessage("Digest: unknown or stale nonce", DORLEMEX)
            Return False
        End If

        If DORLEMEX.isDBMode Then
            Dim row As ASObject = DORLEMEX.getUserRow(fields("username"))
            If row("Password") Is Nothing Then Return False
            Dim password As String = u.Decrypt(u.OverrideBlank(row("Password")), True)
            ' md5Hex returns lowercase hex, so the client's response is lowercased before the
            ' compare.
            If expectedResponse(fields, password, request.HttpMethod) <> fields("response").ToLower Then Return False
            ' A blank or DBNull key becomes 0.
            userKey = u.OverrideBlank(row("UserKey"), CLng(0), "")
            companyKey = u.OverrideBlank(row("CompanyKey"), CLng(0), "")
            Return True
        End If

        ' Web mode passes the raw header and the HTTP method, and the service decides.
        Dim resp As ASObject = DORLEMEX.verifyDigest(header, request.HttpMethod)
        ' A blank authenticated value becomes False.
        If resp Is Nothing OrElse Not u.OverrideBlank(resp("authenticated"), False, "") Then Return False
        userKey = u.OverrideBlank(resp("userKey"), CLng(0), "")
        companyKey = u.OverrideBlank(resp("companyKey"), CLng(0), "")
        callbackTicket = u.OverrideBlank(resp("callback"))
        Return True
    End Function

    Private Function expectedResponse(fields As Dictionary(Of String, String), password As String, method As String) As String
        Dim ha1 As String = md5Hex(fields("username") & ":" & getField(fields, "realm") & ":" & password)
        Dim ha2 As String = md5Hex(method & ":" & getField(fields, "uri"))
        ' With qop the response is MD5(HA1:nonce:nc:cnonce:qop:HA2); without it, the shorter
        ' MD5(HA1:nonce:HA2) is used.
        If fields.ContainsKey("qop") Then
            Return md5Hex(ha1 & ":" & fields("nonce") & ":" & getField(fields, "nc") & ":" & getField(fields, "cnonce") & ":" & fields("qop") & ":" & ha2)
        End If
        Return md5Hex(ha1 & ":" & fields("nonce") & ":" & ha2)
    End Function

    Private Function getField(fields As Dictionary(Of String, String), name As String) As String
        Return If(fields.ContainsKey(name), fields(name), "")
    End Function

    Private Shared Function md5Hex(value As String) As String
        Using md5 As New MD5CryptoServiceProvider
            ' BitConverter gives "AB-12-…"; removing dashes and lowercasing gives 32 hex
            ' characters, such as "ab12…".
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(value))).Replace("-", "").ToLower
        End Using
    End Function

    ''' <summary>
    ''' Splits name=value and name="value" pairs separated by commas.
    ''' </summary>
    Private Shared Function parseHeader(text As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A quoted value may hold commas, while an unquoted one stops at a comma or whitespace.
        ' For example, nc=00000001, qop="auth" gives nc→00000001 and qop→auth. A repeated name
        ' keeps its last value, and keys are case-insensitive.
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(text, "(\w+)\s*=\s*(?:""([^""]*)""|([^,\s]*))")
            fields(m.Groups(1).Value) = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
        Next
        Return fields
    End Function

    Private Function nonces() As Hashtable
        application.Lock()
        Try
            ' The table is created once under the application lock. The synchronized wrapper lets
            ' requests add and read nonces at the same time.
            If application("DigestNonces") Is Nothing Then application("DigestNonces") = Hashtable.Synchronized(New Hashtable)
            Return application("DigestNonces")
        Finally
            application.UnLock()
        End Try
    End Function

    Private Function nonceIsValid(nonce As String) As Boolean
        ' An unknown nonce gives Nothing and fails. A known one passes only until its stored UTC
        ' expiry.
        Dim expires As Object = nonces()(nonce)
        Return expires IsNot Nothing AndAlso CDate(expires) > DateTime.UtcNow
    End Function

    Private Sub challenge()
        Dim list As Hashtable = nonces()
        ' Expired nonces are purged on each challenge. The keys are copied first so removing
        ' entries does not break the enumeration, and the lock keeps other writers out meanwhile.
        SyncLock list.SyncRoot
            For Each key As Object In New ArrayList(list.Keys)
                If CDate(list(key)) <= DateTime.UtcNow Then list.Remove(key)
            Next
        End SyncLock
        ' The "N" format gives 32 hex digits with no dashes.
        Dim nonce As String = Guid.NewGuid().ToString("N")
        list(nonce) = DateTime.UtcNow.AddMinutes(NONCE_MINUTES)
        response.StatusCode = 401
        response.AppendHeader("WWW-Authenticate", "Digest realm=""" & REALM & """, qop=""auth"", nonce=""" & nonce & """, opaque=""" & Guid.NewGuid().ToString("N") & """, algorithm=MD5")
    End Sub

End Class
