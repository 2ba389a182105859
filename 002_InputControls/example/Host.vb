Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Serves this folder's pages on 127.0.0.1 (port as the argument, 8080 by default) under the virtual
''' directory /InputControls, as the application is deployed: each request goes to ASP.NET, hosted in
''' this process, and its response back to the client.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Used three times: as the virtual path given to ASP.NET, in the listener prefix, and as the
    ''' prefix cut from each request path.
    ''' </summary>
    Private Const VirtualDirectory As String = "/InputControls"

    Public Shared Sub Main(ByVal args As String())
        ' CInt throws on an argument that is not a number, which stops the server before it
        ' listens.
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        ' TrimEnd drops the trailing separator so that GetDirectoryName returns the parent of the
        ' base directory rather than the base directory itself; for example "C:\site\bin\" becomes
        ' "C:\site\bin" and then "C:\site".
        Dim appDir As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        ' CreateApplicationHost builds a new application domain for ASP.NET and creates a Host
        ' there; the returned object is a proxy into that domain, which is why Host derives from
        ' MarshalByRefObject.
        Dim aspNet As Host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), VirtualDirectory, appDir), Host)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & VirtualDirectory & "/")
        listener.Start()
        Console.WriteLine("Serving {0} on http://127.0.0.1:{1}{2}/case/Example.aspx", appDir, port, VirtualDirectory)
        ' Requests are served one at a time, in order, and the loop never ends on its own.
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As Byte()
            Using buffer As New MemoryStream()
                ' The whole request body is read into memory first, because the worker request
                ' hands it to ASP.NET as fully preloaded.
                context.Request.InputStream.CopyTo(buffer)
                body = buffer.ToArray()
            End Using
            ' Headers are copied into a plain dictionary so they can be passed by value into the
            ' other domain; a header sent several times arrives here as one joined string.
            Dim headers As New Dictionary(Of String, String)
            For Each name As String In context.Request.Headers.AllKeys
                headers(name) = context.Request.Headers(name)
            Next
            Dim url As Uri = context.Request.Url
            ' For "/InputControls/case/Example.aspx?a=1", Substring(14) gives
            ' "/case/Example.aspx", TrimStart gives "case/Example.aspx", and the query becomes
            ' "a=1".
            Dim answer As Response = aspNet.Process(context.Request.HttpMethod, url.AbsolutePath.Substring(VirtualDirectory.Length).TrimStart("/"c), url.Query.TrimStart("?"c), headers, body, port)
            context.Response.StatusCode = answer.Status
            For Each header As KeyValuePair(Of String, String) In answer.Headers
                ' Content-Length is not copied from ASP.NET's headers; the listener frames the
                ' body written below by itself.
                If header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) Then Continue For
                context.Response.AddHeader(header.Key, header.Value)
            Next
            context.Response.OutputStream.Write(answer.Body, 0, answer.Body.Length)
            ' Closing the response sends it and frees the connection for the next GetContext.
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>Runs one request through ASP.NET, in the application's own domain.</summary>
    Public Function Process(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body As Byte(), ByVal port As Integer) As Response
        ' Runs inside the ASP.NET domain; all arguments are strings, a dictionary, a byte array
        ' and an integer, and they arrive as copies.
        Dim request As New ListenerWorkerRequest(verb, page, query, headers, body, port)
        HttpRuntime.ProcessRequest(request)
        ' ProcessRequest can return before the page finishes; EndOfRequest sets Done once the body
        ' is complete, so the answer is read only after that.
        request.Done.WaitOne()
        Return request.Answer
    End Function

    ''' <summary>
    ''' A null lease never expires, so the proxy held by Main keeps working no matter how long the
    ''' server sits idle between requests.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Serializable so the answer is copied back to the listener's domain by value.
''' </summary>
<Serializable()> _
Public Class Response
    ''' <summary>
    ''' Defaults apply when ASP.NET sends no status, no headers or no body.
    ''' </summary>
    Public Status As Integer = 200
    Public Headers As New List(Of KeyValuePair(Of String, String))
    Public Body As Byte() = {}
End Class

''' <summary>A request with its verb, headers, body and port, whose response is collected into a Response. The
''' whole path below the virtual directory names the file, so the files in the application's folders are served.</summary>
Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly verb As String
    Private ReadOnly page As String
    Private ReadOnly port As Integer
    Private ReadOnly headers As Dictionary(Of String, String)
    Private ReadOnly body As Byte()
    ''' <summary>
    ''' Collects every body chunk ASP.NET writes, from memory or from files, until EndOfRequest
    ''' copies it into Answer.
    ''' </summary>
    Private ReadOnly output As New MemoryStream()
    Public ReadOnly Answer As New Response()
    Public ReadOnly Done As New Threading.ManualResetEvent(False)

    Public Sub New(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body As Byte(), ByVal port As Integer)
        ' The base class's writer is given TextWriter.Null because the overrides below capture
        ' output into this request's own stream instead.
        MyBase.New(page, query, TextWriter.Null)
        Me.verb = verb
        Me.page = page
        Me.port = port
        Me.headers = headers
        Me.body = body
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return verb
    End Function

    Public Overrides Function GetFilePath() As String
        ' Trimming the slash covers an application at the root: "/" plus "case/Example.aspx" gives
        ' "/case/Example.aspx", and "/InputControls" gives "/InputControls/case/Example.aspx".
        Return GetAppPath().TrimEnd("/"c) & "/" & page
    End Function

    Public Overrides Function GetRawUrl() As String
        Return GetFilePath() & If(GetQueryString() = "", "", "?" & GetQueryString())
    End Function

    Public Overrides Function GetPathInfo() As String
        ' No path info is split off, so the whole path below the virtual directory names the file.
        Return ""
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return port
    End Function

    ''' <summary>
    ''' Known headers are looked up by their standard name in the same dictionary; the lookup is
    ''' case-sensitive because the dictionary uses the default comparer, and a missing header
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Dim value As String = Nothing
        headers.TryGetValue(name, value)
        Return value
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function

    ''' <summary>
    ''' The body was read in full before the request began, so ASP.NET takes it from
    ''' GetPreloadedEntityBody and does not read more.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the code is kept; the status description is dropped.
    ''' </summary>
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Answer.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        ' Headers are stored in the order sent, and a repeated name is kept as separate pairs.
        Answer.Headers.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Using file As FileStream = IO.File.OpenRead(filename)
            file.Position = offset
            ' A negative length means "to the end of the file"; for a 1000-byte file at offset 200
            ' the buffer holds 800 bytes, and CInt limits the size to the Integer range.
            Dim data(CInt(If(length < 0, file.Length - offset, length)) - 1) As Byte
            file.Read(data, 0, data.Length)
            output.Write(data, 0, data.Length)
        End Using
    End Sub

    Public Overrides Sub EndOfRequest()
        ' The body is copied before Done is set, so Process never returns a partial body.
        Answer.Body = output.ToArray()
        Done.Set()
    End Sub
End Class
