Imports System.Net
Imports System.Text

''' <summary>
''' The HTTP side of the stand-ins: a listener on 127.0.0.1 that hands each request to the site
''' that owns its path. Every answer carries a Date header, as the real hosts send.
''' </summary>
Public NotInheritable Class Server

    Public Class Reply
        Public Status As Integer = 200
        Public ContentType As String = "text/html; charset=utf-8"
        Public Body As Byte() = {}
        Public Headers As New Dictionary(Of String, String)

        Public Shared Function Html(text As String, Optional status As Integer = 200) As Reply
            Return New Reply With {.Status = status, .Body = Encoding.UTF8.GetBytes(text)}
        End Function
    End Class

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Property BaseUrl As String
    Public ReadOnly Property RaceSite As New RaceSite()

    Private Sub New(port As Integer)
        BaseUrl = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(BaseUrl & "/")
    End Sub

    Public Shared Function Start(port As Integer) As Server
        Dim s As New Server(port)
        s._listener.Start()
        Task.Run(AddressOf s.Loop)
        Return s
    End Function

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Async Function [Loop]() As Task
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await _listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim unused = Task.Run(Sub() Answer(ctx))
        End While
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim reply As Reply
        Try
            Dim body As String = ""
            If ctx.Request.HasEntityBody Then
                Using r As New IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
            End If
            reply = Route(ctx.Request, body)
        Catch ex As Exception
            reply = Reply.Html("<html><body>" & WebUtility.HtmlEncode(ex.Message) & "</body></html>", 500)
        End Try
        Try
            ctx.Response.StatusCode = reply.Status
            ctx.Response.ContentType = reply.ContentType
            ctx.Response.Headers("Date") = DateTime.UtcNow.ToString("R")
            For Each h In reply.Headers
                ctx.Response.Headers(h.Key) = h.Value
            Next
            ctx.Response.ContentLength64 = reply.Body.Length
            ctx.Response.OutputStream.Write(reply.Body, 0, reply.Body.Length)
            ctx.Response.Close()
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is IO.IOException
        End Try
    End Sub

    Private Function Route(req As HttpListenerRequest, body As String) As Reply
        Dim path = req.Url.AbsolutePath
        Dim q = req.QueryString
        If path.StartsWith("/owpc/") OrElse path.StartsWith("/racerphoto/") Then
            Return RaceSite.Handle(path, q, Jst.Now)
        End If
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
