Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The HTTP side of the stand-ins: a small HTTP/1.1 server on 127.0.0.1 (one connection per
''' request) that hands each request to the site that owns its path. Every answer carries a Date
''' header, as the real hosts send.
''' </summary>
Public NotInheritable Class Server

    Public Class Request
        Public Method As String
        Public Path As String
        Public Query As NameValueCollection
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As String = ""

        ''' <summary>The form fields of a POST body.</summary>
        Public ReadOnly Property Form As NameValueCollection
            Get
                Return Web.HttpUtility.ParseQueryString(Body)
            End Get
        End Property
    End Class

    Public Class Reply
        Public Status As Integer = 200
        Public ContentType As String = "text/html; charset=utf-8"
        Public Body As Byte() = {}
        Public Headers As New Dictionary(Of String, String)

        Public Shared Function Html(text As String, Optional status As Integer = 200) As Reply
            Return New Reply With {.Status = status, .Body = Encoding.UTF8.GetBytes(text)}
        End Function
    End Class

    Private ReadOnly _listener As TcpListener
    Public ReadOnly Property BaseUrl As String
    Public ReadOnly Property RaceSite As New RaceSite()
    Public ReadOnly Property BettingSite As New BettingSite(RaceSite)
    Public ReadOnly Property LicenseServer As New LicenseServer()
    Public ReadOnly Property UpdateServer As New UpdateServer()

    Private Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>Starts listening; port 0 takes a free one.</summary>
    Public Shared Function Start(port As Integer) As Server
        Dim s As New Server(port)
        s._listener.Start()
        s._BaseUrl = $"http://127.0.0.1:{CType(s._listener.LocalEndpoint, IPEndPoint).Port}"
        Dim t As New Threading.Thread(AddressOf s.AcceptLoop) With {.IsBackground = True}
        t.Start()
        Return s
    End Function

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream = client.GetStream()
                Dim req = ReadRequest(stream)
                If req Is Nothing Then Return
                Dim reply As Reply
                Try
                    reply = Route(req)
                Catch ex As Exception
                    reply = Reply.Html("<html><body>" & WebUtility.HtmlEncode(ex.Message) & "</body></html>", 500)
                End Try
                Dim head As New StringBuilder($"HTTP/1.1 {reply.Status} {If(reply.Status = 200, "OK", "Status")}" & vbCrLf)
                head.Append($"Date: {DateTime.UtcNow:R}{vbCrLf}Content-Type: {reply.ContentType}{vbCrLf}")
                head.Append($"Content-Length: {reply.Body.Length}{vbCrLf}Connection: close{vbCrLf}Cache-Control: no-store{vbCrLf}")
                For Each h In reply.Headers
                    head.Append($"{h.Key}: {h.Value}{vbCrLf}")
                Next
                Dim headBytes = Encoding.UTF8.GetBytes(head.Append(vbCrLf).ToString())
                stream.Write(headBytes, 0, headBytes.Length)
                stream.Write(reply.Body, 0, reply.Body.Length)
                stream.Flush()
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
            End Try
        End Using
    End Sub

    Private Shared Function ReadRequest(stream As IO.Stream) As Request
        Dim raw As New IO.MemoryStream()
        Dim headerEnd = -1
        Dim buf(8191) As Byte
        While headerEnd < 0
            Dim n = stream.Read(buf, 0, buf.Length)
            If n = 0 Then Return Nothing
            raw.Write(buf, 0, n)
            headerEnd = IndexOfBlankLine(raw.GetBuffer(), CInt(raw.Length))
        End While
        Dim all = raw.ToArray()
        Dim lines = Encoding.UTF8.GetString(all, 0, headerEnd).Split({vbCrLf}, StringSplitOptions.None)
        Dim first = lines(0).Split(" "c)
        Dim target = first(1)
        Dim qi = target.IndexOf("?"c)
        Dim req As New Request With {
            .Method = first(0),
            .Path = Uri.UnescapeDataString(If(qi < 0, target, target.Substring(0, qi))),
            .Query = Web.HttpUtility.ParseQueryString(If(qi < 0, "", target.Substring(qi + 1)))}
        For Each line In lines.Skip(1)
            Dim c = line.IndexOf(":"c)
            If c > 0 Then req.Headers(line.Substring(0, c).Trim()) = line.Substring(c + 1).Trim()
        Next
        Dim length = 0
        If req.Headers.ContainsKey("Content-Length") Then length = Integer.Parse(req.Headers("Content-Length"))
        Dim body As New IO.MemoryStream()
        body.Write(all, headerEnd + 4, all.Length - headerEnd - 4)
        While body.Length < length
            Dim n = stream.Read(buf, 0, buf.Length)
            If n = 0 Then Exit While
            body.Write(buf, 0, n)
        End While
        req.Body = Encoding.UTF8.GetString(body.ToArray())
        Return req
    End Function

    Private Shared Function IndexOfBlankLine(b As Byte(), length As Integer) As Integer
        For i = 0 To length - 4
            If b(i) = 13 AndAlso b(i + 1) = 10 AndAlso b(i + 2) = 13 AndAlso b(i + 3) = 10 Then Return i
        Next
        Return -1
    End Function

    Private Function Route(req As Request) As Reply
        If req.Path.StartsWith("/owpc/") OrElse req.Path.StartsWith("/racerphoto/") Then
            Return RaceSite.Handle(req.Path, req.Query, Jst.Now)
        End If
        If req.Path.StartsWith(BettingSite.Prefix & "/") Then Return BettingSite.Handle(req)
        If req.Path = LicenseServer.Path Then Return LicenseServer.Handle(req)
        If req.Path.StartsWith(UpdateServer.Prefix & "/") Then Return UpdateServer.Handle(req, BaseUrl)
        Return Reply.Html("<html><body>not found</body></html>", 404)
    End Function

End Class

''' <summary>Japan time, as the race and betting sites keep it.</summary>
Public Module Jst
    Public ReadOnly Property Now As Date
        Get
            Return DateTime.UtcNow.AddHours(9)
        End Get
    End Property
End Module
