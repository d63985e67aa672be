''' <summary>The scheduling jobs against the SQL Server stand-in.</summary>
Public Class SchedulingTests

    ''' <summary>
    ''' Connects the test database with the tables these scheduling jobs read and write; each test
    ''' then inserts only the rows its checks depend on.
    ''' </summary>
    Public Sub New()
        Database.Connect("appointments", "cases", "visit_type", "scheduler_settings", "patient", "visits")
    End Sub

    ''' <summary>
    ''' The optional columns let each test name only the case fields its check uses; the rest are
    ''' passed as Nothing.
    ''' </summary>
    Private Shared Sub AddCase(caseId As Integer, patientId As Integer, Optional providerId As Object = Nothing,
                               Optional allowed As Object = Nothing, Optional countStart As Object = Nothing, Optional thru As Object = Nothing)
        Database.Execute("insert into cases (case_id, patient_id, provider_id, visits_allowed, visit_count_start_dt, ins_thru_dt) values (@p0, @p1, @p2, @p3, @p4, @p5)",
                         caseId, patientId, providerId, allowed, countStart, thru)
    End Sub

    ''' <summary>
    ''' caseId defaults to 0 rather than Nothing, so an appointment without a case is stored with
    ''' case_id 0.
    ''' </summary>
    Private Shared Sub AddAppointment(id As Integer, patientId As Integer, start As Date, Optional caseId As Integer = 0)
        Database.Execute("insert into appointments (appointment_id, patient_id, case_id, start_dt) values (@p0, @p1, @p2, @p3)", id, patientId, caseId, start)
    End Sub

    ''' <summary>The walk-in slot as the comments describe it: back to the slot just passed within the variance, else forward.</summary>
    Private Shared Function Slot(t As Date, interval As Integer, variance As Integer) As Date
        ' The slots keep the arrival's milliseconds, so arrivals compare with them to the second.
        t = t.AddTicks(-(t.Ticks Mod TimeSpan.TicksPerSecond))
        ' top is the start of the arrival's hour, and passed floors the minutes to a multiple of
        ' interval: 10:37 with interval 15 gives 10:30.
        Dim top = t.Date.AddHours(t.Hour)
        Dim passed = top.AddMinutes((t.Minute \ interval) * interval)
        ' After the day's last slot no slot matches and the time stays unrounded.
        If passed.AddMinutes(interval).Date > t.Date Then Return t
        ' Within variance minutes of the passed slot the arrival rounds back: 10:37 with variance
        ' 14 is not after 10:44, so it gives 10:30.
        If t <= passed.AddMinutes(variance) Then Return passed
        ' Otherwise it goes forward: 10:47 with variance 14 is past 10:44, so it gives 10:45. With
        ' variance 0, any arrival after the slot's exact second goes forward.
        Return passed.AddMinutes(interval)
    End Function

    <Fact>
    Public Sub WalkInCheckInBooksTheRoundedSlotThenUpdatesTodaysAppointment()
        ' Visit type 9 lasts 20 minutes. The settings make it the walk-in type, on a 15-minute
        ' grid with a 14-minute variance and a 45-minute appointment interval.
        Database.Execute("insert into visit_type (visit_type_id, visit_duration) values (9, 20)")
        Database.Execute("insert into scheduler_settings (walkin_visit_type_id, walkin_appointment_variance, scheduler_time_interval, appt_time_interval) values (9, 14, 15, 45)")
        AddCase(3, 42, providerId:=6)
        ' Yesterday's appointment is not today's, so the first check-in must create a new row
        ' rather than update this one.
        AddAppointment(50, 42, Today.AddDays(-1))
        ' before and after bracket the call, so the booked slot must be the rounding of one of
        ' them; they differ only if a slot boundary passes during the call.
        Dim before = Now
        ' MessageBoxes collects every box shown inside its block, so an empty list means the
        ' check-in raised no prompt or error.
        Using boxes As New MessageBoxes
            globals.AppointmentCheckIn(42, "O'Brien, Pat", 3)
            Assert.Empty(boxes.Shown)
        End Using
        Dim after = Now
        ' Leaving out yesterday's row means exactly one new appointment must be found.
        Dim rows = Database.Rows("select appointment_id, recurring_id, start_dt, end_dt, visit_type, subject, properties, service_type_id, provider_id, case_id, status_id, visit_type_id, check_in_time, create_dt from appointments where patient_id = 42 and appointment_id <> 50")
        Assert.Single(rows)
        Dim r = rows(0)
        ' The new row takes id 51, the next after 50, and its recurring_id repeats its own id.
        Assert.Equal({51, 51}, {r(0), r(1)})
        Dim start = CDate(r(2))
        Assert.Contains(start, {Slot(before, 15, 14), Slot(after, 15, 14)})   ' mostly back to the slot just passed
        Assert.Equal(start.AddMinutes(20), CDate(r(3)))   ' the visit type's duration wins over appt_time_interval
        Assert.Equal({"Unscheduled Visit", "O'Brien, Pat"}, {r(4), r(5)})
        Assert.Contains("<Label Id=""adee27cf-72b0-44b1-ad33-89caceb33f72"" Index=""9"" />", CStr(r(6)))
        Assert.Contains("<Links><Obj Id=""53bf1b43-b1cf-405b-a16b-d92b24fd8e59"" Index=""6"" /></Links>", CStr(r(6)))
        ' Expected in order: service type 1, the case's provider 6, case 3, status 1 and the
        ' walk-in visit type 9.
        Assert.Equal({1, 6, 3, 1, 9}, {r(7), r(8), r(9), r(10), r(11)})
        ' Both the check-in time and the creation time must be stamped.
        Assert.False(IsDBNull(r(12)) OrElse IsDBNull(r(13)))

        ' A second check-in today re-checks-in the same row without moving it.
        Database.Execute("update appointments set status_id = 4, check_in_time = @p0, check_out_time = @p0 where appointment_id = 51", Today.AddDays(-3))
        ' The row now has status 4 and check-in and check-out times three days old; this second
        ' check-in must reset that same row rather than insert another.
        Using boxes As New MessageBoxes
            globals.AppointmentCheckIn(42, "O'Brien, Pat", 3)
            Assert.Empty(boxes.Shown)
        End Using
        rows = Database.Rows("select appointment_id, start_dt, status_id, check_in_time, check_out_time, update_dt from appointments where patient_id = 42 order by appointment_id")
        Assert.Equal(2, rows.Count)
        ' Yesterday's appointment keeps its start.
        Assert.Equal(Today.AddDays(-1), CDate(rows(0)(1)))
        Assert.Equal({51, start, 1}, {rows(1)(0), rows(1)(1), rows(1)(2)})
        ' A check-in time newer than two days ago shows it was re-stamped over the stale value.
        Assert.True(CDate(rows(1)(3)) > Today.AddDays(-2))
        ' The earlier check-out is cleared, so the visit reads as in progress again.
        Assert.True(IsDBNull(rows(1)(4)))
        Assert.False(IsDBNull(rows(1)(5)))

        ' With no variance a walk-in goes forward to the next slot.
        Database.Execute("update scheduler_settings set walkin_appointment_variance = 0")
        ' A second patient and a distinct provider 8 let the query below pick out only this
        ' check-in's row.
        AddCase(4, 43, providerId:=8)
        before = Now
        Using boxes As New MessageBoxes
            globals.AppointmentCheckIn(43, "Lee", 4)
        End Using
        start = CDate(Database.Scalar("select start_dt from appointments where patient_id = 43 and provider_id = 8"))
        ' With variance 0, Slot rounds forward unless the arrival falls exactly on a slot's
        ' second.
        Assert.Contains(start, {Slot(before, 15, 0), Slot(Now, 15, 0)})
    End Sub

    <Fact>
    Public Sub WalkInCheckInWithoutSchedulerSettingsBooksTheCurrentTimeWithTheDefaults()
        ' No scheduler_settings row is inserted, so the check-in runs on its defaults.
        Database.Execute("insert into visit_type (visit_type_id, visit_duration) values (9, 20)")
        AddCase(3, 42, providerId:=6)
        Dim before = Now.AddSeconds(-1)   ' start_dt keeps whole seconds
        Using boxes As New MessageBoxes
            globals.AppointmentCheckIn(42, "Pat", 3)
            Assert.Empty(boxes.Shown)
        End Using
        Dim r = Database.Rows("select start_dt, end_dt, provider_id, visit_type_id from appointments").Single()
        ' Without settings no rounding applies: the start is the call time, cut to whole seconds.
        Assert.InRange(CDate(r(0)), before, Now)
        ' The end equals the start, so no duration is added, and the visit type falls back to 5
        ' rather than 9.
        Assert.Equal({r(0), 6, 5}, {r(1), r(2), r(3)})
    End Sub

    <Fact>
    Public Sub HasExistingAppointmentsLooksAtThePatientsDaysInTheRange()
        ' Patient 42's only appointment is on the 12th at 15:00, after the midnight that the end
        ' date alone would give.
        AddAppointment(1, 42, New Date(2026, 3, 12, 15, 0, 0))
        AddAppointment(2, 43, New Date(2026, 3, 10, 9, 0, 0))
        Using New MessageBoxes
            ' The end date counts as a whole day.
            Assert.True(globals.HasExistingAppointments(42, New Date(2026, 3, 10), New Date(2026, 3, 12)))
            ' A range ending on the 11th misses the 12th.
            Assert.False(globals.HasExistingAppointments(42, New Date(2026, 3, 1), New Date(2026, 3, 11)))
            ' Patient 43's appointment on the 10th does not count for anyone else, and patient 44
            ' has none.
            Assert.False(globals.HasExistingAppointments(44, New Date(2026, 3, 1), New Date(2026, 3, 31)))
        End Using
    End Sub

    ''' <summary>
    ''' Sets the two globals the check reads, runs it for patient 42 and returns the text of every
    ''' box it showed. The globals stay set after the call.
    ''' </summary>
    Private Shared Function VisitsLeftMessages(countBy As String, caseId As Integer) As List(Of String)
        globals.gVisitsLeftCountBy = countBy
        ' Two visits left is reported and three is not, so the threshold includes its own value.
        globals.gVisitsLeftThreshold = 2
        Using boxes As New MessageBoxes
            globals.CheckVisitsLeft(42, caseId)
            Return boxes.Shown
        End Using
    End Function

    <Fact>
    Public Sub CheckVisitsLeftTellsTheVisitsLeftByVisitsOrByAppointments()
        Database.Execute("insert into patient (patient_id, first_name, last_name) values (42, 'Pat', 'Smith')")
        ' Case 3 allows 12 visits counted from January 1. Case 4 allows 3 with no start date, and
        ' case 5 allows 13.
        AddCase(3, 42, allowed:=12, countStart:=New Date(2026, 1, 1))
        AddCase(4, 42, allowed:=3)
        AddCase(5, 42, allowed:=13)
        ' Dates run from December 31 (i = 1) to January 9, so nine of the ten fall on or after
        ' case 3's start.
        For i = 1 To 10
            ' One visit falls before the case's count start date and is not counted.
            Database.Execute("insert into visits (visit_id, patient_id, case_id, visit_date) values (@p0, 42, 3, @p1)", i, New Date(2026, 1, 1).AddDays(i - 2))
        Next
        ' Nine visits on case 5, from January 2 to January 10, with none before a start date.
        For i = 1 To 9
            Database.Execute("insert into visits (visit_id, patient_id, case_id, visit_date) values (@p0, 42, 5, @p1)", 100 + i, New Date(2026, 1, 1).AddDays(i))
        Next
        ' Three appointments on case 4 use all 3 allowed visits.
        For i = 1 To 3
            AddAppointment(i, 42, New Date(2026, 2, i), 4)
        Next
        ' 9 visits + this one = 10 of 12: 2 left; of 13: 3 left, above the threshold.
        Assert.Equal({"This patient has only 2 visits left for the selected case."}, VisitsLeftMessages("Visits", 3))
        Assert.Empty(VisitsLeftMessages("Visits", 5))
        ' Counted by appointments, case 4's three appointments leave none, which gives the
        ' zero-left wording instead of a count.
        Assert.Equal({"This patient does not have any visits left for the case selected."}, VisitsLeftMessages("Appointments", 4))
        ' By appointments, case 3 has none used: 12 left.
        Assert.Empty(VisitsLeftMessages("Appointments", 3))
        ' Counting off (the default): nothing is counted and nothing shown.
        Assert.Empty(VisitsLeftMessages(Nothing, 3))
    End Sub

    <Fact>
    Public Sub CheckVisitsLeftShowsItsMessageWhenTheQueryFails()
        AddCase(3, 42, allowed:=1)
        ' Keeps the working shared connection so it can be put back whatever the assertion does.
        Dim connection = swglobals.gDBConnection1
        swglobals.gDBConnection1 = New SqlConnection(Database.ConnectionString)   ' never opened
        Try
            ' The query on the closed connection fails, and the failure shows up as this box
            ' rather than as an exception out of CheckVisitsLeft.
            Assert.Equal({"Visit Information Error! Failed to retrieve patient visit information."}, VisitsLeftMessages("Visits", 3))
        Finally
            ' Restoring it in Finally keeps later tests on the working connection even if the
            ' assertion throws.
            swglobals.gDBConnection1 = connection
        End Try
        ' The case row is still there after the failed check.
        Assert.Equal(1, CInt(Database.Scalar("select count(*) from cases")))
    End Sub

    <Fact>
    Public Sub InsuranceBenefitsExpireTheDayAfterTheThruDate()
        ' Thru dates of today, yesterday and none.
        AddCase(3, 42, thru:=Today)
        AddCase(4, 42, thru:=Today.AddDays(-1))
        AddCase(5, 42)
        Using New MessageBoxes
            ' Thru today: the benefits are still valid for the rest of the day.
            Assert.False(globals.IsInsuranceBenefitsExpired(3, Now))
            ' Thru yesterday: expired, since today is the day after the thru date.
            Assert.True(globals.IsInsuranceBenefitsExpired(4, Now))
            ' A case with no thru date does not count as expired.
            Assert.False(globals.IsInsuranceBenefitsExpired(5, Now))
        End Using
    End Sub

    <Fact>
    Public Sub SearchAppointmentMatchesNamePrefixesInStartOrder()
        ' Patients 1 and 2 share the last-name prefix Sm, and patients 1 and 3 share the
        ' first-name prefix An.
        Database.Execute("insert into patient (patient_id, first_name, last_name) values (1, 'Ann', 'Smith'), (2, 'Bob', 'Smithers'), (3, 'Ann', 'Jones')")
        AddAppointment(10, 2, New Date(2026, 5, 3, 9, 0, 0))
        AddAppointment(11, 1, New Date(2026, 5, 1, 9, 0, 0))
        AddAppointment(12, 3, New Date(2026, 5, 2, 9, 0, 0))
        AddAppointment(13, 1, New Date(2026, 6, 2, 9, 0, 0))
        AddAppointment(14, 1, New Date(2026, 5, 2, 10, 0, 0))
        Using New MessageBoxes
            ' Sm matches patients 1 and 2 in May, in start order: 11 on May 1, 14 on May 2 at
            ' 10:00, then 10 on May 3. 13 is in June and falls outside.
            globals.SearchAppointment("Sm", "", 0, "2026-05-01", "2026-05-31")
            Assert.Equal({11, 14, 10}, globals.gAppointmentsSearchList.Cast(Of Integer)())
            ' An matches patients 1 and 3: 11 on May 1, 12 on May 2 at 9:00, then 14 on May 2 at
            ' 10:00.
            globals.SearchAppointment("", "An", 0, "2026-05-01", "2026-05-31")
            Assert.Equal({11, 12, 14}, globals.gAppointmentsSearchList.Cast(Of Integer)())
            ' By patient id 2 alone, over May and June, only appointment 10 matches.
            globals.SearchAppointment("", "", 2, "2026-05-01", "2026-06-30")
            Assert.Equal({10}, globals.gAppointmentsSearchList.Cast(Of Integer)())
            ' An empty search keeps the old results and position.
            globals.gnCurrentAppointmentSearchIndex = 0
            ' No name and patient 0 count as an empty search.
            globals.SearchAppointment("", "", 0, "2026-05-01", "2026-05-31")
            Assert.Equal({10}, globals.gAppointmentsSearchList.Cast(Of Integer)())
            Assert.Equal(0, globals.gnCurrentAppointmentSearchIndex)
            ' Clearing must work after a search has left results behind.
            globals.ClearAppointmentSearchArray()
        End Using
        ' After clearing, the list is empty and the index is reset to -1.
        Assert.Empty(globals.gAppointmentsSearchList)
        Assert.Equal(-1, globals.gnCurrentAppointmentSearchIndex)
    End Sub

    <Fact>
    Public Sub SetPatientCareTimeStampsOnInAndClearsOtherwise()
        AddAppointment(1, 42, Today)
        AddAppointment(2, 43, Today)
        ' A fixed stamp with seconds, so the stored care start compares exactly.
        Dim stamp = New Date(2026, 4, 7, 10, 11, 12)
        Using New MessageBoxes
            ' Both appointments get a care start, so a later clear on one can be told apart from
            ' the other.
            globals.SetPatientCareTime(1, "In", stamp)
            globals.SetPatientCareTime(2, "In", stamp)
            Assert.Equal(stamp, CDate(Database.Scalar("select care_start_time from appointments where appointment_id = 1")))
            ' Lower-case in does not match In, so this call clears appointment 1's care start
            ' instead of stamping it.
            globals.SetPatientCareTime(1, "in", stamp)
        End Using
        Assert.True(IsDBNull(Database.Scalar("select care_start_time from appointments where appointment_id = 1")))
        ' Appointment 2 keeps its stamp, so clearing touches only the appointment named.
        Assert.Equal(stamp, CDate(Database.Scalar("select care_start_time from appointments where appointment_id = 2")))
    End Sub
End Class
