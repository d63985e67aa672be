Imports SchedulerGlobals
Imports WebServices

''' <summary>Birthday texts, for each of the three settings, once a year.</summary>
Public Class BirthdayTextTests
    Implements IDisposable

    Private ReadOnly _web As StandInServer

    Public Sub New()
        _web = New StandInServer().Start()
        _web.Redirect()
        _web.AddTwilioAccount("AC-bday", "token-bday")
        swglobals.gTwilioAccountSID = "AC-bday"
        swglobals.gTwilioAuthToken = "token-bday"
        swglobals.gTwilioNumber = "5550009999"
        globals.gBirthdaySubject = "Happy birthday"
        globals.gBirthdayMsg = "Happy birthday <FirstName>, from all at the clinic. We're thinking of you"
        globals.gLogEmailTextReminders = True
    End Sub

    Private Shared Sub Patient(id As Integer, dob As Date, Optional mobile As String = "(555) 100-0000", Optional pref As String = Nothing,
                               Optional status As String = Nothing, Optional sent As Object = Nothing)
        Database.Execute("insert into patient (patient_id, first_name, last_name, date_of_birth, mobile_phone_1, reminder_pref, status, bday_txt_sent_dt) values (@p0, @p1, 'Lee', @p2, @p3, @p4, @p5, @p6)",
                         id, "P" & id, dob, If(mobile Is Nothing, Nothing, mobile.Replace("0000", id.ToString("0000"))), pref, status, sent)
    End Sub

    <Theory>
    <InlineData("Beginning Of The Month")>
    <InlineData("5 Days Before Birthday")>
    <InlineData("On Birthday")>
    Public Sub TextsThePatientsInTheWindowOnceAYear(setting As String)
        Database.Connect("patient", "scheduler_reminders")
        globals.gSendOffBirthdayTextsOn = setting
        ' The day in the window: this month / three days ahead / two days ago; outside: next month / ten days ahead / eight days ago.
        Dim inside = Today.AddDays(If(setting = "On Birthday", -2, 3)).AddYears(-40)
        Dim outside = Today.AddDays(If(setting = "On Birthday", -8, 10)).AddYears(-40)
        If setting = "Beginning Of The Month" Then
            inside = New Date(Today.Year - 40, Today.Month, 1)
            outside = inside.AddMonths(1)
        End If
        ' Patients 1 to 3 are due: 2 was texted last year, and 3 has a Text preference and Active
        ' status. Patient 4 is outside the window, 5 has preference None, 6 is inactive, 7 has no
        ' digits, and 8 was already texted today.
        Patient(1, inside)
        Patient(2, inside, sent:=Today.AddYears(-1))
        Patient(3, inside, pref:="Text", status:="Active")
        Patient(4, outside)
        Patient(5, inside, pref:="None")
        Patient(6, inside, status:="Inactive")
        Patient(7, inside, mobile:="(   )    -    ")
        Patient(8, inside, sent:=Today)
        ' The second run must send nothing more, which the count of three texts below proves, and
        ' neither run may show a message box.
        For run = 1 To 2
            Using boxes As New MessageBoxes
                globals.SendOffBirthdayTexts(swglobals.gDBConnection1)
                Assert.Empty(boxes.Shown)
            End Using
        Next
        Assert.Equal({"+15551000001 Happy birthday P1, from all at the clinic. We're thinking of you", "+15551000002 Happy birthday P2, from all at the clinic. We're thinking of you", "+15551000003 Happy birthday P3, from all at the clinic. We're thinking of you"},
                     _web.TwilioSent().Select(Function(m) m.To & " " & m.Body.Trim()).OrderBy(Function(s) s).ToArray())
        ' Patient 8 keeps today's date from setup, and patients 4 to 7 get no date this year.
        Assert.Equal({1, 2, 3, 8}, Database.Rows("select patient_id from patient where year(bday_txt_sent_dt) = @p0 order by patient_id", Today.Year).Select(Function(r) CInt(r(0))).ToArray())
        Assert.Equal(3, CInt(Database.Scalar("select count(*) from scheduler_reminders where success = 'Y' and subject = 'Happy birthday'")))
    End Sub

    ''' <summary>
    ''' The globals are shared between tests, so the settings this class changed are put back.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _web.Dispose()
        globals.gSendOffBirthdayTextsOn = ""
        globals.gLogEmailTextReminders = False
    End Sub
End Class
