' Stand-in for the appointment-confirmation web app (www.appointments.example/ApptConfirmation/home/...):
' encrypt and Decrypt with a pass phrase (AES-256-CBC, key and IV from Rfc2898DeriveBytes over a random
' salt, URL-safe base64 out), the Index page a patient opens from the link in the text, and
' GetApptResponses, which hands the answers collected for a Twilio number back to the practice.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>A patient's answer recorded by the Index page.</summary>
Public Class ConfirmationAnswer
    Public Property AppointmentId As Integer
    Public Property PatientId As Integer
    Public Property TwilioNo As String
    ''' <summary>"Yes" or "No".</summary>
    Public Property Answer As String
    Public Property AnsweredAt As DateTime
    ''' <summary>True once GetApptResponses has handed this answer out.</summary>
    Public Property Collected As Boolean
    ''' <summary>The appointment's JSON as the link carried it, with confirm set from the answer.</summary>
    Public Property ApptJson As String
End Class

Partial Public Class StandInServer
    Private ReadOnly answers As New List(Of ConfirmationAnswer)

    ''' <summary>The web app's own pass phrase, for the Index links and GetApptResponses (the code sends "YOUR_PASSPHRASE").</summary>
    Private ReadOnly ConfirmationPassPhrase As String = "YOUR_PASSPHRASE"

    ''' <summary>Opens the link (as GenerateExternalConfirmationLink made it) and returns the page's HTML.</summary>
    Public Function OpenConfirmationPage(link As String) As String
        Return Fetch(MapUri(New Uri(link)), Nothing)
    End Function

    ''' <summary>
    ''' Plays the patient: opens the link's page over HTTP, then presses Yes or No on it (a form POST to
    ''' the same address). Returns the HTML of the page shown after answering.
    ''' </summary>
    Public Function AnswerConfirmation(link As String, answer As String) As String
        Dim address = MapUri(New Uri(link))
        Dim page = Fetch(address, Nothing)
        If Not page.Contains("name=""answer""") Then Throw New InvalidOperationException("The confirmation page has no answer form: " & page)
        Return Fetch(address, "answer=" & Uri.EscapeDataString(answer))
    End Function

    Private Shared Function Fetch(address As Uri, form As String) As String
        Dim req = DirectCast(WebRequest.CreateDefault(address), HttpWebRequest)
        If form IsNot Nothing Then
            Dim data = Encoding.UTF8.GetBytes(form)
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length
            Using s = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        End If
        Using resp = req.GetResponse(), r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    Private Function HandleConfirmation(rec As RecordedRequest) As Reply
        Dim action = rec.Path.Substring("/ApptConfirmation/home/".Length).TrimEnd("/"c).ToLowerInvariant()
        Select Case action
            Case "encrypt"
                ' Bare text, since the caller puts the answer straight into the link.
                Dim plain = Arg(rec, "plainText"), pass = Arg(rec, "passPhrase")
                If plain Is Nothing OrElse String.IsNullOrEmpty(pass) Then Return TextReply(400, "plainText and passPhrase are required")
                Return TextReply(200, EncryptText(plain, pass))
            Case "decrypt"
                Dim cipher = Arg(rec, "cipherText"), pass = Arg(rec, "passPhrase")
                If cipher Is Nothing OrElse String.IsNullOrEmpty(pass) Then Return TextReply(400, "cipherText and passPhrase are required")
                Dim plain = TryDecrypt(cipher, pass)
                If plain Is Nothing Then Return TextReply(500, "The cipher text could not be decrypted with this pass phrase.")
                Return TextReply(200, plain)
            Case "index"
                Return IndexPage(rec)
            Case "getapptresponses"
                Return ApptResponses(Arg(rec, "twilionumber"))
        End Select
        Return TextReply(404, "Not found: " & rec.Path)
    End Function

    Private Function IndexPage(rec As RecordedRequest) As Reply
        Dim cipher = Arg(rec, "Appointment")
        Dim json = If(cipher Is Nothing, Nothing, TryDecrypt(cipher, ConfirmationPassPhrase))
        Dim appt As JObject = Nothing
        If json IsNot Nothing Then
            Try
                appt = JsonConvert.DeserializeObject(Of JObject)(json, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
            Catch ex As JsonException
            End Try
        End If
        If appt Is Nothing Then Return HtmlReply(400, "<p>This confirmation link is not valid.</p>")
        Dim given = Arg(rec, "answer")
        If rec.Method = "POST" Then given = ParseForm(rec.Body).Where(Function(p) p.Key.Equals("answer", StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Value).FirstOrDefault()
        Dim who = WebUtility.HtmlEncode(CStr(appt("patientName")))
        Dim at = WebUtility.HtmlEncode(CStr(appt("ApptTime")))
        If given Is Nothing Then
            Dim action = WebUtility.HtmlEncode(rec.RawUrl)
            Return HtmlReply(200, "<p>Hello " & who & ", please confirm your appointment on " & at & ".</p>" &
                "<p>Questions? Call " & WebUtility.HtmlEncode(CStr(appt("officeNumber"))) & ".</p>" &
                "<form method=""post"" action=""" & action & """>" &
                "<button type=""submit"" name=""answer"" value=""Yes"">Yes</button> " &
                "<button type=""submit"" name=""answer"" value=""No"">No</button></form>")
        End If
        Dim yes = given.Trim().Equals("yes", StringComparison.OrdinalIgnoreCase)
        If Not yes AndAlso Not given.Trim().Equals("no", StringComparison.OrdinalIgnoreCase) Then Return HtmlReply(400, "<p>Please answer Yes or No.</p>")
        appt("confirm") = yes
        Dim a As New ConfirmationAnswer With {.AppointmentId = CInt(appt("appointmentID")), .PatientId = CInt(appt("patientId")),
            .TwilioNo = CStr(appt("TwilioNo")), .Answer = If(yes, "Yes", "No"), .AnsweredAt = DateTime.Now,
            .ApptJson = appt.ToString(Formatting.None)}
        SyncLock gate
            ' A later answer for the same appointment replaces one not yet collected.
            answers.RemoveAll(Function(x) x.AppointmentId = a.AppointmentId AndAlso x.PatientId = a.PatientId AndAlso Not x.Collected)
            answers.Add(a)
        End SyncLock
        Return HtmlReply(200, "<p>Thank you, " & who & ". Your answer (" & a.Answer & ") has been recorded.</p>")
    End Function

    ''' <summary>
    ''' The answers not yet collected for this Twilio number, each the appointment's JSON encrypted, as
    ''' an MVC Json() result holding a serialized object: "{\"ApptDataString\":[\"...\"]}". The caller
    ''' unwraps the quotes and escapes, then decrypts each item. Handed-out answers are marked collected.
    ''' </summary>
    Private Function ApptResponses(twilioNumber As String) As Reply
        Dim items As New List(Of String)
        SyncLock gate
            For Each a In answers.Where(Function(x) Not x.Collected AndAlso Digits(x.TwilioNo) = Digits(twilioNumber))
                items.Add(EncryptText(a.ApptJson, ConfirmationPassPhrase))
                a.Collected = True
            Next
        End SyncLock
        Dim inner = JsonConvert.SerializeObject(New With {.ApptDataString = items})
        Return JsonReply(200, New JValue(inner))
    End Function

    Private Shared Function TextReply(status As Integer, text As String) As Reply
        Return New Reply With {.Status = status, .ContentType = "text/plain; charset=utf-8", .Body = text}
    End Function

    Private Shared Function HtmlReply(status As Integer, inner As String) As Reply
        Return New Reply With {.Status = status, .ContentType = "text/html; charset=utf-8",
            .Body = "<!DOCTYPE html><html><head><title>Appointment confirmation</title></head><body>" & inner & "</body></html>"}
    End Function

    ''' <summary>AES-256-CBC; key and IV from Rfc2898DeriveBytes(passPhrase, 16-byte random salt, 1000); salt + cipher as URL-safe base64 without padding.</summary>
    Private Shared Function EncryptText(plainText As String, passPhrase As String) As String
        Dim salt(15) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using
        Using alg As Aes = Aes.Create(), kdf As New Rfc2898DeriveBytes(passPhrase, salt, 1000)
            alg.Key = kdf.GetBytes(32)
            alg.IV = kdf.GetBytes(16)
            Dim data = Encoding.UTF8.GetBytes(plainText)
            Using enc = alg.CreateEncryptor()
                Dim cipher = enc.TransformFinalBlock(data, 0, data.Length)
                Return Convert.ToBase64String(salt.Concat(cipher).ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Using
        End Using
    End Function

    ''' <summary>Reverses EncryptText; Nothing when the text is not ours or the pass phrase is wrong.</summary>
    Private Shared Function TryDecrypt(cipherText As String, passPhrase As String) As String
        Try
            Dim b64 = cipherText.Trim().Replace("-"c, "+"c).Replace("_"c, "/"c)
            b64 &= New String("="c, (4 - b64.Length Mod 4) Mod 4)
            Dim all = Convert.FromBase64String(b64)
            If all.Length < 32 Then Return Nothing
            Using alg As Aes = Aes.Create(), kdf As New Rfc2898DeriveBytes(passPhrase, all.Take(16).ToArray(), 1000)
                alg.Key = kdf.GetBytes(32)
                alg.IV = kdf.GetBytes(16)
                Using dec = alg.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(all, 16, all.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
