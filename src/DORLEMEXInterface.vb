Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Data.SqlClient
Imports ITHit.WebDAV.Logger

''' <summary>
''' Only one of d and wj is created by the constructor, matching the chosen mode, and the
''' methods that branch on isDBMode rely on this. checkVersion creates wj on demand because it
''' always talks to the web service.
''' </summary>
Public Class DORLEMEXInterface

    ''' <summary>
    ''' Lower-cased name of the status folder (the active folder name or "archive") that
    ''' getProjectPath finds in the request path. It stays empty until such a path has been
    ''' parsed, so buildProjectPath and isArchive depend on getProjectPath having run first.
    ''' </summary>
    Public statusFolder As String = ""
    Private Enum ConnectionMode
        DB
        Web
    End Enum
    Private mode As ConnectionMode
    Private d As DAL
    Private ro As New RemoteObjectRequest
    Private wj As HTTP
    Private u As New Utilities
    ''' <summary>
    ''' Project numbers taken from the decrypted ProjectUpdate header by getProjectUpdateHeader
    ''' and searched by projectUpdateValid; Nothing when no usable header was sent.
    ''' </summary>
    Private projectUpdate As String()

    Private _companyKey As Long
    Private _userKey As Long
    Private _sec As New Security(Me)
    ''' <summary>
    ''' Only getProjectPath sets these flags. _isAttachment and _isReview are only ever set to
    ''' True. The Root flags are set together with them and cleared when a later non-empty path
    ''' part follows.
    ''' </summary>
    Private _isAttachment As Boolean = False
    Private _isAttachmentRoot As Boolean = False
    Private _isReview As Boolean = False
    Private _isReviewRoot As Boolean = False

    Public actualContentLength As Long = 0
    Public logKey As Guid

    Private Sub writeMessage(message As String, Optional level As LogLevel = LogLevel.Debug)
        Common.writeMessage(message, Me, level)
    End Sub

    Public Sub New()
        ' A non-empty connection string fixes the instance in DB mode for its whole life;
        ' otherwise every data call goes to the web service at Common.DORLEMEXUrl.
        If Common.connectionString.Length > 0 Then
            mode = ConnectionMode.DB
            d = New DAL
        Else
            mode = ConnectionMode.Web
            wj = New HTTP(Common.DORLEMEXUrl)
        End If
    End Sub

    Public ReadOnly Property isDBMode() As Boolean
        Get
            Return mode = ConnectionMode.DB
        End Get
    End Property

    Public ReadOnly Property companyKey() As Long
        Get
            Return _companyKey
        End Get
    End Property

    Public ReadOnly Property userKey() As Long
        Get
            Return _userKey
        End Get
    End Property

    Public ReadOnly Property sec() As Security
        Get
            Return _sec
        End Get
    End Property

    Public ReadOnly Property isAttachment() As Boolean
        Get
            Return _isAttachment
        End Get
    End Property

    Public ReadOnly Property isAttachmentRoot() As Boolean
        Get
            Return _isAttachmentRoot
        End Get
    End Property

    Public ReadOnly Property isReview() As Boolean
        Get
            Return _isReview
        End Get
    End Property

    Public ReadOnly Property isReviewRoot() As Boolean
        Get
            Return _isReviewRoot
        End Get
    End Property

    Public ReadOnly Property isArchive() As Boolean
        Get
            ' The comparison is exact, which works because getProjectPath stores statusFolder
            ' lower-cased. The value is False until a path containing "archive" has been
            ' parsed.
            Return statusFolder = "archive"
        End Get
    End Property

    ''' <summary>
    ''' Tries the token schemes in order: a ticket verified by the web service (web mode only),
    ''' a v2 signed ticket, then the legacy encrypted ticket. A branch that does not return
    ''' falls through to digest authentication. Every success sets the keys, initialises _sec
    ''' with the parsed project path and reads the ProjectUpdate header. A ticket whose bound
    ''' path or method fails the checks returns False at once, without trying digest.
    ''' </summary>
    Public Function authenticate(ByRef request As HttpRequest, ByRef response As HttpResponse) As Boolean
        ' The token is the first non-blank of the DORLEMEXAuthentication header, the query
        ' value a, and the cookie. Several checks below treat a token that arrived in the
        ' header differently from one found in the query string or cookie.
        Dim authHeader As String = u.OverrideBlank(request.Headers("DORLEMEXAuthentication"), u.OverrideBlank(request.QueryString("a"), u.OverrideBlank(request.Cookies("DORLEMEXAuthentication"))))

        'verify authHeader
        If (authHeader.Length > 0 AndAlso Not isDBMode) Then
            'validate authHeader
            Dim resp As ASObject = verifyTicket(authHeader, u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0)
            ' verifyTicket returns Nothing for a refused or failed verification. In that case
            ' control leaves this If chain and digest authentication is tried instead.
            If (resp IsNot Nothing) Then
                _userKey = u.OverrideBlank(resp("userKey"), CLng(0), "")
                _companyKey = u.OverrideBlank(resp("companyKey"), CLng(0), "")
                ' Missing keys become 0. The service's allAccess value is passed as the last
                ' init argument, and getProjectPath runs here, which also sets statusFolder
                ' and the attachment and review flags.
                _sec.init(_userKey, _companyKey, getProjectPath, u.OverrideBlank(resp("allAccess"), False, ""))
                ' The callback ticket from the service is sent as the a field on every later
                ' web-service call made through wj.
                wj.setTicket(u.OverrideBlank(resp("callback")))
                Dim callBackPath As String = u.OverrideBlank(resp("path"))

                ' A non-empty path binds the ticket to one node. The request path must equal
                ' it exactly, and only read methods may proceed.
                If callBackPath.Length > 0 Then
                    If Not validatePathFromAuth(callBackPath) Then
                        writeMessage("Not authenticated: validatePathFromAuth is false")
                        Return False
                    Else
                        If Not pathTicketAllowsMethod(request, response) Then Return False
                    End If
                End If

                getProjectUpdateHeader(request)
                Return True
            Else
                writeMessage("Ticket refused by Evrebex (verifyTicket)")
            End If

        ElseIf (AuthTicket.IsV2(authHeader)) Then
            Dim v2 As AuthTicket.Claims = Nothing

            ' TryParseV2 fills v2 only when the ticket is valid for one of the listed scopes.
            ' A failed parse logs and falls through to digest authentication.
            If (AuthTicket.TryParseV2(authHeader, "webdav,session,link,webdavserver", v2)) Then
                _userKey = v2.UserKey
                _companyKey = v2.CompanyKey
                ' Only a webdavserver-scoped ticket that arrived in the header gets the
                ' objectTicket flag. The same ticket taken from the query string or cookie
                ' passes False to _sec.init.
                Dim objectTicket As Boolean = (v2.Scope = "webdavserver" AndAlso u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0)
                _sec.init(_userKey, _companyKey, getProjectPath, objectTicket)

                ' Extra holds the path the v2 ticket is bound to, if any.
                If (v2.Extra.Length > 0) Then
                    If (Not validatePathFromAuth(v2.Extra)) Then
                        writeMessage("Not authenticated: validatePathFromAuth is false")
                        Return False
                    Else
                        If (Not pathTicketAllowsMethod(request, response)) Then Return False
                    End If
                End If

                getProjectUpdateHeader(request) 'process any projects written as update (data not sent to db yet)
                Return True
            Else
                writeMessage("v2 ticket refused (signature, expiry or scope)")
            End If

        ElseIf authHeader.Length > 0 Then
            ' Legacy tickets decrypt to fields split on "|". With 4 or 5 fields, arr(1) is the
            ' user key, arr(2) the company key, arr(3) the timestamp and arr(4) an optional
            ' bound path. With 2, 3 or 6 and more fields, the ElseIf layout below applies.
            ' With fewer than 2 fields, digest authentication is tried.
            Dim line As String = u.Decrypt(authHeader, True)
            Dim arr() As String = line.Split("|")
            Dim serverStamp As Boolean = False
            If (arr.Length = 4 OrElse arr.Length = 5) Then
                'validate authHeader
                If u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0 Then
                    'authHeader will continue to date out over time
                    Dim ts As Long = u.OverrideBlank(arr(3), CLng(0), "")
                    ' The stamp is in DateTime ticks and is refused only when it lies more
                    ' than 15 minutes past the current UTC time. For example, a stamp 20
                    ' minutes ahead is refused and one 10 minutes ahead passes. This check
                    ' runs only for header tokens; query string and cookie tokens skip it and
                    ' keep serverStamp False.
                    Dim n As Date = Now
                    n = n.ToUniversalTime
                    n = n.AddMinutes(15)
                    Dim compare As Long = n.Ticks
                    If ts > compare Then
                        writeMessage("Not authenticated: ts > compare")
                        Return False
                    Else
                        ' Whether the stamp is a server stamp decides the last argument of
                        ' _sec.init below.
                        serverStamp = AuthTicket.IsServerStamp(ts)
                    End If
                End If
                _userKey = u.OverrideBlank(arr(1), CLng(0), "")
                _companyKey = u.OverrideBlank(arr(2), CLng(0), "")

                ' A well-formed legacy ticket is still refused when AuthTicket.LegacyAllowed
                ' rejects it for this user and company.
                If Not AuthTicket.LegacyAllowed("v1-webdav", _userKey, _companyKey) Then
                    writeMessage("Not authenticated: old-format ticket after AuthTicketLegacyUntil")
                    Return False
                End If

                _sec.init(_userKey, _companyKey, getProjectPath, serverStamp)

                ' Only the 5-field form carries a bound path.
                If (arr.Length >= 5) Then
                    If (Not validatePathFromAuth(u.OverrideBlank(arr(4)))) Then
                        writeMessage("Not authenticated: validatePathFromAuth is false")
                        Return False
                    Else
                        If (Not pathTicketAllowsMethod(request, response)) Then Return False
                    End If
                End If

                getProjectUpdateHeader(request) 'process any projects written as update (data not sent to db yet)

                Return True
            ElseIf arr.Length >= 2 Then
                'validate authHeader
                If u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0 Then
                    'authHeader will continue to date out over time
                    If arr.Length < 3 Then
                        ' In this layout arr(0) is the user key, arr(1) the company key,
                        ' arr(2) the timestamp and arr(3) a bound path. A 2-field token from
                        ' the header has no timestamp and is refused, while the same token
                        ' from the query string or cookie is accepted.
                        writeMessage("Not authenticated: arr.Length < 3")
                        Return False
                    End If
                    Dim ts As Long = u.OverrideBlank(arr(2), CLng(0), "")
                    Dim n = Now
                    n = n.ToUniversalTime
                    n = n.AddMinutes(15)
                    Dim compare As Long = n.Ticks
                    If ts > compare Then
                        writeMessage("Not authenticated: ts > compare")
                        Return False
                    Else
                        serverStamp = AuthTicket.IsServerStamp(ts)
                    End If
                End If
                _userKey = u.OverrideBlank(arr(0), CLng(0), "")
                _companyKey = u.OverrideBlank(arr(1), CLng(0), "")

                If Not AuthTicket.LegacyAllowed("v1-webdav", _userKey, _companyKey) Then
                    writeMessage("Not authenticated: old-format ticket after AuthTicketLegacyUntil")
                    Return False
                End If

                _sec.init(_userKey, _companyKey, getProjectPath, serverStamp)

                ' Tickets of 4 or 5 fields are taken by the branch above, so a bound path is
                ' read here only from tickets of 6 or more fields.
                If (arr.Length >= 4) Then
                    If (Not validatePathFromAuth(u.OverrideBlank(arr(3)))) Then
                        writeMessage("Not authenticated: validatePathFromAuth is false")
                        Return False
                    Else
                        If (Not pathTicketAllowsMethod(request, response)) Then Return False
                    End If
                End If

                getProjectUpdateHeader(request) 'process any projects written as update (data not sent to db yet)

                Return True
            End If
        End If

        'DIGEST authentication
        Dim d As New DigestAuthentication(request, response, System.Web.HttpContext.Current.Application)
        ' The local d hides the DAL field d for the rest of this method. The digest helper
        ' receives this instance through its DORLEMEX property before authenticated is read.
        d.DORLEMEX = Me
        Dim auth As Boolean = d.authenticated
        If auth Then
            _companyKey = d.companyKey
            _userKey = d.userKey
            ' Digest logins always pass False as the last init argument. In web mode the
            ' helper's callback ticket is then used for later service calls.
            _sec.init(_userKey, _companyKey, getProjectPath(), False)
            If Not isDBMode Then wj.setTicket(d.callbackTicket)
            getProjectUpdateHeader(request) 'process any projects written as update
        Else
            writeMessage("Not authenticated: Digest authentication failed")
        End If
        Return auth
    End Function

    'Verify a raw (non digest) authTicket against Evrebex, and cache the result so the
    'same token is only verified once per short window.
    Private Function verifyTicket(ticket As String, fromHeader As Boolean) As ASObject
        ' The key holds the SHA-256 hex of the ticket rather than the ticket itself, plus "h"
        ' or "q". A header token and the same token from the query string are therefore
        ' verified and cached separately.
        Dim cacheKey As String = "wmjticket:" & sha256Hex(ticket) & ":" & If(fromHeader, "h", "q")
        Dim cached As ASObject = TryCast(HttpRuntime.Cache(cacheKey), ASObject)
        ' A cache hit skips the remote call entirely, so a token stays accepted until its
        ' entry expires.
        If cached IsNot Nothing Then Return cached

        Dim resp As ASObject
        Try
            wj.clearParams()
            wj.addParam("ticket", ticket)
            wj.addParam("fromHeader", fromHeader)
            ' encodeParams True URI-escapes the serialized parameters before they go into the
            ' form body.
            resp = wj.exec("verifyTicket", True)
        Catch ex As Exception
            writeMessage("verifyTicket failed: " + ex.Message, LogLevel.Error)
            Return Nothing
        End Try

        ' Refusals, missing responses and exceptions all return Nothing and are never cached,
        ' so each later request verifies the token again.
        If (resp Is Nothing OrElse Not u.OverrideBlank(resp("authenticated"), False, "")) Then Return Nothing

        'a server build that does not return the callback ticket cannot serve WebDAV traffic -
        'refuse the token rather than cache or run with an empty callback ticket
        If (u.OverrideBlank(resp("callback")).Length = 0) Then
            writeMessage("verifyTicket: Evrebex returned no callback ticket (its build predates WebDAV server 1.0.4.9)", LogLevel.Error)
            Return Nothing
        End If

        'cache for the shorter of the configured ceiling and the server's suggested window
        Dim cacheSeconds As Long = Math.Min(CLng(Common.userTokenExpireMinutes) * 60, u.OverrideBlank(resp("cacheSeconds"), CLng(0), ""))
        ' The lifetime is the smaller of the configured minutes times 60 and the server's
        ' cacheSeconds. For example, 30 minutes gives 1800, and a server value of 300 caches
        ' for 300 seconds. When the server sends 0 or nothing, the result is 0 and nothing is
        ' cached.
        If (cacheSeconds > 0) Then
            HttpRuntime.Cache.Insert(cacheKey, resp, Nothing, DateTime.UtcNow.AddSeconds(cacheSeconds), System.Web.Caching.Cache.NoSlidingExpiration)
        End If

        Return resp
    End Function

    ''' <summary>
    ''' BitConverter yields "AB-CD-..." over the UTF-8 bytes; removing the dashes leaves 64
    ''' upper-case hex characters.
    ''' </summary>
    Private Shared Function sha256Hex(value As String) As String
        Using sha = System.Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(value))).Replace("-", "")
        End Using
    End Function

    'A path-bound ticket only allows reading the node it names (GET, HEAD, PROPFIND);
    'any other method is refused with 403.
    Private Function pathTicketAllowsMethod(ByRef request As HttpRequest, ByRef response As HttpResponse) As Boolean
        ' The method name is upper-cased, so "propfind" also passes. On refusal the 403 is set
        ' on the response here, and authenticate returns False.
        Select Case request.HttpMethod.ToUpper
            Case "GET", "HEAD", "PROPFIND"
                Return True
            Case Else
                response.StatusCode = 403
                writeMessage("Not authenticated: " & request.HttpMethod & " on a path-bound ticket")
                Return False
        End Select
    End Function

    'the request path must match the ticket's embedded path part by part ("~" parts are skipped)
    Private Function validatePathFromAuth(pathFromAuth As String) As Boolean
        ' An empty bound path places no restriction.
        If (pathFromAuth.Length = 0) Then Return True

        ' The app-relative path starts with "~", which is why "~" parts are skipped in the
        ' loop below.
        Dim reqPath As String = getRelativePath()
        writeMessage("validatePathFromAuth: pathFromAuth= " + pathFromAuth)
        writeMessage("validatePathFromAuth: reqPath= " + reqPath)
        reqPath = Common.removeSubFolderPath(Me, reqPath, "/")

        Dim reqParts() As String = reqPath.Split("/")
        Dim ticketParts() As String = pathFromAuth.Split("/")

        Dim ticketIdx As Integer = 0
        Dim i As Integer
        Dim reqPart As String

        ' Example: the request parts are "~", "archive", "C1", "P1" and the ticket is
        ' "archive/C1/P1". The "~" is skipped, three parts match, and ticketIdx ends at 3, the
        ' ticket length, so the result is True. Adding "/x" fails when the fourth part finds
        ' no ticket part left. Stopping at "C1" leaves ticketIdx at 2, below 3, so the result
        ' is False.
        For i = 0 To reqParts.Length - 1
            reqPart = u.OverrideBlank(reqParts(i))
            If reqPart = "~" Then Continue For

            'we've run out of ticket parts but request path has more parts (children) - fail
            If ticketIdx >= ticketParts.Length Then
                Return False
            End If

            ' Parts match case-insensitively, either as they are or with "+" read as a space.
            ' Empty parts are not skipped, so a trailing "/" must also appear in the ticket.
            If reqPart.ToLower <> u.OverrideBlank(ticketParts(ticketIdx)).ToLower AndAlso reqPart.Replace("+", " ").ToLower() <> u.OverrideBlank(ticketParts(ticketIdx)).ToLower Then
                Return False
            End If

            ticketIdx += 1
        Next

        'ticket covers a node only when its path matches the deepest node exactly - a
        'request that continues past the ticket path reaches into children the ticket
        'never authorized
        If ticketIdx < ticketParts.Length Then
            Return False
        End If

        Return True
    End Function

    Private Sub getProjectUpdateHeader(ByRef request As HttpRequest)
        ' The header is decrypted and split on "|". When the header is absent or decrypts to
        ' an empty string, projectUpdate keeps whatever it held.
        Dim updateHeader As String = u.OverrideBlank(request.Headers("ProjectUpdate"))
        If updateHeader.Length > 0 Then
            Dim line As String = u.Decrypt(updateHeader, True)
            If line.Length > 0 Then
                Me.projectUpdate = line.Split("|")
            End If
        End If
    End Sub

    Public Function projectUpdateValid(projectNumber As String) As Boolean
        If projectUpdate IsNot Nothing AndAlso projectUpdate.Length > 0 Then
            For Each upd As String In projectUpdate
                ' Case-insensitive membership test; the result is False when no list was set.
                If projectNumber.ToLower = upd.ToLower Then Return True
            Next
        End If
        Return False
    End Function

    Public Function getUserRow(userID As String) As ASObject
        ' Rows are read only in DB mode. Web mode, or no matching row, yields an empty
        ' ASObject rather than Nothing.
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@UserID", userID)
            Dim dr As DataRow = d.ExecuteDataRow("sptUserGetByID")
            If dr IsNot Nothing Then
                Return ro.buildASObjectFromDataRow(dr)
            End If
        End If
        Return New ASObject
    End Function

    Public Function verifyDigest(authorizationHeader As String, httpMethod As String) As ASObject
        Try
            wj.clearParams()
            wj.addParam("digestAuthorizationHeader", authorizationHeader)
            wj.addParam("requestHTTPMethod", httpMethod)
            ' Goes through wj with escaped parameters. Any exception is logged and turns into
            ' Nothing.
            Return wj.exec("verifyDigest", True)
        Catch ex As Exception
            writeMessage("verifyDigest failed: " + ex.Message, LogLevel.Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the new log key. Every exception is swallowed, and any path that does not return
    ''' gives Guid.Empty, the default for a Guid function.
    ''' </summary>
    Public Function logRequest(method As String, url As String) As Guid
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", _companyKey)
                d.AddParameter("@UserKey", _userKey)
                d.AddParameter("@Method", method)
                d.AddParameter("@URL", url)
                ' The stored procedure creates the key and returns it through this output
                ' parameter.
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
                d.ExecNonQuery("sptWebDavLogInsert")
                Return u.cGUID(u.OverrideBlank(d.GetParameterValue("@WebDavLogKey")))
            Else
                wj.clearParams()
                wj.addParam("method", method)
                wj.addParam("url", url)
                Dim resp As ASObject = wj.exec("logRequest", True)
                ' In web mode the key comes back as logKey in the response; a Nothing response
                ' falls through to Guid.Empty.
                If resp IsNot Nothing Then Return u.cGUID(u.OverrideBlank(resp("logKey")))
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Function

    ''' <summary>
    ''' Records the response code against the key from logRequest. Failures are silent, so
    ''' logging never breaks a request.
    ''' </summary>
    Public Sub logResponse(logKey As Guid, responseCode As Integer)
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, logKey)
                d.AddParameter("@ResponseCode", responseCode)
                d.ExecNonQuery("sptWebDavLogUpdateResponse")
            Else
                wj.clearParams()
                wj.addParam("logKey", logKey.ToString)
                wj.addParam("responseCode", responseCode)
                wj.exec("logResponse", True)
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the current keys to an existing log entry. In web mode only the log key is
    ''' sent, with no user or company parameter.
    ''' </summary>
    Public Sub logUser(logKey As Guid)
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, logKey)
                d.AddParameter("@CompanyKey", _companyKey)
                d.AddParameter("@UserKey", _userKey)
                d.ExecNonQuery("sptWebDavLogUpdateUser")
            Else
                wj.clearParams()
                wj.addParam("logKey", logKey.ToString)
                wj.exec("logUser", True)
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Public Function getSecurity(projectNumber As String, Optional path As String = Nothing) As Array
        ' nullPath separates an omitted path from an empty string. Both back ends receive that
        ' difference: DB mode as DBNull, web mode as a separate flag.
        Dim nullPath As Boolean = (path Is Nothing)

        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@UserKey", _userKey)
            d.AddParameter("@ProjectNumber", projectNumber)
            d.AddParameter("@Path", IIf(nullPath, DBNull.Value, path))
            ' In DB mode exceptions are not caught here and reach the caller.
            Return ro.getArrayFromDataTable(d.ExecuteDataTable("sptWebDavSecurityGet"))
        Else
            wj.clearParams()
            wj.addParam("userKey", _userKey)
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("path", path)
            wj.addParam("nullPath", nullPath)
            Try
                writeMessage("Getting security from DORLEMEX. userKey: " + _userKey.ToString + ". projectNumber: " + projectNumber + ". path: " + path + ". nullPath: " + nullPath.ToString)
                Dim resp As ASObject = wj.exec("getSecurity", True)
                If (resp IsNot Nothing AndAlso resp("data") IsNot Nothing) Then
                    writeMessage("resp('data') is not null")
                    ' The service returns rows under data.table. Any other shape, or an
                    ' exception, ends in an empty array.
                    If (resp("data")("table") IsNot Nothing) Then
                        writeMessage("resp('data')('table') is not null")
                        Return resp("data")("table")
                    End If
                End If
            Catch ex As Exception
                writeMessage("Error getting security from DORLEMEX: " + ex.Message)
            End Try

            Return New ArrayList().ToArray()
        End If
    End Function

    ''' <summary>
    ''' Neither branch catches exceptions, so a failed update reaches the caller. Only the DB
    ''' branch sends the company key; web mode relies on the ticket alone.
    ''' </summary>
    Public Sub updateSecurityPath(projectNumber As String, originalPath As String, newPath As String, isCopy As Boolean)
        writeMessage("updateSecurityPath. projectNumber = " + projectNumber + ". originalPath = " + originalPath + ". newPath = " + newPath + ". isCopy = " + isCopy.ToString)
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ProjectNumber", projectNumber)
            d.AddParameter("@OriginalPath", originalPath)
            d.AddParameter("@NewPath", newPath)
            ' DBBoolValue converts the flag into the database's boolean form.
            d.AddParameter("@IsCopy", u.DBBoolValue(isCopy))
            d.ExecNonQuery("sptWebDavSecurityUpdatePath")
        Else
            wj.clearParams()
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("originalPath", originalPath)
            wj.addParam("newPath", newPath)
            wj.addParam("isCopy", isCopy)
            wj.exec("updateSecurityPath", True)
        End If
        writeMessage("updateSecurityPath complete")
    End Sub

    ''' <summary>
    ''' As with updateSecurityPath, failures propagate to the caller.
    ''' </summary>
    Public Sub deleteSecurityPath(projectNumber As String, path As String)
        If isDBMode Then
            writeMessage("deleteSecurityPath: companyKey = " + companyKey.ToString + ", projectNumber = " + projectNumber + ", path = " + path)
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@ProjectNumber", projectNumber)
            d.AddParameter("@Path", path)
            d.ExecNonQuery("sptWebDavSecurityDeletePath")
        Else
            wj.clearParams()
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("path", path)
            wj.exec("deleteSecurityPath", True)
        End If
    End Sub

    ''' <summary>
    ''' Records an uploaded file against an entity, with the current user as adder. DB mode
    ''' passes the company key and always a null comment; web mode sends neither.
    ''' </summary>
    Public Sub addAttachment(entity As String, entityKey As Long, path As String, fileName As String, size As Long)
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            d.AddParameter("@AssociatedEntity", entity)
            d.AddParameter("@EntityKey", entityKey)
            d.AddParameter("@AddedBy", userKey)
            d.AddParameter("@FileName", fileName)
            d.AddParameter("@Comments", DBNull.Value)
            d.AddParameter("@Path", path)
            d.AddParameter("@Size", size)
            d.ExecNonQuery("sptAttachmentInsertWebDav")
        Else
            wj.clearParams()
            wj.addParam("entity", entity)
            wj.addParam("entityKey", entityKey)
            wj.addParam("addedBy", userKey)
            wj.addParam("fileName", fileName)
            wj.addParam("path", path)
            wj.addParam("size", size)
            wj.exec("addAttachment", True)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing at all when skipVersionCheck is set, including the logger setup below.
    ''' </summary>
    Public Sub checkVersion()
        If (Not Common.skipVersionCheck) Then
            ' Debug builds log everything; otherwise only errors are written.
            FileLogger.Level = IIf(Common.isDebug, LogLevel.All, LogLevel.Error)
            FileLogger.LogFile = Common.logFilePath
            writeMessage("Checking required version. Current version: " + Common.serverVersion)
            If wj Is Nothing Then wj = New HTTP(Common.DORLEMEXUrl)
            wj.clearParams()
            Dim resp As ASObject = wj.exec("checkVersion", True)
            If resp IsNot Nothing Then
                Dim rVersion As String = u.OverrideBlank(resp("requiredVersion"))
                If rVersion.Length > 0 Then
                    writeMessage("Required version:" + rVersion)
                    ' The versions are compared as exact strings, so any difference triggers
                    ' an update. A failed update only logs and returns.
                    If rVersion <> Common.serverVersion Then
                        writeMessage("About to check for update from server")
                        Dim updater As New Update
                        If Not updater.getUpdate Then
                            writeMessage("An error occurred during the update")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                writeMessage("Error checking required version.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the app-relative path of the current request, in the form "~/...".
    ''' </summary>
    Public Function getRelativePath() As String
        Return HttpContext.Current.Request.AppRelativeCurrentExecutionFilePath
    End Function

    ''' <summary>
    ''' Parses a request path into client, project and sub-path. Example: after sub-folder
    ''' removal the parts are "~", "archive", "C1", "P1", "docs", "x.pdf". The scan stops at
    ''' "archive" with index 2. With client folders in use, clientID becomes "C1",
    ''' projectFolderName "P1" and path "docs/x.pdf".
    ''' </summary>
    Public Function getProjectPath(Optional path As String = "") As ProjectPath
        Dim fo As New FolderOptions
        Dim pp As New ProjectPath
        If path = "" Then path = getRelativePath()
        path = Common.removeSubFolderPath(Me, path, "/")
        ' Parse pathInfo here
        Dim arr() As String = path.Split("/")
        If arr.Length > 0 Then
            Dim index As Integer = 0
            Dim done As Boolean = False
            ' Parts are scanned only up to and including the first status folder, so
            ' "attachments" and "reviews" are recognised only before it. index ends one past
            ' the status folder.
            While Not done And index < arr.Length
                If (arr(index).ToLower = Common.ACTIVE_FOLDER) Or (arr(index).ToLower = "archive") Then
                    statusFolder = arr(index).ToLower
                    done = True
                End If
                If (Not done) Then
                    ' The Root check runs before the attachments test. The part that names
                    ' "attachments" therefore keeps the Root flag, and only a later non-empty
                    ' part clears it; empty parts, such as a trailing slash, do not clear it.
                    If _isAttachment And _isAttachmentRoot Then
                        Try
                            If arr(index).Length > 0 Then _isAttachmentRoot = False
                        Catch ex As Exception

                        End Try
                    End If
                    If _isReview And _isReviewRoot Then
                        Try
                            If arr(index).Length > 0 Then _isReviewRoot = False
                        Catch ex As Exception

                        End Try
                    End If
                    If arr(index).ToLower = "attachments" Then
                        _isAttachment = True
                        _isAttachmentRoot = True
                    End If
                    ' "reviews" counts only when no attachments part has been seen.
                    If Not _isAttachment AndAlso arr(index).ToLower = "reviews" Then
                        _isReview = True
                        _isReviewRoot = True
                    End If
                End If
                index = index + 1
            End While
            ' Attachment and review paths get no project fields. When no status folder was
            ' found, index equals arr.Length, so none of the length checks below pass and pp
            ' stays empty.
            If (Not _isAttachment And Not _isReview) Then
                If fo.clientFolder <> FolderOptions.ClientOption.NOT_USED Then
                    ' At least a client part and a project part must follow the status folder.
                    ' The remaining parts are rejoined with "/" into pp.path.
                    If arr.Length >= (index + 2) Then
                        pp.clientID = arr(index)
                        pp.projectFolderName = arr(index + 1)
                        pp.projectNumber = fo.getProjectNumber(pp.projectFolderName)
                        If arr.Length >= (index + 3) Then
                            Dim remStr As String = ""
                            Dim i As Integer
                            For i = index + 2 To arr.Length - 1
                                If remStr.Length > 0 Then
                                    remStr = remStr + "/"
                                End If
                                remStr = remStr + arr(i)
                            Next
                            pp.path = remStr
                        End If
                    End If
                Else
                    ' Without client folders the project folder follows the status folder
                    ' directly. A single trailing part sets only the project name and number.
                    If arr.Length > index + 1 Then
                        pp.projectFolderName = arr(index)
                        pp.projectNumber = fo.getProjectNumber(pp.projectFolderName)
                        If arr.Length >= (index + 2) Then
                            Dim remStr As String = ""
                            Dim i As Integer
                            For i = index + 1 To arr.Length - 1
                                If remStr.Length > 0 Then
                                    remStr = remStr + "/"
                                End If
                                remStr = remStr + arr(i)
                            Next
                            pp.path = remStr
                        End If
                    Else
                        If arr.Length > index Then
                            pp.projectFolderName = arr(index)
                            pp.projectNumber = fo.getProjectNumber(pp.projectFolderName)
                        End If
                    End If
                End If
            End If
        End If
        Return pp
    End Function

    Public Function buildProjectPath(pp As ProjectPath, Optional path As String = "") As String
        ' Example: statusFolder "archive", client "C1", folder "P1" and path "docs/x.pdf" give
        ' the DAV root, with a trailing backslash ensured, plus "archive\C1\P1\docs\x.pdf".
        ' The result depends on statusFolder from an earlier getProjectPath call.
        Return u.EndsWith(Common.DAVFilePath(Me), "\") + statusFolder + "\" + pp.clientID + "\" + pp.projectFolderName & IIf(path.Length > 0, "\" + path.Replace("/", "\"), "")
    End Function

    ''' <summary>
    ''' Returns the part right after the first "attachments" part, matched case-insensitively.
    ''' For example, "~/attachments/123/f.pdf" gives "123". The result is "" when there is no
    ''' such part or nothing follows it. Unlike getProjectPath, no sub-folder path is removed.
    ''' </summary>
    Public Function getAttachmentPath(Optional path As String = "") As String
        If path = "" Then path = getRelativePath()
        Dim arr() As String = path.Split("/")

        If arr.Length > 0 Then
            Dim i As Integer
            For i = 0 To arr.Length - 1
                If arr(i).ToLower = "attachments" Then
                    Dim fKey As String = ""
                    If (i + 1) < arr.Length Then
                        fKey = arr(i + 1)
                    End If
                    Return fKey
                End If
            Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Posts each call as a form with fields m (method name), params (the serialized
    ''' parameters) and a (the escaped ticket). The JSON reply is deserialized into an ASObject.
    ''' </summary>
    Private Class HTTP
        Private u As New Utilities
        Private ser As New WJsonSerializer
        Private Const PAGE As String = "services/WebDAV.aspx"
        Private url As String = ""
        Private qs As New ASObject 'query string
        Private parms As New ASObject
        Private auth As String = ""

        Public Sub New(url As String)
            ' Every call goes to one page under the configured base URL, with a "/" ensured
            ' between them.
            Me.url = u.EndsWith(url, "/") + PAGE
        End Sub

        Public Sub setTicket(ticket As String)
            auth = u.OverrideBlank(ticket)
        End Sub

        ''' <summary>
        ''' Parameters stay on the instance between calls, so every call begins with
        ''' clearParams; otherwise values from the previous call would be sent again.
        ''' </summary>
        Public Sub clearParams()
            qs = Nothing
            qs = New ASObject
            parms = Nothing
            parms = New ASObject
        End Sub

        Public Sub addQSParam(ByVal paramName As String, ByVal value As Object)
            qs(paramName) = u.OverrideBlank(value)
        End Sub

        Public Sub addParam(ByVal paramName As String, ByVal value As Object)
            parms(paramName) = u.OverrideBlank(value)
        End Sub

        Public Function exec(ByVal methodName As String, Optional encodeParams As Boolean = False) As ASObject
            Return DeserializeObject(postReturnString(methodName, encodeParams))
        End Function

        Public Function postReturnString(ByVal methodName As String, Optional encodeParams As Boolean = False) As String
            Dim l As String = url
            Dim firstOne As Boolean = False
            ' The first entry is prefixed with "?" and the rest with "&".
            For Each de As DictionaryEntry In qs
                If firstOne Then
                    l = l + "&"
                Else
                    l = l + "?"
                End If
                l &= de.Key & "=" & de.Value
                firstOne = True
            Next
            Dim params As String = SerializeASObject(parms)
            If encodeParams Then
                params = System.Uri.EscapeDataString(params)
            End If
            ' The ticket set by setTicket is sent with every call and is empty until a ticket
            ' is set.
            Dim pds As String = "m=" + methodName + "&params=" + params + "&a=" + System.Uri.EscapeDataString(auth)
            Return u.httpPostXML(l, pds, 180000, "POST", "application/x-www-form-urlencoded; charset=UTF-8")
        End Function

        Public Function SerializeASObject(value As ASObject) As String
            Return ser.SerializeASObject(value)
        End Function

        Public Function DeserializeObject(val As String) As ASObject
            Return ser.DeserializeObject(val)
        End Function

        Public Function DeserializeArray(val As String) As Array
            Return ser.DeserializeArray(val)
        End Function
    End Class

End Class 'end class DORLEMEXInterface
