''' <summary>
''' Serves each HTTP request through the WebDAV engine, after answering a few GET requests directly
''' and authenticating the caller. ProcessRequest configures file logging, extends the MIME table
''' and creates a DORLEMEXInterface that logs the request. For authenticated calls it builds a new
''' WDEngine and registers a custom handler for the incoming method, keeping the engine's previous
''' handler on it. Exceptions from the engine run are logged rather than propagated, and the
''' response status is then logged, and recorded when a log key exists.
''' </summary>
Public Class WebDAVHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' All request state is held in locals created inside ProcessRequest, so one instance can serve
    ''' repeated requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property


    Private u As New Utilities
    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' With buffering off, response data goes out as it is written instead of being held until
        ' the request completes.
        context.Response.BufferOutput = False
        ITHit.WebDAV.Logger.FileLogger.MaxBackups = 100
        ' Debug-level logging is on only when Common.isDebug is set; otherwise only errors are
        ' written.
        ITHit.WebDAV.Logger.FileLogger.Level = IIf(Common.isDebug, ITHit.WebDAV.Logger.LogLevel.Debug, ITHit.WebDAV.Logger.LogLevel.Error) 'set log level


        ITHit.WebDAV.Logger.FileLogger.LogFile = Common.logFilePath

        Dim httpMethod As String = u.OverrideBlank(context.Request.HttpMethod).ToUpper
        Dim filePath As String = context.Request.FilePath

        'see if the active (starting) folder was overridden
        'if this overridden from the default from the Config File, handle it
        Dim customActiveFolder As String = u.OverrideBlank(u.GetAppSetting("CustomActiveFolder"))
        ' A non-blank CustomActiveFolder app setting overwrites Common.ACTIVE_FOLDER on every
        ' request where it is present.
        If customActiveFolder.Length > 0 Then
            Common.ACTIVE_FOLDER = customActiveFolder
        End If

        ' The MIME table is extended on every request, before the engine runs.
        loadMimeTypes()
        Dim dorlemexInt As New DORLEMEXInterface
        Dim logKey As Guid
        ' GET and PROPFIND get a fresh GUID only to tag log messages, and logKey stays Guid.Empty,
        ' so no request, user or response record is written for them. Every other method logs the
        ' request and keeps the returned key.
        If httpMethod = "GET" Or httpMethod = "PROPFIND" Then
            dorlemexInt.logKey = Guid.NewGuid
        Else
            logKey = dorlemexInt.logRequest(httpMethod, filePath)
            dorlemexInt.logKey = logKey
        End If

        ' Answers a cross-domain policy naming only the host of Common.DORLEMEXUrl, or an empty
        ' domain when that value is not a well-formed absolute URI. It is sent before
        ' authentication.
        If httpMethod = "GET" And filePath.EndsWith("/crossdomain.xml") Then
            context.Response.Write("<?xml version=""1.0""?><!DOCTYPE cross-domain-policy SYSTEM ""http://www.macromedia.com/xml/dtds/cross-domain-policy.dtd""><cross-domain-policy><allow-access-from domain=""" & If(Uri.IsWellFormedUriString(Common.DORLEMEXUrl, UriKind.Absolute), New Uri(Common.DORLEMEXUrl).Host, "") & """ /></cross-domain-policy>")
            context.Response.End()
            Exit Sub
        End If


        ' Any non-empty "version" query value on a GET returns the server version, also without
        ' authentication.
        If httpMethod = "GET" And context.Request.QueryString("version") <> "" Then
            context.Response.Write("WebDAV Server Version: " & Common.serverVersion)
            context.Response.End()
            Exit Sub
        End If

        Common.writeMessage("BEGINNING REQUEST ------------------------------------------------------------------", dorlemexInt)
        Common.writeMessage("Request HTTP Method: " & httpMethod & "; File Path: " & filePath, dorlemexInt)
        Common.writeMessage("Headers: " & Common.httpHeadersToString(context.Request), dorlemexInt)
        Dim isAuthenticated As Boolean = True
        ' OPTIONS skips authentication, and for other methods authenticate receives the response
        ' so it can write to it.
        If httpMethod <> "OPTIONS" Then
            isAuthenticated = dorlemexInt.authenticate(context.Request, context.Response)
        End If
        If isAuthenticated Then
            Common.writeMessage("Authorized", dorlemexInt)

            Common.embed = u.OverrideBlank(context.Request.QueryString("embed"), False, "")


            ' A new engine per request means its hierarchy list and upload fields start empty each
            ' time.
            Dim davEngine As New ObtaVia.WDEngine

            Dim isGet As Boolean = False
            davEngine.DORLEMEX = dorlemexInt
            ' Each case installs a custom handler and stores the handler it replaced in
            ' OriginalHandler. Methods without a case, such as OPTIONS, run with the engine's
            ' existing handler.
            Select Case httpMethod
                Case "GET"
                    Dim getHandler As New GetHandler
                    getHandler.DORLEMEX = dorlemexInt
                    getHandler.engine = davEngine
                    getHandler.OriginalHandler = davEngine.RegisterMethodHandler("GET", getHandler)
                    isGet = True
                Case "PROPFIND"
                    Dim propfindHandler As New PropfindHandler
                    propfindHandler.DORLEMEX = dorlemexInt
                    propfindHandler.engine = davEngine
                    propfindHandler.OriginalHandler = davEngine.RegisterMethodHandler("PROPFIND", propfindHandler)
                    isGet = True
                Case "DELETE"
                    Dim deleteHandler As New DeleteHandler
                    deleteHandler.DORLEMEX = dorlemexInt
                    deleteHandler.engine = davEngine
                    deleteHandler.OriginalHandler = davEngine.RegisterMethodHandler("DELETE", deleteHandler)
                Case "MOVE"
                    Dim moveHandler As New MoveHandler
                    moveHandler.DORLEMEX = dorlemexInt
                    moveHandler.engine = davEngine
                    moveHandler.OriginalHandler = davEngine.RegisterMethodHandler("MOVE", moveHandler)
                Case "COPY"
                    Dim copyHandler As New CopyHandler
                    copyHandler.DORLEMEX = dorlemexInt
                    copyHandler.engine = davEngine
                    copyHandler.OriginalHandler = davEngine.RegisterMethodHandler("COPY", copyHandler)
                Case "POST", "PUT"
                    Dim uploadHandler As New PostHandler
                    uploadHandler.DORLEMEX = dorlemexInt
                    uploadHandler.engine = davEngine
                    uploadHandler.OriginalHandler = davEngine.RegisterMethodHandler(httpMethod, uploadHandler)
                    dorlemexInt.actualContentLength = u.OverrideBlank(context.Request.QueryString("acl"), CLng(0), "")
                Case "MKCOL"
                    Dim makeHandler As New MkcolHandler
                    makeHandler.DORLEMEX = dorlemexInt
                    makeHandler.engine = davEngine
                    makeHandler.OriginalHandler = davEngine.RegisterMethodHandler("MKCOL", makeHandler)
                Case "PROPPATCH"
                    Dim proppatchHandler As New ProppatchHandler
                    proppatchHandler.DORLEMEX = dorlemexInt
                    proppatchHandler.engine = davEngine
                    proppatchHandler.OriginalHandler = davEngine.RegisterMethodHandler("PROPPATCH", proppatchHandler)
            End Select

            ' isGet is set for GET and PROPFIND only, so every other method, including those
            ' without a case above, logs the user against logKey.
            If Not isGet Then
                dorlemexInt.logUser(logKey)
            End If

            Try
                ' The content-length message has its own Try, so failing to read it cannot prevent
                ' the engine run.
                Try
                    If httpMethod = "POST" Or httpMethod = "PUT" Then
                        Common.writeMessage("Upload file request content length: " & context.Request.ContentLength.ToString, dorlemexInt)
                    End If
                Catch ex As Exception
                End Try
                davEngine.Run(context)
            Catch ex As Exception
                Common.writeMessage("Error: " & ex.Message & "; Call Stack: " & ex.StackTrace, dorlemexInt, ITHit.WebDAV.Logger.LogLevel.Error)
            End Try

            Common.writeMessage("Response Status Code: " & context.Response.StatusCode, dorlemexInt)
            If logKey <> Guid.Empty Then
                dorlemexInt.logResponse(logKey, context.Response.StatusCode)
            End If

            Common.writeMessage("Response Complete", dorlemexInt)

        Else
            Common.writeMessage("NOT Authorized", dorlemexInt)
        End If
        Common.writeMessage("ENDING REQUEST --------------------------------------------------------------------------", dorlemexInt)
        ' Two blank log lines separate one request's messages from the next.
        Common.writeMessage("", Nothing)
        Common.writeMessage("", Nothing)
    End Sub

    ''' <summary>
    ''' Each entry from Common.getMimeTypes extends the engine's type table. An exception ends the
    ''' loop and is logged, and entries already added stay in place.
    ''' </summary>
    Private Sub loadMimeTypes()
        Try
            Dim mimeTypes() As Common.MimeTypeItem = Common.getMimeTypes()
            Common.writeMessage("MIME type list length: " & mimeTypes.Length.ToString, Nothing)
            For Each mti As Common.MimeTypeItem In mimeTypes
                ITHit.WebDAV.Server.MimeType.ExtendTypesTable(mti.extension, mti.mimeType)
            Next

        Catch ex As Exception
            Common.writeMessage("Error loading MIME types: " & ex.Message, Nothing)
        End Try
    End Sub

End Class
