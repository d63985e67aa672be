' Stand-in for Twilio's REST API, Messages resource (api.twilio.com/2010-04-01/Accounts/{sid}/Messages.json):
' create a message by form POST, list messages with To / From / DateSent filters, HTTP Basic auth by
' account sid and auth token. Dates are RFC 2822 in UTC, as Twilio writes them.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>One message held by the Twilio stand-in, outbound (sent by the code) or inbound (a patient's reply).</summary>
Public Class TwilioMessage
    Public Property Sid As String
    Public Property AccountSid As String
    Public Property From As String
    Public Property [To] As String
    Public Property Body As String
    Public Property MessagingServiceSid As String
    ''' <summary>"outbound-api" or "inbound".</summary>
    Public Property Direction As String
    ''' <summary>queued, sent, delivered, undelivered, failed, received.</summary>
    Public Property Status As String
    Public Property DateCreated As DateTime
    Public Property DateUpdated As DateTime
    ''' <summary>Nothing until the message has gone out (Twilio answers null).</summary>
    Public Property DateSent As DateTime?
    Public Property ErrorCode As Integer?
    Public Property ErrorMessage As String
End Class

Partial Public Class StandInServer
    Private ReadOnly twilioAccounts As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly twilioMessages As New List(Of TwilioMessage)

    Public Sub AddTwilioAccount(accountSid As String, authToken As String)
        SyncLock gate
            twilioAccounts(accountSid) = authToken
        End SyncLock
    End Sub

    ''' <summary>
    ''' Plays a patient texting the practice's Twilio number. Phones may be given with or without +1;
    ''' ten digits get +1. The message belongs to accountSid, or to the only registered account.
    ''' </summary>
    Public Function TwilioInbound(fromPhone As String, toTwilioNumber As String, body As String, Optional accountSid As String = Nothing) As TwilioMessage
        Dim now = DateTime.UtcNow
        Dim m As New TwilioMessage With {.Sid = NewSid("SM"), .From = E164(fromPhone), .To = E164(toTwilioNumber), .Body = body,
            .Direction = "inbound", .Status = "received", .DateCreated = now, .DateUpdated = now, .DateSent = now}
        SyncLock gate
            If accountSid Is Nothing Then
                If twilioAccounts.Count <> 1 Then Throw New InvalidOperationException("Name the account: " & twilioAccounts.Count & " Twilio accounts are registered.")
                accountSid = twilioAccounts.Keys.First()
            End If
            m.AccountSid = accountSid
            twilioMessages.Add(m)
        End SyncLock
        Return m
    End Function

    ''' <summary>Messages the code created (outbound), oldest first; of one account when accountSid is given.</summary>
    Public Function TwilioSent(Optional accountSid As String = Nothing) As List(Of TwilioMessage)
        SyncLock gate
            Return twilioMessages.Where(Function(m) m.Direction <> "inbound" AndAlso (accountSid Is Nothing OrElse m.AccountSid = accountSid)).ToList()
        End SyncLock
    End Function

    ''' <summary>Moves a message on, e.g. to "undelivered" with error 30003 "Unreachable destination handset".</summary>
    Public Sub SetTwilioStatus(messageSid As String, status As String, Optional errorCode As Integer? = Nothing, Optional errorMessage As String = Nothing)
        SyncLock gate
            Dim m = twilioMessages.First(Function(x) x.Sid = messageSid)
            m.Status = status
            m.ErrorCode = errorCode
            m.ErrorMessage = errorMessage
            m.DateUpdated = DateTime.UtcNow
            If status = "queued" OrElse status = "accepted" OrElse status = "sending" Then
                m.DateSent = Nothing
            ElseIf Not m.DateSent.HasValue Then
                m.DateSent = DateTime.UtcNow
            End If
        End SyncLock
    End Sub

    Private Function HandleTwilio(rec As RecordedRequest) As Reply
        ' /2010-04-01/Accounts/{sid}/Messages.json
        Dim parts = rec.Path.Split("/"c)
        Dim sid = If(parts.Length > 3, parts(3), "")
        Dim token As String = Nothing
        Dim known As Boolean
        SyncLock gate
            known = twilioAccounts.TryGetValue(sid, token)
        End SyncLock
        If Not known OrElse rec.AuthUser <> sid OrElse rec.AuthPassword <> token Then
            Dim r = JsonReply(401, New JObject From {{"code", 20003}, {"detail", "Your AccountSid or AuthToken was incorrect."},
                {"message", "Authenticate"}, {"more_info", "https://www.twilio.com/docs/errors/20003"}, {"status", 401}})
            r.Headers("WWW-Authenticate") = "Basic realm=""Twilio API"""
            Return r
        End If
        If parts.Length <> 5 OrElse parts(4) <> "Messages.json" Then
            Return TwilioError(404, 20404, "The requested resource " & rec.Path & " was not found")
        End If
        If rec.Method = "POST" Then Return TwilioCreate(sid, ParseForm(rec.Body))
        If rec.Method = "GET" Then Return TwilioList(sid, rec)
        Return TwilioError(405, 20004, "Method not allowed")
    End Function

    Private Function TwilioCreate(sid As String, form As Dictionary(Of String, String)) As Reply
        Dim toNumber As String = Nothing, fromNumber As String = Nothing, body As String = Nothing, service As String = Nothing
        form.TryGetValue("To", toNumber)
        form.TryGetValue("From", fromNumber)
        form.TryGetValue("Body", body)
        form.TryGetValue("MessagingServiceSid", service)
        If String.IsNullOrWhiteSpace(toNumber) Then Return TwilioError(400, 21604, "A 'To' phone number is required.")
        Dim toDigits = Digits(toNumber)
        If toDigits.Length < 10 OrElse toDigits.Length > 15 OrElse toNumber.Any(Function(c) Not Char.IsDigit(c) AndAlso " +-().".IndexOf(c) < 0) Then
            Return TwilioError(400, 21211, "The 'To' number " & toNumber & " is not a valid phone number.")
        End If
        If String.IsNullOrWhiteSpace(fromNumber) AndAlso String.IsNullOrWhiteSpace(service) Then
            Return TwilioError(400, 21603, "A 'From' phone number is required.")
        End If
        If String.IsNullOrEmpty(body) Then Return TwilioError(400, 21602, "Message body is required.")
        Dim now = DateTime.UtcNow
        Dim m As New TwilioMessage With {.Sid = NewSid("SM"), .AccountSid = sid, .To = E164(toNumber),
            .From = If(String.IsNullOrWhiteSpace(fromNumber), Nothing, E164(fromNumber)), .Body = body, .MessagingServiceSid = service,
            .Direction = "outbound-api", .Status = "queued", .DateCreated = now, .DateUpdated = now}
        ' The answer's status is queued in every case. Twilio answers accepted when the message is
        ' sent through a Messaging Service.
        Dim answer = TwilioJson(m)
        ' Answered as queued; held as delivered, with its date_sent (the code can't read a null one).
        m.Status = "delivered"
        m.DateSent = now
        SyncLock gate
            twilioMessages.Add(m)
        End SyncLock
        Return JsonReply(201, answer)
    End Function

    Private Function TwilioList(sid As String, rec As RecordedRequest) As Reply
        Dim toF = Arg(rec, "To"), fromF = Arg(rec, "From")
        Dim onDay = Arg(rec, "DateSent"), fromDay = Arg(rec, "DateSent>"), toDay = Arg(rec, "DateSent<")
        Dim d1, d2, d3 As DateTime
        For Each v In {onDay, fromDay, toDay}
            If v IsNot Nothing AndAlso Not DateTime.TryParse(v, CultureInfo.InvariantCulture, DateTimeStyles.None, d1) Then
                Return TwilioError(400, 20001, "Invalid DateSent: " & v)
            End If
        Next
        DateTime.TryParse(onDay, CultureInfo.InvariantCulture, DateTimeStyles.None, d1)
        DateTime.TryParse(fromDay, CultureInfo.InvariantCulture, DateTimeStyles.None, d2)
        DateTime.TryParse(toDay, CultureInfo.InvariantCulture, DateTimeStyles.None, d3)
        Dim pageSize = 50, page = 0
        If Arg(rec, "PageSize") IsNot Nothing Then pageSize = Math.Max(1, Math.Min(1000, CInt(Arg(rec, "PageSize"))))
        If Arg(rec, "Page") IsNot Nothing Then page = CInt(Arg(rec, "Page"))
        Dim found As List(Of TwilioMessage)
        SyncLock gate
            ' DateSent filters compare whole days in UTC; a message not yet sent has no date_sent and is left out.
            found = twilioMessages.Where(Function(m) m.AccountSid = sid _
                AndAlso (toF Is Nothing OrElse Digits(m.To) = Digits(toF)) _
                AndAlso (fromF Is Nothing OrElse Digits(m.From) = Digits(fromF)) _
                AndAlso (onDay Is Nothing OrElse (m.DateSent.HasValue AndAlso m.DateSent.Value.Date = d1.Date)) _
                AndAlso (fromDay Is Nothing OrElse (m.DateSent.HasValue AndAlso m.DateSent.Value.Date >= d2.Date)) _
                AndAlso (toDay Is Nothing OrElse (m.DateSent.HasValue AndAlso m.DateSent.Value.Date <= d3.Date))) _
                .OrderByDescending(Function(m) m.DateCreated).ToList()
        End SyncLock
        Dim pageItems = found.Skip(page * pageSize).Take(pageSize).ToList()
        Dim listUri = "/2010-04-01/Accounts/" & sid & "/Messages.json"
        Dim arr As New JArray(pageItems.Select(Function(m) TwilioJson(m)))
        ' next_page_uri here carries only PageSize and Page, whereas Twilio's also carries a
        ' PageToken.
        Dim result As New JObject From {
            {"messages", arr},
            {"end", page * pageSize + Math.Max(pageItems.Count, 1) - 1}, {"start", page * pageSize},
            {"first_page_uri", listUri & "?PageSize=" & pageSize & "&Page=0"},
            {"next_page_uri", If(found.Count > (page + 1) * pageSize, listUri & "?PageSize=" & pageSize & "&Page=" & (page + 1), Nothing)},
            {"previous_page_uri", If(page > 0, listUri & "?PageSize=" & pageSize & "&Page=" & (page - 1), Nothing)},
            {"page", page}, {"page_size", pageSize}, {"uri", listUri & "?PageSize=" & pageSize & "&Page=" & page}}
        Return JsonReply(200, result)
    End Function

    Private Shared Function TwilioJson(m As TwilioMessage) As JObject
        Dim uri = "/2010-04-01/Accounts/" & m.AccountSid & "/Messages/" & m.Sid
        ' num_segments counts 160 characters per segment at any length. Concatenated GSM-7 SMS
        ' hold 153 characters per segment, so a 310-character body is 2 segments here but 3 at
        ' Twilio.
        Return New JObject From {
            {"account_sid", m.AccountSid}, {"api_version", "2010-04-01"}, {"body", m.Body},
            {"date_created", Rfc2822(m.DateCreated)}, {"date_sent", If(m.DateSent.HasValue, Rfc2822(m.DateSent.Value), Nothing)},
            {"date_updated", Rfc2822(m.DateUpdated)}, {"direction", m.Direction},
            {"error_code", If(m.ErrorCode.HasValue, New JValue(m.ErrorCode.Value), JValue.CreateNull())},
            {"error_message", m.ErrorMessage}, {"from", m.From}, {"messaging_service_sid", m.MessagingServiceSid},
            {"num_media", "0"}, {"num_segments", CStr(Math.Max(1, CInt(Math.Ceiling(If(m.Body, "").Length / 160.0))))},
            {"price", JValue.CreateNull()}, {"price_unit", "USD"}, {"sid", m.Sid}, {"status", m.Status},
            {"subresource_uris", New JObject From {{"media", uri & "/Media.json"}, {"feedback", uri & "/Feedback.json"}}},
            {"to", m.To}, {"uri", uri & ".json"}}
    End Function

    Private Shared Function TwilioError(status As Integer, code As Integer, message As String) As Reply
        Return JsonReply(status, New JObject From {{"code", code}, {"message", message},
            {"more_info", "https://www.twilio.com/docs/errors/" & code}, {"status", status}})
    End Function

    ''' <summary>Twilio's date format, e.g. "Wed, 18 Aug 2010 20:01:40 +0000".</summary>
    Public Shared Function Rfc2822(utc As DateTime) As String
        Return utc.ToString("ddd, dd MMM yyyy HH:mm:ss '+0000'", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function E164(phone As String) As String
        Dim d = Digits(phone)
        If d.Length = 10 Then Return "+1" & d
        Return "+" & d
    End Function

    Private Shared Function NewSid(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N")
    End Function
End Class
