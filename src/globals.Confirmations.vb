' Sends SMS appointment-confirmation requests, records the yes or no replies, sends birthday
' texts, and declares the data structures used elsewhere in the class.
' SendTwilioConfirmationRequest and GetConfirmationRequestResponse share the confirmation_request
' table as a small state machine. A row starts with a NULL status. It becomes 'waiting' when its
' text is sent, or 'queued' while another request to the same patient or mobile is waiting. A
' reply marks the waiting row 'complete' and resets that mobile's queued rows to NULL so the next
' send run can pick one. Each of the two methods raises its own global running flag and clears it
' in Finally. SendOffBirthdayTexts stamps bday_txt_sent_dt so each patient gets at most one
' birthday text per calendar year.
Imports System.Data.SqlClient
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals.swglobals
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Math
Imports C1.Win.C1Schedule
Imports Newtonsoft.Json

Partial Public Class globals

    ''' <summary>
    ''' Returns bError, which stays False in the shown code, so a normal run and a logged exception
    ''' both return False.
    ''' </summary>
    Public Shared Function SendTwilioConfirmationRequest(ByRef tConn As SqlConnection) As Boolean

        Try
            ' Cleared in the Finally block, so the flag drops even when an exception escapes.
            gSendConfirmationTextIsRunning = True
            Dim sqlstring As String, bError As Boolean
            bError = False

            ' Create new Twilio object with your 'Account SID' and 'Auth Token'
            Dim twilioClient As New Twilio(gTwilioAccountSID, gTwilioAuthToken)
            Dim twilioConfirmationRequests As New List(Of Twilio.ConfirmationRequest)
            ' Mobile numbers already picked in this run, so at most one request per number is
            ' collected per call.
            Dim arlPhoneNumbers As New ArrayList
            ' Local time formatted with the universal sortable pattern, with the trailing Z
            ' dropped by Substring(0, 19), giving a string SQL Server can compare with appt_date.
            Dim dtNow = Now.ToString("u").Substring(0, 19)
            Dim thisConfirmationRequest As Twilio.ConfirmationRequest
            arlPhoneNumbers.Clear()
            sqlstring = "SELECT "
            sqlstring += "cr.patient_id, cr.appointment_id, cr.request_sent, cr.response_received, cr.response, cr.request_msg "
            sqlstring += ",cr.create_dt, cr.response_dt, cr.mobile, cr.appt_date, cr.request_status "
            sqlstring += "FROM "
            sqlstring += "confirmation_request cr "
            ' Only unsent rows with no status for future appointments qualify, so rows marked
            ' 'queued' are skipped until reply processing resets them to NULL.
            sqlstring += "WHERE cr.request_sent = 0 and cr.request_status is NULL and cr.appt_date > '" & dtNow & "' "
            ' Because rows arrive in appointment_id order, the lowest pending appointment_id for a
            ' mobile is the one sent; its later rows are set to 'queued' below.
            sqlstring += "order by cr.appointment_id "
            Dim dr As SqlDataReader = dbHelper.ExecuteReader(tConn, CommandType.Text, sqlstring)


            While dr.Read()
                ' Rows whose patient_id is NULL are skipped.
                If Not dr.IsDBNull(0) Then
                    ' The first row for each mobile wins, and later rows with the same number stay
                    ' untouched in this loop.
                    If Not arlPhoneNumbers.Contains(sNullToEmpty(dr("mobile"))) Then
                        'Get values.
                        Dim iPatientId As Integer
                        iPatientId = intNullToEmpty(dr("patient_id"))
                        ' Ids are kept as strings because they are concatenated straight into the
                        ' UPDATE statements below.
                        thisConfirmationRequest.patient_id = iPatientId.ToString
                        Dim iApptId As Integer
                        iApptId = intNullToEmpty(dr("appointment_id"))
                        thisConfirmationRequest.appointment_id = iApptId.ToString
                        Dim bRequestSent As Boolean
                        bRequestSent = booleanNullToEmpty(dr("request_sent"))
                        thisConfirmationRequest.request_sent = bRequestSent.ToString
                        Dim bResponseReceived As Boolean
                        bResponseReceived = booleanNullToEmpty(dr("response_received"))
                        thisConfirmationRequest.response_received = bResponseReceived.ToString
                        thisConfirmationRequest.response = sNullToEmpty(dr("response"))
                        thisConfirmationRequest.request_msg = sNullToEmpty(dr("request_msg"))
                        thisConfirmationRequest.create_dt = dtNullToEmpty(dr("create_dt")).ToString
                        thisConfirmationRequest.response_dt = dtNullToEmpty(dr("response_dt")).ToString
                        thisConfirmationRequest.mobile = sNullToEmpty(dr("mobile"))
                        thisConfirmationRequest.appt_date = dtNullToEmpty(dr("appt_date")).ToString
                        thisConfirmationRequest.request_status = sNullToEmpty(dr("request_status"))

                        twilioConfirmationRequests.Add(thisConfirmationRequest)
                        arlPhoneNumbers.Add(sNullToEmpty(dr("mobile")))
                    End If

                End If

            End While
            dr.Close()

            'Send off the twilio messages
            For Each twMessage In twilioConfirmationRequests
                ' The send result is not checked, so the status updates below run for every
                ' collected request.
                twilioClient.SendMessage(twMessage.mobile, twMessage.request_msg, gTwilioNumber, "", 0, 0, DateTime.MinValue, "", "", "")

                ' Each request has its own Try, so a failed update is written to the console and
                ' the loop continues with the next message.
                Try
                    ' Marks the sent row as sent and 'waiting'. It must run first: it sets
                    ' request_sent to 1, which keeps the third statement from changing this row to
                    ' 'queued'.
                    sqlstring = "UPDATE confirmation_request SET request_sent = 1, request_status = 'waiting' WHERE patient_id = " & twMessage.patient_id.ToString & " AND appointment_id = " & twMessage.appointment_id.ToString & "AND (request_status <> 'complete' or request_status is null) AND request_sent = 0 and appt_date > '" & dtNow & "' ; "
                    ' Any other pending appointment for the same patient becomes 'queued', which
                    ' hides it from the SELECT above while a reply is awaited.
                    sqlstring += "UPDATE confirmation_request SET request_status = 'queued' WHERE patient_id = " & twMessage.patient_id.ToString & " AND appointment_id <> " & twMessage.appointment_id.ToString & " AND (request_status <> 'complete' or request_status is null) AND request_sent = 0 and appt_date > '" & dtNow & "' ; "
                    ' Pending rows for the same number are queued too, which also covers other
                    ' patients who share that phone.
                    sqlstring += "UPDATE confirmation_request SET request_status = 'queued' WHERE mobile = '" & twMessage.mobile.Replace("'", "''") & "' AND (request_status <> 'complete' or request_status is null) AND request_sent = 0 and appt_date > '" & dtNow & "' ; "
                    dbHelper.ExecuteNonQuery(tConn, CommandType.Text, sqlstring)
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try

            Next


            SendTwilioConfirmationRequest = bError

        Catch ex As Exception
            ' Failures outside the per-message Try are logged to file and end the run.
            LogErrorToFile(ex.ToString)
        Finally
            gSendConfirmationTextIsRunning = False
        End Try

    End Function

    ''' <summary>
    ''' Reads patient SMS replies to waiting requests, reduces each one to yes or no where possible,
    ''' and completes the matching requests. Like the send method, it returns False both after a
    ''' normal run and after a logged exception.
    ''' </summary>
    Public Shared Function GetConfirmationRequestResponse(ByRef tConn As SqlConnection) As Boolean

        Try
            gGetConfirmationRepliesIsRunning = True
            Dim bError As Boolean = False
            Dim sqlstring As String = ""
            Dim twilioMessage As New Twilio.ConfirmationRequestResponse
            Dim twilioConfirmationRequestResponses As New List(Of Twilio.ConfirmationRequestResponse)
            Dim dtNow = Now.ToString("u").Substring(0, 19)
            ' The mobile is read from the patient record (mobile_phone_1), not from
            ' confirmation_request, and is cleaned below before it is matched.
            sqlstring = "SELECT sms.msg_content as response, p.mobile_phone_1 as mobile, sms.msg_id "
            sqlstring += "FROM dbo.sms_reply_receipt sms "
            sqlstring += "INNER JOIN patient p on sms.patient_id = p.patient_id "
            ' Only messages sent after the request row was created can count as its reply.
            sqlstring += "INNER JOIN confirmation_request cr on p.patient_id = cr.patient_id and sms.message_sent_dt > cr.create_dt "
            sqlstring += "WHERE sms.status = 'reply' AND cr.request_status = 'waiting' and cr.appt_date > '" & dtNow & "' "
            ' A reply whose msg_id is already stored on a request row for that patient was handled
            ' earlier, so it is excluded here.
            sqlstring += "and not exists( select * from confirmation_request cr2 where sms.msg_id =  cr2.msg_id and sms.patient_id = cr2.patient_id) "

            Dim dr As SqlDataReader = dbHelper.ExecuteReader(tConn, CommandType.Text, sqlstring)

            While dr.Read()
                ' Rows with NULL message content are ignored.
                If Not dr.IsDBNull(0) Then
                    twilioMessage.response = sNullToEmpty(dr("response"))
                    ' Spaces, periods and exclamation marks are removed, so "Yes !" becomes "Yes".
                    ' This cleaned text is also what gets saved as the response.
                    Dim cleanBody As String = twilioMessage.response.Replace(" ", "")
                    cleanBody = cleanBody.Replace(".", "")
                    cleanBody = cleanBody.Replace("!", "")
                    twilioMessage.mobile = sNullToEmpty(dr("mobile"))
                    Dim iMsgId As Integer
                    iMsgId = intNullToEmpty(dr("msg_id"))
                    twilioMessage.msg_id = iMsgId.ToString
                    twilioMessage.response = cleanBody
                    twilioConfirmationRequestResponses.Add(twilioMessage)
                End If
            End While
            dr.Close()

            Dim shortReply As String
            For Each thisResponse In twilioConfirmationRequestResponses
                shortReply = ""
                Dim reply As String = thisResponse.response
                ' An empty reply keeps reply as "" and never matches yes or no.
                If reply.Length > 0 Then
                    reply = reply.Trim
                    shortReply = reply

                    ' Common affirmatives in any letter case become "yes", for example "Yeah" or
                    ' "SI".
                    If reply.ToLower = "yes" Or reply.ToLower = "yea" Or reply.ToLower = "yeah" Or reply.ToLower = "y" Or reply.ToLower = "ok" Or reply.ToLower = "okay" Or reply.ToLower = "yep" Or reply.ToLower = "yup" Or reply.ToLower = "sure" Or reply.ToLower = "si" Or reply.ToLower = "can" Or reply.ToLower = "ja" Then reply = "yes"
                    If reply.ToLower = "no" Or reply.ToLower = "nay" Or reply.ToLower = "nah" Or reply.ToLower = "n" Or reply.ToLower = "can't" Or reply.ToLower = "cant" Or reply.ToLower = "not" Or reply.ToLower = "nee" Then reply = "no"
                    'Added code to look for "yes, not ect
                    If reply <> "" And (reply.Length = 4 Or reply.Length = 3) Then
                        shortReply = reply
                        If shortReply.Length = 4 Then
                            shortReply = shortReply.Substring(0, 3)
                            If shortReply.ToLower = "yes" Then reply = "yes"
                        ElseIf shortReply.Length = 3 Then
                            shortReply = shortReply.Substring(0, 2)
                            If shortReply.ToLower = "no" Then reply = "no"
                        End If
                    End If
                End If


                ' Replies that are neither yes nor no update nothing. Their msg_id is not stored,
                ' so they are read again on later runs while the request stays waiting.
                If reply = "yes" Or reply = "no" Then
                    ' Formatting characters are stripped so the patient's number can equal
                    ' confirmation_request.mobile by exact string comparison.
                    thisResponse.mobile = thisResponse.mobile.Replace(" ", "")
                    thisResponse.mobile = thisResponse.mobile.Replace("(", "")
                    thisResponse.mobile = thisResponse.mobile.Replace(")", "")
                    thisResponse.mobile = thisResponse.mobile.Replace("-", "")

                    ' Completes every waiting future request for this mobile. Storing msg_id here
                    ' is what keeps the reply out of later runs through the NOT EXISTS clause
                    ' above.
                    sqlstring = "UPDATE confirmation_request SET msg_id = " & thisResponse.msg_id.ToString & ", response_received = 1, request_status = 'complete', response = '" & thisResponse.response.Replace("'", "''") & "', response_dt = dbo.offsetdate(" & gTimeOffset.ToString & ") "
                    sqlstring += "WHERE mobile = '" & thisResponse.mobile.Replace("'", "''") & "' and request_status = 'waiting' and appt_date > '" & dtNow & "' ; "

                    ' Queued rows for the same mobile go back to a NULL status, so the next
                    ' SendTwilioConfirmationRequest run sends the lowest pending appointment.
                    sqlstring += "UPDATE cr SET request_status = NULL "
                    sqlstring += "FROM confirmation_request cr "
                    sqlstring += "WHERE cr.request_sent = 0 AND cr.request_status = 'queued' And cr.mobile = '" & thisResponse.mobile.Replace("'", "''") & "' and cr.appt_date > '" & dtNow & "' "

                    dbHelper.ExecuteNonQuery(tConn, CommandType.Text, sqlstring)

                End If
            Next

            GetConfirmationRequestResponse = bError

        Catch ex As Exception
            LogErrorToFile(ex.ToString)
        Finally
            gGetConfirmationRepliesIsRunning = False
        End Try

    End Function

    ''' <summary>
    ''' Chooses patients by the mode in gSendOffBirthdayTextsOn, fills the birthday template for
    ''' each one with a mobile number, texts them, and stamps the send date when the send reports
    ''' success.
    ''' </summary>
    Public Shared Sub SendOffBirthdayTexts(ByRef tConn As SqlConnection)

        ' An empty setting turns birthday texts off.
        If gSendOffBirthdayTextsOn = "" Then Exit Sub

        Dim sqlstring As String = ""
        Dim arlContacts As New ArrayList
        Dim sBody As String = ""
        Dim sSubject As String = ""
        arlContacts.Clear()

        ' Monthly mode: active patients who have not opted out, who were born in the current
        ' month, and who have not had a text this year.
        If gSendOffBirthdayTextsOn = "Beginning Of The Month" Then
            'on the first of the month
            'look at all patients with bdates that are in this month, which have not already gotten the reminders.

            sqlstring = "SELECT a.reminder_pref, a.email_address, a.mobile_phone_1, a.first_name, a.last_name, a.title, a.patient_id "
            sqlstring += " FROM patient a  "
            sqlstring += " WHERE (a.reminder_pref is null or a.reminder_pref != 'None') "
            sqlstring += " and (a.status is null or a.status = 'Active') "

            sqlstring += " and month(a.date_of_birth) = " & (Today.Month).ToString
            ' A stamp from an earlier year, or no stamp, allows a text, which limits each patient
            ' to one text per calendar year.
            sqlstring += " and (a.bday_txt_sent_dt is null or year(a.bday_txt_sent_dt) < " & Today.Year.ToString & ") "
        ElseIf gSendOffBirthdayTextsOn = "5 Days Before Birthday" Then
            'look at all patients with bdates with the bday that are within the next 5 days, 

            sqlstring = "SELECT a.reminder_pref, a.email_address, a.mobile_phone_1, a.first_name, a.last_name, a.title, a.patient_id "
            sqlstring += " FROM patient a  "
            sqlstring += " WHERE (a.reminder_pref is null or a.reminder_pref != 'None') "
            sqlstring += " and (a.status is null or a.status = 'Active') "

            sqlstring += " and (a.bday_txt_sent_dt is null or year(a.bday_txt_sent_dt) < " & Today.Year.ToString & ") "

            sqlstring += " and ("
            ' Age in whole years is estimated as days divided by 365.25 and floored. A birthday
            ' lies in the window when the age at tomorrow plus 5 days is one more than today's
            ' age. For example, 3650 days today gives 9, and 3656 days gives 10, so the patient is
            ' selected.
            sqlstring += " 1 = (FLOOR(DATEDIFF(dd,a.date_of_birth, CONVERT(datetime,'" & Today.AddDays(1).ToString("u").Substring(0, 10) & "')+5) / 365.25))"
            sqlstring += " - "
            sqlstring += " (FLOOR(DATEDIFF(dd,a.date_of_birth, CONVERT(datetime,'" & Today.ToString("u").Substring(0, 10) & "')) / 365.25)) "
            sqlstring += " )"
        ElseIf gSendOffBirthdayTextsOn = "On Birthday" Then

            sqlstring = "SELECT a.reminder_pref, a.email_address, a.mobile_phone_1, a.first_name, a.last_name, a.title, a.patient_id "
            sqlstring += " FROM patient a  "
            sqlstring += " WHERE (a.reminder_pref is null or a.reminder_pref != 'None') "
            sqlstring += " and (a.status is null or a.status = 'Active') "

            sqlstring += " and (a.bday_txt_sent_dt is null or year(a.bday_txt_sent_dt) < " & Today.Year.ToString & ") "

            sqlstring += " and ("
            ' Same age comparison over a window from 5 days ago to tomorrow. For example, 3653
            ' days today gives 3648 days at today minus 5, which floors to 9, and 3654 days at
            ' tomorrow, which floors to 10, so a birthday in that window is selected. The yearly
            ' stamp stops repeats.
            sqlstring += " 1 = (FLOOR(DATEDIFF(dd,a.date_of_birth, CONVERT(datetime,'" & Today.AddDays(1).ToString("u").Substring(0, 10) & "')) / 365.25)) "
            sqlstring += " - "
            sqlstring += " (FLOOR(DATEDIFF(dd,a.date_of_birth, CONVERT(datetime,'" & Today.ToString("u").Substring(0, 10) & "')-5) / 365.25)) "
            sqlstring += " )"
        End If

        Dim dr As SqlDataReader = dbHelper.ExecuteReader(tConn, CommandType.Text, sqlstring)
        While dr.Read
            Dim thisEntry As New BdayContact

            'Phone number without formatting characters.
            thisEntry.MobilePhone = sNullToEmpty(dr("mobile_phone_1")).Replace("(", "").Replace(")", "").Replace("-", "").Replace(" ", "").Replace("_", "")
            ' Patients without a usable mobile number are skipped whatever their reminder
            ' preference is.
            If Not thisEntry.MobilePhone = "" Then
                thisEntry.PatientId = intNullToEmpty(dr("patient_id"))
                thisEntry.ReminderPref = sNullToEmpty(dr("reminder_pref"))
                thisEntry.Email = sNullToEmpty(dr("email_address"))
                thisEntry.FirstName = sNullToEmpty(dr("first_name"))
                thisEntry.LastName = sNullToEmpty(dr("last_name"))
                thisEntry.Title = sNullToEmpty(dr("title"))

                arlContacts.Add(thisEntry)

            End If

        End While
        dr.Close()

        ' Each contact has its own Try with an empty Catch, so a failure for one patient is
        ' dropped silently and the loop goes on.
        For Each thisContact As BdayContact In arlContacts
            Try

                ' The templates are reloaded from the globals for every contact, so the
                ' placeholders are filled fresh each time.
                sBody = gBirthdayMsg
                sSubject = gBirthdaySubject

                'fill in the fields
                sSubject = sSubject.Replace("<FirstName>", thisContact.FirstName)
                sSubject = sSubject.Replace("<FirstLastName>", thisContact.FirstName & " " & thisContact.LastName)
                sSubject = sSubject.Replace("<TitleLastName>", thisContact.Title & " " & thisContact.LastName)

                sBody = sBody.Replace("<FirstName>", thisContact.FirstName)
                sBody = sBody.Replace("<FirstLastName>", thisContact.FirstName & " " & thisContact.LastName)
                sBody = sBody.Replace("<TitleLastName>", thisContact.Title & " " & thisContact.LastName)

                ' Only the Boolean result of the send decides whether the patient is stamped as
                ' texted.
                Dim bSent As Boolean = SendTwilioMessage(thisContact.PatientId, 0, gTwilioNumber, thisContact.MobilePhone, sSubject, sBody, False, DateTime.MinValue, "", "", "")

                If bSent = True Then
                    ' The stamp uses the database offsetdate with gTimeOffset. Patients whose send
                    ' failed stay unstamped and qualify again on the next run.
                    sqlstring = "update patient set bday_txt_sent_dt = dbo.offsetdate(" & gTimeOffset.ToString & ") where patient_id = " & thisContact.PatientId.ToString
                    dbHelper.ExecuteNonQuery(tConn, CommandType.Text, sqlstring)
                End If

            Catch ex As Exception

            End Try

        Next


    End Sub

    ''' <summary>
    ''' Alternative insured and plan values carried inside FormFieldProps.AltValues. Sex and
    ''' second-plan answers are stored as paired strings.
    ''' </summary>
    Public Structure AltValues
        Public InsuredName As String
        Public InsuredAddress1 As String
        Public InsuredAddress2 As String
        Public InsuredCity As String
        Public InsuredState As String
        Public InsuredZipCode As String
        Public InsuredPhone As String
        Public InsuredBirthMonth As String
        Public InsuredBirthDay As String
        Public InsuredBirthYear As String
        Public InsuredPolicyNumber As String
        Public InsuredGroupNumber As String
        Public InsuredSexFemale As String
        Public InsuredSexMale As String
        Public InsurancePlanName As String
        Public SecondInsurancePlanYes As String
        Public SecondInsurancePlanNo As String
        Public OtherInsuredName As String
        Public OtherInsuredPolicyNumber As String
        Public OtherInsurancePlanName As String
    End Structure

    ''' <summary>
    ''' Tells which claim path, electronic or paper, a caller came from.
    ''' </summary>
    Public Enum CalledFrom As Integer
        EFileClaims = 0
        PaperClaims = 1
    End Enum

    ''' <summary>
    ''' Describes one form field: its text, id, a start row and column with maximum rows and
    ''' columns, its page, related payment ids, drug details and alternative insured values.
    ''' </summary>
    Public Structure FormFieldProps
        Public Text As String
        Public Name As String
        Public FieldId As Integer
        Public StartRowPos As Integer
        Public MaxRows As Integer
        Public StartColPos As Integer
        Public MaxCols As Integer
        Public PaymentId As Integer
        Public PaymentDetailId As Integer
        Public Page As Integer
        Public DrugCode As String
        Public DrugQuantity As String
        Public DrugMeasurement As String
        Public DrugBillingUnits As String
        Public AltValues As AltValues
    End Structure

    ''' <summary>
    ''' Scheduler alert kinds, where 0 means no alert.
    ''' </summary>
    Public Enum SchedulerAlertTypeEnum As Integer
        None = 0
        AlertCheckIn = 1
        AlertCheckOut = 2
        AlertOnBookedAppointment = 3
    End Enum

    ''' <summary>
    ''' A provider id and email paired with a flag that says whether syncing is allowed.
    ''' </summary>
    Public Structure SyncProvider
        Public ProviderId As Integer
        Public Email As String
        Public bCanSync As Boolean
    End Structure

    ''' <summary>
    ''' One birthday recipient as filled by SendOffBirthdayTexts, with MobilePhone already stripped
    ''' of brackets, dashes, spaces and underscores.
    ''' </summary>
    Public Structure BdayContact
        Public PatientId As Integer
        Public ReminderPref As String
        Public Email As String
        Public MobilePhone As String
        Public FirstName As String
        Public LastName As String
        Public Title As String
    End Structure

    ''' <summary>
    ''' A patient and case id with name parts and a combined display name.
    ''' </summary>
    Public Structure FamilyMember
        Public PatientId As Integer
        Public CaseId As Integer
        Public FirstName As String
        Public LastName As String
        Public PatientName As String
    End Structure


    ''' <summary>
    ''' Up to four group code, reason code and amount slots for one adjudication, plus the charge
    ''' and a linked patient payment.
    ''' </summary>
    Public Structure StructPaymentDetails
        Public AdjudicationDate As DateTime
        Public GroupCode1 As String
        Public ReasonCode1 As String
        Public Amount1 As Decimal
        Public GroupCode2 As String
        Public ReasonCode2 As String
        Public Amount2 As Decimal
        Public GroupCode3 As String
        Public ReasonCode3 As String
        Public Amount3 As Decimal
        Public GroupCode4 As String
        Public ReasonCode4 As String
        Public Amount4 As Decimal
        Public ChargeAmt As Decimal
        Public PatientPayment_PaymentId As Integer
        Public PatientPayment_DetailId As Integer
        Public PatientPayment_Amount As Decimal
    End Structure

    ''' <summary>
    ''' Membership visit counts, allowed and remaining, with a description.
    ''' </summary>
    Public Structure StructMembership
        Public VisitsLeft As Integer
        Public Description As String
        Public VisitsAllowed As Integer
    End Structure

    ''' <summary>
    ''' An insurance with its claims-sent markers and clearinghouse id.
    ''' </summary>
    Public Structure StructInsurances
        Public InsuranceId As Integer
        Public Name As String
        Public ClaimsSent As String
        Public NonPrimaryClaimsSent As String
        Public ClearinghouseId As Integer
    End Structure

    ''' <summary>
    ''' Per-appointment details such as contact, confirmation and reminder state, room, and
    ''' check-in, care-start and check-out times.
    ''' </summary>
    Public Structure StructAppointmentDetails
        Public PaymentId As Integer
        Public Phone As String
        Public ConfirmedStatus As String
        Public ExternalId As String
        Public PatientGeneralNote As String
        Public ReminderSent As String
        Public OfficeId As Integer
        Public PatientId As Integer
        Public CaseId As Integer
        Public DateOfBirth As DateTime
        Public RoomAssignment As String
        Public CreditCardOnFile As String
        Public SMSStatus As String
        Public CheckInTime As DateTime
        Public CareStartTime As DateTime
        Public CheckOutTime As DateTime
    End Structure

End Class
