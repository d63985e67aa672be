' Stand-in for the three web services the messaging code reaches over HTTP: Twilio's REST API
' (api.twilio.com), TouchSMS's REST API (platform.touchsms.com.au) and the appointment-confirmation
' web app (www.appointments.example). This file is the shared part: one HttpListener on a free
' loopback port, request parsing, routing, the request log and the redirect of the fixed addresses.
' The services themselves are in TwilioService.vb, TouchSmsService.vb and ConfirmationService.vb.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>One HTTP request as the stand-in received it.</summary>
Public Class RecordedRequest
    Public Property Method As String
    Public Property RawUrl As String
    Public Property Path As String
    Public Property Query As Dictionary(Of String, String)
    Public Property ContentType As String
    Public Property Body As String
    ''' <summary>Basic user name, or Nothing when no Basic credentials came with the request.</summary>
    Public Property AuthUser As String
    Public Property AuthPassword As String
End Class

''' <summary>
''' Serves Twilio, TouchSMS and the confirmation web app from memory on http://127.0.0.1:port/.
''' Start, register accounts (AddTwilioAccount, AddTouchSmsUser), call Redirect so the code's fixed
''' addresses reach this server, then play the patient (TwilioInbound, TouchSmsInbound,
''' AnswerConfirmation) and read what was sent (TwilioSent, TouchSmsSent).
''' </summary>
Partial Public Class StandInServer
    Implements IDisposable

    Private ReadOnly gate As New Object
    Private listener As HttpListener
    Private loopThread As Thread

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return listener IsNot Nothing AndAlso listener.IsListening
        End Get
    End Property

    ''' <summary>Starts listening on a free loopback port. Returns Me so a test can write New StandInServer().Start().</summary>
    Public Function Start() As StandInServer
        If IsRunning Then Return Me
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        _Port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        listener.Start()
        loopThread = New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "StandInServer"}
        loopThread.Start()
        Return Me
    End Function

    Public Sub [Stop]()
        Dim l = listener
        listener = Nothing
        If l Is Nothing Then Return
        Try
            l.Stop()
            l.Close()
        Catch ex As Exception
        End Try
        RedirectingWebRequestCreator.Instance.Release(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>
    ''' Points https://api.twilio.com/, https://platform.touchsms.com.au/ and
    ''' http://www.appointments.example/ at this server for every WebRequest.Create and WebClient in
    ''' the process (see RedirectingWebRequestCreator). Call after Start.
    ''' </summary>
    Public Sub Redirect()
        RedirectingWebRequestCreator.Instance.RedirectTo(Me)
    End Sub

    ''' <summary>The same address on this server: scheme, host and port replaced, path and query kept as sent.</summary>
    Public Function MapUri(address As Uri) As Uri
        Return New Uri("http://127.0.0.1:" & Port & address.PathAndQuery)
    End Function

    Private Sub AcceptLoop()
        Dim l = listener
        While l IsNot Nothing AndAlso l.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = l.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            ThreadPool.QueueUserWorkItem(Sub(state) Handle(ctx))
        End While
    End Sub

    ''' <summary>What a handler answers.</summary>
    Private Class Reply
        Public Status As Integer = 200
        Public ContentType As String = "application/json; charset=utf-8"
        Public Body As String = ""
        Public Headers As New Dictionary(Of String, String)
    End Class

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim rec As New RecordedRequest With {.Method = req.HttpMethod, .RawUrl = req.RawUrl, .ContentType = req.ContentType}
        Dim reply As Reply
        Try
            Dim raw = req.RawUrl
            Dim q = raw.IndexOf("?"c)
            rec.Path = Uri.UnescapeDataString(If(q >= 0, raw.Substring(0, q), raw))
            rec.Query = ParseForm(If(q >= 0, raw.Substring(q + 1), ""))
            If req.HasEntityBody Then
                Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                    rec.Body = r.ReadToEnd()
                End Using
            End If
            Dim auth = req.Headers("Authorization")
            If auth IsNot Nothing AndAlso auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim()))
                Dim colon = pair.IndexOf(":"c)
                rec.AuthUser = If(colon >= 0, pair.Substring(0, colon), pair)
                rec.AuthPassword = If(colon >= 0, pair.Substring(colon + 1), "")
            End If
            reply = Route(rec)
        Catch ex As Exception
            reply = New Reply With {.Status = 500, .ContentType = "text/plain; charset=utf-8", .Body = ex.ToString()}
        End Try
        Try
            Dim bytes = Encoding.UTF8.GetBytes(reply.Body)
            ctx.Response.StatusCode = reply.Status
            ctx.Response.ContentType = reply.ContentType
            For Each h In reply.Headers
                ctx.Response.Headers(h.Key) = h.Value
            Next
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.OutputStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function Route(rec As RecordedRequest) As Reply
        Dim p = rec.Path
        If p.StartsWith("/2010-04-01/Accounts/", StringComparison.Ordinal) Then Return HandleTwilio(rec)
        If p.StartsWith("/rest/v1/", StringComparison.Ordinal) Then Return HandleTouchSms(rec)
        If p.StartsWith("/ApptConfirmation/home/", StringComparison.OrdinalIgnoreCase) Then Return HandleConfirmation(rec)
        Return New Reply With {.Status = 404, .ContentType = "text/plain; charset=utf-8", .Body = "Not found: " & p}
    End Function

    ''' <summary>
    ''' Parses a query string or form body the way web servers do: pairs split on &amp;, name and
    ''' value on the first =, '+' read as a space and %XX decoded. So "To=+1555" reads " 1555".
    ''' </summary>
    Public Shared Function ParseForm(s As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(s) Then Return d
        For Each part In s.Split("&"c)
            If part = "" Then Continue For
            Dim eq = part.IndexOf("="c)
            Dim name = FormDecode(If(eq >= 0, part.Substring(0, eq), part))
            Dim value = If(eq >= 0, FormDecode(part.Substring(eq + 1)), "")
            d(name) = value
        Next
        Return d
    End Function

    Private Shared Function FormDecode(s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+"c, " "c))
    End Function

    ''' <summary>Digits only, so "+1 (555) 123-4567", " 15551234567" and "+15551234567" compare equal.</summary>
    Public Shared Function Digits(phone As String) As String
        If phone Is Nothing Then Return ""
        Return New String(phone.Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function

    Private Shared Function JsonReply(status As Integer, body As JToken) As Reply
        Return New Reply With {.Status = status, .Body = body.ToString(Newtonsoft.Json.Formatting.None)}
    End Function

    Private Shared Function Arg(rec As RecordedRequest, name As String) As String
        Dim v As String = Nothing
        If rec.Query.TryGetValue(name, v) Then Return v
        Return Nothing
    End Function
End Class

''' <summary>
''' Registered with WebRequest.RegisterPrefix for the three fixed service addresses: Create keeps the
''' path and query, sends the request to the running StandInServer over plain http on 127.0.0.1, and
''' returns the HttpWebRequest that WebRequest.CreateDefault gives for that address. Prefixes cannot
''' be unregistered, so one shared instance is registered once and follows the latest Redirect.
''' </summary>
Public NotInheritable Class RedirectingWebRequestCreator
    Implements IWebRequestCreate

    Public Shared ReadOnly Instance As New RedirectingWebRequestCreator
    Public Shared ReadOnly Prefixes As String() = {"https://api.twilio.com/", "https://platform.touchsms.com.au/", "http://www.appointments.example/"}
    Private registered As Boolean
    Private target As StandInServer

    Private Sub New()
    End Sub

    Public Sub RedirectTo(server As StandInServer)
        SyncLock Me
            target = server
            If Not registered Then
                For Each p In Prefixes
                    WebRequest.RegisterPrefix(p, Me)
                Next
                registered = True
            End If
        End SyncLock
    End Sub

    Friend Sub Release(server As StandInServer)
        SyncLock Me
            If target Is server Then target = Nothing
        End SyncLock
    End Sub

    Public Function Create(address As Uri) As WebRequest Implements IWebRequestCreate.Create
        Dim t = target
        If t Is Nothing OrElse Not t.IsRunning Then
            Throw New WebException("No stand-in server is running for " & address.Host, WebExceptionStatus.ConnectFailure)
        End If
        Return WebRequest.CreateDefault(t.MapUri(address))
    End Function
End Class
