Imports ITHit.WebDAV
Imports ITHit.WebDAV.Server
Imports com.TheSilentGroup.Fluorine
Imports System.Data.SqlClient

''' <summary>
''' Serves one request: it holds the signed-in keys, the path flags set while parsing and the data
''' access for one of two modes. The mode is fixed when the object is built.
''' </summary>
Public Class DORLEMEXInterface

#Region "Class Level Declarations"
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
    Private projectUpdate As String()
    Private Sub writeMessage(ByVal message As String, Optional ByVal level As Logger.LogLevel = Logger.LogLevel.Debug)
        Common.writeMessage(message, Me, level)
    End Sub

    ''' <summary>
    ''' Posts method calls to the application's web service when no connection string is set.
    ''' Parameters stay on the instance, so call clearParams before every exec.
    ''' </summary>
    Private Class HTTP
        Private u As New Utilities
        Private ser As New WJsonSerializer
        Private Const PAGE As String = "services/WebDAV.aspx"
        Private url As String = ""
        Private qs As New ASObject
        Private parms As New ASObject
        Private auth As String = ""
        Public Sub New(url As String)
            ' Adds a slash only if the base URL lacks one, so both "host/app" and "host/app/" end
            ' in "/services/WebDAV.aspx".
            Me.url = u.EndsWith(url, "/") & PAGE
        End Sub
        Public Sub init(userKey As Long, companyKey As Long)
            ' Every later post sends this token as "a". Until init runs, auth is blank, and calls
            ' like logUser that send no keys then carry no identity.
            auth = u.getEncryptedAuthToken(userKey, companyKey, 5&)
        End Sub
        Public Sub clearParams()
            qs = Nothing : qs = New ASObject
            parms = Nothing : parms = New ASObject
        End Sub
        Public Sub addQSParam(paramName As String, value As Object)
            qs(paramName) = u.OverrideBlank(value)
        End Sub
        Public Sub addParam(paramName As String, value As Object)
            parms(paramName) = u.OverrideBlank(value)
        End Sub

        Public Function exec(ByVal methodName As String) As ASObject
            Return DeserializeObject(postReturnString(methodName))
        End Function

        Public Function postReturnString(methodName As String) As String
            ' "first" is True once a query parameter has been added. It picks "?" for the first
            ' pair and "&" for the rest.
            Dim postURL As String = url, first As Boolean = False
            For Each qsItem As DictionaryEntry In qs
                If first Then
                    postURL &= "&"
                Else
                    postURL &= "?"
                End If
                postURL &= qsItem.Key & "=" & qsItem.Value
                first = True
            Next

            ' The method name, serialized params and token travel in the form body, and only the
            ' query pairs go in the URL.
            Dim poststring As String = "m=" & methodName & "&params=" & SerializeASObject(parms) & "&a=" & auth
            Return u.httpPostXML(postURL, poststring, 180000, "POST", "application/x-www-form-urlencoded; charset=UTF-8")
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

#End Region

#Region "Constructor"
    Public Sub New()
        ' A non-empty connection string selects DB mode. Otherwise wj is created and d stays
        ' Nothing, and the other way round in DB mode, so every member checks isDBMode before
        ' using either one.
        If Common.connectionString.Length > 0 Then
            mode = ConnectionMode.DB
            d = New DAL
        Else
            mode = ConnectionMode.Web
            wj = New HTTP(Common.DORLEMEXUrl)
        End If
    End Sub
    Public ReadOnly Property isDBMode As Boolean
        Get
            Return mode = ConnectionMode.DB
        End Get
    End Property
#End Region

#Region "Private Variables"
    Private _companyKey As Long
    Private _userKey As Long
    Private _sec As New Security(Me)
    Private _isAttachment As Boolean = False
    Private _isAttachmentRoot As Boolean = False
    Private _isReview As Boolean = False
    Private _isReviewRoot As Boolean = False
#End Region

#Region "Public Variables/Properties"
    Public ReadOnly Property companyKey As Long
        Get
            Return _companyKey
        End Get
    End Property
    Public ReadOnly Property userKey As Long
        Get
            Return _userKey
        End Get
    End Property
    Public ReadOnly Property sec As Security
        Get
            Return _sec
        End Get
    End Property
    Public ReadOnly Property isAttachment As Boolean
        Get
            Return _isAttachment
        End Get
    End Property
    Public ReadOnly Property isAttachmentRoot As Boolean
        Get
            Return _isAttachmentRoot
        End Get
    End Property
    Public ReadOnly Property isReview As Boolean
        Get
            Return _isReview
        End Get
    End Property
    Public ReadOnly Property isReviewRoot As Boolean
        Get
            Return _isReviewRoot
        End Get
    End Property
    Public ReadOnly Property isArchive As Boolean
        Get
            ' Holds only after getProjectPath has run and set statusFolder.
            Return statusFolder = "archive"
        End Get
    End Property
#End Region

#Region "Authentication"
    ''' <summary>
    ''' The token is looked for in the header first, then query "a", then the cookie. A token that
    ''' decrypts to fewer than two "|" parts falls through to digest login.
    ''' </summary>
    Public Function authenticate(ByRef request As System.Web.HttpRequest, ByRef response As System.Web.HttpResponse) As Boolean
        'check for DB authentication token
        Dim DORLEMEXAuth As String = u.OverrideBlank(request.Headers("DORLEMEXAuthentication"), u.OverrideBlank(request.QueryString("a"), u.OverrideBlank(request.Cookies("DORLEMEXAuthentication"))))
        If DORLEMEXAuth.Length > 0 Then
            Dim dec As String = u.Decrypt(DORLEMEXAuth, True)
            Dim arr() As String = dec.Split("|")

            Dim useTS As Boolean = False
            ' Four parts: keys at positions 1 and 2 and the timestamp at 3. The two-part layout
            ' below starts the keys at 0.
            If arr.Length = 4 Then

                If u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0 Then
                    'only care about timestamp when using the Authenticate service call, not when using cookies
                    useTS = True
                    Dim ts As Long = u.OverrideBlank(arr(3), 0&, "")
                    ' Timestamps are UTC ticks and must fall within 15 minutes either way of now.
                    ' A token stamped 20 minutes ago fails the lower bound, and a blank stamp read
                    ' as 0 fails it too.
                    If ts > Now.ToUniversalTime.AddMinutes(15).Ticks Then
                        writeMessage("Not authenticated: ts > compare")
                        Return False
                    End If
                    If ts < Now.ToUniversalTime.AddMinutes(-15).Ticks Then
                        writeMessage("Not authenticated: ts < compare")
                        Return False
                    End If
                End If

                _userKey = u.OverrideBlank(arr(1), 0&, "")
                _companyKey = u.OverrideBlank(arr(2), 0&, "")

                ' Keys must be set first. getProjectPath("") parses the current request path and
                ' sets statusFolder and the attachment/review flags as a side effect.
                _sec.init(_userKey, _companyKey, getProjectPath(""), useTS)
                ' Only web mode needs this: it signs later service calls with the same keys.
                If Not isDBMode Then wj.init(_userKey, _companyKey)

                getProjectUpdateHeader(request)

                Return True
            End If

            ' Keys at positions 0 and 1. Only when the token comes from the header is the
            ' timestamp at position 2 required.
            If arr.Length >= 2 Then

                If u.OverrideBlank(request.Headers("DORLEMEXAuthentication")).Length > 0 Then
                    'only care about timestamp when using the Authenticate service call, not when using cookies
                    useTS = True
                    If arr.Length < 3 Then
                        writeMessage("Not authenticated: arr.Length < 3")
                        Return False
                    End If
                    Dim ts As Long = u.OverrideBlank(arr(2), 0&, "")
                    If ts > Now.ToUniversalTime.AddMinutes(15).Ticks Then
                        writeMessage("Not authenticated: ts > compare")
                        Return False
                    End If
                    If ts < Now.ToUniversalTime.AddMinutes(-15).Ticks Then
                        writeMessage("Not authenticated: ts < compare")
                        Return False
                    End If
                End If

                _userKey = u.OverrideBlank(arr(0), 0&, "")
                _companyKey = u.OverrideBlank(arr(1), 0&, "")

                _sec.init(_userKey, _companyKey, getProjectPath(""), useTS)
                If Not isDBMode Then wj.init(_userKey, _companyKey)
                'No validatePathFromAuth, continue on.
                If arr.Length >= 4 Then
                    If Not validatePathFromAuth(u.OverrideBlank(arr(3))) Then
                        writeMessage("Not authenticated: validatePathFromAuth is false")
                        Return False
                    End If
                End If

                getProjectUpdateHeader(request)

                Return True
            End If
        End If

        'if no DB authentication token, check for Digest authentication
        Dim dA As New DigestAuthentication(request, response, System.Web.HttpContext.Current.Application)
        ' The digest handler needs this instance so it can look up the user row.
        dA.DORLEMEX = Me
        Dim authenticated As Boolean = dA.authenticated()

        ' Whatever the login source, the same setup runs: security init, web token, then
        ' ProjectUpdate header.
        If authenticated Then
            _companyKey = dA.companyKey
            _userKey = dA.userKey
            _sec.init(_userKey, _companyKey, getProjectPath(""), False)
            If Not isDBMode Then wj.init(_userKey, _companyKey)
            getProjectUpdateHeader(request)
        Else
            writeMessage("Not authenticated: Digest authentication failed")
        End If
        Return authenticated
    End Function
    ''' <summary>
    ''' An empty path from the token means no path limit. Otherwise the request must match the whole
    ''' path segment by segment, ignoring case and "~". A request resolving to active/C1/P100 passes
    ''' against "active/C1/P100", but active/C1 and active/C1/P100/x both fail.
    ''' </summary>
    Private Function validatePathFromAuth(ByVal pathFromAuth As String) As Boolean
        If pathFromAuth.Length = 0 Then Return True

        Dim reqPath As String = getRelativePath()
        writeMessage("validatePathFromAuth: pathFromAuth= " & pathFromAuth)
        writeMessage("validatePathFromAuth: reqPath= " & reqPath)
        reqPath = Common.removeSubFolderPath(Me, reqPath, "/")
        Dim reqArr() As String = reqPath.Split("/")
        Dim authArr() As String = pathFromAuth.Split("/")
        Dim i As Integer = 0
        Dim tmpItem As String
        For x As Integer = 0 To reqArr.Length - 1
            tmpItem = u.OverrideBlank(reqArr(x))
            If tmpItem <> "~" Then
                'avoid Index Out Of Range error if requested path is longer than path authorized from auth
                If i >= authArr.Length Then Return False

                'require full path from auth string
                If tmpItem.ToLower <> u.OverrideBlank(authArr(i)).ToLower Then
                    ' A "+" in the request may stand for a space, as form encoding writes it.
                    If tmpItem.Replace("+", " ").ToLower <> u.OverrideBlank(authArr(i)).ToLower Then
                        Return False
                    End If
                End If
                i += 1
            End If
        Next
        ' A request shorter than the authorized path is rejected as well, not only a longer one.
        If i < authArr.Length Then Return False

        Return True
    End Function
    ''' <summary>
    ''' The header decrypts to project numbers separated by "|". When it is absent, projectUpdate
    ''' stays Nothing and projectUpdateValid returns False.
    ''' </summary>
    Private Sub getProjectUpdateHeader(ByRef request As System.Web.HttpRequest)
        Dim val As String = u.OverrideBlank(request.Headers("ProjectUpdate"))
        If val.Length > 0 Then
            Dim projects As String = u.Decrypt(val, True)
            If projects.Length > 0 Then
                projectUpdate = projects.Split("|")
            End If
        End If
    End Sub
    Public Function projectUpdateValid(ByVal projectNumber As String) As Boolean
        If projectUpdate IsNot Nothing Then
            If projectUpdate.Length > 0 Then
                For Each proj As String In projectUpdate
                    ' Compared without case, so "p100" matches "P100".
                    If projectNumber.ToLower = proj.ToLower Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function
#End Region

#Region "User Row Retrieval"
    ''' <summary>
    ''' Uses the user ID to get the password data for a given user. Returns an ASObject with keys:
    ''' 1. Password: The encrypted password for the given user, used primarily for digest authentication
    ''' 2. UserKey: The unique ID int for the given user
    ''' 3. CompanyKey: The unique ID int for the primary company associated with the given user
    ''' </summary>
    ''' <param name="userID">User ID of the user</param>
    ''' <returns>ASObject</returns>
    ''' <remarks></remarks>
    Public Function getUserRow(ByVal userID As String) As ASObject
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@UserID", userID, 0, 0)
            Dim dr As DataRow = d.ExecuteDataRow("sptUserGetByID")
            If dr IsNot Nothing Then
                Return ro.buildASObjectFromDataRow(dr)
            End If
        Else
            wj.clearParams()
            wj.addParam("userID", userID)
            Dim authInfo As ASObject = wj.exec("getUser")
            Dim result As New ASObject
            ' The service's short field names are mapped onto the column names a DB row would
            ' have, so callers read the same keys in both modes.
            result("Password") = authInfo("auth")
            result("UserKey") = authInfo("authcode")
            result("OwnerCompanyKey") = authInfo("ock")
            result("CompanyKey") = authInfo("ck")
            Return result
        End If
        ' An empty object is returned when DB mode finds no row.
        Return New ASObject
    End Function

#End Region

#Region "Access Log"
    ''' <summary>
    ''' Logging must never stop the request. All errors are swallowed, and Guid.Empty comes back
    ''' when no key was returned.
    ''' </summary>
    Public Function logRequest(ByVal method As String, ByVal url As String) As Guid
        Dim logKey As Guid
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", _companyKey, 0, 0)
                d.AddParameter("@UserKey", _userKey, 0, 0)
                d.AddParameter("@Method", method, 0, 0)
                d.AddParameter("@URL", url, 0, 0)
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
                d.ExecNonQuery("sptWebDavLogInsert")
                logKey = u.cGUID(u.OverrideBlank(d.GetParameterValue("@WebDavLogKey")))
            Else
                wj.clearParams()
                wj.addParam("method", method)
                wj.addParam("url", url)
                Dim authInfo As ASObject = wj.exec("logRequest")
                ' If the service returns nothing, logKey keeps its default Guid.Empty.
                If authInfo IsNot Nothing Then logKey = u.cGUID(u.OverrideBlank(authInfo("logKey")))
            End If
        Catch ex As Exception

        End Try
        Return logKey
    End Function
    Public Sub logResponse(ByVal logKey As Guid, ByVal responseCode As Integer)
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, logKey)
                d.AddParameter("@ResponseCode", responseCode, 0, 0)
                d.ExecNonQuery("sptWebDavLogUpdateResponse")
            Else
                wj.clearParams()
                wj.addParam("logKey", logKey.ToString)
                wj.addParam("responseCode", responseCode)
                wj.exec("logResponse")
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub logUser(ByVal logKey As Guid)
        Try
            If isDBMode Then
                d.RemoveParameters()
                d.AddParameter("@WebDavLogKey", SqlDbType.UniqueIdentifier, logKey)
                d.AddParameter("@CompanyKey", _companyKey, 0, 0)
                d.AddParameter("@UserKey", _userKey, 0, 0)
                d.ExecNonQuery("sptWebDavLogUpdateUser")
            Else
                ' No keys are sent here. The service gets the user from the auth token set in
                ' init.
                wj.clearParams()
                wj.addParam("logKey", logKey.ToString)
                wj.exec("logUser")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Security"
    Public Function getSecurity(projectNumber As String, Optional path As String = Nothing) As Array
        ' The service must tell a path that was left out from an empty one. DB mode passes DBNull,
        ' and web mode sends the separate nullPath flag.
        Dim nullPath As Boolean = (path Is Nothing)
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@UserKey", _userKey, 0, 0)
            d.AddParameter("@ProjectNumber", projectNumber, 0, 0)
            d.AddParameter("@Path", IIf(nullPath, DBNull.Value, path), 0, 0)
            Return ro.getArrayFromDataTable(d.ExecuteDataTable("sptWebDavSecurityGet"))
        Else
            wj.clearParams()
            wj.addParam("userKey", _userKey)
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("path", path)
            wj.addParam("nullPath", nullPath)
            Try
                writeMessage("Getting security from DORLEMEX. userKey: " & _userKey.ToString & ". projectNumber: " & projectNumber & ". path: " & path & ". nullPath: " & nullPath.ToString)
                Dim resp As ASObject = wj.exec("getSecurity")
                If resp IsNot Nothing Then
                    If resp("data") IsNot Nothing Then
                        writeMessage("resp('data') is not null")
                        If resp("data")("table") IsNot Nothing Then
                            writeMessage("resp('data')('table') is not null")
                            Return resp("data")("table")
                        End If
                    End If
                End If
            Catch ex As Exception
                writeMessage("Error getting security from DORLEMEX: " & ex.Message)
            End Try
            ' On a web error or a missing "data"/"table", an empty array is returned. In DB mode
            ' errors propagate instead.
            Return (New ArrayList).ToArray
        End If
    End Function
    Public Sub updateSecurityPath(projectNumber As String, originalPath As String, newPath As String, isCopy As Boolean)
        writeMessage("updateSecurityPath. projectNumber = " & projectNumber & ". originalPath = " & originalPath & ". newPath = " & newPath & ". isCopy = " & isCopy.ToString)
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            d.AddParameter("@ProjectNumber", projectNumber, 0, 0)
            d.AddParameter("@OriginalPath", originalPath, 0, 0)
            d.AddParameter("@NewPath", newPath, 0, 0)
            d.AddParameter("@IsCopy", u.DBBoolValue(isCopy), 0, 0)
            d.ExecNonQuery("sptWebDavSecurityUpdatePath")
        Else
            wj.clearParams()
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("originalPath", originalPath)
            wj.addParam("newPath", newPath)
            wj.addParam("isCopy", isCopy)
            wj.exec("updateSecurityPath")
        End If
        writeMessage("updateSecurityPath complete")
    End Sub
    Public Sub deleteSecurityPath(projectNumber As String, path As String)
        If isDBMode Then
            writeMessage("deleteSecurityPath: companyKey = " & companyKey.ToString & ", projectNumber = " & projectNumber & ", path = " & path)
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            d.AddParameter("@ProjectNumber", projectNumber, 0, 0)
            d.AddParameter("@Path", path, 0, 0)
            d.ExecNonQuery("sptWebDavSecurityDeletePath")
        Else
            wj.clearParams()
            wj.addParam("projectNumber", projectNumber)
            wj.addParam("path", path)
            wj.exec("deleteSecurityPath")
        End If
    End Sub
#End Region

#Region "Add Attachment"
    Public Sub addAttachment(entity As String, entityKey As Long, path As String, fileName As String, size As Long)
        If isDBMode Then
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0, 0)
            d.AddParameter("@AssociatedEntity", entity, 0, 0)
            d.AddParameter("@EntityKey", entityKey, 0, 0)
            d.AddParameter("@AddedBy", userKey, 0, 0)
            d.AddParameter("@FileName", fileName, 0, 0)
            d.AddParameter("@Comments", DBNull.Value, 0, 0)
            d.AddParameter("@Path", path, 0, 0)
            d.AddParameter("@Size", size, 0, 0)
            d.ExecNonQuery("sptAttachmentInsertWebDav")
        Else
            wj.clearParams()
            wj.addParam("entity", entity)
            wj.addParam("entityKey", entityKey)
            wj.addParam("addedBy", userKey)
            wj.addParam("fileName", fileName)
            wj.addParam("path", path)
            wj.addParam("size", size)
            wj.exec("addAttachment")
        End If
    End Sub
#End Region

#Region "GetSetting"
    Public actualContentLength As Long = 0
    Public logKey As Guid
#End Region

#Region "Check version"
    Public Sub checkVersion()
        If Common.skipVersionCheck Then Exit Sub
        ' The log level and file are set here, so checkVersion runs before later writes are
        ' expected to reach the file.
        Logger.FileLogger.Level = IIf(Common.isDebug, Logger.LogLevel.All, Logger.LogLevel.Error)
        Logger.FileLogger.LogFile = Common.logFilePath
        writeMessage("Checking required version. Current version: " & Common.serverVersion)
        ' Version checks go to the web service even in DB mode, where wj would otherwise be
        ' Nothing.
        If wj Is Nothing Then wj = New HTTP(Common.DORLEMEXUrl)

        wj.clearParams()
        Dim resp As ASObject = wj.exec("checkVersion")

        If resp IsNot Nothing Then
            Dim reqVersion As String = u.OverrideBlank(resp("requiredVersion"))
            If reqVersion.Length > 0 Then
                writeMessage("Required version:" & reqVersion)
                ' Any string difference triggers the update, not only a newer required version.
                If reqVersion <> Common.serverVersion Then
                    writeMessage("About to check for update from server")
                    Dim updt As New Update
                    If Not updt.getUpdate() Then
                        writeMessage("An error occurred during the update")
                    End If
                End If
            End If
        Else
            writeMessage("Error checking required version.")
        End If
    End Sub
#End Region

#Region "Page Path functions"
    ''' <summary>
    ''' Returns the page path. 
    ''' </summary>
    ''' <returns></returns>
    Public Function getRelativePath() As String
        Return System.Web.HttpContext.Current.Request.AppRelativeCurrentExecutionFilePath
    End Function

    ''' <summary>
    ''' Scans for the first segment equal to the active folder or "archive". Segments before it only
    ''' set the attachment/review flags. The segments after it give client, project folder and
    ''' subpath. If no status folder is found, i ends at dirs.Length and pp stays empty.
    ''' </summary>
    Public Function getProjectPath(Optional path As String = "") As ProjectPath
        Dim options As New FolderOptions()
        Dim pp As New ProjectPath()

        If path = "" Then path = getRelativePath()

        path = Common.removeSubFolderPath(Me, path, "/")

        Dim dirs() As String = path.Split("/")
        If dirs.Length > 0 Then
            Dim i As Integer = 0
            Dim isActive As Boolean = False
            While Not isActive And i < dirs.Length
                If dirs(i).ToLower = Common.ACTIVE_FOLDER Or dirs(i).ToLower = "archive" Then
                    statusFolder = dirs(i).ToLower
                    isActive = True
                End If

                If Not isActive Then
                    'Use the isAttachmentRoot variable only for the first step in the hierarchy.
                    If _isAttachment And _isAttachmentRoot Then
                        Try
                            If dirs(i).Length > 0 Then
                                _isAttachmentRoot = False
                            End If
                        Catch

                        End Try
                    End If
                    If _isReview And _isReviewRoot Then
                        Try
                            If dirs(i).Length > 0 Then
                                _isReviewRoot = False
                            End If
                        Catch

                        End Try
                    End If

                    If dirs(i).ToLower = "attachments" Then
                        _isAttachment = True
                        _isAttachmentRoot = True
                    End If

                    ' "attachments" wins over "reviews" when both appear.
                    If Not _isAttachment Then
                        If dirs(i).ToLower = "reviews" Then
                            _isReview = True
                            _isReviewRoot = True
                        End If
                    End If

                End If
                ' This also runs on the status-folder pass, so after the loop i points at the
                ' segment just past it.
                i += 1
            End While

            If Not _isAttachment And Not _isReview Then
                'For clients who use a single folder per project and use all project files in live folders
                If Not options.clientFolder = FolderOptions.ClientOption.NOT_USED Then
                    ' Example with NUMBER_NAME and "-": "active/C1/P100-Job/docs/a.txt" gives
                    ' clientID "C1", folder "P100-Job", number "P100" and path "docs/a.txt".
                    If dirs.Length >= i + 2 Then
                        pp.clientID = dirs(i)
                        pp.projectFolderName = dirs(i + 1)
                        pp.projectNumber = options.getProjectNumber(pp.projectFolderName)
                        If dirs.Length >= i + 3 Then
                            Dim tmpPath As String = ""
                            For x As Integer = i + 2 To dirs.Length - 1
                                If tmpPath.Length > 0 Then
                                    tmpPath &= "/"
                                End If
                                tmpPath &= dirs(x)
                            Next
                            pp.path = tmpPath
                        End If
                    End If
                Else
                    'For clients who create separate folders for archive vs. active projects and for non-project-specific files
                    If dirs.Length > i + 1 Then
                        pp.projectFolderName = dirs(i)
                        pp.projectNumber = options.getProjectNumber(pp.projectFolderName)
                        If dirs.Length >= i + 2 Then
                            Dim tmpPath As String = ""
                            For x As Integer = i + 1 To dirs.Length - 1
                                If tmpPath.Length > 0 Then
                                    tmpPath &= "/"
                                End If
                                tmpPath &= dirs(x)
                            Next
                            pp.path = tmpPath
                        End If
                    Else
                        If dirs.Length > i Then
                            pp.projectFolderName = dirs(i)
                            pp.projectNumber = options.getProjectNumber(pp.projectFolderName)
                        End If
                    End If
                End If

            End If
        End If
        Return pp
    End Function

    ''' <summary>
    ''' Builds a disk path from the status folder set by an earlier getProjectPath. For example,
    ''' "active", C1, P100 and "docs/a.txt" give "&lt;DAV root&gt;\active\C1\P100\docs\a.txt".
    ''' </summary>
    Public Function buildProjectPath(pp As ProjectPath, Optional path As String = "") As String

        Return u.EndsWith(Common.DAVFilePath(Me), "\") & statusFolder & "\" & pp.clientID & "\" & pp.projectFolderName & IIf(path.Length > 0, "\" & path.Replace("/", "\"), "")
    End Function

    ''' <summary>
    ''' Returns only the one segment after the first "attachments". It returns "" when there is none
    ''' or when "attachments" is last.
    ''' </summary>
    Public Function getAttachmentPath(Optional path As String = "") As String
        If path = "" Then path = getRelativePath()

        Dim dirs() As String = path.Split("/")
        If dirs.Length > 0 Then
            Dim i As Integer = 0
            For i = 0 To dirs.Length - 1
                If dirs(i).ToLower = "attachments" Then
                    Dim attachPath As String = ""
                    If i + 1 < dirs.Length Then
                        attachPath = dirs(i + 1)
                    End If
                    Return attachPath
                End If
            Next
        End If
        Return ""
    End Function
#End Region

End Class

#Region "Project path class"
Public Class ProjectPath
    Public clientID As String = ""
    Public projectNumber As String = ""
    Public projectFolderName As String = ""
    Public path As String = ""
    Public ReadOnly Property fileName As String
        Get
            ' With no slash, LastIndexOf gives -1, so the whole path is returned. A trailing slash
            ' yields "".
            Dim lastSlash As Integer = path.LastIndexOf("/")
            If lastSlash < path.Length Then
                Return path.Substring(lastSlash + 1)
            End If
            Return ""
        End Get
    End Property
End Class
#End Region

#Region "Folder options class"
Public Class FolderOptions
    Public Const SEPARATOR_SPACE As String = " "
    Public Const SEPARATOR_DASH As String = "-"
    Public Const SEPARATOR_SPACE_DASH As String = " - "
    Public Enum ClientOption
        NOT_USED = -1
        ID = 0
        NAME = 1
        ID_NAME = 2
    End Enum
    Public clientFolder As ClientOption = ClientOption.ID
    Public clientSeparator As String = SEPARATOR_DASH

    Public Enum ProjectOption
        NUMBER = 0
        NUMBER_NAME = 1
    End Enum
    Public projectFolder As ProjectOption = ProjectOption.NUMBER
    Public projectSeparator As String = SEPARATOR_DASH

    Private u As New Utilities

    Public Sub New()
        ' A missing setting falls back to 0, which means ID for clients and NUMBER for projects.
        clientFolder = u.OverrideBlank(u.GetAppSetting("ClientFolderOption"), 0&, "")
        clientSeparator = u.OverrideBlank(u.GetAppSetting("ClientFolderSeparator"), SEPARATOR_DASH)
        projectFolder = u.OverrideBlank(u.GetAppSetting("ProjectFolderOption"), 0&, "")
        projectSeparator = u.OverrideBlank(u.GetAppSetting("ProjectFolderSeparator"), SEPARATOR_DASH)
    End Sub

    Public Function getProjectNumber(project As String) As String
        If projectFolder = ProjectOption.NUMBER Then
            Return project
        Else
            ' A String passed here is converted to a Char, so only its first character splits.
            ' With " - ", "P100 - Job" still gives "P100".
            Dim p() As String = project.Split(projectSeparator)
            If p.Length >= 1 Then
                Return p(0)
            End If
        End If
        Return project
    End Function

    Public ReadOnly Property optionsString As String
        Get
            ' Enums concatenate as their numbers. The defaults give "|0|-|0|-".
            Return "|" & clientFolder & "|" & clientSeparator & "|" & projectFolder & "|" & projectSeparator
        End Get
    End Property
End Class
#End Region
