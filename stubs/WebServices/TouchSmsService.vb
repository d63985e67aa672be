' Stand-in for TouchSMS's REST API (platform.touchsms.com.au/rest/v1): POST messages, GET
' report/inbounds and report/users, HTTP Basic auth by access token and token id. Answers carry
' "code": 200 in the body; timestamps are PHP-style {"date","timezone_type","timezone"} in local time.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>A message the code sent through TouchSMS.</summary>
Public Class TouchSmsMessage
    Public Property Id As String
    Public Property User As String
    Public Property Number As String
    Public Property Message As String
    Public Property SenderId As String
    Public Property Reference As String
    ''' <summary>Delivery status reported by report/users; "delivered" unless SetTouchSmsStatus changed it.</summary>
    Public Property Status As String
    Public Property Created As DateTime
End Class

''' <summary>A reply received by TouchSMS (played by the test).</summary>
Public Class TouchSmsInboundMessage
    Public Property Number As String
    Public Property Content As String
    Public Property Reference As String
    Public Property Created As DateTime
End Class

Partial Public Class StandInServer
    Private ReadOnly touchUsers As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly touchSent As New List(Of TouchSmsMessage)
    Private ReadOnly touchInbound As New List(Of TouchSmsInboundMessage)

    ''' <summary>Registers the Basic credentials: user = access token, password = token id (New TouchSMS(user, pass)).</summary>
    Public Sub AddTouchSmsUser(user As String, password As String)
        SyncLock gate
            touchUsers(user) = password
        End SyncLock
    End Sub

    ''' <summary>
    ''' Plays a patient replying by SMS from fromNumber. Like the gateway, the reply carries the
    ''' reference of the latest message sent to that number, unless reference is given.
    ''' </summary>
    Public Function TouchSmsInbound(fromNumber As String, content As String, Optional reference As String = Nothing, Optional created As DateTime? = Nothing) As TouchSmsInboundMessage
        SyncLock gate
            If reference Is Nothing Then
                Dim last = touchSent.LastOrDefault(Function(x) Digits(x.Number) = Digits(fromNumber))
                reference = If(last Is Nothing, "", last.Reference)
            End If
            Dim m As New TouchSmsInboundMessage With {.Number = fromNumber, .Content = content, .Reference = reference, .Created = If(created, DateTime.Now)}
            touchInbound.Add(m)
            Return m
        End SyncLock
    End Function

    Public Function TouchSmsSent() As List(Of TouchSmsMessage)
        SyncLock gate
            Return touchSent.ToList()
        End SyncLock
    End Function

    ''' <summary>Sets the delivery status of every sent message with this reference (e.g. "failed").</summary>
    Public Sub SetTouchSmsStatus(reference As String, status As String)
        SyncLock gate
            For Each m In touchSent.Where(Function(x) x.Reference = reference)
                m.Status = status
            Next
        End SyncLock
    End Sub

    Private Function HandleTouchSms(rec As RecordedRequest) As Reply
        Dim pass As String = Nothing
        Dim ok As Boolean
        SyncLock gate
            ok = rec.AuthUser IsNot Nothing AndAlso touchUsers.TryGetValue(rec.AuthUser, pass) AndAlso pass = rec.AuthPassword
        End SyncLock
        If Not ok Then
            Dim r = JsonReply(401, New JObject From {{"code", 401}, {"errors", "Unauthorized"}, {"message", "Invalid credentials"}})
            r.Headers("WWW-Authenticate") = "Basic realm=""touchSMS"""
            Return r
        End If
        Dim route = rec.Path.Substring("/rest/v1/".Length).TrimEnd("/"c).ToLowerInvariant()
        If route = "messages" AndAlso rec.Method = "POST" Then Return TouchSend(rec)
        If route = "report/inbounds" AndAlso rec.Method = "GET" Then Return TouchReport(rec, True)
        If route = "report/users" AndAlso rec.Method = "GET" Then Return TouchReport(rec, False)
        Return JsonReply(404, New JObject From {{"code", 404}, {"errors", "Not found"}})
    End Function

    Private Function TouchSend(rec As RecordedRequest) As Reply
        ' A JSON body is read, and name=value pairs only under the form content type, as web servers do.
        Dim f As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim body = If(rec.Body, "").Trim()
        If body.StartsWith("{") Then
            For Each p In JObject.Parse(body).Properties()
                f(p.Name) = p.Value.ToString()
            Next
        ElseIf If(rec.ContentType, "").StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase) Then
            f = ParseForm(body)
        End If
        Dim number As String = Nothing, message As String = Nothing, senderId As String = Nothing, reference As String = Nothing
        f.TryGetValue("number", number)
        f.TryGetValue("message", message)
        f.TryGetValue("senderid", senderId)
        f.TryGetValue("reference", reference)
        Dim d = Digits(number)
        If d.Length < 8 OrElse d.Length > 15 Then Return JsonReply(400, New JObject From {{"code", 400}, {"errors", "The number field is invalid."}})
        If String.IsNullOrEmpty(message) Then Return JsonReply(400, New JObject From {{"code", 400}, {"errors", "The message field is required."}})
        Dim m As New TouchSmsMessage With {.Id = Guid.NewGuid().ToString("N"), .User = rec.AuthUser, .Number = number, .Message = message,
            .SenderId = senderId, .Reference = If(reference, ""), .Status = "delivered", .Created = DateTime.Now}
        SyncLock gate
            touchSent.Add(m)
        End SyncLock
        Return JsonReply(200, New JObject From {{"code", 200}, {"errors", JValue.CreateNull()}, {"message", "Message queued"},
            {"status", "queued"}, {"reference", m.Reference}, {"senderid", m.SenderId}, {"number", m.Number}, {"created", TouchTime(m.Created)}})
    End Function

    ''' <summary>report/inbounds (replies) or report/users (delivery reports of sent messages) between start and finish, inclusive.</summary>
    Private Function TouchReport(rec As RecordedRequest, inbounds As Boolean) As Reply
        Dim startS = Arg(rec, "start"), finishS = Arg(rec, "finish")
        Dim startD As DateTime = DateTime.MinValue, finishD As DateTime = DateTime.MaxValue
        If Not String.IsNullOrEmpty(startS) AndAlso Not DateTime.TryParse(startS, CultureInfo.InvariantCulture, DateTimeStyles.None, startD) Then
            Return JsonReply(400, New JObject From {{"code", 400}, {"errors", "The start field is not a valid date."}})
        End If
        If Not String.IsNullOrEmpty(finishS) AndAlso Not DateTime.TryParse(finishS, CultureInfo.InvariantCulture, DateTimeStyles.None, finishD) Then
            Return JsonReply(400, New JObject From {{"code", 400}, {"errors", "The finish field is not a valid date."}})
        End If
        Dim items As New JArray
        SyncLock gate
            If inbounds Then
                For Each m In touchInbound.Where(Function(x) x.Created >= startD AndAlso x.Created <= finishD)
                    items.Add(New JObject From {{"reference", m.Reference}, {"number", m.Number}, {"content", m.Content}, {"createdTimestamp", TouchTime(m.Created)}})
                Next
            Else
                For Each m In touchSent.Where(Function(x) x.User = rec.AuthUser AndAlso x.Created >= startD AndAlso x.Created <= finishD)
                    items.Add(New JObject From {{"reference", m.Reference}, {"number", m.Number}, {"senderid", m.SenderId},
                        {"status", m.Status}, {"created", TouchTime(m.Created)}})
                Next
            End If
        End SyncLock
        Dim result As New JObject From {{"code", 200}, {"errors", JValue.CreateNull()}}
        If startD <> DateTime.MinValue Then result("start") = startD.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If finishD <> DateTime.MaxValue Then result("finish") = finishD.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        result(If(inbounds, "inbounds", "reports")) = items
        Return JsonReply(200, result)
    End Function

    ''' <summary>PHP's DateTime as JSON: {"date":"2024-05-01 09:30:00.000000","timezone_type":3,"timezone":"..."}.</summary>
    Private Shared Function TouchTime(t As DateTime) As JObject
        ' PHP's timezone_type 3 names an IANA zone such as "Australia/Sydney". On Windows,
        ' TimeZoneInfo.Local.Id gives a Windows id such as "AUS Eastern Standard Time", so this
        ' timezone field can differ from what PHP writes.
        Return New JObject From {{"date", t.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture)},
            {"timezone_type", 3}, {"timezone", TimeZoneInfo.Local.Id}}
    End Function
End Class
