''' <summary>Reminders texted through TouchSMS and logged; replies, delivery reports and the account check.</summary>
Public Class TouchSmsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance starts its own server, and Dispose stops it.
    ''' </summary>
    Private ReadOnly _web As WebServices.StandInServer = New WebServices.StandInServer().Start()
    ''' <summary>
    ''' Start and Finish cover today from midnight to 23:59:59, in the form the TouchSMS reads take.
    ''' </summary>
    Private Shared ReadOnly Start As String = Today.ToString("yyyy-MM-dd 00:00:00"), Finish As String = Today.ToString("yyyy-MM-dd 23:59:59")

    Public Sub New()
        Database.Connect("scheduler_reminders", "sms_reply_receipt", "appointments")
        _web.Redirect()
        ' Registers the account the server accepts. The globals below match it, and a test swaps
        ' in the password wrong to get a refusal.
        _web.AddTouchSmsUser("token", "token-id")
        swglobals.gTouchSMS_User = "token"
        swglobals.gTouchSMS_Pass = "token-id"
        swglobals.gSystemDebugLevel = 0
        ' With logging on, every send writes a scheduler_reminders row. Dispose turns it off
        ' again.
        globals.gLogEmailTextReminders = True
        ' Two appointments for patients 12 and 13, which replies and reports reach through
        ' references such as 12_345.
        Database.Execute("insert into appointments (appointment_id, patient_id) values (345, 12)")
        Database.Execute("insert into appointments (appointment_id, patient_id) values (346, 13)")
    End Sub

    ''' <summary>
    ''' Sends through the global path with sender Clinic and subject Reminder; the MessageBoxes
    ''' block keeps any box from blocking the test.
    ''' </summary>
    Private Shared Function Send(patientId As Integer, appointmentId As Integer, recipient As String, Optional body As String = "Your visit is tomorrow") As Boolean
        Using boxes As New MessageBoxes
            Return globals.SendTouchSMSMessage(patientId, appointmentId, "Clinic", recipient, "Reminder", body, True)
        End Using
    End Function

    <Fact>
    Public Sub AReminderIsSentToTheNumberBeforeTheAtMarkedAndLogged()
        ' &, %, + and = would be altered by careless form encoding, so matching the body exactly
        ' shows it went through intact.
        Const Body As String = "Your visit is tomorrow & costs 50% + tax = $20"
        Assert.True(Send(12, 345, "0412345678@sms.example", Body))
        Dim sent = _web.TouchSmsSent().Single()
        ' Only the part before @ is dialled, and the reference joins the patient and appointment
        ' ids as 12_345.
        Assert.Equal({"0412345678", Body, "Clinic", "12_345"}, {sent.Number, sent.Message, sent.SenderId, sent.Reference})
        Assert.Equal("Y", Database.Scalar("select reminder_sent from appointments where appointment_id = 345"))
        Assert.Equal(New Object() {12, 345, "0412345678", "Reminder", Body, "Y", DBNull.Value},
                     Database.Rows("select patient_id, appointment_id, recipient, subject, message, success, error_log from scheduler_reminders").Single())
    End Sub

    <Fact>
    Public Sub ARefusedSendLogsTheGatewaysError()
        ' The server refuses this password with HTTP 401.
        swglobals.gTouchSMS_Pass = "wrong"
        Assert.False(Send(12, 345, "0412345678"))
        Assert.Empty(_web.TouchSmsSent())
        ' reminder_sent stays null when the send fails.
        Assert.Equal(DBNull.Value, Database.Scalar("select reminder_sent from appointments where appointment_id = 345"))
        Dim row = Database.Rows("select success, error_log from scheduler_reminders").Single()
        ' The failed send leaves success null rather than storing another flag.
        Assert.Equal(DBNull.Value, row(0))
        Assert.StartsWith("Unable to send message: ", CStr(row(1)))
        Assert.Contains("(401) Unauthorized", CStr(row(1)))
    End Sub

    <Fact>
    Public Sub RepliesAreStoredAndOnlyYesOrNoSetTheAppointmentsStatus()
        _web.TouchSmsInbound("0412345678", "YES", "12_345")
        _web.TouchSmsInbound("0412000000", " no", "13_346")
        _web.TouchSmsInbound("0412999999", "hello", "14")
        Dim sms As New TouchSMS("token", "token-id")
        sms.GetMessages(Start, Finish)
        Assert.Null(sms.LastErrorString)
        ' Reference 14 has no underscore and gives appointment 0. Content is stored as received,
        ' leading space included.
        Assert.Equal({"12 345 reply YES", "13 346 reply  no", "14 0 reply hello"}, Database.Rows("select patient_id, appointment_id, status, msg_content from sms_reply_receipt order by patient_id").Select(Function(r) String.Join(" ", r)))
        ' Only the exact YES sets a status, stored in lower case. The reply with a leading space
        ' sets nothing, so 346 stays empty.
        Assert.Equal({"yes", ""}, Database.Rows("select sms_status from appointments order by appointment_id").Select(Function(r) swglobals.sNullToEmpty(r(0))))
    End Sub

    <Fact>
    Public Sub DeliveryReportsAreStoredOnTheAppointments()
        Assert.True(Send(12, 345, "0412345678"))
        Assert.True(Send(13, 346, "0412000000"))
        ' Marks the report for 13_346 as failed; the other sends keep the server's delivered
        ' status.
        _web.SetTouchSmsStatus("13_346", "failed")
        Dim sms As New TouchSMS("token", "token-id")
        ' A direct send with reference 14 has no appointment behind it.
        Assert.True(CBool(sms.SendMessage("0412111111", "Hi", "Clinic", "14")))
        sms.GetDeliveryReceipts(Start, Finish)
        Assert.Equal({"12 345 delivered", "13 346 failed", "14 0 delivered"}, Database.Rows("select patient_id, appointment_id, status from sms_reply_receipt order by patient_id").Select(Function(r) String.Join(" ", r)))
        ' Only the two appointment rows take a status; reference 14 matches none.
        Assert.Equal({"delivered", "failed"}, Database.Rows("select sms_status from appointments order by appointment_id").Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub TheAccountCheckTakesOnlyGoodCredentials()
        Assert.True(CBool(New TouchSMS("token", "token-id").ValidateUserPass()))
        Assert.False(CBool(New TouchSMS("token", "wrong").ValidateUserPass()))
        ' The account check writes no receipts.
        Assert.Equal(0, Database.Scalar("select count(*) from sms_reply_receipt"))
    End Sub

    ''' <summary>
    ''' Resets the shared logging flag, which other test classes would otherwise inherit, then stops
    ''' the server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        globals.gLogEmailTextReminders = False
        _web.Dispose()
    End Sub
End Class
