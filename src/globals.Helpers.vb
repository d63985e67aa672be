' Shared helper routines for a Windows Forms practice application: tab-page cleanup when controls
' are removed, stream and string conversion, decimal splitting, and database routines for patient,
' appointment and case rows. Most database helpers build SQL text, run it through dbHelper on the
' shared swglobals.gDBConnection1, and report failures in message boxes instead of rethrowing.
' ControlRemovedFromTabPage reads and resets the shared flags gLaunchFromAppointmentComplete and
' gPromptTabClosing. SendReminderMessage instead clones the shared connection, so its settings
' read, sent-flag update and log insert all run on a connection it opens and closes itself.
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals
Imports System.IO


Partial Public Class globals

    ''' <summary>
    ''' Expects e to be a ControlEventArgs, because every branch casts it directly and any other
    ''' type throws. It acts on the currently selected tab of gMdiMainTab, not necessarily the tab
    ''' whose control raised the event.
    ''' </summary>
    Public Shared Sub ControlRemovedFromTabPage(sender As Object, e As EventArgs)
        'Allows visual control components to call parents method to destroy any tab pages no longer needed.

        'sender contains a reference to the control/object raising the event.
        'e contains the event data.
        Dim intControlIndex As Integer

        ' Removing a Label is ignored completely, so the flag reset at the end of the method does
        ' not run for it either.
        If TypeOf DirectCast(e, System.Windows.Forms.ControlEventArgs).Control Is Label = True Then Exit Sub

        ' When the removed control was the last one on the selected tab, the control is disposed
        ' and the tab is closed. For a PatientPayment launched after completing an appointment,
        ' gPromptTabClosing is cleared before Close runs, so Close sees False.
        If swglobals.gMdiMainTab.SelectedTab.Controls.Count = 0 Then
            If TypeOf DirectCast(e, System.Windows.Forms.ControlEventArgs).Control Is melralin.solutions.chirowrite.patient.PatientPayment = True Then
                If gLaunchFromAppointmentComplete = True Then
                    gPromptTabClosing = False
                End If
            End If
            DirectCast(e, System.Windows.Forms.ControlEventArgs).Control.Dispose()
            swglobals.gMdiMainTab.Close(swglobals.gMdiMainTab.SelectedTab)
        ElseIf TypeOf DirectCast(e, System.Windows.Forms.ControlEventArgs).Control Is melralin.solutions.chirowrite.patient.PatientPayment = True Or DirectCast(e, System.Windows.Forms.ControlEventArgs).Control.Name = "PatientFeeHistory" Then

            ' Other controls remain and the removed one was a payment or fee-history control, so
            ' the first PatientQuickSummary on the tab is reactivated. Setting the index to Count
            ' and then adding one ends the loop after the first match. For example, with 3
            ' controls and a match at index 1, the index becomes 3, then 4, and the loop stops.
            Do While intControlIndex < swglobals.gMdiMainTab.SelectedTab.Controls.Count

                If swglobals.gMdiMainTab.SelectedTab.Controls(intControlIndex).Name = "PatientQuickSummary" Then
                    ' The matched control must derive from swfrmBase, or this cast throws.
                    DirectCast(swglobals.gMdiMainTab.SelectedTab.Controls(intControlIndex), Melralin.Solutions.swfrmBase.swfrmBase).FormActivated()
                    intControlIndex = swglobals.gMdiMainTab.SelectedTab.Controls.Count
                End If
                intControlIndex = intControlIndex + 1
            Loop
        End If

        ' Both flags are reset after every non-Label removal. A set gLaunchFromAppointmentComplete
        ' therefore lasts only until the next such removal, and gPromptTabClosing always returns
        ' to True.
        gLaunchFromAppointmentComplete = False
        gPromptTabClosing = True
    End Sub

    ''' <summary>
    ''' Reads the whole stream from its start, whatever the current position, and then puts the
    ''' position back. Null or unreadable streams give "". The stream must be seekable, because both
    ''' Position assignments throw otherwise.
    ''' </summary>
    Public Shared Function StreamToString(s As Stream) As String
        'Return "" if the stream is not readable
        If s Is Nothing OrElse Not s.CanRead Then Return ""
        'Get the original position so we can set it back.
        Dim originalPosition As Long = s.Position
        'Set the position to the start of the stream
        s.Position = 0
        ' The reader is never disposed, so the caller's stream is left open. It uses the
        ' StreamReader default UTF-8 decoding with byte-order-mark detection.
        Dim reader As New StreamReader(s)

        Dim returnValue As String = reader.ReadToEnd()
        s.Position = originalPosition
        Return returnValue
    End Function

    ''' <summary>
    ''' Null or empty text returns Nothing rather than an empty stream, so callers must check the
    ''' result. StreamToString is the matching reader for the stream this returns.
    ''' </summary>
    Public Shared Function StringToStream(layoutString As String) As Stream
        If String.IsNullOrEmpty(layoutString) Then
            Return Nothing
        End If

        ' The writer is not disposed, because disposing it would also close the MemoryStream being
        ' returned. After Flush the stream position sits at the end of the written bytes, so a
        ' reader must rewind first; StreamToString does that itself.
        Dim writer As New StreamWriter(New MemoryStream())
        writer.Write(layoutString)
        writer.Flush()
        Return writer.BaseStream
    End Function

    ''' <summary>
    ''' Math.Truncate cuts toward zero, so the fractional part keeps the sign of the input. For
    ''' example, 3.75 gives 3 and 0.75, and -3.75 gives -3 and -0.75.
    ''' </summary>
    Public Shared Sub SplitDecimal(number As Decimal, ByRef wholePart As Decimal, ByRef fractionalPart As Decimal)
        wholePart = Math.Truncate(number)
        fractionalPart = Decimal.Subtract(number, wholePart)
    End Sub

    ''' <summary>
    ''' Stores the stream's bytes in ColumnName of the TableName row whose payment_id equals
    ''' TableId, so the target table must have a payment_id column. The method closes the caller's
    ''' stream. The shared connection must already be open. Failures are shown in two message boxes
    ''' and swallowed, so the caller cannot tell whether the write happened.
    ''' </summary>
    Public Shared Sub SaveReceiptImageToDB(TableId As Integer, TableName As String, ColumnName As String, stream As System.IO.MemoryStream)
        Try
            Dim FileContents() As Byte
            Dim sql As String
            sql = "update " + TableName + " set " + ColumnName + " =@pic where payment_id=" + TableId.ToString
            ' The bytes are copied out before Close, because the array is all that is needed once
            ' the stream is closed.
            FileContents = stream.ToArray()
            stream.Close()
            Dim cmd As New System.Data.SqlClient.SqlCommand(sql, swglobals.gDBConnection1)
            ' Only the image bytes go as a parameter, typed as Image. The table, column and id are
            ' concatenated into the command text.
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@pic", SqlDbType.Image)).Value = FileContents
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show("Error. Failed to save receipt data to chirowrite database.")
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses late binding: collectionList must be enumerable, and each element must expose a Key
    ''' member that can be indexed with 0, or a runtime member error is raised. It returns the first
    ''' element whose Key(0) equals Id, or Nothing when none match or the list is empty.
    ''' </summary>
    Public Shared Function GetCollectionItem(ByVal Id As Integer, ByVal collectionList As Object) As Object
        GetCollectionItem = Nothing
        For Each collectionObject As Object In CType(collectionList, IEnumerable)
            If collectionObject.Key(0) = Id Then
                GetCollectionItem = collectionObject
                Exit For
            End If
        Next
    End Function

    Public Shared Function GetPatientSchedulerAlerts(ByVal Id As Integer, ByVal type As Integer) As String
        Dim sqlStr As String
        Dim thisReader As SqlClient.SqlDataReader
        GetPatientSchedulerAlerts = ""
        Try
            sqlStr = ""

            ' Any other type leaves the query empty.
            Select Case type
                Case SchedulerAlertTypeEnum.AlertCheckIn
                    sqlStr = "select alert_on_checkin from patient where patient_id=" + Id.ToString
                Case SchedulerAlertTypeEnum.AlertCheckOut
                    sqlStr = "select alert_on_checkout from patient where patient_id=" + Id.ToString
                Case SchedulerAlertTypeEnum.AlertOnBookedAppointment
                    sqlStr = "select alert_on_appointment_booked from patient where patient_id=" + Id.ToString
            End Select

            ' If several patient rows come back, the last value read wins. No rows leaves the
            ' result as "". Any exception shows two message boxes and returns whatever had been
            ' assigned so far.
            thisReader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, sqlStr)
            Do While thisReader.Read
                GetPatientSchedulerAlerts = swglobals.sNullToEmpty(thisReader(0))
            Loop
            thisReader.Close()
        Catch ex As Exception
            MessageBox.Show("Failed to retreive patient scheduler alerts")
            MessageBox.Show(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sends one reminder email using mail settings from system_settings. The steps are: read the
    ''' settings, check the required fields, configure the SMTP client, compose the message,
    ''' connect, send and disconnect. The Finally block then marks the appointment as reminded on
    ''' success and, when reminder logging is on, inserts a scheduler_reminders row. The result is
    ''' True only when the send succeeds. Message boxes appear only when bSilentMode is False and
    ''' gSystemDebugLevel is above zero.
    ''' </summary>
    Public Shared Function SendReminderMessage(patientId As Integer, appointmentId As Integer, recipient As String, subject As String, body As String, ByVal bSilentMode As Boolean) As Boolean
        Dim bSMTPAuth As Boolean
        Dim port As Integer
        Dim bSuccess As Boolean

        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Starting Sending Process For PatientId:" & patientId.ToString & "...")
        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("appointmentId:" & appointmentId.ToString & "...")
        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("recipient:" & recipient & "...")
        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Subject:" & subject & "...")
        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("body:" & body & "...")

        Dim sErrLog As String = ""

        Dim objNewConn As New SqlClient.SqlConnection
        Dim smtp As New SocketTools.SmtpClient
        Dim dnsClient As New SocketTools.DnsClient

        If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Opening Connection...")
        ' Cloning gives this method its own connection, so its readers and writes do not share
        ' gDBConnection1. It is opened before the Try, so a failure to open goes straight to the
        ' caller and the Finally logging never runs.
        objNewConn = CType(swglobals.gDBConnection1, ICloneable).Clone()
        objNewConn.Open()

        Try
            Dim sSMTPTo As String = ""
            Dim sSMTPCc As String = ""
            Dim sMsgBody As String = ""
            Dim sSMTPServer As String = ""
            Dim sUserName As String = ""
            Dim sSMTPFrom As String = ""
            Dim sPass As String = ""
            Dim Msubj As String = ""
            Dim mailMsg As New SocketTools.MailMessage
            Dim sSecureSSL As String = ""

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Getting Auth Creds...")
            mailMsg.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY")
            dnsClient.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY")
            smtp.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY")

            Dim sql As String = "SELECT mail_server, mail_username, mail_password, mail_secure_ssl, mail_authenticate, mail_port FROM system_settings"
            Dim rdr As SqlClient.SqlDataReader = dbHelper.ExecuteReader(objNewConn, CommandType.Text, sql)
            ' If system_settings holds several rows, the last one wins. With no rows, recipient,
            ' subject and body are never copied, because those assignments sit inside this loop.
            ' Validation then fails on the empty recipient. bSMTPAuth is only ever set to True,
            ' never cleared.
            Do While rdr.Read
                sSMTPServer = Trim(swglobals.sNullToEmpty(rdr("mail_server")))
                sUserName = Trim(swglobals.sNullToEmpty(rdr("mail_username")))
                sPass = Trim(swglobals.sNullToEmpty(rdr("mail_password")))
                sSecureSSL = Trim(swglobals.sNullToEmpty(rdr("mail_secure_ssl")))
                Try
                    ' A port that cannot be converted leaves port at its default 0. A note goes
                    ' into sErrLog only when gSystemDebugLevel is above zero.
                    port = CInt(Trim(swglobals.sNullToEmpty(rdr("mail_port"))))
                Catch ex As Exception
                    If swglobals.gSystemDebugLevel > 0 Then
                        sErrLog = sErrLog + "Not a valid port number. "
                        If bSilentMode = False Then MessageBox.Show("Not a valid port number")
                    End If
                End Try

                If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Formatting Text to be sent...")
                Msubj = Trim(subject)
                sSMTPTo = Trim(recipient)
                sMsgBody = Trim(body)
                If swglobals.sNullToEmpty(rdr("mail_authenticate")) = "Y" Then bSMTPAuth = True
            Loop
            rdr.Close()

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("validate other manditory fields...")
            ' Checks run in a fixed order: recipient, server, port range, user name, then password
            ' only when authentication is on. Each failure adds to sErrLog and returns False, and
            ' the Finally block still logs that text. The user name is required even without
            ' authentication, because it becomes the From address.
            If Len(sSMTPTo) = 0 Then
                sErrLog = sErrLog + "Please enter the recipients address. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Please enter the recipients address", MsgBoxStyle.Information)
                End If
                Return False
            End If
            If Len(sSMTPServer) = 0 Then
                sErrLog = sErrLog + "Please enter the server address. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Please enter the server address", MsgBoxStyle.Information)
                End If
                Return False
            End If
            If port > 65535 Or port < 0 Then
                sErrLog = sErrLog + "Please enter a valid port number. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Please enter a valid port number", MsgBoxStyle.Information)
                End If
                Return False
            End If
            If Len(sUserName) = 0 Then
                sErrLog = sErrLog + "Please enter the user name. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Please enter the user name", MsgBoxStyle.Information)
                End If
                Return False
            End If
            If bSMTPAuth = True Then
                If Len(sPass) = 0 Then
                    sErrLog = sErrLog + "Please enter the password. "
                    If swglobals.gSystemDebugLevel > 0 Then
                        If bSilentMode = False Then MsgBox("Please enter the password", MsgBoxStyle.Information)
                    End If
                    Return False
                End If
            End If

            smtp.HostName = sSMTPServer

            smtp.RemotePort = port

            smtp.Extended = True

            'Set UID and Pass
            If bSMTPAuth = True Then
                smtp.UserName = sUserName
                sSMTPFrom = sUserName
                smtp.Password = sPass
            Else
                sSMTPFrom = sUserName
            End If

            'Implicit or explicit
            If sSecureSSL <> "" Then
                smtp.Secure = True
                If sSecureSSL = "Implicit" Then
                    smtp.Options = CType(8192, SocketTools.SmtpClient.SmtpOptions)
                Else
                    smtp.Options = CType(4096, SocketTools.SmtpClient.SmtpOptions)
                End If
            Else
                smtp.Secure = False
            End If

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Connect and submit...")
            ' Composes the message with an empty Cc and fixed character-set and encoding values. A
            ' False result stops the send before any connection is made.
            If mailMsg.ComposeMessage(sSMTPFrom, sSMTPTo, sSMTPCc, "", Msubj, sMsgBody, "", CType(1, SocketTools.MailMessage.MimeCharacterSet), CType(1, SocketTools.MailMessage.MimeEncoding)) = False Then
                sErrLog = sErrLog + "Error Creating EMail. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MessageBox.Show("Error Creating EMail")
                End If
                Return False
            End If

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("smtp.Connect...")
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("From: " & sSMTPFrom)
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("To: " & sSMTPTo)
            If smtp.Connect() = False Then
                sErrLog = sErrLog + "Error connecting to SMTP server. "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Error connecting to SMTP server", MsgBoxStyle.Exclamation)
                End If
                Return False
            End If

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("smtp.SendMessage...")
            ' The envelope sender is sUserName, which is the same value used as the From address.
            If smtp.SendMessage(sUserName, sSMTPTo, mailMsg.Message) = False Then
                sErrLog = sErrLog + "Unable to send message" & vbNewLine & smtp.LastErrorString & vbNewLine & sSMTPTo & ". "
                If swglobals.gSystemDebugLevel > 0 Then
                    If bSilentMode = False Then MsgBox("Unable to send message" & vbNewLine & smtp.LastErrorString & vbNewLine & sSMTPTo, MsgBoxStyle.Exclamation)
                End If
                ' Disconnects before returning. The Finally block also disconnects whenever the
                ' client is still connected, covering exceptions thrown after Connect.
                smtp.Disconnect()
                Return False
            End If
            smtp.Disconnect()

            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Success For PatientId:" & patientId.ToString & "...")
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("UserName:" & sUserName.ToString & "...")
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("To:" & sSMTPTo.ToString & "...")

            ' bSuccess is set only here, just before the only Return True. The Finally block
            ' therefore updates reminder_sent only for messages that were actually sent.
            bSuccess = True

            Return True
        Catch ex As Exception
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Caught an error For PatientId:" & patientId.ToString & "!!!!!!!!!!!...")
            Dim sData As String = ""
            sData = "Failed Reminder: AppointmentId: " & appointmentId.ToString & ", PatientId: " & patientId.ToString & ", Contact: " & recipient.ToString & ", Subject: " & subject.ToString & ", Body: " & body.ToString
            sErrLog = sErrLog + sData + ". "
            If swglobals.gSystemDebugLevel > 0 Then
                swglobals.LogErrorToFile(sData)
                If bSilentMode = False Then MessageBox.Show(ex.ToString)
            End If
            Return False
        Finally
            ' This block runs on every exit once the cloned connection is open, including
            ' validation failures and caught exceptions.
            If smtp.IsConnected Then smtp.Disconnect()
            If gLogEmailTextReminders And swglobals.gSystemDebugLevel Then swglobals.LogErrorToFile("Updating Reminder Sent and Success into DB For PatientId:" & patientId.ToString & "...")

            Dim sql As String

            If bSuccess Then
                sql = "update appointments set reminder_sent='Y' where appointment_id=" & appointmentId.ToString
                dbHelper.ExecuteNonQuery(objNewConn, CommandType.Text, sql)
            End If

            If gLogEmailTextReminders Then
                ' Each value starts as the SQL literal null. Ids are written only when positive,
                ' and success becomes 'Y' only for a sent message, so failures store null in
                ' success.
                Dim pat_id As String = "null"
                Dim appt_id As String = "null"
                Dim succ As String = "null"
                Dim sLogErr As String = "null"

                If bSuccess Then
                    succ = "'Y'"
                End If

                If patientId > 0 Then
                    pat_id = patientId.ToString
                End If

                If appointmentId > 0 Then
                    appt_id = appointmentId.ToString
                End If

                ' GetKey supplies the new message_id. Quotes in subject, body and recipient are
                ' doubled before they are concatenated into the insert. These reassignments only
                ' change the local parameter copies. The message time comes from dbo.offsetdate
                ' applied to gTimeOffset.
                Dim nextId As String = swglobals.GetKey("scheduler_reminders", "message_id")
                subject = swglobals.FixQuotesForSql(subject)
                body = swglobals.FixQuotesForSql(body)
                recipient = Replace(recipient, "'", "''")
                If sErrLog <> "" Then
                    sLogErr = "'" + swglobals.FixQuotesForSql(sErrLog) + "'"
                End If

                sql = "insert into scheduler_reminders (" & _
                         "message_id, patient_id, appointment_id, recipient, subject, message, message_dt, success, error_log" & _
                          ") values (" & _
                             nextId & _
                             "," & pat_id.ToString & _
                            "," & appt_id.ToString & _
                            ",'" & recipient & _
                            "','" & subject & _
                            "','" & body & _
                            "', dbo.offsetdate(" & swglobals.gTimeOffset.ToString & ")" & _
                            "," & succ & _
                            "," & sLogErr & _
                            ")"
                dbHelper.ExecuteNonQuery(objNewConn, CommandType.Text, sql)
            End If

            objNewConn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Reports whether the patient has any appointment starting in the date range. Times are
    ''' dropped by keeping only the yyyy-MM-dd part of the "u" format. The upper bound is midnight
    ''' at the start of the day after EndDate, which BETWEEN includes, so an appointment at exactly
    ''' that midnight also counts. There is no error handling, so database exceptions reach the
    ''' caller.
    ''' </summary>
    Public Shared Function HasExistingAppointments(patientID As Integer, StartDate As DateTime, EndDate As DateTime) As Boolean
        Dim bHasAppointment As Boolean = False
        Dim sqlRdr As SqlClient.SqlDataReader
        Dim sqlStr As String = "Select a.appointment_id from appointments a where patient_id=" + patientID.ToString + _
                                "  and a.start_dt between '" + StartDate.ToString("u").Substring(0, 10) + "' and '" + EndDate.AddDays(1).ToString("u").Substring(0, 10) + "' "

        sqlRdr = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, sqlStr)
        ' Any returned row makes the result True; the loop just drains the remaining rows.
        Do While sqlRdr.Read
            bHasAppointment = True
        Loop
        sqlRdr.Close()

        Return bHasAppointment
    End Function

    ''' <summary>
    ''' Warns the user when a case is out of visits or close to its limit, and returns nothing. The
    ''' method first reads the case's counting start date. It then counts visits or appointments for
    ''' the case, depending on gVisitsLeftCountBy, and compares the count with visits_allowed.
    ''' Errors show a generic message and are otherwise swallowed.
    ''' </summary>
    Public Shared Sub CheckVisitsLeft(patientId As Integer, caseId As Integer)
        Dim sqlStr As String = ""
        Dim thisReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim intAllowed As Integer = 0
            Dim intLeft As Integer = 0
            Dim intUsed As Integer = 0
            Dim strPatientName As String = ""
            Dim strCaseStartDt As String = ""

            'Get case start date to limit query to get number of visits left
            sqlStr = "Select visit_count_start_dt from cases where case_id=" + caseId.ToString()

            thisReader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, sqlStr)
            Do While thisReader.Read
                ' The checks below treat both empty text and 0001-01-01, which is how
                ' DateTime.MinValue formats, as no start date. In that case every row for the case
                ' is counted.
                strCaseStartDt = swglobals.dtNullToEmpty(thisReader(0)).ToString("u").Substring(0, 10)
            Loop
            thisReader.Close()
            sqlStr = ""


            ' Any value of gVisitsLeftCountBy other than Visits or Appointments leaves sqlStr
            ' empty, so no count and no message happen.
            If gVisitsLeftCountBy = "Visits" Then
                ' query for visits allowed and used based on patientId/caseId/case visit count start date
                sqlStr = "SELECT  c.visits_allowed, p.first_name, p.last_name FROM cases c, visits v, " +
                         "patient p " +
                         "WHERE v.case_id = c.case_id and p.patient_id=c.patient_id and " +
                         "c.case_id=" + caseId.ToString()

                If (strCaseStartDt <> "" And strCaseStartDt <> "0001-01-01") Then
                    sqlStr = sqlStr + " and v.visit_date >= '" + strCaseStartDt + "'"
                End If
            ElseIf gVisitsLeftCountBy = "Appointments" Then
                ' query for total appointments allowed based on patientId/caseId/case visit count start date
                sqlStr = "SELECT   a.appointment_id, c.visits_allowed, p.first_name, p.last_name FROM cases c, appointments a, " +
                         "patient p " +
                         "WHERE a.case_id = c.case_id and p.patient_id=c.patient_id and " +
                         "c.case_id= " + caseId.ToString()

                If (strCaseStartDt <> "" And strCaseStartDt <> "0001-01-01") Then
                    sqlStr = sqlStr + " and a.start_dt >= '" + strCaseStartDt + "'"
                End If

            End If

            If (sqlStr <> "") Then

                thisReader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, sqlStr)
                Dim boolHasVisitsAllowed As Boolean = False

                ' Each joined row counts as one use. visits_allowed is the same on every row
                ' because a single case is joined. With no rows, intAllowed stays 0 and no message
                ' is shown.
                Do While thisReader.Read
                    intUsed = intUsed + 1

                    intAllowed = swglobals.smallintNullToEmpty(thisReader("visits_allowed"))
                    strPatientName = swglobals.sNullToEmpty(thisReader("first_name")) + " " + swglobals.sNullToEmpty(thisReader("last_name"))
                    boolHasVisitsAllowed = True


                Loop
                thisReader.Close()

                If gVisitsLeftCountBy = "Visits" Then
                    ' In Visits mode the visit being recorded is counted as well. For example,
                    ' with 10 allowed and 8 existing visits, used becomes 9 and left becomes 1,
                    ' which is reported if the threshold is at least 1. In Appointments mode, 10
                    ' allowed with 10 appointments gives 0 left and the no-visits-left message.
                    intUsed = intUsed + 1  'should be counting this visit too
                End If

                intLeft = intAllowed - intUsed
                ' A case whose visits_allowed is 0 never produces a message, whatever the count.
                If intAllowed > 0 Then

                    Dim strMessage As String = ""
                    If intLeft <= 0 Then
                        strMessage = "This patient does not have any visits left for the case selected."
                    ElseIf intLeft <= gVisitsLeftThreshold Then
                        strMessage = "This patient has only " + intLeft.ToString() + " visits left for the selected case."
                    End If

                    If (strMessage <> "") Then

                        MessageBox.Show(strMessage, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                End If

            End If

        Catch ex As Exception
            MessageBox.Show("Visit Information Error! Failed to retrieve patient visit information.")
            Exit Sub
        Finally
            ' The reader may already be closed by the normal path; closing it again here covers
            ' exits caused by an exception.
            If thisReader IsNot Nothing Then
                thisReader.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the check-in date falls strictly after the case's ins_thru_dt; a null
    ''' thru date means not expired. The date is turned into short-date text and back with CDate,
    ''' both in the current culture, which drops its time. For example, a check-in late on the thru
    ''' date itself gives False, and any time on the next day gives True. Exceptions are swallowed
    ''' and return False.
    ''' </summary>
    Public Shared Function IsInsuranceBenefitsExpired(caseId As Integer, checkInDate As DateTime) As Boolean
        Dim boolInsExpired As Boolean = False
        Dim thisReader As SqlClient.SqlDataReader = Nothing
        Dim strThruDt As String = ""
        Try
            Dim sqlStr As String = "select c.ins_thru_dt from cases c where c.case_id = " + caseId.ToString

            thisReader = dbHelper.ExecuteReader(swglobals.gDBConnection1, CommandType.Text, sqlStr)

            Do While thisReader.Read

                If thisReader.IsDBNull(0) = False Then
                    Dim thruDt As DateTime = swglobals.dtNullToEmpty(thisReader("ins_thru_dt"))
                    strThruDt = thruDt.ToShortDateString

                End If
            Loop
            thisReader.Close()

            If strThruDt <> "" Then
                If checkInDate.Date > CDate(strThruDt) Then
                    boolInsExpired = True
                End If
            End If

        Catch ex As Exception
        Finally
            If (thisReader IsNot Nothing) Then
                thisReader.Close()
            End If
        End Try
        Return boolInsExpired
    End Function

End Class
