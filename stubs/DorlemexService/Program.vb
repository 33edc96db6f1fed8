' Stand-in for the DORLEMEX application's web service (services/WebDAV.aspx): a small HttpListener program on 127.0.0.1
' that answers the calls DORLEMEXInterface.HTTP makes in web mode (verifyTicket, verifyDigest, checkVersion, getUpdate,
' logRequest, logUser, logResponse, getSecurity, updateSecurityPath, deleteSecurityPath, addAttachment) from a JSON
' data file (users, tickets, security rows). It is written from the callers in src/DORLEMEXInterface.vb and
' src/Security.vb only, not from the real service.
'
' Run: mono bin/Debug/net48/DorlemexService.exe [--port 8081] --data service-data.json
' Every call is printed to stdout as "CALL <method> <params json> a=<ticket>", followed by a line for what it records.
' State (callbacks, log entries, security changes) lives in memory only; the data file is never written.

Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    Private ReadOnly stateLock As New Object
    Private ReadOnly outLock As New Object

    Private data As JObject
    Private dataFolder As String = ""
    Private users As New List(Of JObject)
    Private tickets As New List(Of JObject)
    Private security As New List(Of JObject)

    ' callback ticket handed out by verifyTicket / verifyDigest -> user object
    Private callbacks As New Dictionary(Of String, JObject)(StringComparer.Ordinal)
    ' logKey -> log entry
    Private logEntries As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)

    Private listener As HttpListener
    Private stopping As Boolean = False

    Function Main(args As String()) As Integer
        Dim port As Integer = 8081
        Dim dataPath As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "--port"
                    If i + 1 >= args.Length OrElse Not Integer.TryParse(args(i + 1), port) Then
                        Console.Error.WriteLine("--port needs a number")
                        Return 2
                    End If
                    i += 1
                Case "--data"
                    If i + 1 >= args.Length Then
                        Console.Error.WriteLine("--data needs a file name")
                        Return 2
                    End If
                    dataPath = args(i + 1)
                    i += 1
                Case Else
                    Console.Error.WriteLine("unknown argument: " & args(i))
                    Return 2
            End Select
            i += 1
        End While

        If dataPath Is Nothing OrElse Not File.Exists(dataPath) Then
            Console.Error.WriteLine(If(dataPath Is Nothing, "--data FILE is needed", "data file not found: " & dataPath))
            Return 2
        End If
        Try
            LoadData(dataPath)
        Catch ex As Exception
            Console.Error.WriteLine("cannot read data file " & dataPath & ": " & ex.Message)
            Return 2
        End Try

        Dim prefix As String = "http://127.0.0.1:" & port.ToString() & "/"
        listener = New HttpListener()
        listener.Prefixes.Add(prefix)
        Try
            listener.Start()
        Catch ex As Exception
            Console.Error.WriteLine("cannot listen on " & prefix & ": " & ex.Message)
            Return 1
        End Try

        AddHandler Console.CancelKeyPress, AddressOf OnCancel
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) StopListener()

        Say("LISTENING " & prefix & " data=" & dataPath)

        ' Requests are handled one at a time; state is still guarded by SyncLock.
        While Not stopping
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                If stopping Then Exit While
                Say("ERROR accept " & ex.Message)
                Continue While
            End Try
            HandleContext(ctx)
        End While
        Say("STOPPED")
        Return 0
    End Function

    Private Sub OnCancel(sender As Object, e As ConsoleCancelEventArgs)
        e.Cancel = True
        StopListener()
    End Sub

    Private Sub StopListener()
        If stopping Then Return
        stopping = True
        Try
            If listener IsNot Nothing Then listener.Close()
        Catch
        End Try
    End Sub

    ' ---------------------------------------------------------------- output

    Private Sub Say(line As String)
        SyncLock outLock
            Console.Out.WriteLine(line.Replace(vbCr, " ").Replace(vbLf, " "))
            Console.Out.Flush()
        End SyncLock
    End Sub

    ' ---------------------------------------------------------------- data

    Private Sub LoadData(dataPath As String)
        data = JObject.Parse(File.ReadAllText(dataPath, Encoding.UTF8))
        dataFolder = Path.GetDirectoryName(Path.GetFullPath(dataPath))
        users = ObjectsOf(data("users"))
        tickets = ObjectsOf(data("tickets"))
        security = ObjectsOf(data("security"))
    End Sub

    Private Function ObjectsOf(t As JToken) As List(Of JObject)
        Dim l As New List(Of JObject)
        Dim arr As JArray = TryCast(t, JArray)
        If arr IsNot Nothing Then
            For Each x As JToken In arr
                Dim o As JObject = TryCast(x, JObject)
                If o IsNot Nothing Then l.Add(o)
            Next
        End If
        Return l
    End Function

    Private Function FindUserByID(userID As String) As JObject
        For Each usr As JObject In users
            If String.Equals(Str(usr, "userID"), userID, StringComparison.OrdinalIgnoreCase) Then Return usr
        Next
        Return Nothing
    End Function

    Private Function FindTicket(ticket As String) As JObject
        If String.IsNullOrEmpty(ticket) Then Return Nothing
        For Each t As JObject In tickets
            If Str(t, "ticket") = ticket Then Return t
        Next
        Return Nothing
    End Function

    ' The user behind the a field: a callback handed out earlier, or else a ticket from the data file.
    Private Function UserFromTicket(a As String) As JObject
        If String.IsNullOrEmpty(a) Then Return Nothing
        Dim usr As JObject = Nothing
        If callbacks.TryGetValue(a, usr) Then Return usr
        Dim t As JObject = FindTicket(a)
        If t IsNot Nothing Then Return FindUserByID(Str(t, "userID"))
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- value helpers

    Private Function Str(o As JObject, name As String) As String
        If o Is Nothing Then Return ""
        Dim t As JToken = o(name)
        If t Is Nothing OrElse t.Type = JTokenType.Null OrElse t.Type = JTokenType.Undefined Then Return ""
        If t.Type = JTokenType.Boolean Then Return If(t.Value(Of Boolean)(), "true", "false")
        If t.Type = JTokenType.Object OrElse t.Type = JTokenType.Array Then Return t.ToString(Formatting.None)
        Return t.ToString()
    End Function

    Private Function Lng(o As JObject, name As String) As Long
        Dim s As String = Str(o, name).Trim()
        Dim v As Long
        If Long.TryParse(s, v) Then Return v
        Dim d As Double
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return CLng(d)
        Return 0
    End Function

    Private Function Bool(o As JObject, name As String) As Boolean
        If o Is Nothing Then Return False
        Dim t As JToken = o(name)
        If t Is Nothing Then Return False
        If t.Type = JTokenType.Boolean Then Return t.Value(Of Boolean)()
        Dim s As String = Str(o, name).Trim().ToLowerInvariant()
        Return s = "true" OrElse s = "1" OrElse s = "yes" OrElse s = "-1"
    End Function

    Private Function TokenOr(o As JObject, name As String, fallback As JToken) As JToken
        If o Is Nothing Then Return fallback
        Dim t As JToken = o(name)
        If t Is Nothing Then Return fallback
        Return t.DeepClone()
    End Function

    ' "\" -> "/", trimmed of "/" and blanks, lower-cased
    Private Function NormPath(p As String) As String
        Return If(p, "").Replace("\", "/").Trim().Trim("/"c).ToLowerInvariant()
    End Function

    ' Same as NormPath but keeping the case, for storing.
    Private Function CleanPath(p As String) As String
        Return If(p, "").Replace("\", "/").Trim().Trim("/"c)
    End Function

    ' True when path equals root or lies under it; an empty root covers everything.
    Private Function IsAtOrUnder(path As String, root As String) As Boolean
        If root.Length = 0 Then Return True
        Return path = root OrElse path.StartsWith(root & "/", StringComparison.Ordinal)
    End Function

    Private Function Md5Hex(s As String) As String
        Using md5 As MD5 = MD5.Create()
            Dim h As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(s))
            Dim sb As New StringBuilder()
            For Each b As Byte In h
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    Private Function NewCallback() As String
        Return "cb-" & Guid.NewGuid().ToString()
    End Function

    ' ---------------------------------------------------------------- HTTP

    Private Sub HandleContext(ctx As HttpListenerContext)
        Dim status As Integer = 200
        Dim answer As JObject
        Try
            Dim req As HttpListenerRequest = ctx.Request
            Dim localPath As String = req.Url.AbsolutePath
            If req.HttpMethod <> "POST" OrElse Not (localPath.EndsWith("/services/WebDAV.aspx", StringComparison.OrdinalIgnoreCase)) Then
                Say("HTTP 404 " & req.HttpMethod & " " & localPath)
                status = 404
                answer = New JObject From {{"error", "not found"}}
            Else
                Dim body As String
                Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                answer = Dispatch(body)
            End If
        Catch ex As Exception
            status = 500
            answer = New JObject From {{"error", ex.Message}}
            Say("ERROR " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer.ToString(Formatting.None))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentEncoding = Encoding.UTF8
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.OutputStream.Close()
        Catch ex As Exception
            Say("ERROR writing response: " & ex.Message)
        End Try
    End Sub

    ' Reads the form body "m=<method>&params=<json>&a=<ticket>" as a form is read: fields split on
    ' "&", each value URL-decoded.
    Private Sub SplitBody(body As String, ByRef method As String, ByRef params As String, ByRef ticket As String)
        Dim form = System.Web.HttpUtility.ParseQueryString(If(body, ""))
        method = If(form("m"), "").Trim()
        params = If(form("params"), "").Trim()
        ticket = If(form("a"), "")
    End Sub

    Private Function Dispatch(body As String) As JObject
        Dim method As String = Nothing, rawParams As String = Nothing, a As String = Nothing
        SplitBody(body, method, rawParams, a)

        Dim p As JObject
        If rawParams.Length = 0 Then
            p = New JObject
        Else
            Try
                p = JObject.Parse(rawParams)
            Catch ex As JsonException
                Say("CALL " & method & " " & rawParams & " a=" & a)
                Throw New Exception("params is not a JSON object: " & ex.Message)
            End Try
        End If
        Say("CALL " & method & " " & p.ToString(Formatting.None) & " a=" & a)

        SyncLock stateLock
            Select Case method
                Case "verifyTicket" : Return VerifyTicket(p)
                Case "verifyDigest" : Return VerifyDigest(p)
                Case "checkVersion" : Return New JObject From {{"requiredVersion", Str(data, "requiredVersion")}}
                Case "getUpdate" : Return GetUpdate()
                Case "logRequest" : Return LogRequest(p, a)
                Case "logUser" : Return LogUser(p, a)
                Case "logResponse" : Return LogResponse(p)
                Case "getSecurity" : Return GetSecurity(p, a)
                Case "updateSecurityPath" : Return UpdateSecurityPath(p)
                Case "deleteSecurityPath" : Return DeleteSecurityPath(p)
                Case "addAttachment" : Return AddAttachment(p)
                Case Else
                    Say("UNKNOWN method " & method)
                    Return New JObject From {{"error", "unknown method"}}
            End Select
        End SyncLock
    End Function

    ' ---------------------------------------------------------------- methods

    Private Function VerifyTicket(p As JObject) As JObject
        Dim ticket As String = Str(p, "ticket")
        Dim t As JObject = FindTicket(ticket)
        Dim usr As JObject = If(t Is Nothing, Nothing, FindUserByID(Str(t, "userID")))
        If usr Is Nothing Then
            Say("AUTH ticket refused " & ticket)
            Return New JObject From {{"authenticated", False}}
        End If
        Dim cb As String = NewCallback()
        callbacks(cb) = usr
        Say("AUTH ticket " & ticket & " user " & Str(usr, "userID") & " callback " & cb & " path " & Str(t, "path"))
        Return New JObject From {
            {"authenticated", True},
            {"userKey", TokenOr(usr, "userKey", New JValue(0))},
            {"companyKey", TokenOr(usr, "companyKey", New JValue(0))},
            {"allAccess", Bool(usr, "allAccess")},
            {"callback", cb},
            {"path", Str(t, "path")},
            {"cacheSeconds", TokenOr(data, "cacheSeconds", New JValue(0))}
        }
    End Function

    ' Parses the fields of an RFC 2617 Digest header: name=value or name="value", comma-separated.
    Private Function ParseDigest(header As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim s As String = If(header, "").Trim()
        If s.StartsWith("Digest", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(6)
        Dim i As Integer = 0
        Dim n As Integer = s.Length
        While i < n
            While i < n AndAlso (s(i) = ","c OrElse Char.IsWhiteSpace(s(i)))
                i += 1
            End While
            If i >= n Then Exit While
            Dim start As Integer = i
            While i < n AndAlso s(i) <> "="c AndAlso s(i) <> ","c
                i += 1
            End While
            Dim name As String = s.Substring(start, i - start).Trim()
            Dim value As String = ""
            If i < n AndAlso s(i) = "="c Then
                i += 1
                While i < n AndAlso Char.IsWhiteSpace(s(i))
                    i += 1
                End While
                If i < n AndAlso s(i) = """"c Then
                    i += 1
                    Dim sb As New StringBuilder()
                    While i < n AndAlso s(i) <> """"c
                        If s(i) = "\"c AndAlso i + 1 < n Then i += 1
                        sb.Append(s(i))
                        i += 1
                    End While
                    i += 1 ' closing quote
                    value = sb.ToString()
                Else
                    start = i
                    While i < n AndAlso s(i) <> ","c
                        i += 1
                    End While
                    value = s.Substring(start, i - start).Trim()
                End If
            End If
            If name.Length > 0 Then result(name) = value
        End While
        Return result
    End Function

    Private Function VerifyDigest(p As JObject) As JObject
        Dim f As Dictionary(Of String, String) = ParseDigest(Str(p, "digestAuthorizationHeader"))
        Dim httpMethod As String = Str(p, "requestHTTPMethod")
        Dim g = Function(k As String) As String
                    Dim v As String = Nothing
                    If f.TryGetValue(k, v) Then Return v
                    Return ""
                End Function
        Dim username As String = g("username")
        Dim usr As JObject = If(username.Length > 0, FindUserByID(username), Nothing)
        If usr Is Nothing OrElse g("response").Length = 0 Then
            Say("AUTH digest refused user " & username & " (unknown user or no response)")
            Return New JObject From {{"authenticated", False}}
        End If
        Dim ha1 As String = Md5Hex(username & ":" & g("realm") & ":" & Str(usr, "password"))
        Dim ha2 As String = Md5Hex(httpMethod & ":" & g("uri"))
        Dim expected As String
        If g("qop").Length > 0 Then
            expected = Md5Hex(ha1 & ":" & g("nonce") & ":" & g("nc") & ":" & g("cnonce") & ":" & g("qop") & ":" & ha2)
        Else
            expected = Md5Hex(ha1 & ":" & g("nonce") & ":" & ha2)
        End If
        If Not String.Equals(expected, g("response").Trim(), StringComparison.OrdinalIgnoreCase) Then
            Say("AUTH digest refused user " & username & " (response mismatch)")
            Return New JObject From {{"authenticated", False}}
        End If
        Dim cb As String = NewCallback()
        callbacks(cb) = usr
        Say("AUTH digest user " & Str(usr, "userID") & " callback " & cb)
        Return New JObject From {
            {"authenticated", True},
            {"userKey", TokenOr(usr, "userKey", New JValue(0))},
            {"companyKey", TokenOr(usr, "companyKey", New JValue(0))},
            {"callback", cb}
        }
    End Function

    Private Function GetUpdate() As JObject
        Dim pkg As String = Str(data, "updatePackage").Trim()
        If pkg.Length > 0 Then
            Dim full As String = If(Path.IsPathRooted(pkg), pkg, Path.Combine(dataFolder, pkg))
            If File.Exists(full) Then
                Dim bytes As Byte() = File.ReadAllBytes(full)
                Say("UPDATE package " & full & " " & bytes.Length.ToString() & " bytes")
                Return New JObject From {{"fileName", Path.GetFileName(full)}, {"content", Convert.ToBase64String(bytes)}}
            End If
        End If
        Say("UPDATE no package")
        Return New JObject From {{"error", "no update package"}}
    End Function

    Private Function LogRequest(p As JObject, a As String) As JObject
        Dim key As String = Guid.NewGuid().ToString()
        Dim usr As JObject = UserFromTicket(a)
        Dim entry As New JObject From {
            {"logKey", key},
            {"method", Str(p, "method")},
            {"url", Str(p, "url")},
            {"userKey", If(usr Is Nothing, CType(JValue.CreateNull(), JToken), TokenOr(usr, "userKey", JValue.CreateNull()))}
        }
        logEntries(key) = entry
        Say("LOG request " & key & " " & Str(p, "method") & " " & Str(p, "url"))
        Return New JObject From {{"logKey", key}}
    End Function

    Private Function LogUser(p As JObject, a As String) As JObject
        Dim key As String = Str(p, "logKey")
        Dim usr As JObject = UserFromTicket(a)
        Dim entry As JObject = Nothing
        If logEntries.TryGetValue(key, entry) Then
            entry("userKey") = If(usr Is Nothing, CType(JValue.CreateNull(), JToken), TokenOr(usr, "userKey", JValue.CreateNull()))
        End If
        Say("LOG user " & key & " " & If(usr Is Nothing, "none", Str(usr, "userKey")))
        Return New JObject From {{"ok", True}}
    End Function

    Private Function LogResponse(p As JObject) As JObject
        Dim key As String = Str(p, "logKey")
        Dim code As String = Str(p, "responseCode")
        Dim entry As JObject = Nothing
        If logEntries.TryGetValue(key, entry) Then entry("responseCode") = code
        Say("LOG response " & key & " " & code)
        Return New JObject From {{"ok", True}}
    End Function

    Private Function GetSecurity(p As JObject, a As String) As JObject
        Dim userKey As Long = Lng(p, "userKey")
        If userKey = 0 Then
            Dim usr As JObject = UserFromTicket(a)
            If usr IsNot Nothing Then userKey = Lng(usr, "userKey")
        End If
        Dim projectNumber As String = Str(p, "projectNumber")
        Dim nullPath As Boolean = Bool(p, "nullPath")
        Dim wanted As String = NormPath(Str(p, "path"))

        Dim table As New JArray
        Dim best As JObject = Nothing
        Dim bestLen As Integer = -1
        For Each row As JObject In security
            If Lng(row, "userKey") <> userKey Then Continue For
            If Not String.Equals(Str(row, "projectNumber"), projectNumber, StringComparison.OrdinalIgnoreCase) Then Continue For
            If nullPath Then
                table.Add(row.DeepClone())
            Else
                Dim rp As String = NormPath(Str(row, "Path"))
                If IsAtOrUnder(wanted, rp) AndAlso rp.Length > bestLen Then
                    best = row
                    bestLen = rp.Length
                End If
            End If
        Next
        If Not nullPath AndAlso best IsNot Nothing Then table.Add(best.DeepClone())
        Say("SECURITY get user " & userKey.ToString() & " project " & projectNumber & " path " &
            If(nullPath, "(all)", """" & wanted & """") & " -> " & table.Count.ToString() & " row(s)")
        Return New JObject From {{"data", New JObject From {{"table", table}}}}
    End Function

    Private Function UpdateSecurityPath(p As JObject) As JObject
        Dim projectNumber As String = Str(p, "projectNumber")
        Dim origClean As String = CleanPath(Str(p, "originalPath"))
        Dim orig As String = origClean.ToLowerInvariant()
        Dim newPath As String = CleanPath(Str(p, "newPath"))
        Dim isCopy As Boolean = Bool(p, "isCopy")
        Dim changed As Integer = 0
        For Each row As JObject In security.ToList()
            If Not String.Equals(Str(row, "projectNumber"), projectNumber, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim rpClean As String = CleanPath(Str(row, "Path"))
            Dim rp As String = rpClean.ToLowerInvariant()
            If Not IsAtOrUnder(rp, orig) Then Continue For
            Dim remainder As String = rpClean.Substring(Math.Min(origClean.Length, rpClean.Length)).TrimStart("/"c)
            Dim replaced As String
            If newPath.Length = 0 Then
                replaced = remainder
            ElseIf remainder.Length = 0 Then
                replaced = newPath
            Else
                replaced = newPath & "/" & remainder
            End If
            If isCopy Then
                Dim copy As JObject = CType(row.DeepClone(), JObject)
                copy("Path") = replaced
                security.Add(copy)
            Else
                row("Path") = replaced
            End If
            changed += 1
        Next
        Say("SECURITY update project " & projectNumber & " """ & origClean & """ -> """ & newPath & """ " &
            If(isCopy, "copy", "move") & " " & changed.ToString() & " row(s)")
        Return New JObject From {{"ok", True}}
    End Function

    Private Function DeleteSecurityPath(p As JObject) As JObject
        Dim projectNumber As String = Str(p, "projectNumber")
        Dim target As String = NormPath(Str(p, "path"))
        Dim removed As Integer = security.RemoveAll(
            Function(row As JObject) String.Equals(Str(row, "projectNumber"), projectNumber, StringComparison.OrdinalIgnoreCase) AndAlso
                                     IsAtOrUnder(NormPath(Str(row, "Path")), target))
        Say("SECURITY delete project " & projectNumber & " """ & target & """ " & removed.ToString() & " row(s)")
        Return New JObject From {{"ok", True}}
    End Function

    Private Function AddAttachment(p As JObject) As JObject
        Say("ATTACHMENT " & Str(p, "entity") & " " & Str(p, "entityKey") & " " & Str(p, "fileName") & " " &
            Str(p, "path") & " " & Str(p, "size") & " by " & Str(p, "addedBy"))
        Return New JObject From {{"ok", True}}
    End Function

End Module
