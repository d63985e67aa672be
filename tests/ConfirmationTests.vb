Imports SchedulerGlobals
Imports WebServices

''' <summary>Appointment confirmation by text and through the web page.</summary>
Public Class ConfirmationTests
    Implements IDisposable

    ''' <summary>
    ''' The tests read the texts the library sends from _web and inject patient replies through it.
    ''' </summary>
    Private ReadOnly _web As StandInServer
    ''' <summary>
    ''' The practice's Twilio number. Texts go out from it, and injected replies are addressed to
    ''' it.
    ''' </summary>
    Private Const Number As String = "5550001111"

    Public Sub New()
        _web = New StandInServer().Start()
        _web.Redirect()
        ' The account registered on _web must match the SID and token in swglobals, because the
        ' Twilio objects are built from those globals.
        _web.AddTwilioAccount("AC-confirm", "token-confirm")
        swglobals.gTwilioAccountSID = "AC-confirm"
        swglobals.gTwilioAuthToken = "token-confirm"
        swglobals.gTwilioNumber = Number
        Database.Connect("confirmation_request", "sms_reply_receipt", "patient", "appointments")
    End Sub

    Private Shared Sub Patient(id As Integer, mobile As String)
        ' The mobile number is stored formatted, while each request row holds digits only. The
        ' tests rely on replies being matched despite the difference.
        Database.Execute("insert into patient (patient_id, first_name, mobile_phone_1) values (@p0, 'Ann', @p1)", id, mobile)
    End Sub

    Private Shared Sub Request(patientId As Integer, apptId As Integer, mobile As String, inDays As Integer, msg As String)
        Database.Execute("insert into appointments (appointment_id, patient_id) values (@p0, @p1)", apptId, patientId)
        ' Each request starts unsent with msg_id -1 and an hour-old create_dt. Its appointment
        ' falls inDays from now, so a negative value puts it in the past.
        Database.Execute("insert into confirmation_request (patient_id, appointment_id, request_sent, response_received, response, request_msg, create_dt, mobile, appt_date, msg_id) " &
                         "values (@p0, @p1, 0, 0, '', @p2, @p3, @p4, @p5, -1)", patientId, apptId, msg, Now.AddHours(-1), mobile, Now.AddDays(inDays))
    End Sub

    ''' <summary>appointment_id → (request_sent, request_status, response, response_received)</summary>
    Private Shared Function State(apptId As Integer) As String
        Dim r = Database.Rows("select request_sent, request_status, response, response_received from confirmation_request where appointment_id = @p0", apptId)(0)
        ' Nulls print as "null" so that an unset request_status is told apart from an empty
        ' response.
        Return String.Join("|", r.Select(Function(v) If(IsDBNull(v), "null", CStr(v))))
    End Function

    Private Sub PatientAnswers(mobile As String, text As String)
        ' The order matters: the reply is injected first, then today's messages are fetched, then
        ' GetConfirmationRequestResponse processes the replies.
        _web.TwilioInbound(mobile, Number, text)
        Dim twilio As New Twilio(swglobals.gTwilioAccountSID, swglobals.gTwilioAuthToken)
        twilio.GetMessages(Number, Today.ToString("yyyy-MM-dd"))
        Using boxes As New MessageBoxes
            globals.GetConfirmationRequestResponse(swglobals.gDBConnection1)
        End Using
    End Sub

    <Fact>
    Public Sub TextConfirmationCycle()
        Patient(1, "(555) 123-4567")
        Patient(2, "(555) 222-3333")
        Request(1, 11, "5551234567", 1, "Confirm visit 11")
        Request(1, 12, "5551234567", 2, "Confirm visit 12")
        Request(2, 20, "5552223333", -1, "Confirm past visit 20")
        Request(2, 21, "5552223333", 1, "Confirm visit 21")
        Using boxes As New MessageBoxes
            globals.SendTwilioConfirmationRequest(swglobals.gDBConnection1)
        End Using
        ' Each patient gets one text, for the earliest future appointment: 11 rather than 12, and
        ' 21 because 20 is past. Numbers are sent with a +1 prefix.
        Assert.Equal({"+15551234567 Confirm visit 11", "+15552223333 Confirm visit 21"},
                     _web.TwilioSent().Select(Function(m) m.To & " " & m.Body.Trim()).OrderBy(Function(s) s).ToArray())
        Assert.Equal("1|waiting||0", State(11))
        ' Visit 12 waits as "queued" behind 11, while past visit 20 is left with a null status.
        Assert.Equal("0|queued||0", State(12))
        Assert.Equal("0|null||0", State(20))
        Assert.False(globals.gSendConfirmationTextIsRunning)

        PatientAnswers("5551234567", "Yes !")
        ' "Yes !" is stored as "Yes" and completes 11. Completing it releases 12 to a null status
        ' without sending it.
        Assert.Equal("1|complete|Yes|1", State(11))
        Assert.Equal("0|null||0", State(12))
        Assert.Equal("1|waiting||0", State(21))

        ' The released request goes out on the next run; an answer that is neither yes nor no leaves it waiting.
        Using boxes As New MessageBoxes
            globals.SendTwilioConfirmationRequest(swglobals.gDBConnection1)
        End Using
        ' Only 12 goes out on the second run. Visit 21, already waiting, is not sent again.
        Assert.Equal(3, _web.TwilioSent().Count)
        Assert.Equal("Confirm visit 12", _web.TwilioSent().Last().Body.Trim())
        Threading.Thread.Sleep(1000) ' Twilio's dates have whole seconds, and a reply is stored once per patient and second.
        PatientAnswers("5551234567", "Maybe later")
        ' Both of patient 1's texts are stored as replies, including the one that neither confirms
        ' nor declines.
        Assert.Equal(2, CInt(Database.Scalar("select count(*) from sms_reply_receipt where patient_id = 1 and status = 'reply'")))
        Assert.Equal("1|waiting||0", State(12))
    End Sub

    <Fact>
    Public Sub WebPageConfirmationCycle()
        Dim twilio As New Twilio(swglobals.gTwilioAccountSID, swglobals.gTwilioAuthToken)
        ' The link is built for patient 3 and appointment 31. The name's ampersand must come back
        ' HTML-encoded on the page.
        Dim link = twilio.GenerateExternalConfirmationLink(3, 31, "5553334444", "Ann & Bob Lee", New Date(2026, 12, 20, 9, 30, 0), "(555) 000-2222", Number)
        Assert.StartsWith("http://www.appointments.example/ApptConfirmation/home/Index?Appointment=", link)
        Assert.Contains("Ann &amp; Bob Lee", _web.OpenConfirmationPage(link))
        Assert.Contains("(Yes)", _web.AnswerConfirmation(link, "Yes"))
        Using boxes As New MessageBoxes
            twilio.GetConfirmationResponsesFromWebApp(Number)
        End Using
        ' The answer given on the web page ends up as a single reply row whose sent date equals
        ' today's date.
        Dim rows = Database.Rows("select patient_id, appointment_id, status, msg_content, message_sent_dt from sms_reply_receipt")
        Assert.Equal(1, rows.Count)
        Assert.Equal({3, 31}, {CInt(rows(0)(0)), CInt(rows(0)(1))})
        Assert.Equal({"reply", "Yes"}, {CStr(rows(0)(2)), CStr(rows(0)(3))})
        Assert.Equal(Today, CDate(rows(0)(4)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the server so the next test's constructor can start a fresh one.
        _web.Dispose()
    End Sub
End Class
