''' <summary>The e-mail reminder ends at the mail component's refused licence and is logged as failed.</summary>
Public Class ReminderTests
    Implements IDisposable

    ''' <summary>
    ''' Turns on reminder logging, so each send attempt leaves one scheduler_reminders row.
    ''' Appointment 345 of patient 12 is what every send in this class refers to.
    ''' </summary>
    Public Sub New()
        Database.Connect("scheduler_reminders", "system_settings", "appointments")
        globals.gLogEmailTextReminders = True
        swglobals.gSystemDebugLevel = 0
        Database.Execute("insert into appointments (appointment_id, patient_id) values (345, 12)")
    End Sub

    ''' <summary>Sends, checks it failed without marking the appointment, and returns the one log row (then clears the log).</summary>
    Private Shared Function SendAndLogRow() As Object()
        Using boxes As New MessageBoxes
            ' Every failure path exercised here makes SendReminderMessage return False. Any boxes
            ' it shows are caught by the MessageBoxes scope.
            Assert.False(globals.SendReminderMessage(12, 345, "pat@example.com", "Reminder", "See you at 9", True))
        End Using
        ' A failed send must leave reminder_sent null on the appointment.
        Assert.Equal(DBNull.Value, Database.Scalar("select reminder_sent from appointments where appointment_id = 345"))
        ' Single fails the test unless exactly one log row was written.
        Dim row = Database.Rows("select patient_id, appointment_id, recipient, subject, message, success, error_log from scheduler_reminders").Single()
        ' The log is emptied so the next call in the same test reads only its own row.
        Database.Execute("delete from scheduler_reminders")
        Return row
    End Function

    <Fact>
    Public Sub TheRefusedMailComponentFailsTheSendAndItIsLogged()
        Database.Execute("insert into system_settings (mail_server, mail_port, mail_username, mail_password, mail_authenticate) values ('smtp.example.com', '587', 'office@example.com', 'pw', 'Y')")
        ' On this failure success stays null and error_log holds the error text.
        Assert.Equal(New Object() {12, 345, "pat@example.com", "Reminder", "See you at 9", DBNull.Value, "Error Creating EMail. "}, SendAndLogRow())
    End Sub

    <Fact>
    Public Sub MissingSettingsStopItWithTheirOwnText()
        Assert.Equal("Please enter the recipients address. ", SendAndLogRow()(6))
        ' The settings are checked one at a time: server, then port (70000 is refused, 25
        ' accepted), user name, then password. Each update fixes one setting so the next message
        ' appears.
        Database.Execute("insert into system_settings (mail_port, mail_username, mail_authenticate) values ('70000', 'office@example.com', 'Y')")
        Assert.Equal("Please enter the server address. ", SendAndLogRow()(6))
        Database.Execute("update system_settings set mail_server = 'smtp.example.com'")
        Assert.Equal("Please enter a valid port number. ", SendAndLogRow()(6))
        Database.Execute("update system_settings set mail_port = '25', mail_username = null")
        Assert.Equal("Please enter the user name. ", SendAndLogRow()(6))
        Database.Execute("update system_settings set mail_username = 'office@example.com'")
        Assert.Equal("Please enter the password. ", SendAndLogRow()(6))
    End Sub

    ''' <summary>
    ''' Turns reminder logging back off so the global does not carry into other test classes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        globals.gLogEmailTextReminders = False
    End Sub
End Class
