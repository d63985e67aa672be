' Sends text-message reminders through two SMS gateways, records each attempt in the database, and
' holds related helpers for claims, appointment search, SMS reply status and patient care timing.
' Both send methods follow the same path: normalise the recipient, open a private clone of the
' shared connection, send inside Try, then in Finally mark the appointment as reminded and
' optionally write a scheduler_reminders row. When text confirmation is on, the gateway variant
' does not send directly and instead queues a confirmation_request row. Queries are built as
' strings, run on shared connections through the ExecuteReader and ExecuteNonQuery helpers, and
' each reader is closed before the next query.
Imports System
Imports System.Xml
Imports System.Timers
Imports System.Data.SqlClient
Imports C1.Win.C1Schedule
Imports melralin.solutions.swdbhelper.dbHelper
Imports melralin.solutions.globals.swglobals

Partial Public Class globals

    ''' <summary>
    ''' Returns True only if every payment on the claim resolves to at least one diagnosis code. It
    ''' stops at the first payment that finds none, and an empty list returns False because the loop
    ''' never runs.
    ''' </summary>
    Private Shared Function ValidateClaimDiagnosis(ByVal claimId As String, ByVal aPaymentId As ArrayList) As Boolean
        Dim ret As Boolean = False
        Dim dReader As SqlDataReader
        Dim sSql As String
        For Each paymentId As Integer In aPaymentId
            ' Reset for each payment, so the value after the loop reflects the last payment
            ' checked.
            ret = False
            ' First attempt links the payment to its visit by appointment_id.
            sSql = "Select dc.code, dc.description FROM visits v,phys_exam_diagnosis pED, diagnostic_codes dC, patient_payment pp, patient_claims_payments cp where cp.claim_id=" & claimId & " and cp.payment_id=pp.payment_id And pp.appointment_id = v.appointment_id " & _
            " and pp.patient_id = v.patient_id and pp.case_id = v.case_id  And v.visit_id = pED.visit_id  and pED.diagnostic_id = dC.diagnostic_id  and pp.payment_id = " & paymentId.ToString() & "Order by description ASC"
            dReader = ExecuteReader(gDBConnection1, CommandType.Text, sSql)
            If dReader.Read() Then
                ret = True
            End If
            dReader.Close()
            If ret = False Then
                ' Fallback for payments whose appointment link finds nothing: match the visit by
                ' payment date equal to visit date, with the same patient and case.
                sSql = "Select dc.code, dc.description FROM visits v,phys_exam_diagnosis pED, diagnostic_codes dC, patient_payment pp, patient_claims_payments cp where cp.claim_id=" & claimId & " and cp.payment_id=pp.payment_id And pp.payment_dt = v.visit_date " & _
                " and pp.patient_id = v.patient_id and pp.case_id = v.case_id And v.visit_id=pED.visit_id  and pED.diagnostic_id =dC.diagnostic_id  and pp.payment_id = " & paymentId.ToString() & "Order by description ASC"
                dReader = ExecuteReader(gDBConnection1, CommandType.Text, sSql)
                If dReader.Read() Then
                    ret = True
                End If
                dReader.Close()
            End If
            If ret = False Then
                Exit For
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Sends one SMS and returns True on success. The database updates in Finally run on every
    ''' exit, including the early Exit Function after a gateway refusal.
    ''' </summary>
    Public Shared Function SendTouchSMSMessage(ByVal patientId As Integer, ByVal appointmentId As Integer, ByVal senderId As String, ByVal recipient As String, ByVal subject As String, ByVal body As String, ByVal bSilentMode As Boolean) As Boolean
        Dim ret As Boolean
        Dim success As Boolean
        Dim errorLog As String = ""
        Dim errMessage As String
        Dim objNewConn As New SqlConnection
        Dim sms As New TouchSMS(gTouchSMS_User, gTouchSMS_Pass)
        ' Keeps only the part before "@", so "5551234567@gateway" becomes "5551234567".
        If recipient.Contains("@") Then
            recipient = recipient.Remove(recipient.IndexOf("@"))
        End If
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Starting Sending Process For PatientId:" & patientId.ToString & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("appointmentId:" & appointmentId.ToString & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("senderId:" & senderId & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("recipient:" & recipient & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Subject:" & subject & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("body:" & body & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Opening Connection...")
        ' A cloned connection is opened here, before Try, so an open failure propagates to the
        ' caller and writes no reminder row.
        objNewConn = CType(gDBConnection1, ICloneable).Clone()
        objNewConn.Open()
        Try
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Formatting Text to be sent...")
            Dim sSubject As String = Trim(subject)
            Dim sRecipient As String = Trim(recipient)
            Dim sBody As String = Trim(body)
            Dim sSenderId As String = Trim(senderId)
            ' Message id joins the two ids, e.g. patient 12 and appointment 345 give "12_345".
            Dim sMessageId As String = patientId.ToString & "_" & appointmentId.ToString
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Connect and Send via TouchSMS...")
            ' A refused send records the gateway's error text in errorLog. Leaving the function
            ' here still runs Finally with success False, so the failure is logged when logging is
            ' on.
            If Not sms.SendMessage(sRecipient, sBody, sSenderId, sMessageId) Then
                errorLog &= "Unable to send message: " & vbCrLf & sms.LastErrorString & vbCrLf & sRecipient & ". "
                If gSystemDebugLevel > 0 Then
                    If Not bSilentMode Then MsgBox("Unable to send message: " & vbCrLf & sms.LastErrorString & vbCrLf & sRecipient, MsgBoxStyle.Exclamation)
                End If
                ret = False
                Exit Function
            End If
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Finished SendMessage PatientId:" & patientId.ToString & "...")
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("To:" & sRecipient.ToString & "...")
            success = True
            ret = True
        Catch ex As Exception
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Caught an error For PatientId:" & patientId.ToString & "!!!!!!!!!!!...")
            ' The raw, unescaped values go into the message text. Quote escaping happens only
            ' later in Finally.
            errMessage = "Failed Reminder: AppointmentId: " & appointmentId.ToString & ", PatientId: " & patientId.ToString & ", Contact: " & recipient.ToString & ", Subject: " & subject.ToString & ", Body: " & body.ToString & ", Sender Id: " & senderId.ToString & ", Recipient: " & recipient.ToString
            errorLog &= errMessage & ". "
            If gSystemDebugLevel > 0 Then
                LogErrorToFile(errMessage)
                If Not bSilentMode Then MessageBox.Show(ex.ToString)
            End If
            ret = False
        Finally
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Updating Reminder Sent and Success into DB For PatientId:" & patientId.ToString & "...")
            Dim sSql As String
            ' reminder_sent is set only on success. A failed attempt leaves the flag untouched so
            ' the appointment can be retried.
            If success Then
                sSql = "update appointments set reminder_sent='Y' where appointment_id = " & appointmentId.ToString
                ExecuteNonQuery(objNewConn, CommandType.Text, sSql)
            End If
            If gLogEmailTextReminders Then
                ' The string "null" is the SQL literal used when a value is absent. Ids of zero or
                ' less stay null, and success is 'Y' or null, never 'N'.
                Dim sAppointId As String = "null"
                Dim sPatId As String = "null"
                Dim sSuccess As String = "null"
                Dim sErrorLog As String = "null"
                If success Then
                    sSuccess = "'Y'"
                End If
                If patientId > 0 Then sPatId = patientId.ToString
                If appointmentId > 0 Then sAppointId = appointmentId.ToString
                Dim sMsgId As String = GetKey("scheduler_reminders", "message_id")
                ' Escaping happens after sending, so the text actually delivered is not altered.
                subject = FixQuotesForSql(subject)
                body = FixQuotesForSql(body)
                recipient = FixQuotesForSql(recipient)
                If errorLog <> "" Then
                    sErrorLog = "'" & FixQuotesForSql(errorLog) & "'"
                End If
                sSql = "insert into scheduler_reminders (message_id, patient_id, appointment_id, recipient, subject, message, message_dt, success, error_log) values (" & sMsgId & "," & sPatId.ToString & "," & sAppointId.ToString & ",'" & recipient & "','" & subject & "','" & body & "', dbo.offsetdate(" & gTimeOffset.ToString & ")," & sSuccess & "," & sErrorLog & ")"
                ExecuteNonQuery(objNewConn, CommandType.Text, sSql)
            End If
            objNewConn.Close()
            If Not objNewConn Is Nothing Then
                objNewConn = Nothing
            End If
            If Not sms Is Nothing Then
                sms = Nothing
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Marking read sets the flag and stamps read_dt. Unmarking clears both to null. The update
    ''' employee and update_dt are written in either case.
    ''' </summary>
    Public Shared Sub MarkSMSReplyAsRead(ByVal MsgID As Integer, ByVal MarkRead As Boolean, ByVal EmployeeId As Integer)
        Dim sReadValue As String
        Dim sReadDt As String
        If MarkRead Then
            sReadValue = "'Y'"
            sReadDt = "dbo.offsetdate(" & gTimeOffset.ToString & ")"
        Else
            sReadValue = "null"
            sReadDt = "null"
        End If
        Dim sUpdateDt As String = "dbo.offsetdate(" & gTimeOffset.ToString & ")"
        Dim sSql As String = "update sms_reply_receipt set marked_read = " & sReadValue & ", read_dt =  " & sReadDt & ", "
        sSql &= " update_employee_id = " & EmployeeId.ToString & " , update_dt = " & sUpdateDt & " "
        sSql &= " where msg_id = " & MsgID.ToString
        ExecuteNonQuery(gDBConnection1, CommandType.Text, sSql)
    End Sub
    ''' <summary>
    ''' Fills gAppointmentsSearchList with appointment ids whose start falls between startDt and
    ''' endDt, oldest first. It does nothing, leaving the previous results in place, when no name
    ''' and no patient id is given.
    ''' </summary>
    Public Shared Sub SearchAppointment(ByVal psLastName As String, ByVal psFirstName As String, ByVal pnPatientId As Integer, ByVal startDt As String, ByVal endDt As String)
        Dim sSql As String
        Dim dReader As SqlDataReader

        If (psFirstName = "" And psLastName = "" And pnPatientId = 0) Then
            Exit Sub
        End If
        ' Clearing also resets gnCurrentAppointmentSearchIndex to -1, so any earlier cursor
        ' position is discarded before the new results arrive.
        ClearAppointmentSearchArray()
        sSql = " Select a.appointment_id "
        sSql &= " from appointments a "
        sSql &= " left join patient b on a.patient_id = b.patient_id "
        sSql &= " where a.start_dt between '" & FixQuotesForSql(startDt) & "' and '" & FixQuotesForSql(endDt) & "' "

        ' Names match as prefixes, e.g. "Smi" matches "Smith". The filters combine with AND, and
        ' BETWEEN includes both end dates.
        If psLastName <> "" Then
            sSql &= " and b.last_name like '" & FixQuotesForSql(psLastName) & "%' "
        End If
        If psFirstName <> "" Then
            sSql &= " and b.first_name like '" & FixQuotesForSql(psFirstName) & "%' "
        End If
        If pnPatientId > 0 Then
            sSql &= " and b.patient_id = " & pnPatientId.ToString & " "
        End If
        sSql &= " order by a.start_dt "

        dReader = ExecuteReader(gDBConnection1, CommandType.Text, sSql)

        While dReader.Read()
            'Fill Global ArrayList for Appts
            gAppointmentsSearchList.Add(intNullToEmpty((dReader("appointment_id"))))
        End While

        dReader.Close()
    End Sub
    Public Shared Sub ClearAppointmentSearchArray()
        gAppointmentsSearchList.Clear()
        gnCurrentAppointmentSearchIndex = -1
    End Sub
    ''' <summary>
    ''' Counts the detail rows already on the payment, adds the proposed ItemCount, and reports True
    ''' above 47. For example, 40 existing plus 8 new gives 48, which returns True, while 40 plus 7
    ''' gives 47, which returns False.
    ''' </summary>
    Private Shared Function ToManyItemsForCurrentClaim(ByVal PaymentId As Object, ByVal ItemCount As Object) As Boolean
        Dim iItemCount As Integer
        Dim dReader As SqlDataReader
        Dim sSql As String = " Select count(*) from patient_payment a, patient_payment_detail b "
        sSql &= " where a.payment_id = " & PaymentId.ToString
        sSql &= " and a.payment_id = b.payment_id "
        ' This query uses gDBConnection2, unlike the other methods here.
        dReader = ExecuteReader(gDBConnection2, CommandType.Text, sSql)

        ' count(*) yields one row, so the loop assigns once.
        While dReader.Read()
            iItemCount = intNullToEmpty(dReader(0))
        End While
        dReader.Close()
        iItemCount += ItemCount
        If iItemCount > 47 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Works like SendTouchSMSMessage, but the optional appointment details are passed to the
    ''' gateway and can also be queued as a confirmation request. When gTextConfirmationEnabled is
    ''' on and appointmentId is nonzero, nothing is sent here.
    ''' </summary>
    Public Shared Function SendTwilioMessage(ByVal patientId As Integer, ByVal appointmentId As Integer, ByVal senderId As String, ByVal recipient As String, ByVal subject As String, ByVal body As String, ByVal bSilentMode As Boolean _
                                             , Optional ByVal dtApptTime As Date = #12:00:00 AM#, Optional ByVal OfficeNumber As String = "", Optional ByVal PatientName As String = "", Optional ByVal OfficeName As String = "") As Boolean
        Dim ret As Boolean
        Dim success As Boolean
        Dim errorLog As String = ""
        Dim errMessage As String
        Dim objNewConn As New SqlConnection
        Dim sms As New Twilio(gTwilioAccountSID, gTwilioAuthToken)
        ' The default dtApptTime falls in year 1, which leaves sApptTime as SQL null. A real time
        ' becomes a quoted "yyyy-MM-dd HH:mm:ss" string, because the first 19 characters of the
        ' "u" format drop its trailing "Z".
        Dim sApptTime As String = "null"
        If recipient.Contains("@") Then
            recipient = recipient.Remove(recipient.IndexOf("@"))
        End If

        If dtApptTime.Year > 1 Then
            sApptTime = "'" & dtApptTime.ToString("u").Substring(0, 19) & "'"
        End If

        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Starting Sending Process For PatientId:" & patientId.ToString & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("appointmentId:" & appointmentId.ToString & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("senderId:" & senderId & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("recipient:" & recipient & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Subject:" & subject & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("body:" & body & "...")
        If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Opening Connection...")
        objNewConn = CType(gDBConnection1, ICloneable).Clone()
        objNewConn.Open()
        Try
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Formatting Text to be sent...")
            Dim sSubject As String = Trim(subject)
            Dim sRecipient As String = Trim(recipient)
            Dim sBody As String = Trim(body)
            Dim sSenderId As String = Trim(senderId)
            Dim sMessageId As String = patientId.ToString & "_" & appointmentId.ToString
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Connect and Send via Twilio...")
            ' Sending happens only when confirmation is off or there is no appointment. Otherwise
            ' execution falls through with success True, so reminder_sent is still set and the row
            ' is queued below.
            If gTextConfirmationEnabled = False Or appointmentId = 0 Then
                If Not sms.SendMessage(sRecipient, sBody, sSenderId, sMessageId, patientId, appointmentId, dtApptTime, OfficeNumber, PatientName, OfficeName) Then
                    errorLog &= "Unable to send message: " & vbCrLf & sms.LastErrorString & vbCrLf & sRecipient & ". "
                    If gSystemDebugLevel > 0 Then
                        If Not bSilentMode Then MsgBox("Unable to send message: " & vbCrLf & sms.LastErrorString & vbCrLf & sRecipient, MsgBoxStyle.Exclamation)
                    End If
                    ret = False
                    Exit Function
                End If
            End If
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Finished SendMessage PatientId:" & patientId.ToString & "...")
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("To:" & sRecipient.ToString & "...")
            success = True
            ret = True
        Catch ex As Exception
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Caught an error For PatientId:" & patientId.ToString & "!!!!!!!!!!!...")
            errMessage = "Failed Reminder: AppointmentId: " & appointmentId.ToString & ", PatientId: " & patientId.ToString & ", Contact: " & recipient.ToString & ", Subject: " & subject.ToString & ", Body: " & body.ToString & ", Sender Id: " & senderId.ToString & ", Recipient: " & recipient.ToString
            errorLog &= errMessage & ". "
            If gSystemDebugLevel > 0 Then
                LogErrorToFile(errMessage)
                If Not bSilentMode Then MessageBox.Show(ex.ToString)
            End If
            ret = False
        Finally
            If (gLogEmailTextReminders And gSystemDebugLevel) Then LogErrorToFile("Updating Reminder Sent and Success into DB For PatientId:" & patientId.ToString & "...")
            Dim sSql As String
            If success Then
                sSql = "update appointments set reminder_sent='Y' where appointment_id = " & appointmentId.ToString
                ExecuteNonQuery(objNewConn, CommandType.Text, sSql)
            End If
            ' Entered for reminder logging, for a confirmation request, or both. The escaped
            ' subject, body and recipient prepared here are reused by the confirmation insert.
            If gLogEmailTextReminders Or (gTextConfirmationEnabled And appointmentId > 0) Then
                Dim sAppointId As String = "null"
                Dim sPatId As String = "null"
                Dim sSuccess As String = "null"
                Dim sErrorLog As String = "null"
                If success Then
                    sSuccess = "'Y'"
                End If
                If patientId > 0 Then sPatId = patientId.ToString
                If appointmentId > 0 Then sAppointId = appointmentId.ToString
                ' A key is taken even when only the confirmation row will be written and the log
                ' insert below is skipped.
                Dim sMsgId As String = GetKey("scheduler_reminders", "message_id")
                subject = FixQuotesForSql(subject)
                body = FixQuotesForSql(body)
                recipient = FixQuotesForSql(recipient)
                If errorLog <> "" Then
                    sErrorLog = "'" & FixQuotesForSql(errorLog) & "'"
                End If
                sSql = "insert into scheduler_reminders (message_id, patient_id, appointment_id, recipient, subject, message, message_dt, success, error_log) values (" & sMsgId & "," & sPatId.ToString & "," & sAppointId.ToString & ",'" & recipient & "','" & subject & "','" & body & "', dbo.offsetdate(" & gTimeOffset.ToString & ")," & sSuccess & "," & sErrorLog & ")"
                If gLogEmailTextReminders Then ExecuteNonQuery(objNewConn, CommandType.Text, sSql)

                ' The confirmation request is queued whether or not reminder logging is on; only
                ' the log row above depends on it.
                If gTextConfirmationEnabled And appointmentId > 0 Then
                    ' The row is queued with request_sent and response_received at 0, an empty
                    ' response, a null response_dt and msg_id -1. It carries the escaped body as
                    ' the request text and the stripped recipient as the mobile number.
                    sSql = "INSERT INTO confirmation_request ("
                    sSql &= " patient_id "
                    sSql &= ", appointment_id "
                    sSql &= ", request_sent "
                    sSql &= ", response_received "
                    sSql &= ", response "
                    sSql &= ", request_msg"
                    sSql &= ", create_dt "
                    sSql &= ", response_dt "
                    sSql &= ", mobile "
                    sSql &= ", appt_date "
                    sSql &= ", msg_id )"
                    sSql &= "SELECT "
                    sSql &= patientId.ToString & ","
                    sSql &= appointmentId.ToString & ","
                    sSql &= "0,"
                    sSql &= "0,"
                    sSql &= "'',"
                    sSql &= "'" & body & "'"
                    sSql &= ", dbo.offsetdate(" & gTimeOffset.ToString & "),"
                    sSql &= "NULL,"
                    sSql &= "'" & recipient & "', "     ' text message mobile number
                    sSql &= sApptTime & ", "     ' appointment date
                    sSql &= "-1 "   ' no key to be saved with
                    ExecuteNonQuery(objNewConn, CommandType.Text, sSql)
                End If

            End If
            objNewConn.Close()
            If Not objNewConn Is Nothing Then
                objNewConn = Nothing
            End If
            If Not sms Is Nothing Then
                sms = Nothing
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' "In" stamps care_start_time with TimeStamp as "yyyy-MM-dd HH:mm:ss". Any other Type clears
    ''' the column to null.
    ''' </summary>
    Public Shared Sub SetPatientCareTime(ByVal AppointmentId As Integer, ByVal Type As String, ByVal TimeStamp As Date)
        Dim sSql As String
        If Type = "In" Then
            sSql = "update appointments set care_start_time = '" & TimeStamp.ToString("u").Substring(0, 19) & "' where appointment_id = " & AppointmentId.ToString
        Else
            sSql = "update appointments set care_start_time = null where appointment_id = " & AppointmentId.ToString
        End If
        ExecuteNonQuery(gDBConnection1, CommandType.Text, sSql)
    End Sub
    ''' <summary>
    ''' Formats only the hour, minute and second components of EndDt minus StartDt, in that order,
    ''' joined by spaces. For example, 1 h 5 min 0 s gives "1 hr 5 mins", with zero parts left out.
    ''' </summary>
    Public Shared Function FormatCalculatedTimeDiff(ByVal StartDt As Date, ByVal EndDt As Date) As String
        Dim ret As String = ""
        Dim span As TimeSpan = EndDt.Subtract(StartDt)
        ' span.Hours excludes whole days, so a 26-hour gap shows as "2 hrs".
        Dim hours As Integer = span.Hours
        Dim mins As Integer = span.Minutes
        Dim secs As Integer = span.Seconds
        If hours > 0 Then
            ret = hours.ToString + IIf(hours > 1, " hrs", " hr")
        End If
        If mins > 0 Then
            If ret <> "" Then ret &= " "
            ret += mins.ToString + IIf(mins > 1, " mins", " min")
        End If
        If secs > 0 Then
            If ret <> "" Then ret &= " "
            ret += secs.ToString + IIf(secs > 1, " secs", " sec")
        End If
        ' A zero or negative span leaves every component at zero or below, so the result is "n/a".
        If ret = "" Then ret = "n/a"
        Return ret
    End Function

End Class
