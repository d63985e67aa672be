' Application-wide shared state and tab helpers for a scheduling and billing desktop program. The
' file holds menu item references, scheduler, reminder, messaging and billing settings,
' per-weekday working hours, and a per-provider hours dictionary. As Shared fields, each has one
' copy per process and holds its type's default (False, 0, Nothing, Color.Empty) until other code
' assigns it, unless an initializer is shown. AppointmentCheckIn reads the case's provider and the
' walk-in scheduler settings, rounds the current time to a slot, then inserts or updates the
' patient's appointment for today in one SQL batch. AddNewTabPage and TabPageAlreadyExists find a
' tab of gMdiMainTab by the patient id in its Tag. AddNewTabPage creates the tab if none matches,
' then uses CenterWindowInSchedulerTab to place a form inside it.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals
Imports melralin.solutions.globals.swglobals

Partial Public Class globals

  Public Shared TmpConnection As SqlClient.SqlConnection
  ''' <summary>
  ''' There is no As clause here or on gSchedulerReports, so both are typed Object and every member
  ''' access on them is late-bound.
  ''' </summary>
  Public Shared gSchedulerForm
  Public Shared gScheduler As C1.Win.C1Schedule.C1Schedule

  ''' <summary>
  ''' Shared references to menu items, so code anywhere can reach the same item; each is Nothing
  ''' until something assigns it.
  ''' </summary>
  Public Shared gFeeHistoryToolStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientPaymentToolStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gAppointmentHistoryStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientImagesStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientPrintSignaturesStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientLogInHistoryStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientTransactionsStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientRelationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientProfileStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gSchedulerReports
  Public Shared gToDoListStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gMembershipsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gSendMessageNowToolStripItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gAdministrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gSecurityToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gSystemDefaultsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gBackupRestoreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gOnlineAccountToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gBillingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gInsuranceBillingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gBillingPatientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gInsuranceNames As New ArrayList
  Public Shared gCreditCardToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gNotesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientSummaryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gOpenInChirowriteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gEmployeeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gBillingCodesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gSMSMessageHistoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gPatientSMSMessageHistoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gListenForKioskCheckinToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gTasksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gMessagingLogStringMenuItem As System.Windows.Forms.ToolStripMenuItem
  Public Shared gDebugOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem


  Public Shared gENotifyEnabled As Boolean
  Public Shared gENotifyTestMode As Boolean
  ''' <summary>
  ''' Const members are implicitly Shared and their values are compiled into every place that uses
  ''' them, so changing one means rebuilding all of those places.
  ''' </summary>
  Public Const gENotifyAccessKey As String = "YOUR_ENOTIFY_ACCESS_KEY"
  Public Const gENotifySecretKey As String = "YOUR_ENOTIFY_SECRET_KEY"

  Public Shared gInActiveProviderList As New ArrayList ' populates from dbo.providers.status_code = "INA"

  ''' <summary>
  ''' Working-day layout for one provider. For each weekday it holds a worked flag, a NoBreak flag,
  ''' start and end times, and break start and end, all as TimeSpan.
  ''' </summary>
  Public Structure StructProviderWorkDays
    ''' <summary>
    ''' Fields declared with Dim inside a Structure are Public, just like the Public fields below.
    ''' </summary>
    Dim iProviderId As Integer
    Dim bSunday As Boolean
    Dim bMonday As Boolean
    Dim bTuesday As Boolean
    Dim bWednesday As Boolean
    Dim bThursday As Boolean
    Dim bFriday As Boolean
    Dim bSaturday As Boolean

    Dim bc1schedule_busy As Boolean
    Dim bc1schedule_non_working As Boolean
    Dim bc1scheduler_freebusy As Boolean

    Dim bSun_All_Day As Boolean
    Dim bMon_All_Day As Boolean
    Dim bTues_All_Day As Boolean
    Dim bWed_All_Day As Boolean
    Dim bThurs_All_Day As Boolean
    Dim bFri_All_Day As Boolean
    Dim bSat_All_Day As Boolean

    ''' <summary>
    ''' ProviderId and the seven day blocks share one layout, so code that handles one weekday can
    ''' be copied for another by changing only the day prefix.
    ''' </summary>
    Public ProviderId As Integer

    Public Monday As Boolean
    Public MondayNoBreak As Boolean
    Public MondayStartTime As TimeSpan
    Public MondayEndTime As TimeSpan
    Public MondayBreakStart As TimeSpan
    Public MondayBreakEnd As TimeSpan


    Public Tuesday As Boolean
    Public TuesdayNoBreak As Boolean
    Public TuesdayStartTime As TimeSpan
    Public TuesdayEndTime As TimeSpan
    Public TuesdayBreakStart As TimeSpan
    Public TuesdayBreakEnd As TimeSpan

    Public Wednesday As Boolean
    Public WednesdayNoBreak As Boolean
    Public WednesdayStartTime As TimeSpan
    Public WednesdayEndTime As TimeSpan
    Public WednesdayBreakStart As TimeSpan
    Public WednesdayBreakEnd As TimeSpan

    Public Thursday As Boolean
    Public ThursdayNoBreak As Boolean
    Public ThursdayStartTime As TimeSpan
    Public ThursdayEndTime As TimeSpan
    Public ThursdayBreakStart As TimeSpan
    Public ThursdayBreakEnd As TimeSpan

    Public Friday As Boolean
    Public FridayNoBreak As Boolean
    Public FridayStartTime As TimeSpan
    Public FridayEndTime As TimeSpan
    Public FridayBreakStart As TimeSpan
    Public FridayBreakEnd As TimeSpan

    Public Saturday As Boolean
    Public SaturdayNoBreak As Boolean
    Public SaturdayStartTime As TimeSpan
    Public SaturdayEndTime As TimeSpan
    Public SaturdayBreakStart As TimeSpan
    Public SaturdayBreakEnd As TimeSpan

    Public Sunday As Boolean
    Public SundayNoBreak As Boolean
    Public SundayStartTime As TimeSpan
    Public SundayEndTime As TimeSpan
    Public SundayBreakStart As TimeSpan
    Public SundayBreakEnd As TimeSpan

  End Structure

  ''' <summary>
  ''' Keyed by provider id. StructProviderWorkDays is a value type, so reading an entry returns a
  ''' copy, and a field changed on that copy is lost unless the copy is assigned back under the same
  ''' key.
  ''' </summary>
  Public Shared gProviderWorkingDays As New System.Collections.Generic.Dictionary(Of Integer, StructProviderWorkDays)


  'apt variables
  Public Shared gGroupBy As String 'can be 'Case' or 'Visit_Type' or 'Sub_Type' 
  Public Shared gGroupBySize As Integer 'can be sized set to 100 - up from the default of 10
  Public Shared gsPatientFirstName As String
  Public Shared gsPatientLastName As String
  Public Shared gGroupingEdit As Boolean 'checks whether to close the grouping window when changes have been made
  Public Shared gAllowApptDuringBreak As Boolean
  Public Shared gShowPatientPaymentOnComplete As Boolean
  Public Shared gShowWorkTime As Boolean
  Public Shared gAppointmentFormOpen As Boolean

  Public Shared gRefreshingSchedule As Boolean


  Public Shared gReloadData As Boolean
  Public Shared gSchedulerLoaded As Boolean
  Public Shared gOverrideAppointmentColors As Boolean
  Public Shared gLaunchFromAppointmentComplete As Boolean
  Public Shared gAutoMarkMissedAppointments As Boolean
  Public Shared gShowAppointmentCommentsOnArrived As Boolean

  ''' <summary>
  ''' Starts True. Boolean settings below that have no initializer start False until loaded.
  ''' </summary>
  Public Shared gPromptTabClosing As Boolean = True
  Public Shared gDontAskToCloseTab As Boolean
  Public Shared gAppointmentTimeInterval As TimeSpan
  ''' <summary>
  ''' Color fields start as Color.Empty until assigned.
  ''' </summary>
  Public Shared gNoNWorkTimeColor As Color
  Public Shared gNonWorkDayColor As Color
  Public Shared gMissedAppointmentColor As Color
  Public Shared gCancelledAppointmentColor As Color
  Public Shared gCompletedAppointmentColor As Color
  Public Shared gArrivedAppointmentColor As Color
  Public Shared gConfirmedAppointmentColor As Color
  Public Shared gRescheduleAppointmentColor As Color

  Public Shared gTimeBeforeReminderSend As Integer
  Public Shared gSendReminders As Boolean
  Public Shared gSendMondayReminders As Boolean
  Public Shared gSendMondayRemindersOnDay As DayOfWeek
  Public Shared gSendMondayRemindersAtTime As String
  Public Shared gSendRemindersRunning As Boolean
  Public Shared gDefaultEmailReminders As Boolean
  Public Shared gSendRemindersUsingSetTime As Boolean
  Public Shared gRemindersTimeToSend As String
  Public Shared gRemindersSubject As String
  Public Shared gRemindersMsg As String
  ''' <summary>
  ''' Starts at 30 until some settings code assigns it.
  ''' </summary>
  Public Shared gRemindersTimeBeforeLastSent As Integer = 30

  Public Shared gPatientAddressInfoPanel As Boolean
  Public Shared gPatientPhoneInfoPanel As Boolean
  Public Shared gPatientLastAppointmentInfoPanel As Boolean
  Public Shared gPatientNextAppointmentInfoPanel As Boolean
  Public Shared gPatientBalanceInfoPanel As Boolean
  Public Shared gPatientImageInfoPanel As Boolean
  Public Shared gPatientCopayInfoPanel As Boolean
  Public Shared gPatientInsuranceInfoPanel As Boolean
  Public Shared gPatientRenewalDateInfoPanel As Boolean
  Public Shared gPatientVisitsAllowedInfoPanel As Boolean
  Public Shared gPatientCaseDecriptionPanel As Boolean

  Public Shared gShowNotesInToolTip As String ' can be "None", "Posted" or "All"
  Public Shared gLogEmailTextReminders As Boolean

  Public Shared gVisitsLeftThreshold As Integer
  Public Shared gVisitsLeftCountBy As String
  Public Shared gInsuranceExpireInfoPanel As Boolean
  Public Shared gPolicyNumberInfoPanel As Boolean
  Public Shared gSyncProviders As New ArrayList
  Public Shared gGoogleSyncIsActive As Boolean = False
  Public Shared gGoogleSyncLastRunTime As String
  Public Shared GoogleFlagUpdateMessageShown As Boolean


  Public Shared gWarnOnDoubleBooking As Boolean

  ''' <summary>
  ''' The same per-weekday layout as StructProviderWorkDays, held once in shared fields instead of
  ''' one copy per provider id.
  ''' </summary>
  Public Shared gMonday As Boolean
  Public Shared gMondayNoBreak As Boolean
  Public Shared gMondayStartTime As TimeSpan
  Public Shared gMondayEndTime As TimeSpan
  Public Shared gMondayBreakStart As TimeSpan
  Public Shared gMondayBreakEnd As TimeSpan

  Public Shared gTuesday As Boolean
  Public Shared gTuesdayNoBreak As Boolean
  Public Shared gTuesdayStartTime As TimeSpan
  Public Shared gTuesdayEndTime As TimeSpan
  Public Shared gTuesdayBreakStart As TimeSpan
  Public Shared gTuesdayBreakEnd As TimeSpan

  Public Shared gWednesday As Boolean
  Public Shared gWednesdayNoBreak As Boolean
  Public Shared gWednesdayStartTime As TimeSpan
  Public Shared gWednesdayEndTime As TimeSpan
  Public Shared gWednesdayBreakStart As TimeSpan
  Public Shared gWednesdayBreakEnd As TimeSpan

  Public Shared gThursday As Boolean
  Public Shared gThursdayNoBreak As Boolean
  Public Shared gThursdayStartTime As TimeSpan
  Public Shared gThursdayEndTime As TimeSpan
  Public Shared gThursdayBreakStart As TimeSpan
  Public Shared gThursdayBreakEnd As TimeSpan

  Public Shared gFriday As Boolean
  Public Shared gFridayNoBreak As Boolean
  Public Shared gFridayStartTime As TimeSpan
  Public Shared gFridayEndTime As TimeSpan
  Public Shared gFridayBreakStart As TimeSpan
  Public Shared gFridayBreakEnd As TimeSpan

  Public Shared gSaturday As Boolean
  Public Shared gSaturdayNoBreak As Boolean
  Public Shared gSaturdayStartTime As TimeSpan
  Public Shared gSaturdayEndTime As TimeSpan
  Public Shared gSaturdayBreakStart As TimeSpan
  Public Shared gSaturdayBreakEnd As TimeSpan

  Public Shared gSunday As Boolean
  Public Shared gSundayNoBreak As Boolean
  Public Shared gSundayStartTime As TimeSpan
  Public Shared gSundayEndTime As TimeSpan
  Public Shared gSundayBreakStart As TimeSpan
  Public Shared gSundayBreakEnd As TimeSpan

  ''' <summary>
  ''' Starts at 15 until assigned.
  ''' </summary>
  Public Shared gSchedulerRefreshTimeInterval As Integer = 15

  ''' <summary>
  ''' Stored as String, unlike the Color fields used for the status colors above.
  ''' </summary>
  Public Shared gInsuredAppointmentColor As String
  Public Shared gUninsuredAppointmentColor As String

  Public Shared gCaseDescriptionOnAppointmentReport As Boolean
  Public Shared gEnableAppointmentBirthdays As Boolean
  Public Shared gAppointmentBirthdayTypes As String ' these are columns in scheduler_settings table
  Public Shared gAppointmentBirthdayNotificationsBasedOn As String ' these represent the names of appointment statuses

  Public Shared gDontShowNextApptOnAppointmentReport As Boolean
  Public Shared gChirowriteHandle As Integer

  Public Shared gCompleteAppointmentsOnlyOnTransaction As Boolean
  Public Shared gExcludeCancelledApptsFromStats As Boolean
  Public Shared gEnableFamilyBooking As Boolean
  Public Shared gShowRoomAssignmentOnAppointment As Boolean
  Public Shared gClaimShortName As Boolean ' uses insurance.short_name for insurance name on claims
  Public Shared gUsePaymentDtOnInsurancePayments As Boolean
  Public Shared gAutoSelectCaseProvider As Boolean ' set in addAppointment(), if TRUE sets cmbCase.SelectedIndex = 0 (as before)


  ''' <summary>
  ''' Shared fields keep their values for the life of the process, so the last search's results,
  ''' position and criteria persist from one call to the next.
  ''' </summary>
  Public Shared gAppointmentsSearchList As New ArrayList
  Public Shared gnCurrentAppointmentSearchIndex As Integer
  Public Shared gPrevAppointmentSearchText As String
  Public Shared gPrevAppointmentSearchLastName As String
  Public Shared gPrevAppointmentSearchFirstName As String
  Public Shared gPrevAppointmentSearchPatientID As Integer
  Public Shared gPrevAppointmentSearchStartDate As DateTime
  Public Shared gPrevAppointmentSearchEndDate As DateTime

  Public Shared gEnableAppointmentSearch As Boolean
  Public Shared gDontAllowMultipleDaySelection As Boolean
  Public Shared gDontAllowDragDrop As Boolean

  Public Shared gCalendarHolidayColor As Color
  ''' <summary>
  ''' A non-generic ArrayList, so entries come back as Object and must be cast by the reader.
  ''' </summary>
  Public Shared gCalendarHolidays As New ArrayList
  Public Shared gWarnOnCalendarHolidayBooking As Boolean

  Public Structure StructCustomTimeBlock
    Dim i_Block_ID As Integer
    Dim bRecurring As Boolean
    Dim d2DoubleHeight As Double
    Dim sStartDay As String         '[Date].ToString(gsStandardShortDateFormatting) 'same as sStart
    Dim sStartTime As String         '[Time].ToString("HH:mm:ss")  'Same as tSTart as datetime 
    Dim sEndDay As String           '[Date].ToString(gsStandardShortDateFormatting)
    Dim sDescription As String
    Public Description As String
    Public WeekDay As String
    Public StartTime As TimeSpan
    Public EndTime As TimeSpan
    Public Color As System.Drawing.Color
  End Structure
  ''' <summary>
  ''' Keyed by a string. Entries are value copies of StructCustomTimeBlock, so an edited block must
  ''' be stored back by its key.
  ''' </summary>
  Public Shared gSchedulerTimeBlocks As New Dictionary(Of String, StructCustomTimeBlock)

  Public Shared gAlternateMessagePanelView As Boolean = False
  Public Shared gIncludeTodayFutureAppts As Boolean = False
  Public Shared gEnablePatientCareTime As Boolean

  ' eNotify settings
  Public Shared gTextConfirmationEnabled As Boolean = False
  Public Shared gBirthdaySubject As String
  Public Shared gBirthdayMsg As String
  Public Shared gSendOffBirthdayTextsOn As String
  ''' <summary>
  ''' Starts at 4 until assigned.
  ''' </summary>
  Public Shared gTimesBeforeFireBirthdayTexts As Integer = 4
  Public Shared gGetConfirmationRepliesIsRunning As Boolean
  Public Shared gSendConfirmationTextIsRunning As Boolean

  ' Visit Billing Settings
  Public Shared gInsPaymentLevel As String
  Public Shared gRemaindersLessThanAmt As Decimal
  Public Shared gRemaindersLessThanAction As String
  Public Shared gRemaindersGreaterThanAmt As Decimal
  Public Shared gRemaindersGreaterThanAction As String
  Public Shared gDoNotBillNonPrimaryAmt As Decimal
  Public Shared gDefaultPrintClaimsCMS1500Action As String
  Public Shared gDefaultPrintReceiptCMS1500Action As String
  Public Shared gCMS1500ExportPath As String
  Public Shared gUseVisitDtForSigOnCMS1500 As Boolean
  Public Shared gUseClaimDateForSigOnCMS1500 As Boolean
  Public Shared gUseSigOnFileDtForSigOnCMS1500 As Boolean
  Public Shared gClaimsCreated As New ArrayList
  Public Shared gUseVisitDtForPhysSignDate As Boolean
  Public Shared gUseClaimDateForPhysSignDate As Boolean
  Public Shared gUseSigOnFileDtForPhysSignDate As Boolean
  Public Shared gDefaultAllowedToCurBal As Boolean
  Public Shared gPriorAuthAlertAmt As Decimal

  'membership renewal / invalidation settings
  Public Shared gVortexNoFutureAppt As Boolean
  Public Shared gVortexNoFutureApptDays As Integer
  Public Shared gVortexMissedAppt As Boolean
  Public Shared gVortexMissedApptDays As Integer
  Public Shared gVortexAutoRemoveFutureAppt As Boolean
  Public Shared gVortexApptSweepDays As Integer


  ''' <summary>
  ''' Books or re-checks-in a patient as a walk-in for today. It reads the case's provider and the
  ''' walk-in settings, rounds the current time to a scheduler slot, builds the properties text, and
  ''' runs one SQL batch that inserts a new appointment or updates today's existing ones.
  ''' </summary>
  Public Shared Sub AppointmentCheckIn(ByVal PatientId As Integer,
                                       ByVal PatientName As String, ByVal CaseId As Integer)
    Try

      Dim iCounter As Integer = 0
      Dim dtNext As Date = Now

      Dim dtEnd As Date
      Dim dtPrevious As Date

      Dim sPropData As String = "<AppointmentProps><BusyStatus Id=""1677c83f-136e-473b-96ce-aa4cc00e8a64"" Index=""##busyStatus##"" /><Label Id=""adee27cf-72b0-44b1-ad33-89caceb33f72"" Index=""##labelID##"" /><Categories><Obj Id=""2a4fe0b6-a65e-4c06-8070-d977c8e266ea"" Index=""##category##"" /></Categories><Links><Obj Id=""53bf1b43-b1cf-405b-a16b-d92b24fd8e59"" Index=""##links##"" /></Links><CustomData>##guidID##</CustomData></AppointmentProps>"
      ' Fallbacks used when no case row or settings row is found: provider 1, service type 1 and
      ' walk-in label 5.
      Dim sProvider As String = "1"
      Dim sVisitType As String = "1"
      Dim sSubject As String = "Unscheduled Visit"
      Dim sLabel As String = "5"
      Dim tmInterval As New TimeSpan
      Dim tmApptInterval As New TimeSpan
      Dim iArrivalAhead As Integer = 0
      Dim newAppointmentId As System.Guid
      Dim cmd As String
      Dim dr As SqlClient.SqlDataReader

      ' The GUID is only written into the CustomData element of the properties text.
      newAppointmentId = System.Guid.NewGuid()

      Dim SlotsPerHour As Integer

      ' Every returned row is read, so if several rows come back, the last non-null provider wins;
      ' with no row, sProvider keeps "1".
      cmd = "select provider_id from cases where patient_id = " & PatientId.ToString() & " and case_id = " & CaseId.ToString()
      dr = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, cmd)
      While dr.Read()
        If Not dr.IsDBNull(0) Then
          Dim iProviderId As Integer = intNullToEmpty(dr(0))
          sProvider = iProviderId.ToString()
        End If
      End While
      dr.Close()

      ' Inner join on the walk-in visit type. When that id has no matching visit_type row, no row
      ' comes back and the interval, length, variance and label keep their defaults, leaving the
      ' start time unrounded.
      cmd = "select s.walkin_visit_type_id,s.scheduler_time_interval,s.appt_time_interval, s.walkin_appointment_variance, v.visit_duration from scheduler_settings s, visit_type v where s.walkin_visit_type_id=v.visit_type_id "

      dr = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, cmd)

      While dr.Read()
        If Not dr.IsDBNull(0) Then
          Dim iVisitType As Integer = intNullToEmpty(dr("walkin_visit_type_id"))
          sLabel = iVisitType.ToString()
        End If

        If Not dr.IsDBNull(1) Then
          Dim iIntervalTime As Integer = intNullToEmpty(dr("scheduler_time_interval"))
          tmInterval = New TimeSpan(0, iIntervalTime, 0)
        End If

        ' The walk-in visit type's visit_duration takes precedence over appt_time_interval. If
        ' both are null, the length stays zero and end_dt equals start_dt.
        If Not dr.IsDBNull(4) Then
          Dim iIntervalApptTime As Integer = intNullToEmpty(dr("visit_duration"))
          tmApptInterval = New TimeSpan(0, iIntervalApptTime, 0)
        ElseIf Not dr.IsDBNull(2) Then
          Dim iIntervalApptTime As Integer = intNullToEmpty(dr("appt_time_interval"))
          tmApptInterval = New TimeSpan(0, iIntervalApptTime, 0)
        End If

        ' The variance is in minutes; the rounding loop turns it into a TimeSpan.
        If Not dr.IsDBNull(3) Then
          iArrivalAhead = intNullToEmpty(dr("walkin_appointment_variance"))

        End If
      End While
      dr.Close()

      ' SlotsPerHour is the number of slots in one hour, e.g. a 15-minute interval gives 4. The result
      ' is rounded to Integer, so an interval that does not divide 60 leaves the end of the hour
      ' without a slot: 25 gives slots at :00, :25 and :50 only. With no interval (no settings
      ' row) SlotsPerHour stays 0 and the walk-in keeps the current time.
      If tmInterval.TotalMinutes > 0 Then SlotsPerHour = 60 / tmInterval.TotalMinutes
      ' Truncates to the top of the hour by subtracting the formatted minute and second strings,
      ' which convert implicitly to numbers. For example, 10:07:42 becomes 10:00:00. Milliseconds
      ' remain in both dtEnd and dtNext, so the TimeOfDay comparisons below still line up.
      dtEnd = dtNext
      dtEnd = dtEnd.AddMinutes(-CDate(dtNext).ToString("mm"))
      dtEnd = dtEnd.AddSeconds(-CDate(dtNext).ToString("ss"))
      iCounter = 0
      ' Walks the slots from the top of the hour. The loop runs SlotsPerHour + 1 times, so the top of
      ' the next hour is also a candidate. A walk-in is rounded back to the slot just passed when
      ' it arrives within walkin_appointment_variance minutes of it, otherwise forward to the next
      ' slot. Example with 15-minute slots and a variance of 5: 10:03 gives 10:00, 10:07 gives
      ' 10:15. If no slot matches, dtNext keeps the unrounded current time.
      While iCounter <= SlotsPerHour
        If dtNext.TimeOfDay <= dtEnd.TimeOfDay Then

          If dtNext.TimeOfDay <= dtPrevious.TimeOfDay.Add(New TimeSpan(0, iArrivalAhead, 0)) Then
            dtNext = dtPrevious
          Else
            dtNext = dtEnd
          End If
          Exit While
        End If
        dtPrevious = dtEnd
        dtEnd = dtEnd.AddMinutes(tmInterval.TotalMinutes)
        iCounter = iCounter + 1
      End While


      ' The end is the rounded start plus the length chosen above; for example, a 10:15 start with
      ' a 30-minute visit_duration ends at 10:45.
      dtEnd = dtNext
      dtEnd = dtEnd.Add(tmApptInterval)


      ' Busy status and category are fixed at 1. The label carries the walk-in visit type id and
      ' the link carries the provider id.
      sPropData = sPropData.Replace("##busyStatus##", "1")
      sPropData = sPropData.Replace("##labelID##", sLabel)
      sPropData = sPropData.Replace("##links##", sProvider)
      sPropData = sPropData.Replace("##category##", "1")
      sPropData = sPropData.Replace("##guidID##", newAppointmentId.ToString())

      ' The key from GetKey is used as appointment_id and also written into recurring_id.
      Dim Id As Integer = swglobals.GetKey("appointments", "appointment_id")
      Dim strId As String = Id.ToString()

      ' The insert runs only when the patient has no appointment starting between today's midnight
      ' and tomorrow's midnight. Dates use the "u" format cut to 19 characters, giving yyyy-MM-dd
      ' HH:mm:ss without the trailing Z. The visit_type column receives the subject text, and the
      ' subject column receives the patient name after FixQuotesForSql. status_id is set to 1, and
      ' create and check-in times come from dbo.offsetdate with gTimeOffset.
      cmd = "if not exists (select * from appointments where patient_id = " & PatientId.ToString() & " and start_dt between '" & Microsoft.VisualBasic.DateAndTime.Today.ToString("u").Substring(0, 19) & "' and '" & Microsoft.VisualBasic.DateAndTime.Today.AddDays(1).ToString("u").Substring(0, 19) & "') begin insert into appointments (appointment_id,patient_id,body,start_dt,end_dt,visit_type,subject,properties,service_type_id,provider_id, create_dt, case_id, status_id, visit_type_id, check_in_time,recurring_id) values (" & strId & "," & PatientId.ToString() & ",'','" & dtNext.ToString("u").Substring(0, 19) & "','" & dtEnd.ToString("u").Substring(0, 19) & "', '" & sSubject & "', '" & swglobals.FixQuotesForSql(PatientName) & "','" & sPropData & "'," & sVisitType & "," & sProvider & ", dbo.offsetdate(" & swglobals.gTimeOffset.ToString() & "), " & CaseId.ToString() & ", 1, " & sLabel & ",dbo.offsetdate(" & swglobals.gTimeOffset.ToString() & ")," & strId & ") End "

      ' Otherwise every appointment of the patient in that same window is set to status 1, with a
      ' new check-in time and a cleared check-out time. Checking in twice on one day therefore
      ' restamps the existing rows instead of adding another.
      cmd = cmd & "Else Begin Update appointments set status_id = 1, check_in_time=dbo.offsetdate(" & swglobals.gTimeOffset.ToString() & "), check_out_time=null, update_dt=dbo.offsetdate(" & swglobals.gTimeOffset.ToString() & ") where patient_id = " & PatientId.ToString() & " and start_dt between '" & Microsoft.VisualBasic.DateAndTime.Today.ToString("u").Substring(0, 19) & "' and '" & Microsoft.VisualBasic.DateAndTime.Today.AddDays(1).ToString("u").Substring(0, 19) & "' End "
      dbHelper.ExecuteNonQuery(swglobals.gDBConnection1, CommandType.Text, cmd)
    Catch ex As Exception
      MessageBox.Show("ERROR!! Failed to check in patient.")
      MessageBox.Show(ex.ToString())
    End Try

  End Sub

  ''' <summary>
  ''' Reparents the form's window into the tab and positions it near the centre. With no declared
  ''' return type it returns Object, and the value is always True. Example: an 800x600 tab and a
  ''' 400x300 form give X = 400 - 200 = 200 and Y = 300 - 150 - 40 = 110.
  ''' </summary>
  Public Shared Function CenterWindowInSchedulerTab(ByVal frmChild As Form, ByVal tabPage As C1.Win.C1Command.C1DockingTabPage)

    Dim pt As New Point()
    SetParent(frmChild.Handle, tabPage.Handle)

    pt.X = (tabPage.ClientRectangle.Width / 2) - frmChild.Size.Width / 2
    ' Y is lifted 40 pixels above centre and clamped at 0. X has no clamp, so a form wider than
    ' the tab gets a negative X.
    pt.Y = (tabPage.ClientRectangle.Height / 2) - (frmChild.Size.Height / 2) - 40
    If pt.Y < 0 Then
      pt.Y = 0
    End If
    frmChild.TopMost = True
    ' Manual start position keeps the computed Location when the form is later shown.
    frmChild.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    frmChild.Location = pt
    frmChild.BringToFront()
    Return True
  End Function

  ''' <summary>
  ''' Returns the TabIndex of the first tab whose Tag refers to the given patient. It returns 0 when
  ''' patientId is 0 or no tab matches.
  ''' </summary>
  Public Shared Function TabPageAlreadyExists(ByVal tabName As String, ByVal patientId As Integer) As Integer
    Dim tabExists As Boolean
    Dim tabId As Integer = 0

    If patientId <> 0 Then
      For Each tab As C1.Win.C1Command.C1DockingTabPage In gMdiMainTab.TabPages
        ' Tabs are tagged either with a patient environment structure or, as AddNewTabPage does,
        ' with the bare patient id, so both kinds of Tag are checked.
        If TypeOf tab.Tag Is structPatientEnvironmentVariables Then
          Dim patientStruct As structPatientEnvironmentVariables = tab.Tag
          If patientStruct.gnCurrentPatientId = patientId Then
            tabExists = True
            tabId = tab.TabIndex
            Exit For
          End If
        Else
          If tab.Tag = patientId Then
            tabExists = True
            tabId = tab.TabIndex
            Exit For
          End If
        End If
      Next
    End If
    Return tabId
  End Function

  ''' <summary>
  ''' Shows CreatedForm in a tab. It reuses the patient's existing tab, or the selected tab when
  ''' there is no patient and CreateInCurrentSelectedTab is set; otherwise it creates a tagged,
  ''' coloured tab. Either way the form is centred, made non-top-level and added to the tab's
  ''' controls.
  ''' </summary>
  Public Shared Sub AddNewTabPage(ByVal CreatedForm As Object, ByVal tabName As String, ByVal patientId As Integer, ByVal CreateInCurrentSelectedTab As Boolean)
    Dim tabExists As Boolean
    Dim tabId As Integer = 0

    ' tabId counts positions in TabPages. Exit For comes before the increment, so on a match tabId
    ' is the matched tab's position.
    If patientId <> 0 Then
      For Each tab As C1.Win.C1Command.C1DockingTabPage In gMdiMainTab.TabPages
        If TypeOf tab.Tag Is structPatientEnvironmentVariables Then
          Dim patientStruct As structPatientEnvironmentVariables = tab.Tag
          If patientStruct.gnCurrentPatientId = patientId Then
            tabExists = True
            Exit For
          End If
        Else
          If tab.Tag = patientId Then
            tabExists = True
            Exit For
          End If
        End If
        tabId = tabId + 1
      Next
    ElseIf patientId = 0 And CreateInCurrentSelectedTab Then
      tabExists = True
      tabId = gMdiMainTab.SelectedIndex
    End If

    If Not tabExists Then
      Dim tab As New C1.Win.C1Command.C1DockingTabPage

      ' These handlers are attached only to tabs created here; reused tabs keep whatever handlers
      ' they already have.
      AddHandler tab.ControlAdded, AddressOf ControlAddedToTabPage
      AddHandler tab.ControlRemoved, AddressOf ControlRemovedFromTabPage
      If Not tabName Is Nothing Then
        tab.Text = tabName
      Else
        If Not CreatedForm Is Nothing Then tab.Text = CreatedForm.Text
      End If

      ' Advances gTabColorIndex round-robin through gTabColors and wraps after the last entry.
      ' With three colours, index 2 wraps to 0 and index 0 moves to 1.
      If gTabColorIndex = gTabColors.Count - 1 Then
        gTabColorIndex = 0
      Else
        gTabColorIndex = gTabColorIndex + 1
      End If

      tab.TabBackColor = gTabColors(gTabColorIndex)
      tab.TabBackColorSelected = gTabColors(gTabColorIndex)

      ' The Tag is the bare patient id, which is 0 for tabs opened without a patient.
      tab.Tag = patientId

      gMdiMainTab.TabPages.Add(tab)
      ' Centring runs before TopLevel is cleared. A form must have TopLevel False before
      ' Controls.Add accepts it as a child, or WinForms throws an ArgumentException.
      If Not CreatedForm Is Nothing Then
        CenterWindowInSchedulerTab(CreatedForm, tab)
        CreatedForm.TopLevel = False
        tab.Controls.Add(CreatedForm)
        CreatedForm.Show()
      End If
      ' The new tab was added last, so index TabCount - 1 addresses it.
      gMdiMainTab.TabPages(gMdiMainTab.TabCount - 1).Visible = True

    Else
      ' Reuse path: the form is embedded in the found or selected tab and brought in front of any
      ' forms already there.
      If Not CreatedForm Is Nothing Then
        CenterWindowInSchedulerTab(CreatedForm, gMdiMainTab.TabPages(tabId))
        CreatedForm.TopLevel = False
        gMdiMainTab.TabPages(tabId).Controls.Add(CreatedForm)
        CType(CreatedForm, Form).BringToFront()
        CType(CreatedForm, Form).Show()
      End If
      gMdiMainTab.TabPages(tabId).Show()
    End If

  End Sub

  ''' <summary>
  ''' Handles ControlAdded for tabs built by AddNewTabPage. That event passes ControlEventArgs, so
  ''' the cast succeeds, and the added control is then tested for being a Label.
  ''' </summary>
  Public Shared Sub ControlAddedToTabPage(ByVal sender As Object, ByVal e As EventArgs)
    Dim ctrlEvent As System.Windows.Forms.ControlEventArgs
    ctrlEvent = CType(e, System.Windows.Forms.ControlEventArgs)
    If TypeOf ctrlEvent.Control Is Label Then
    Else
    End If
  End Sub

End Class
