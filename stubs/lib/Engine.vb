' Stand-in for the ITHit WebDAV server engine: a small working replacement written from this project's callers.
' Plain RFC 4918 handling over the items the project supplies; it makes no licence key and does not judge Engine.License.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports ITHit.WebDAV.Server.Response
Imports ITHit.WebDAV.Server.ResumableUpload

Namespace Global.ITHit.WebDAV.Server

    ''' <summary>A WebDAV property (XML-serializable).</summary>
    Public Class [Property]
        Public Name As String
        Public [Namespace] As String
        Public Value As String
        Public Sub New()
        End Sub
        Public Sub New(name As String, ns As String, value As String)
            Me.Name = name : Me.Namespace = ns : Me.Value = value
        End Sub
    End Class

    ''' <summary>A lock (XML-serializable). Token is a bare GUID string; Timeout in seconds, -1 = infinite.</summary>
    Public Class LockInfo
        Public Token As String
        Public [Shared] As Boolean
        Public Deep As Boolean
        Public Timeout As Long
        Public Owner As String
        Public Sub New()
        End Sub
    End Class

    Public Interface IHierarchyItem
        Function Delete() As WebDAVResponse
        ReadOnly Property Name As String
        ReadOnly Property Created As Date
        ReadOnly Property Modified As Date
        ReadOnly Property Parent As IFolder
        Function CopyTo(folder As IFolder, destName As String, deep As Boolean) As WebDAVResponse
        Function MoveTo(folder As IFolder, destName As String) As WebDAVResponse
        Function GetProperties(ByRef props() As [Property]) As WebDAVResponse
        Function GetPropertyNames(ByRef props() As [Property]) As WebDAVResponse
        Function UpdateProperties(setProps() As [Property], delProps() As [Property]) As WebDAVResponse
        ReadOnly Property Path As String
    End Interface

    Public Interface ILock
        ReadOnly Property ActiveLocks As LockInfo()
        Function Lock(ByRef lockInfo As LockInfo) As WebDAVResponse
        Function RefreshLock(ByRef lockInfo As LockInfo) As WebDAVResponse
        Function Unlock(lockToken As String) As WebDAVResponse
    End Interface

    Public Interface IFolder
        Inherits IHierarchyItem
        ReadOnly Property Children As IHierarchyItem()
        Function CreateResource(name As String) As WebDAVResponse
        Function CreateFolder(name As String) As WebDAVResponse
    End Interface

    Public Interface IResource
        Inherits IHierarchyItem
        ReadOnly Property ContentType As String
        ReadOnly Property ContentLength As Long
        Function WriteToStream(output As Stream, startIndex As Long, count As Long) As WebDAVResponse
        Function SaveFromStream(content As Stream, contentType As String) As WebDAVResponse
    End Interface

    Public Interface IFolderLock
        Function CreateLockNull(name As String, ByRef lockInfo As LockInfo) As WebDAVResponse
    End Interface

    Public Interface ILockNull
        Inherits IHierarchyItem
        Function ConvertToFolder() As WebDAVResponse
        Function ConvertToResource() As WebDAVResponse
    End Interface

    Public Interface IResponse
        Property StatusCode As Integer
        ReadOnly Property OutputStream As Stream
    End Interface

    Public Interface IMethodHandler
        WriteOnly Property OriginalHandler As IMethodHandler
        Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem)
    End Interface

    ''' <summary>MIME types by extension (leading dot optional, case-insensitive).</summary>
    Public Class MimeType
        Private Shared ReadOnly table As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {".txt", "text/plain"}, {".htm", "text/html"}, {".html", "text/html"}, {".css", "text/css"},
            {".js", "application/javascript"}, {".xml", "text/xml"}, {".json", "application/json"},
            {".csv", "text/csv"}, {".rtf", "application/rtf"}, {".pdf", "application/pdf"},
            {".zip", "application/zip"}, {".gif", "image/gif"}, {".jpg", "image/jpeg"}, {".jpeg", "image/jpeg"},
            {".png", "image/png"}, {".bmp", "image/bmp"}, {".tif", "image/tiff"}, {".tiff", "image/tiff"},
            {".ico", "image/x-icon"}, {".svg", "image/svg+xml"}, {".doc", "application/msword"},
            {".docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document"},
            {".xls", "application/vnd.ms-excel"},
            {".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"},
            {".ppt", "application/vnd.ms-powerpoint"},
            {".pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation"},
            {".mp3", "audio/mpeg"}, {".wav", "audio/wav"}, {".mp4", "video/mp4"}, {".avi", "video/x-msvideo"},
            {".mov", "video/quicktime"}, {".swf", "application/x-shockwave-flash"}}

        Private Shared Function Norm(ext As String) As String
            If ext Is Nothing Then Return ""
            ext = ext.Trim()
            If ext.Length = 0 Then Return ""
            If Not ext.StartsWith(".") Then ext = "." & ext
            Return ext
        End Function

        Public Shared Function GetMimeType(ext As String) As String
            Dim k As String = Norm(ext)
            If k.Length = 0 Then Return Nothing
            SyncLock table
                Dim v As String = Nothing
                If table.TryGetValue(k, v) Then Return v
            End SyncLock
            Return Nothing
        End Function

        Public Shared Sub ExtendTypesTable(ext As String, mime As String)
            Dim k As String = Norm(ext)
            If k.Length = 0 OrElse String.IsNullOrEmpty(mime) Then Return
            SyncLock table
                table(k) = mime.Trim()
            End SyncLock
        End Sub
    End Class

    ''' <summary>The current request. InputStream is buffered: every read of the property gives a fresh stream at position 0.</summary>
    Public Class Request
        Private ReadOnly _req As HttpRequest
        Private _body As Byte()
        Private _bodyFile As String
        Private _tokens As StringCollection
        Private Const MemoryLimit As Long = 32L * 1024 * 1024

        Public Sub New(req As HttpRequest, path As String)
            _req = req
            Me.Path = path
        End Sub

        ''' <summary>The decoded request path relative to the application, as passed to GetHierarchyItem.</summary>
        Public ReadOnly Property Path As String
        Public ReadOnly Property Headers As NameValueCollection
            Get
                Return _req.Headers
            End Get
        End Property
        Public ReadOnly Property HttpMethod As String
            Get
                Return _req.HttpMethod
            End Get
        End Property
        Public ReadOnly Property ApplicationPath As String
            Get
                Return _req.ApplicationPath
            End Get
        End Property
        Public ReadOnly Property ContentType As String
            Get
                Return _req.ContentType
            End Get
        End Property
        Public ReadOnly Property Files As HttpFileCollection
            Get
                Return _req.Files
            End Get
        End Property

        Public ReadOnly Property InputStream As Stream
            Get
                If _body Is Nothing AndAlso _bodyFile Is Nothing Then
                    Dim src As Stream = _req.InputStream
                    If _req.ContentLength > MemoryLimit Then
                        _bodyFile = IO.Path.Combine(IO.Path.GetTempPath(), "davbody-" & Guid.NewGuid().ToString("N"))
                        Using fs As New FileStream(_bodyFile, FileMode.CreateNew, FileAccess.Write)
                            src.CopyTo(fs)
                        End Using
                    Else
                        Dim ms As New MemoryStream()
                        src.CopyTo(ms)
                        _body = ms.ToArray()
                    End If
                End If
                If _bodyFile IsNot Nothing Then
                    Return New FileStream(_bodyFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                End If
                Return New MemoryStream(_body, False)
            End Get
        End Property

        ''' <summary>Lock tokens from the If and Lock-Token headers, bare (no brackets, no opaquelocktoken:/urn:uuid: prefix).</summary>
        Public ReadOnly Property ClientLockTokens As StringCollection
            Get
                If _tokens Is Nothing Then
                    Dim list As New StringCollection()
                    Dim ifHeader As String = _req.Headers("If")
                    If Not String.IsNullOrEmpty(ifHeader) Then
                        Dim lists As MatchCollection = Regex.Matches(ifHeader, "\(([^)]*)\)")
                        Dim sources As New List(Of String)
                        If lists.Count > 0 Then
                            For Each m As Match In lists : sources.Add(m.Groups(1).Value) : Next
                        Else
                            sources.Add(ifHeader)
                        End If
                        For Each s As String In sources
                            For Each m As Match In Regex.Matches(s, "<([^>]*)>")
                                Dim t As String = BareToken(m.Groups(1).Value)
                                If t.Length > 0 AndAlso Not list.Contains(t) Then list.Add(t)
                            Next
                        Next
                    End If
                    Dim lt As String = BareToken(_req.Headers("Lock-Token"))
                    If lt.Length > 0 AndAlso Not list.Contains(lt) Then list.Add(lt)
                    _tokens = list
                End If
                Return _tokens
            End Get
        End Property

        ''' <summary>Strips brackets and the opaquelocktoken: / urn:uuid: prefix from a token.</summary>
        Public Shared Function BareToken(token As String) As String
            If token Is Nothing Then Return ""
            Dim t As String = token.Trim().Trim("<"c, ">"c).Trim()
            For Each prefix As String In {"opaquelocktoken:", "urn:uuid:"}
                If t.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then t = t.Substring(prefix.Length)
            Next
            Return t
        End Function

        Friend Sub Cleanup()
            If _bodyFile IsNot Nothing Then
                Try
                    File.Delete(_bodyFile)
                Catch
                End Try
            End If
        End Sub
    End Class

    ''' <summary>IResponse over System.Web.HttpResponse.</summary>
    Public Class HttpResponseAdapter
        Implements IResponse
        Private ReadOnly _resp As HttpResponse
        Public Sub New(resp As HttpResponse)
            _resp = resp
        End Sub
        Public Property StatusCode As Integer Implements IResponse.StatusCode
            Get
                Return _resp.StatusCode
            End Get
            Set(value As Integer)
                _resp.StatusCode = value
                Dim d As String = WebDAVResponse.StatusText(value)
                If d.Length > 0 Then _resp.StatusDescription = d
            End Set
        End Property
        Public ReadOnly Property OutputStream As Stream Implements IResponse.OutputStream
            Get
                Return _resp.OutputStream
            End Get
        End Property
        Public Property ContentType As String
            Get
                Return _resp.ContentType
            End Get
            Set(value As String)
                _resp.ContentType = value
            End Set
        End Property
        Public Sub AddHeader(name As String, value As String)
            _resp.AppendHeader(name, value)
        End Sub
    End Class

    Public MustInherit Class Engine
        Private ReadOnly _handlers As New Dictionary(Of String, IMethodHandler)(StringComparer.OrdinalIgnoreCase)
        Private _request As Global.ITHit.WebDAV.Server.Request

        Public MustOverride Function GetHierarchyItem(path As String) As IHierarchyItem

        Public Overridable ReadOnly Property License As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>Stores the handler for the method; returns the engine's own handler for it.</summary>
        Public Function RegisterMethodHandler(method As String, handler As IMethodHandler) As IMethodHandler
            _handlers(method) = handler
            Return New EngineMethodHandler(Me)
        End Function

        Public ReadOnly Property Request As Global.ITHit.WebDAV.Server.Request
            Get
                Return _request
            End Get
        End Property

        Public Sub Run(context As HttpContext)
            Dim path As String = RelativePath(context.Request.RawUrl, context.Request.ApplicationPath)
            Dim req As New Global.ITHit.WebDAV.Server.Request(context.Request, path)
            _request = req
            Dim resp As New HttpResponseAdapter(context.Response)
            Try
                Dim item As IHierarchyItem = GetHierarchyItem(path)
                Dim handler As IMethodHandler = Nothing
                If Not _handlers.TryGetValue(context.Request.HttpMethod, handler) OrElse handler Is Nothing Then
                    handler = New EngineMethodHandler(Me)
                End If
                handler.ProcessRequest(req, resp, item)
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Try
                    context.Response.StatusCode = 500
                Catch
                End Try
                Throw
            Finally
                req.Cleanup()
            End Try
        End Sub

        ''' <summary>URL (absolute or path, may carry a query) → decoded path relative to the application, no leading "/".</summary>
        Public Shared Function RelativePath(url As String, appPath As String) As String
            If url Is Nothing Then url = ""
            Dim abs As Uri = Nothing
            If url.Contains("://") AndAlso Uri.TryCreate(url, UriKind.Absolute, abs) Then url = abs.AbsolutePath
            Dim q As Integer = url.IndexOf("?"c)
            If q >= 0 Then url = url.Substring(0, q)
            Dim p As String = Uri.UnescapeDataString(url)
            If Not String.IsNullOrEmpty(appPath) AndAlso appPath <> "/" Then
                Dim a As String = appPath.TrimEnd("/"c)
                If p.Equals(a, StringComparison.OrdinalIgnoreCase) Then
                    p = ""
                ElseIf p.StartsWith(a & "/", StringComparison.OrdinalIgnoreCase) Then
                    p = p.Substring(a.Length)
                End If
            End If
            Return p.TrimStart("/"c)
        End Function
    End Class

    ''' <summary>The engine's own handling of every WebDAV method.</summary>
    Friend Class EngineMethodHandler
        Implements IMethodHandler
        Private ReadOnly _engine As Engine
        Private Const DAVNS As String = "DAV:"
        Public Const DefaultLockTimeout As Long = 3600

        Public Sub New(engine As Engine)
            _engine = engine
        End Sub

        Public WriteOnly Property OriginalHandler As IMethodHandler Implements IMethodHandler.OriginalHandler
            Set(value As IMethodHandler)
            End Set
        End Property

        Public Sub ProcessRequest(req As Request, resp As IResponse, item As IHierarchyItem) Implements IMethodHandler.ProcessRequest
            Select Case req.HttpMethod.ToUpperInvariant()
                Case "OPTIONS" : DoOptions(req, resp)
                Case "PROPFIND" : DoPropfind(req, resp, item)
                Case "GET" : DoGet(req, resp, item, False)
                Case "HEAD" : DoGet(req, resp, item, True)
                Case "PUT", "POST" : DoPut(req, resp, item)
                Case "PROPPATCH" : DoProppatch(req, resp, item)
                Case "MKCOL" : DoMkcol(req, resp, item)
                Case "DELETE"
                    If item Is Nothing Then resp.StatusCode = 404 : Return
                    WriteResult(req, resp, item.Delete(), item)
                Case "COPY", "MOVE" : DoCopyMove(req, resp, item, req.HttpMethod.ToUpperInvariant() = "MOVE")
                Case "LOCK" : DoLock(req, resp, item)
                Case "UNLOCK" : DoUnlock(req, resp, item)
                Case Else : resp.StatusCode = 501
            End Select
        End Sub

#Region "helpers"
        Private Shared Sub SetHeader(resp As IResponse, name As String, value As String)
            Dim a As HttpResponseAdapter = TryCast(resp, HttpResponseAdapter)
            If a IsNot Nothing Then
                a.AddHeader(name, value)
            ElseIf HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Response.AppendHeader(name, value)
            End If
        End Sub

        Private Shared Sub SetContentType(resp As IResponse, value As String)
            Dim a As HttpResponseAdapter = TryCast(resp, HttpResponseAdapter)
            If a IsNot Nothing Then
                a.ContentType = value
            ElseIf HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Response.ContentType = value
            End If
        End Sub

        Private Shared Function ReadBody(req As Request) As String
            Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Function

        Private Shared Function LoadXml(text As String) As XmlDocument
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim doc As New XmlDocument()
            doc.LoadXml(text)
            Return doc
        End Function

        Private Shared Function NameOf_(path As String) As String
            Dim p As String = path.TrimEnd("/"c)
            Dim i As Integer = p.LastIndexOf("/"c)
            Return If(i >= 0, p.Substring(i + 1), p)
        End Function

        Private Function ParentFolder(path As String) As IFolder
            Dim p As String = path.TrimEnd("/"c)
            If p.Length = 0 Then Return Nothing
            Dim i As Integer = p.LastIndexOf("/"c)
            Dim parentPath As String = If(i >= 0, p.Substring(0, i), "")
            Return TryCast(_engine.GetHierarchyItem(parentPath), IFolder)
        End Function

        Private Shared Function AppBase(req As Request) As String
            Dim a As String = If(req.ApplicationPath, "").TrimEnd("/"c)
            Return EscapePath(a)
        End Function

        Private Shared Function EscapePath(p As String) As String
            Dim parts As String() = p.Split("/"c)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = Uri.EscapeDataString(parts(i))
            Next
            Return String.Join("/", parts)
        End Function

        Friend Shared Function ItemHref(req As Request, item As IHierarchyItem) As String
            Dim p As String = If(item.Path, "").Replace("\"c, "/"c).Trim("/"c)
            Dim h As String = AppBase(req) & "/" & EscapePath(p)
            If TypeOf item Is IFolder AndAlso Not h.EndsWith("/") Then h &= "/"
            Return h
        End Function

        Private Shared Function HrefOf(req As Request, href As String) As String
            If href Is Nothing Then href = ""
            If href.StartsWith("/") OrElse href.Contains("://") Then Return href
            Return AppBase(req) & "/" & EscapePath(href.Replace("\"c, "/"c).TrimStart("/"c))
        End Function

        Private Shared Function StatusLine(code As Integer) As String
            Return "HTTP/1.1 " & code.ToString(CultureInfo.InvariantCulture) & " " & WebDAVResponse.StatusText(code)
        End Function

        Private Shared Function NewWriter(ms As MemoryStream) As XmlWriter
            Dim s As New XmlWriterSettings()
            s.Encoding = New UTF8Encoding(False)
            s.Indent = False
            Dim w As XmlWriter = XmlWriter.Create(ms, s)
            w.WriteStartDocument()
            Return w
        End Function

        Private Shared Sub Send(resp As IResponse, status As Integer, ms As MemoryStream)
            resp.StatusCode = status
            SetContentType(resp, "text/xml; charset=utf-8")
            Dim bytes As Byte() = ms.ToArray()
            resp.OutputStream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Writes a response object: its status, or the 207 XML body for a multistatus/multiprop.</summary>
        Private Sub WriteResult(req As Request, resp As IResponse, r As WebDAVResponse, item As IHierarchyItem)
            If r Is Nothing Then resp.StatusCode = 200 : Return
            Dim ms As MultistatusResponse = TryCast(r, MultistatusResponse)
            Dim mp As MultipropResponse = TryCast(r, MultipropResponse)
            If ms IsNot Nothing Then
                Dim buf As New MemoryStream()
                Using w As XmlWriter = NewWriter(buf)
                    w.WriteStartElement("D", "multistatus", DAVNS)
                    For Each ir As ItemResponse In ms.Responses
                        w.WriteStartElement("response", DAVNS)
                        w.WriteElementString("href", DAVNS, HrefOf(req, ir.Href))
                        w.WriteElementString("status", DAVNS, StatusLine(If(ir.Response Is Nothing, 200, ir.Response.Status)))
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                End Using
                Send(resp, 207, buf)
            ElseIf mp IsNot Nothing Then
                Dim buf As New MemoryStream()
                Using w As XmlWriter = NewWriter(buf)
                    w.WriteStartElement("D", "multistatus", DAVNS)
                    w.WriteStartElement("response", DAVNS)
                    w.WriteElementString("href", DAVNS, If(item Is Nothing, "", ItemHref(req, item)))
                    For Each pr As PropResponse In mp.Responses
                        w.WriteStartElement("propstat", DAVNS)
                        w.WriteStartElement("prop", DAVNS)
                        If pr.Property IsNot Nothing Then
                            w.WriteStartElement(XmlConvert.EncodeLocalName(pr.Property.Name), If(pr.Property.Namespace, ""))
                            w.WriteEndElement()
                        End If
                        w.WriteEndElement()
                        w.WriteElementString("status", DAVNS, StatusLine(If(pr.Response Is Nothing, 200, pr.Response.Status)))
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                    w.WriteEndElement()
                End Using
                Send(resp, 207, buf)
            Else
                resp.StatusCode = r.Status
            End If
        End Sub
#End Region

        Private Sub DoOptions(req As Request, resp As IResponse)
            resp.StatusCode = 200
            SetHeader(resp, "DAV", "1,2")
            SetHeader(resp, "MS-Author-Via", "DAV")
            SetHeader(resp, "Allow", "OPTIONS, GET, HEAD, POST, PUT, DELETE, PROPFIND, PROPPATCH, MKCOL, COPY, MOVE, LOCK, UNLOCK")
        End Sub

#Region "PROPFIND"
        Private Shared ReadOnly StandardProps As String() = {"displayname", "resourcetype", "creationdate", "getlastmodified",
            "getcontentlength", "getcontenttype", "lockdiscovery", "supportedlock"}

        Private Sub DoPropfind(req As Request, resp As IResponse, item As IHierarchyItem)
            If item Is Nothing Then resp.StatusCode = 404 : Return
            Dim depth As String = If(req.Headers("Depth"), "1").Trim()
            Dim mode As String = "allprop"
            Dim named As New List(Of XmlQualifiedName)
            Dim doc As XmlDocument
            Try
                doc = LoadXml(ReadBody(req))
            Catch ex As XmlException
                resp.StatusCode = 400 : Return
            End Try
            If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
                For Each n As XmlNode In doc.DocumentElement.ChildNodes
                    If n.NodeType <> XmlNodeType.Element Then Continue For
                    Select Case n.LocalName
                        Case "propname" : mode = "propname"
                        Case "allprop" : mode = "allprop"
                        Case "prop"
                            mode = "prop"
                            For Each p As XmlNode In n.ChildNodes
                                If p.NodeType = XmlNodeType.Element Then named.Add(New XmlQualifiedName(p.LocalName, p.NamespaceURI))
                            Next
                    End Select
                Next
            End If
            Dim items As New List(Of IHierarchyItem) From {item}
            If depth <> "0" AndAlso TypeOf item Is IFolder Then
                Dim ch As IHierarchyItem() = DirectCast(item, IFolder).Children
                If ch IsNot Nothing Then items.AddRange(ch.Where(Function(c) c IsNot Nothing))
            End If
            Dim buf As New MemoryStream()
            Using w As XmlWriter = NewWriter(buf)
                w.WriteStartElement("D", "multistatus", DAVNS)
                For Each it As IHierarchyItem In items
                    WriteItem(w, req, it, mode, named)
                Next
                w.WriteEndElement()
            End Using
            Send(resp, 207, buf)
        End Sub

        Private Sub WriteItem(w As XmlWriter, req As Request, it As IHierarchyItem, mode As String, named As List(Of XmlQualifiedName))
            w.WriteStartElement("response", DAVNS)
            w.WriteElementString("href", DAVNS, ItemHref(req, it))
            Dim missing As New List(Of XmlQualifiedName)
            w.WriteStartElement("propstat", DAVNS)
            w.WriteStartElement("prop", DAVNS)
            Select Case mode
                Case "propname"
                    For Each s As String In StandardProps
                        If Not (TypeOf it Is IFolder AndAlso s.StartsWith("getcontent")) Then w.WriteElementString(s, DAVNS, "")
                    Next
                    Dim props() As [Property] = Nothing
                    it.GetPropertyNames(props)
                    If props IsNot Nothing Then
                        For Each p As [Property] In props
                            If p IsNot Nothing AndAlso Not String.IsNullOrEmpty(p.Name) Then
                                w.WriteStartElement(XmlConvert.EncodeLocalName(p.Name), If(p.Namespace, "")) : w.WriteEndElement()
                            End If
                        Next
                    End If
                Case "allprop"
                    For Each s As String In StandardProps
                        WriteStandard(w, req, it, s)
                    Next
                    Dim props() As [Property] = Nothing
                    it.GetProperties(props)
                    WriteCustom(w, props, Nothing)
                Case Else
                    Dim custom As New List(Of [Property])
                    For Each q As XmlQualifiedName In named
                        If q.Namespace = DAVNS AndAlso StandardProps.Contains(q.Name) Then
                            If Not WriteStandard(w, req, it, q.Name) Then missing.Add(q)
                        Else
                            custom.Add(New [Property](q.Name, q.Namespace, Nothing))
                        End If
                    Next
                    If custom.Count > 0 Then
                        Dim props() As [Property] = custom.ToArray()
                        it.GetProperties(props)
                        WriteCustom(w, props, missing)
                    End If
            End Select
            w.WriteEndElement() ' prop
            w.WriteElementString("status", DAVNS, StatusLine(200))
            w.WriteEndElement() ' propstat
            If missing.Count > 0 Then
                w.WriteStartElement("propstat", DAVNS)
                w.WriteStartElement("prop", DAVNS)
                For Each q As XmlQualifiedName In missing
                    w.WriteStartElement(XmlConvert.EncodeLocalName(q.Name), q.Namespace) : w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteElementString("status", DAVNS, StatusLine(404))
                w.WriteEndElement()
            End If
            w.WriteEndElement() ' response
        End Sub

        Private Shared Sub WriteCustom(w As XmlWriter, props() As [Property], missing As List(Of XmlQualifiedName))
            If props Is Nothing Then Return
            For Each p As [Property] In props
                If p Is Nothing OrElse String.IsNullOrEmpty(p.Name) Then Continue For
                If p.Value Is Nothing Then
                    If missing IsNot Nothing Then missing.Add(New XmlQualifiedName(p.Name, If(p.Namespace, "")))
                    Continue For
                End If
                w.WriteStartElement(XmlConvert.EncodeLocalName(p.Name), If(p.Namespace, ""))
                w.WriteString(p.Value)
                w.WriteEndElement()
            Next
        End Sub

        ''' <summary>Writes one DAV: property; False when it does not apply to the item.</summary>
        Private Function WriteStandard(w As XmlWriter, req As Request, it As IHierarchyItem, name As String) As Boolean
            Dim res As IResource = TryCast(it, IResource)
            Select Case name
                Case "displayname"
                    w.WriteElementString("displayname", DAVNS, If(it.Name, ""))
                Case "resourcetype"
                    w.WriteStartElement("resourcetype", DAVNS)
                    If TypeOf it Is IFolder Then w.WriteStartElement("collection", DAVNS) : w.WriteEndElement()
                    w.WriteEndElement()
                Case "creationdate"
                    w.WriteElementString("creationdate", DAVNS, it.Created.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture))
                Case "getlastmodified"
                    w.WriteElementString("getlastmodified", DAVNS, it.Modified.ToUniversalTime().ToString("R", CultureInfo.InvariantCulture))
                Case "getcontentlength"
                    If res Is Nothing Then Return False
                    w.WriteElementString("getcontentlength", DAVNS, res.ContentLength.ToString(CultureInfo.InvariantCulture))
                Case "getcontenttype"
                    If res Is Nothing Then Return False
                    w.WriteElementString("getcontenttype", DAVNS, If(res.ContentType, "application/octet-stream"))
                Case "lockdiscovery"
                    w.WriteStartElement("lockdiscovery", DAVNS)
                    Dim lk As ILock = TryCast(it, ILock)
                    If lk IsNot Nothing Then
                        Dim locks As LockInfo() = lk.ActiveLocks
                        If locks IsNot Nothing Then
                            For Each li As LockInfo In locks
                                If li IsNot Nothing Then WriteActiveLock(w, li, ItemHref(req, it))
                            Next
                        End If
                    End If
                    w.WriteEndElement()
                Case "supportedlock"
                    w.WriteStartElement("supportedlock", DAVNS)
                    For Each scope As String In {"exclusive", "shared"}
                        w.WriteStartElement("lockentry", DAVNS)
                        w.WriteStartElement("lockscope", DAVNS) : w.WriteStartElement(scope, DAVNS) : w.WriteEndElement() : w.WriteEndElement()
                        w.WriteStartElement("locktype", DAVNS) : w.WriteStartElement("write", DAVNS) : w.WriteEndElement() : w.WriteEndElement()
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Private Shared Sub WriteActiveLock(w As XmlWriter, li As LockInfo, root As String)
            w.WriteStartElement("activelock", DAVNS)
            w.WriteStartElement("locktype", DAVNS) : w.WriteStartElement("write", DAVNS) : w.WriteEndElement() : w.WriteEndElement()
            w.WriteStartElement("lockscope", DAVNS) : w.WriteStartElement(If(li.Shared, "shared", "exclusive"), DAVNS) : w.WriteEndElement() : w.WriteEndElement()
            w.WriteElementString("depth", DAVNS, If(li.Deep, "infinity", "0"))
            If li.Owner IsNot Nothing Then w.WriteElementString("owner", DAVNS, li.Owner)
            w.WriteElementString("timeout", DAVNS, If(li.Timeout < 0, "Infinite", "Second-" & li.Timeout.ToString(CultureInfo.InvariantCulture)))
            w.WriteStartElement("locktoken", DAVNS)
            w.WriteElementString("href", DAVNS, "opaquelocktoken:" & li.Token)
            w.WriteEndElement()
            w.WriteStartElement("lockroot", DAVNS)
            w.WriteElementString("href", DAVNS, root)
            w.WriteEndElement()
            w.WriteEndElement()
        End Sub
#End Region

        Private Sub DoGet(req As Request, resp As IResponse, item As IHierarchyItem, headOnly As Boolean)
            If item Is Nothing Then resp.StatusCode = 404 : Return
            ' GetHandler answers a folder GET itself (a zip); a folder HEAD gets 200 and no body.
            If TypeOf item Is IFolder Then resp.StatusCode = 200 : Return
            Dim res As IResource = TryCast(item, IResource)
            If res Is Nothing Then resp.StatusCode = 405 : Return
            Dim length As Long = res.ContentLength
            Dim start As Long = 0, count As Long = length, isPartial As Boolean = False
            Dim range As String = req.Headers("Range")
            If Not String.IsNullOrEmpty(range) Then
                Dim m As Match = Regex.Match(range.Trim(), "^bytes\s*=\s*(\d*)\s*-\s*(\d*)\s*$", RegexOptions.IgnoreCase)
                If m.Success AndAlso (m.Groups(1).Value.Length > 0 OrElse m.Groups(2).Value.Length > 0) Then
                    Dim a As Long, b As Long
                    If m.Groups(1).Value.Length = 0 Then
                        b = Math.Min(Long.Parse(m.Groups(2).Value), length)
                        a = length - b : b = length - 1
                    Else
                        a = Long.Parse(m.Groups(1).Value)
                        b = If(m.Groups(2).Value.Length > 0, Math.Min(Long.Parse(m.Groups(2).Value), length - 1), length - 1)
                    End If
                    If a >= length OrElse a > b Then
                        SetHeader(resp, "Content-Range", "bytes */" & length)
                        resp.StatusCode = 416
                        Return
                    End If
                    start = a : count = b - a + 1 : isPartial = True
                    SetHeader(resp, "Content-Range", "bytes " & a & "-" & b & "/" & length)
                End If
            End If
            resp.StatusCode = If(isPartial, 206, 200)
            SetContentType(resp, If(res.ContentType, "application/octet-stream"))
            SetHeader(resp, "Last-Modified", item.Modified.ToUniversalTime().ToString("R", CultureInfo.InvariantCulture))
            SetHeader(resp, "Accept-Ranges", "bytes")
            SetHeader(resp, "Content-Length", count.ToString(CultureInfo.InvariantCulture))
            If headOnly Then Return
            Dim r As WebDAVResponse = res.WriteToStream(resp.OutputStream, start, count)
            If r IsNot Nothing AndAlso Not r.IsSuccess Then
                Try
                    resp.StatusCode = r.Status
                Catch ' headers already sent
                End Try
            End If
        End Sub

        Private Sub DoPut(req As Request, resp As IResponse, item As IHierarchyItem)
            Dim created As Boolean = False
            If item Is Nothing Then
                Dim parent As IFolder = ParentFolder(req.Path)
                If parent Is Nothing Then resp.StatusCode = 409 : Return
                Dim cr As WebDAVResponse = parent.CreateResource(NameOf_(req.Path))
                If cr IsNot Nothing AndAlso Not cr.IsSuccess Then WriteResult(req, resp, cr, Nothing) : Return
                created = True
                item = _engine.GetHierarchyItem(req.Path)
                If item Is Nothing Then resp.StatusCode = 409 : Return
            End If
            If TypeOf item Is ILockNull Then
                Dim cr As WebDAVResponse = DirectCast(item, ILockNull).ConvertToResource()
                If cr IsNot Nothing AndAlso Not cr.IsSuccess Then WriteResult(req, resp, cr, item) : Return
                item = _engine.GetHierarchyItem(req.Path)
                If item Is Nothing Then resp.StatusCode = 409 : Return
            End If
            If TypeOf item Is IFolder Then resp.StatusCode = 405 : Return
            Dim content As Stream, total As Long, contentType As String = req.ContentType
            Dim start As Long = 0
            If req.HttpMethod.Equals("POST", StringComparison.OrdinalIgnoreCase) AndAlso
               If(req.ContentType, "").StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) AndAlso req.Files.Count > 0 Then
                Dim f As HttpPostedFile = req.Files(0)
                content = f.InputStream : total = f.ContentLength : contentType = f.ContentType
            Else
                content = req.InputStream : total = content.Length
            End If
            Dim cr2 As String = req.Headers("Content-Range")
            If Not String.IsNullOrEmpty(cr2) Then
                Dim m As Match = Regex.Match(cr2, "bytes\s+(\d+)\s*-\s*(\d+)\s*/\s*(\d+|\*)", RegexOptions.IgnoreCase)
                If m.Success Then
                    start = Long.Parse(m.Groups(1).Value)
                    If m.Groups(3).Value <> "*" Then total = Long.Parse(m.Groups(3).Value)
                End If
            End If
            Dim r As WebDAVResponse
            Try
                If TypeOf item Is IResumableUpload Then
                    r = DirectCast(item, IResumableUpload).SaveFromStream(start, total, content, contentType)
                ElseIf TypeOf item Is IResource Then
                    r = DirectCast(item, IResource).SaveFromStream(content, contentType)
                Else
                    r = New NotAllowedResponse()
                End If
            Finally
                content.Dispose()
            End Try
            If created AndAlso (r Is Nothing OrElse r.IsSuccess) Then
                resp.StatusCode = 201
            Else
                WriteResult(req, resp, r, item)
            End If
        End Sub

        Private Sub DoProppatch(req As Request, resp As IResponse, item As IHierarchyItem)
            If item Is Nothing Then resp.StatusCode = 404 : Return
            Dim doc As XmlDocument
            Try
                doc = LoadXml(ReadBody(req))
            Catch ex As XmlException
                resp.StatusCode = 400 : Return
            End Try
            If doc Is Nothing OrElse doc.DocumentElement Is Nothing Then resp.StatusCode = 400 : Return
            Dim sets As New List(Of [Property]), dels As New List(Of [Property])
            For Each op As XmlNode In doc.DocumentElement.ChildNodes
                If op.NodeType <> XmlNodeType.Element OrElse (op.LocalName <> "set" AndAlso op.LocalName <> "remove") Then Continue For
                For Each propNode As XmlNode In op.ChildNodes
                    If propNode.NodeType <> XmlNodeType.Element OrElse propNode.LocalName <> "prop" Then Continue For
                    For Each p As XmlNode In propNode.ChildNodes
                        If p.NodeType <> XmlNodeType.Element Then Continue For
                        If op.LocalName = "set" Then
                            Dim hasElements As Boolean = p.ChildNodes.Cast(Of XmlNode)().Any(Function(c) c.NodeType = XmlNodeType.Element)
                            sets.Add(New [Property](p.LocalName, p.NamespaceURI, If(hasElements, p.InnerXml, p.InnerText)))
                        Else
                            dels.Add(New [Property](p.LocalName, p.NamespaceURI, Nothing))
                        End If
                    Next
                Next
            Next
            WriteResult(req, resp, item.UpdateProperties(sets.ToArray(), dels.ToArray()), item)
        End Sub

        Private Sub DoMkcol(req As Request, resp As IResponse, item As IHierarchyItem)
            If item IsNot Nothing Then resp.StatusCode = 405 : Return
            Dim parent As IFolder = ParentFolder(req.Path)
            If parent Is Nothing Then resp.StatusCode = 409 : Return
            WriteResult(req, resp, parent.CreateFolder(NameOf_(req.Path)), Nothing)
        End Sub

        Private Sub DoCopyMove(req As Request, resp As IResponse, item As IHierarchyItem, isMove As Boolean)
            If item Is Nothing Then resp.StatusCode = 404 : Return
            Dim dest As String = req.Headers("Destination")
            If String.IsNullOrEmpty(dest) Then resp.StatusCode = 400 : Return
            Dim destPath As String = Engine.RelativePath(dest, req.ApplicationPath)
            If destPath.TrimEnd("/"c).Equals(req.Path.TrimEnd("/"c), StringComparison.Ordinal) Then resp.StatusCode = 403 : Return
            Dim overwrite As Boolean = Not String.Equals(If(req.Headers("Overwrite"), "T").Trim(), "F", StringComparison.OrdinalIgnoreCase)
            Dim target As IHierarchyItem = _engine.GetHierarchyItem(destPath)
            If target IsNot Nothing AndAlso Not overwrite Then resp.StatusCode = 412 : Return
            Dim parent As IFolder = ParentFolder(destPath)
            If parent Is Nothing Then resp.StatusCode = 409 : Return
            Dim name As String = NameOf_(destPath)
            Dim r As WebDAVResponse
            If isMove Then
                r = item.MoveTo(parent, name)
            Else
                r = item.CopyTo(parent, name, If(req.Headers("Depth"), "infinity").Trim() <> "0")
            End If
            WriteResult(req, resp, r, item)
        End Sub

        Private Sub DoLock(req As Request, resp As IResponse, item As IHierarchyItem)
            Dim li As New LockInfo()
            li.Timeout = DefaultLockTimeout
            Dim th As String = req.Headers("Timeout")
            If Not String.IsNullOrEmpty(th) Then
                For Each part As String In th.Split(","c)
                    Dim t As String = part.Trim()
                    If t.Equals("Infinite", StringComparison.OrdinalIgnoreCase) Then li.Timeout = -1 : Exit For
                    Dim n As Long
                    If t.StartsWith("Second-", StringComparison.OrdinalIgnoreCase) AndAlso Long.TryParse(t.Substring(7), n) Then li.Timeout = n : Exit For
                Next
            End If
            li.Deep = If(req.Headers("Depth"), "infinity").Trim() <> "0"
            Dim doc As XmlDocument
            Try
                doc = LoadXml(ReadBody(req))
            Catch ex As XmlException
                resp.StatusCode = 400 : Return
            End Try
            Dim refresh As Boolean = (doc Is Nothing)
            If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
                For Each n As XmlNode In doc.DocumentElement.ChildNodes
                    If n.NodeType <> XmlNodeType.Element Then Continue For
                    If n.LocalName = "lockscope" Then
                        li.Shared = n.ChildNodes.Cast(Of XmlNode)().Any(Function(c) c.LocalName = "shared")
                    ElseIf n.LocalName = "owner" Then
                        li.Owner = n.InnerText.Trim()
                    End If
                Next
            End If
            Dim status As Integer
            If item IsNot Nothing Then
                Dim lk As ILock = TryCast(item, ILock)
                If lk Is Nothing Then resp.StatusCode = 405 : Return
                Dim r As WebDAVResponse
                If refresh Then
                    If req.ClientLockTokens.Count = 0 Then resp.StatusCode = 400 : Return
                    li.Token = req.ClientLockTokens(0)
                    r = lk.RefreshLock(li)
                Else
                    r = lk.Lock(li)
                End If
                If r IsNot Nothing AndAlso Not r.IsSuccess Then WriteResult(req, resp, r, item) : Return
                status = 200
            Else
                If refresh Then resp.StatusCode = 412 : Return
                Dim parent As IFolder = ParentFolder(req.Path)
                If parent Is Nothing Then resp.StatusCode = 409 : Return
                Dim fl As IFolderLock = TryCast(parent, IFolderLock)
                If fl Is Nothing Then resp.StatusCode = 405 : Return
                Dim r As WebDAVResponse = fl.CreateLockNull(NameOf_(req.Path), li)
                If r IsNot Nothing AndAlso Not r.IsSuccess Then WriteResult(req, resp, r, Nothing) : Return
                status = 201
            End If
            If Not refresh Then SetHeader(resp, "Lock-Token", "<opaquelocktoken:" & li.Token & ">")
            Dim root As String = If(item IsNot Nothing, ItemHref(req, item), AppBase(req) & "/" & EscapePath(req.Path.TrimStart("/"c)))
            Dim buf As New MemoryStream()
            Using w As XmlWriter = NewWriter(buf)
                w.WriteStartElement("D", "prop", DAVNS)
                w.WriteStartElement("lockdiscovery", DAVNS)
                WriteActiveLock(w, li, root)
                w.WriteEndElement()
                w.WriteEndElement()
            End Using
            Send(resp, status, buf)
        End Sub

        Private Sub DoUnlock(req As Request, resp As IResponse, item As IHierarchyItem)
            If item Is Nothing Then resp.StatusCode = 404 : Return
            Dim token As String = Request.BareToken(req.Headers("Lock-Token"))
            If token.Length = 0 Then resp.StatusCode = 400 : Return
            Dim lk As ILock = TryCast(item, ILock)
            If lk Is Nothing Then resp.StatusCode = 405 : Return
            Dim r As WebDAVResponse = lk.Unlock(token)
            WriteResult(req, resp, If(r, New NoContentResponse()), item)
        End Sub
    End Class
End Namespace

Namespace Global.ITHit.WebDAV.Server.ResumableUpload
    Public Interface IResumableUpload
        Function SaveFromStream(startIndex As Long, totalContentLength As Long, content As Stream, contentType As String) As WebDAVResponse
        Function CancelUpload() As WebDAVResponse
        ReadOnly Property LastChunkSaved As DateTime
        ReadOnly Property BytesUploaded As Long
        ReadOnly Property TotalContentLength As Long
        Property CheckInOnFileComplete As Boolean
    End Interface

    Public Interface IUploadProgress
        ReadOnly Property UploadProgress As IResumableUpload()
    End Interface
End Namespace

Namespace Global.ITHit.WebDAV.Server.Response
    ''' <summary>An answer from an item: an HTTP status.</summary>
    Public MustInherit Class WebDAVResponse
        Public MustOverride ReadOnly Property Status As Integer
        Public Overridable ReadOnly Property IsSuccess As Boolean
            Get
                Return Status >= 200 AndAlso Status < 300
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return StatusText(Status)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Status & " " & Description
        End Function
        Public Shared Function StatusText(code As Integer) As String
            Select Case code
                Case 200 : Return "OK"
                Case 201 : Return "Created"
                Case 204 : Return "No Content"
                Case 206 : Return "Partial Content"
                Case 207 : Return "Multi-Status"
                Case 308 : Return "Resume Incomplete"
                Case 400 : Return "Bad Request"
                Case 403 : Return "Forbidden"
                Case 404 : Return "Not Found"
                Case 405 : Return "Method Not Allowed"
                Case 409 : Return "Conflict"
                Case 412 : Return "Precondition Failed"
                Case 415 : Return "Unsupported Media Type"
                Case 416 : Return "Requested Range Not Satisfiable"
                Case 423 : Return "Locked"
                Case 424 : Return "Failed Dependency"
                Case 500 : Return "Internal Server Error"
                Case 501 : Return "Not Implemented"
                Case 507 : Return "Insufficient Storage"
                Case Else : Return ""
            End Select
        End Function
    End Class

    Public Class OkResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 200
            End Get
        End Property
    End Class
    Public Class CreatedResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 201
            End Get
        End Property
    End Class
    Public Class NoContentResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 204
            End Get
        End Property
    End Class
    Public Class ResumeIncompleteResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 308
            End Get
        End Property
    End Class
    Public Class ConflictResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 409
            End Get
        End Property
    End Class
    Public Class NotAllowedResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 405
            End Get
        End Property
    End Class
    Public Class PreconditionFailedResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 412
            End Get
        End Property
    End Class
    Public Class LockedResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 423
            End Get
        End Property
    End Class
    Public Class NotImplementedResponse
        Inherits WebDAVResponse
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 501
            End Get
        End Property
    End Class

    ''' <summary>One item's answer inside a multistatus.</summary>
    Public Class ItemResponse
        Public ReadOnly Property Href As String
        Public ReadOnly Property Response As WebDAVResponse
        Public Sub New(href As String, response As WebDAVResponse)
            Me.Href = href : Me.Response = response
        End Sub
    End Class

    ''' <summary>207 over several items; IsSuccess when every item answer succeeded.</summary>
    Public Class MultistatusResponse
        Inherits WebDAVResponse
        Private ReadOnly _list As New List(Of ItemResponse)
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 207
            End Get
        End Property
        Public Sub AddResponses(responses As ItemResponse())
            If responses IsNot Nothing Then _list.AddRange(responses.Where(Function(r) r IsNot Nothing))
        End Sub
        Public ReadOnly Property Responses As ItemResponse()
            Get
                Return _list.ToArray()
            End Get
        End Property
        Public Overrides ReadOnly Property IsSuccess As Boolean
            Get
                Return _list.All(Function(r) r.Response Is Nothing OrElse r.Response.IsSuccess)
            End Get
        End Property
    End Class

    ''' <summary>One property's answer inside a multiprop.</summary>
    Public Class PropResponse
        Public ReadOnly Property [Property] As Global.ITHit.WebDAV.Server.Property
        Public ReadOnly Property Response As WebDAVResponse
        Public Sub New([property] As Global.ITHit.WebDAV.Server.Property, response As WebDAVResponse)
            Me.Property = [property] : Me.Response = response
        End Sub
    End Class

    ''' <summary>207 over several properties of one item (PROPPATCH).</summary>
    Public Class MultipropResponse
        Inherits WebDAVResponse
        Private ReadOnly _list As New List(Of PropResponse)
        Public Overrides ReadOnly Property Status As Integer
            Get
                Return 207
            End Get
        End Property
        Public Sub AddResponses(responses As PropResponse())
            If responses IsNot Nothing Then _list.AddRange(responses.Where(Function(r) r IsNot Nothing))
        End Sub
        Public ReadOnly Property Responses As PropResponse()
            Get
                Return _list.ToArray()
            End Get
        End Property
        Public Overrides ReadOnly Property IsSuccess As Boolean
            Get
                Return _list.All(Function(r) r.Response Is Nothing OrElse r.Response.IsSuccess)
            End Get
        End Property
    End Class
End Namespace
