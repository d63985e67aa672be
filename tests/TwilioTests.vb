''' <summary>Reminders texted through Twilio or queued for confirmation; receipts, replies and the account check.</summary>
Public Class TwilioTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own started server, stopped in Dispose.
    ''' </summary>
    Private ReadOnly _web As WebServices.StandInServer = New WebServices.StandInServer().Start()
    ''' <summary>
    ''' Today's UTC date as yyyy-MM-dd, the day argument of every Twilio read below.
    ''' </summary>
    Private Shared ReadOnly Day As String = DateTime.UtcNow.ToString("yyyy-MM-dd")

    Public Sub New()
        Database.Connect("scheduler_reminders", "sms_reply_receipt", "appointments", "confirmation_request", "patient")
        _web.Redirect()
        _web.AddTwilioAccount("AC1", "token")
        swglobals.gTwilioAccountSID = "AC1"
        swglobals.gTwilioAuthToken = "token"
        swglobals.gTwilioNumber = "2025550100"
        swglobals.gSystemDebugLevel = 0
        globals.gLogEmailTextReminders = True
        ' The stored mobile has punctuation, yet receipts from 2025550123 must still be matched to
        ' patient 12.
        Database.Execute("insert into patient (patient_id, mobile_phone_1) values (12, '(202) 555-0123')")
        Database.Execute("insert into appointments (appointment_id, patient_id) values (345, 12)")
    End Sub

    ''' <summary>
    ''' &amp;, % and + would be altered by careless form encoding.
    ''' </summary>
    Private Const Body As String = "See you at 9 & bring 50% + ID"

    ''' <summary>
    ''' apptTime defaults to Nothing, which is Date.MinValue for a Date.
    ''' </summary>
    Private Shared Function Send(Optional apptTime As Date = Nothing) As Boolean
        Using boxes As New MessageBoxes
            Return globals.SendTwilioMessage(12, 345, "2025550100", "2025550123@txt.example", "Reminder", Body, True, apptTime)
        End Using
    End Function

    Private Shared Function Receipts() As IEnumerable(Of String)
        Return Database.Rows("select patient_id, appointment_id, status, msg_content from sms_reply_receipt order by msg_id").Select(Function(r) String.Join("|", r))
    End Function

    <Fact>
    Public Sub AReminderIsSentAndLoggedAndARefusedOneLogsTheError()
        Assert.True(Send())
        Dim sent = _web.TwilioSent().Single()
        ' Both numbers gain a +1 prefix. The body is compared after TrimEnd, so trailing
        ' whitespace added on the way is allowed.
        Assert.Equal({"+12025550123", "+12025550100", Body}, {sent.To, sent.From, sent.Body.TrimEnd()})
        Assert.Equal("Y", Database.Scalar("select reminder_sent from appointments"))
        ' The log keeps the recipient without its domain and without the +1.
        Assert.Equal(New Object() {12, 345, "2025550123", "Y", DBNull.Value}, Database.Rows("select patient_id, appointment_id, recipient, success, error_log from scheduler_reminders").Single())

        ' Clearing the log and the sent flag lets the refused send be judged on its own.
        Database.Execute("delete from scheduler_reminders")
        Database.Execute("update appointments set reminder_sent = null")
        swglobals.gTwilioAuthToken = "wrong"
        Assert.False(Send())
        ' The server still holds only the first message.
        Assert.Single(_web.TwilioSent())
        Assert.Equal(DBNull.Value, Database.Scalar("select reminder_sent from appointments"))
        Dim row = Database.Rows("select success, error_log from scheduler_reminders").Single()
        Assert.Equal(DBNull.Value, row(0))
        Assert.StartsWith("Unable to send message: ", CStr(row(1)))
    End Sub

    <Fact>
    Public Sub WithTextConfirmationTheReminderIsQueuedNotSent()
        ' With text confirmation on and logging off, the reminder should only be queued.
        globals.gTextConfirmationEnabled = True
        globals.gLogEmailTextReminders = False
        Dim appt = Today.AddDays(1).AddHours(9)
        Assert.True(Send(appt))
        Assert.Empty(_web.TwilioSent())
        Assert.Equal("Y", Database.Scalar("select reminder_sent from appointments"))
        Assert.Equal(0, Database.Scalar("select count(*) from scheduler_reminders"))
        ' The queued request is not yet sent or answered. It holds the mobile without its domain,
        ' the appointment time, and msg_id -1.
        Assert.Equal(New Object() {12, 345, 0, 0, Body, "2025550123", appt, -1},
                     Database.Rows("select patient_id, appointment_id, request_sent, response_received, request_msg, mobile, appt_date, msg_id from confirmation_request").Single())
    End Sub

    <Fact>
    Public Sub ReceiptsRecordRepliesAndFailedTextsAgainstThePatient()
        ' A Twilio object used directly, outside the global send path.
        Dim twilio As New Twilio("AC1", "token")
        Assert.True(twilio.SendMessage("2025550123", "See you at 9", "2025550100"))
        Assert.True(twilio.SendMessage("2025550124", "See you at 10", "2025550100"))
        ' The first send is made undelivered, with an error code and text.
        _web.SetTwilioStatus(_web.TwilioSent()(0).Sid, "undelivered", 30003, "Unreachable destination handset")
        _web.TwilioInbound("2025550123", "2025550100", "Thanks")
        ' With the third argument True the read still reports success but stores no receipt, as
        ' the empty list shows.
        Assert.True(twilio.GetOutboundStatusReceipts("2025550100", Day, True))
        Assert.Empty(Receipts())
        twilio.GetOutboundStatusReceipts("2025550100", Day)
        ' Only the undelivered text is stored, against patient 12 by number and appointment 0,
        ' with the error text as content.
        Assert.Equal({"12|0|undelivered|Unreachable destination handset"}, Receipts())
        Database.Execute("delete from sms_reply_receipt")
        twilio.GetDeliveryReceipts("2025550100", Day)
        ' The delivery read records the inbound reply as received, with empty content.
        Assert.Equal({"12|0|received|"}, Receipts())
        Assert.Null(twilio.LastErrorString)
    End Sub

    <Fact>
    Public Sub TheAccountCheckTakesOnlyGoodCredentials()
        ' The check passes even when no message exists today.
        Assert.True(CBool(New Twilio("AC1", "token").ValidateUserPass()))   ' no message today yet
        _web.TwilioInbound("2025550123", "2025550100", "Thanks")
        Assert.True(CBool(New Twilio("AC1", "token").ValidateUserPass()))
        Assert.False(CBool(New Twilio("AC1", "wrong").ValidateUserPass()))
        ' Account checks write no receipts.
        Assert.Empty(Receipts())
    End Sub

    <Fact>
    Public Sub AReplyIsStoredOnceAgainstThePatientAndTheWaitingAppointmentAndMarkedRead()
        ' A waiting confirmation request ties patient 12's reply to appointment 345.
        Database.Execute("insert into confirmation_request (patient_id, appointment_id, request_status, appt_date) values (12, 345, 'waiting', @p0)", Today.AddDays(1))
        _web.TwilioInbound("2025550123", "2025550100", " Yes ")
        ' A reply from an unknown number must not be stored.
        _web.TwilioInbound("2025550999", "2025550100", "Who is this?")
        Dim twilio As New Twilio("AC1", "token")
        ' Both reads run over the same messages, yet the reply must be stored only once.
        twilio.GetMessages("2025550100", Day)
        twilio.GetMessagesFromTwilio("2025550100", Day)
        Assert.Null(twilio.LastErrorString)
        ' The reply is trimmed to Yes and tied to appointment 345 through the waiting request.
        Assert.Equal({"12|345|reply|Yes"}, Receipts())
        ' The appointment takes the reply in lower case as its status.
        Assert.Equal("yes", Database.Scalar("select sms_status from appointments"))

        Dim msgId = CInt(Database.Scalar("select msg_id from sms_reply_receipt"))
        ' Marking read stores Y, the employee 9 and a read date.
        globals.MarkSMSReplyAsRead(msgId, True, 9)
        Dim read = Database.Rows("select marked_read, update_employee_id, read_dt from sms_reply_receipt").Single()
        Assert.Equal({"Y", 9}, read.Take(2))
        Assert.IsType(Of Date)(read(2))
        ' Unmarking clears both marked_read and read_dt.
        globals.MarkSMSReplyAsRead(msgId, False, 9)
        Assert.Equal(New Object() {DBNull.Value, DBNull.Value}, Database.Rows("select marked_read, read_dt from sms_reply_receipt").Single())
    End Sub

    ''' <summary>
    ''' Resets both shared flags, which other test classes would otherwise inherit, then stops the
    ''' server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        globals.gLogEmailTextReminders = False
        globals.gTextConfirmationEnabled = False
        _web.Dispose()
    End Sub
End Class
