Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals.swglobals
''' <summary>
''' Wraps the Twilio REST Messages API and a companion confirmation web app. It sends texts, polls
''' inbound replies and delivery outcomes into sms_reply_receipt, and round-trips appointment
''' confirmations. Each public routine catches its own exceptions into LastErrorString instead of
''' raising them, except the Encrypt and Decrypt web calls.
''' </summary>
Public Class Twilio
    ''' <summary>
    ''' Used both as a path segment of every Messages URL and as the user half of the Basic
    ''' Authorization header.
    ''' </summary>
    Private AccountSID As String
    ''' <summary>
    ''' Paired with AccountSID as "sid:token", then Base64-encoded for Basic authentication on every
    ''' Twilio request.
    ''' </summary>
    Private AuthToken As String
    ''' <summary>
    ''' Written by catch blocks across the class and never cleared, so it holds the most recent
    ''' failure from any method rather than from the last call.
    ''' </summary>
    Public LastErrorString As String

    Public Sub New(psAccountSID As String, psAuthToken As String)
        AccountSID = psAccountSID
        AuthToken = psAuthToken
    End Sub
    ''' <summary>
    ''' Checks the credentials by listing today's inbound messages in validation-only mode, so
    ''' nothing is written to the database. The Boolean is converted to the declared String return,
    ''' giving "True" or "False". Any failure inside GetDeliveryReceipts is swallowed there and
    ''' leaves the result False.
    ''' </summary>
    Public Function ValidateUserPass() As String
        Dim bResult As Boolean = False
        Dim sResult As String = ""
        Try
            bResult = Me.GetDeliveryReceipts(gTwilioNumber, Today.ToString("yyyy-MM-dd"), True)

        Catch ex As Exception
            LastErrorString = ex.ToString & ". Result: " & sResult
        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Posts one outbound SMS and returns True only when Twilio answered with a body whose
    ''' error_code is empty. No return type is declared, so the Boolean comes back as Object. Of the
    ''' optional arguments, only reference is read, and only for debug logging.
    ''' </summary>
    Public Function SendMessage(ByVal number As String, ByVal message As String, TwilioNo As String, Optional reference As String = "", Optional ByVal PatientID As Integer = 0, Optional ByVal ApptID As Integer = 0, Optional ByVal ApptTime As DateTime = Nothing, Optional ByVal OfficeNumber As String = "", Optional PatientName As String = "", Optional OfficeName As String = "")
        Dim bResult As Boolean = False
        Dim oTwilioJson As Twilio_JSON_OBJ
        Dim strParameters As String = ""
        Dim sResult As String = ""
        Dim sRequestUrl As String
        Dim sAppConfirmationMsg As String = ""


        ' Posting to the account's Messages.json collection creates a new message. The response is
        ' the created message resource as JSON.
        sRequestUrl = "https://api.twilio.com/2010-04-01/Accounts/" & AccountSID & "/Messages.json"

        sAppConfirmationMsg = ""
        ' number must be the ten-digit national number, because "+1" is prefixed here. The body is
        ' percent-escaped so that "&" or "=" in the text cannot split the form fields. The
        ' appended confirmation text is empty, so the body always ends in an escaped space.
        strParameters = "To=+1" & number & "&Body=" & Uri.EscapeDataString(message & " " & sAppConfirmationMsg)
        ' With no sending number, From and MessagingServiceSid are both omitted and Twilio must
        ' infer the sender.
        If TwilioNo <> "" Then
            strParameters &= "&From=+1" & TwilioNo & "&MessagingServiceSid=YOUR_MESSAGING_SERVICE_SID"
        End If
        Try
            ' Both globals must be set for the trace lines to be written.
            If gLogEmailTextReminders And gSystemDebugLevel Then
                LogErrorToFile("Twilio.SendMessage...")
                LogErrorToFile("From: " & TwilioNo)
                LogErrorToFile("To: " & number)
            End If
            ' LastErrorString is passed as the ByRef error slot, so a transport failure's text
            ' lands there directly, and sResult comes back as "".
            sResult = getPostResponse(sRequestUrl, strParameters, LastErrorString)
            If gLogEmailTextReminders And gSystemDebugLevel Then
                LogErrorToFile("Executed SendMessage...")
            End If
            If sResult <> "" Then
                LogErrorToFile("Formatting response...")
                oTwilioJson = JsonConvert.DeserializeObject(Of Twilio_JSON_OBJ)(sResult)
            End If

            ' In VB, a String compared to Nothing is also True for "", so both an absent and an
            ' empty error_code count as success.
            If sResult <> "" AndAlso oTwilioJson.error_code = Nothing Then
                bResult = True
                If gLogEmailTextReminders And gSystemDebugLevel Then
                    LogErrorToFile("Success For Reference: " & reference & "...")
                    LogErrorToFile("To: " & number & "...")
                End If
            End If

        Catch ex As Exception
            ' Parse failures also end up here, and bResult stays False.
            LastErrorString = ex.ToString & ". Result: " & sResult
        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Fetches messages sent to TwilioNo on or after datesent and stores each text reply once per
    ''' patient and creation time. Yes or no answers also update the matched appointment's
    ''' sms_status.
    ''' </summary>
    Public Sub GetMessagesFromTwilio(TwilioNo As String, Optional datesent As String = "")
        Dim oTwilioJson As Twilio_JSON_OBJ
        Dim sDate As String
        Dim strParameters As String = ""
        Dim sResult As String = ""
        Dim sRequestUrl As String
        Dim sSqlQuery As String = ""
        sRequestUrl = "https://api.twilio.com/2010-04-01/Accounts/" & AccountSID & "/Messages.json?"

        Dim oConnection As New SqlConnection

        strParameters = ""
        ' Without datesent the query string stays empty, so the URL ends in a bare "?" and no To
        ' or date filter is sent.
        If datesent <> "" Then
            strParameters &= "To=+1" & TwilioNo & "&DateSent>=" & datesent
        End If
        Try
            If gSystemDebugLevel Then
                LogErrorToFile("Twilio: Before GetMessagesFromTwilio")
                LogErrorToFile("Parameters:" & strParameters)
            End If
            ' The Boolean result is ignored. On failure sResult holds error text rather than JSON,
            ' so deserializing it throws and the catch records it.
            getResponse(sRequestUrl, strParameters, sResult)
            If sResult <> "" Then
                oTwilioJson = JsonConvert.DeserializeObject(Of Twilio_JSON_OBJ)(sResult)
            End If

            ' If the response had no messages array, Messages is Nothing and this line throws into
            ' the catch.
            If oTwilioJson.Messages.Length > 0 Then

                ' Cloning the shared global connection gives this loop its own connection. The
                ' Finally closes and disposes only the clone.
                oConnection = CType(gDBConnection1, ICloneable).Clone()
                oConnection.Open()
                For Each item As Twilio.Messages In oTwilioJson.Messages
                    If item.body <> "" Then
                        Dim sConfirmation As String = ""
                        Dim sConfirmationResponse As String = ""
                        Dim sMsg As String = item.body
                        Dim iPatientId As Integer = 0
                        Dim iApptID As Integer = 0
                        Dim sMsgDateCreated As String
                        Dim dtDateTime As Date

                        ' Classification runs on the trimmed, case-insensitive text, which must
                        ' equal a listed word exactly. For example, "Yes please" matches neither
                        ' list and is stored as a reply without touching the appointment.
                        If sMsg.Length > 0 Then
                            sMsg = sMsg.Trim()
                            sConfirmationResponse = sMsg
                            If (sMsg.ToLower = "yes" Or sMsg.ToLower = "yea" Or sMsg.ToLower = "yeah" Or sMsg.ToLower = "y" Or sMsg.ToLower = "ok" Or sMsg.ToLower = "okay" Or sMsg.ToLower = "yep" Or sMsg.ToLower = "yup" Or sMsg.ToLower = "sure" Or sMsg.ToLower = "si" Or sMsg.ToLower = "can" Or sMsg.ToLower = "ja") Then
                                sConfirmation = "yes"
                            End If

                            If (sMsg.ToLower = "no" Or sMsg.ToLower = "nay" Or sMsg.ToLower = "nah" Or sMsg.ToLower = "n" Or sMsg.ToLower = "can't" Or sMsg.ToLower = "cant" Or sMsg.ToLower = "not" Or sMsg.ToLower = "nee") Then
                                sConfirmation = "no"
                            End If

                            ' This fallback runs only for unmatched three- or four-character
                            ' replies and drops the last character. For example, "Yes!" becomes
                            ' "Yes", giving yes, and "no." becomes "no", giving no.
                            If (sConfirmation = "" And (sMsg.Length = 4 Or sMsg.Length = 3)) Then
                                sConfirmationResponse = sMsg
                                If sConfirmationResponse.Length = 4 Then
                                    sConfirmationResponse = sConfirmationResponse.Substring(0, 3)
                                    If (sConfirmationResponse.ToLower = "yes") Then
                                        sConfirmation = "yes"
                                    End If
                                ElseIf sConfirmationResponse.Length = 3 Then
                                    sConfirmationResponse = sConfirmationResponse.Substring(0, 2)
                                    If (sConfirmationResponse.ToLower = "no") Then
                                        sConfirmation = "no"
                                    End If
                                End If
                            End If
                        End If

                        ' create_dt records when this poll ran, while message_sent_dt keeps
                        ' Twilio's creation time. Both use the millisecond format that the EXISTS
                        ' check compares on.
                        dtDateTime = Date.Now

                        sDate = dtDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
                        sMsgDateCreated = item.date_created.ToString("yyyy-MM-dd HH:mm:ss.fff")
                        iPatientId = 0
                        iApptID = 0
                        ' Returns 0 when no patient has this mobile. It also sets iApptID to the
                        ' appointment of a waiting, future confirmation request, when one exists.
                        iPatientId = Me.GetPatientIDByMobile(item.from, oConnection, iApptID)

                        If iPatientId <> 0 Then
                            ' The whole batch sits inside IF NOT EXISTS on patient and message
                            ' creation time. Re-polling an overlapping date window therefore
                            ' neither duplicates the row nor re-applies the status update.
                            sSqlQuery = "if NOT EXISTS (select * from sms_reply_receipt where patient_id = " & iPatientId.ToString & " and message_sent_dt ='" & sMsgDateCreated & "') "
                            sSqlQuery &= " BEGIN "
                            sSqlQuery &= " insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt, msg_content, message_sent_dt) values "
                            sSqlQuery &= " (" & iPatientId.ToString & ", " & iApptID.ToString & ",'reply', '" & sDate & "','" & FixQuotesForSql(sMsg) & "', '" & sMsgDateCreated & "') "
                            ' The appointment update runs only when the reply was classified and a
                            ' pending request supplied an appointment id.
                            If sConfirmation <> "" And iApptID > 0 Then
                                sSqlQuery = sSqlQuery & "; " & "update appointments set sms_status = '" & sConfirmation & "' where appointment_id = " & iApptID.ToString
                            End If
                            sSqlQuery &= " END "
                            If gSystemDebugLevel Then
                                LogErrorToFile("Twilio: GetMessagesFromTwilio:: Insert into sms_reply_receipt")
                                LogErrorToFile("SQL:" & sSqlQuery)
                            End If
                            dbHelper.ExecuteNonQuery(oConnection, CommandType.Text, sSqlQuery)
                        End If
                    End If

                Next


            End If
            If gSystemDebugLevel Then
                LogErrorToFile("Twilio: End GetMessagesFromTwilio")
            End If
        Catch ex As Exception
            LastErrorString = ex.ToString & ". Result: " & sResult
            ' Exit Sub still runs the Finally block, so the connection is closed on both paths.
            Exit Sub
        Finally

            oConnection.Close()

            If (oConnection IsNot Nothing) Then
                oConnection.Dispose()
                oConnection = Nothing
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Builds an unconditional insert into sms_reply_receipt with status 'reply' and create_dt set
    ''' to now. Unlike the polling path, there is no duplicate check, so calling it twice for the
    ''' same data inserts twice. msgContent passes through FixQuotesForSql before being wrapped in
    ''' single quotes.
    ''' </summary>
    Public Function CreateInsertMsgQuery(PatientID As Integer, ApptId As Integer, date_created As Date, msgContent As String) As String
        Dim sDate As String
        Dim sMsgDateCreated As String
        Dim sSqlQuery As String = ""
        sDate = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        sMsgDateCreated = date_created.ToString("yyyy-MM-dd HH:mm:ss.fff")

        sSqlQuery = "insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt, msg_content, message_sent_dt) values "
        sSqlQuery &= "(" & PatientID.ToString & ", " & ApptId.ToString & ",'reply', '" & sDate & "','" & FixQuotesForSql(msgContent) & "', '" & sMsgDateCreated & "') "

        Return sSqlQuery
    End Function
    ''' <summary>
    ''' Thin entry point that forwards unchanged to GetMessagesFromTwilio.
    ''' </summary>
    Public Sub GetMessages(TwilioNo As String, Optional datesent As String = "")
        GetMessagesFromTwilio(TwilioNo, datesent)


    End Sub
    ''' <summary>
    ''' Pulls confirmation answers collected by the web app for TwilioNo. Each answer is an
    ''' encrypted ApptData record; it is decrypted, parsed and stored as a reply row whose content
    ''' is "Yes" or "No".
    ''' </summary>
    Public Sub GetConfirmationResponsesFromWebApp(TwilioNo As String)
        Dim strParameters As String = "twilionumber=" & TwilioNo
        Dim sResult As String = ""
        Dim sRequestUrl As String = "http://www.appointments.example/ApptConfirmation/home/GetApptResponses?" & strParameters

        Dim client As New System.Net.WebClient
        Dim oConnection As New SqlConnection
        oConnection = CType(gDBConnection1, ICloneable).Clone()
        Try
            ' Any WebException, including a 404, is rethrown after inspection. Since this download
            ' sits outside the later Try, the caller sees the exception.
            sResult = client.DownloadString(New Uri(sRequestUrl))
        Catch ex As System.Net.WebException

            If ex.Status = System.Net.WebExceptionStatus.ProtocolError AndAlso ex.Response IsNot Nothing Then
                Dim resp = DirectCast(ex.Response, System.Net.HttpWebResponse)
                If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then
                    ' HTTP 404 
                End If
            End If

            Throw
        End Try

        ' These replacements undo a JSON payload that was serialized as a string. For example,
        ' "{\"ApptDataString\":[...]}" becomes {"ApptDataString":[...]}, which then deserializes
        ' into Responses.
        sResult = sResult.Replace("\" & """", """")
        sResult = sResult.Replace("\\r\\n", "\r\n")
        sResult = sResult.Replace("""" & "{", "{")
        sResult = sResult.Replace("}" & """", "}")

        Dim sSqlQuery As String = ""
        Dim sConfirmation As String = ""
        Try
            Dim ApptResponses As Responses = JsonConvert.DeserializeObject(Of Responses)(sResult)
            oConnection.Open()

            ' Each item is handled in its own Try, so one undecryptable or malformed entry is
            ' logged and skipped without stopping the rest.
            For Each item As String In ApptResponses.ApptDataString
                Dim ApptDataItem As ApptData = New ApptData()
                Dim sItemDecrypted As String = ""
                Dim oEncrypt As New melralin.solutions.globals.Encrypt

                sSqlQuery = ""
                ' The default is "No", so only a record with confirm = True is stored as "Yes".
                sConfirmation = "No"
                Try

                    sItemDecrypted = Me.Decrypt(item)
                    ApptDataItem = JsonConvert.DeserializeObject(Of ApptData)(sItemDecrypted)

                    If ApptDataItem.confirm = True Then
                        sConfirmation = "Yes"
                    End If

                    ' Today's date at midnight stands in for message_sent_dt, because the web
                    ' response carries no message time.
                    sSqlQuery = Me.CreateInsertMsgQuery(ApptDataItem.patientId, ApptDataItem.appointmentID, Date.Today, sConfirmation)
                    dbHelper.ExecuteNonQuery(oConnection, CommandType.Text, sSqlQuery)

                    Console.WriteLine("ApptResponses")

                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                    LastErrorString = ex.ToString

                End Try
            Next

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            LastErrorString = ex.ToString

        Finally
            oConnection.Close()

            If (oConnection IsNot Nothing) Then
                oConnection.Dispose()
                oConnection = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Asks the web app to decrypt cipherText, then applies the same string-unescaping as
    ''' GetConfirmationResponsesFromWebApp, so the result is raw JSON. WebExceptions are rethrown;
    ''' nothing is caught or recorded here.
    ''' </summary>
    Public Function Decrypt(cipherText As String) As String
        Dim sResult As String = ""
        Dim strParameters As String = "cipherText=" & cipherText & "&passPhrase=" & "YOUR_PASSPHRASE"
        Dim sRequestUrl As String = "http://www.appointments.example/ApptConfirmation/home/Decrypt?" & strParameters

        Dim client As New System.Net.WebClient
        Try
            sResult = client.DownloadString(New Uri(sRequestUrl))
            sResult = sResult.Replace("\" & """", """")
            sResult = sResult.Replace("\\r\\n", "\r\n")
            sResult = sResult.Replace("""" & "{", "{")
            sResult = sResult.Replace("}" & """", "}")
        Catch ex As System.Net.WebException

            If ex.Status = System.Net.WebExceptionStatus.ProtocolError AndAlso ex.Response IsNot Nothing Then
                Dim resp = DirectCast(ex.Response, System.Net.HttpWebResponse)
                If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then
                    ' HTTP 404 
                End If
            End If

            Throw
        End Try

        Return sResult
    End Function
    ''' <summary>
    ''' The inverse of Decrypt. plainText is percent-escaped because it is JSON carried in a query
    ''' string. The returned text is what GenerateExternalConfirmationLink appends to its link.
    ''' </summary>
    Public Function Encrypt(plainText As String) As String
        Dim sResult As String = ""
        Dim strParameters As String = "plainText=" & Uri.EscapeDataString(plainText) & "&passPhrase=" & "YOUR_PASSPHRASE"
        Dim sRequestUrl As String = "http://www.appointments.example/ApptConfirmation/home/encrypt?" & strParameters

        Dim client As New System.Net.WebClient
        Try
            sResult = client.DownloadString(New Uri(sRequestUrl))
            sResult = sResult.Replace("\" & """", """")
            sResult = sResult.Replace("\\r\\n", "\r\n")
            sResult = sResult.Replace("""" & "{", "{")
            sResult = sResult.Replace("}" & """", "}")
        Catch ex As System.Net.WebException

            If ex.Status = System.Net.WebExceptionStatus.ProtocolError AndAlso ex.Response IsNot Nothing Then
                Dim resp = DirectCast(ex.Response, System.Net.HttpWebResponse)
                If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then
                    ' HTTP 404 
                End If
            End If

            Throw
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Lists messages sent from TwilioNo since datesent and records those carrying an error code
    ''' against the recipient patient. In validation-only mode it returns True as soon as any
    ''' message is listed, before a database connection is opened.
    ''' </summary>
    Public Function GetOutboundStatusReceipts(TwilioNo As String, datesent As String, Optional bValidationRoutinOnly As Boolean = False) As Boolean
        Dim oTwilioJson As Twilio_JSON_OBJ
        Dim sDate As String
        Dim strParameters As String = ""
        Dim sResult As String = ""
        Dim sRequestUrl As String
        Dim sSqlQuery As String = ""
        sRequestUrl = "https://api.twilio.com/2010-04-01/Accounts/" & AccountSID & "/Messages.json?"

        Dim oConnection As New SqlConnection

        strParameters = ""
        If datesent <> "" Then
            ' Filtering on From selects outbound traffic, whereas GetDeliveryReceipts and
            ' GetMessagesFromTwilio filter on To.
            strParameters &= "From=+1" & TwilioNo & "&DateSent>=" & datesent
        End If
        Try
            If gSystemDebugLevel Then
                LogErrorToFile("Twilio: Before GetOutboundStatusReceipts")
                LogErrorToFile("Parameters:" & strParameters)
            End If
            getResponse(sRequestUrl, strParameters, sResult)
            If sResult <> "" Then
                oTwilioJson = JsonConvert.DeserializeObject(Of Twilio_JSON_OBJ)(sResult)
            End If

            If oTwilioJson.Messages.Length > 0 Then
                If bValidationRoutinOnly = True Then
                    ' The Return still runs the Finally block, which closes the unopened default
                    ' connection.
                    Return True
                End If
                oConnection = CType(gDBConnection1, ICloneable).Clone()
                oConnection.Open()
                For Each item As Twilio.Messages In oTwilioJson.Messages
                    ' Only failed sends are recorded, meaning those with both a body and a
                    ' non-empty error_code.
                    If item.body <> "" And item.error_code <> Nothing Then

                        Dim sStatus As String = item.status
                        Dim dtDate As DateTime
                        Dim sMsgDateCreated As String
                        Dim iPatientId As Integer = 0
                        dtDate = item.date_created.Date()
                        ' Format "u" yields "yyyy-MM-dd HH:mm:ssZ". Taking 19 characters drops the
                        ' trailing Z, and because .Date zeroed the time, the value always ends in
                        ' 00:00:00.
                        sDate = dtDate.ToString("u").Substring(0, 19)
                        sMsgDateCreated = item.date_created.ToString("yyyy-MM-dd HH:mm:ss.fff")
                        iPatientId = 0
                        ' The patient is resolved from the recipient number here, not the sender.
                        iPatientId = Me.GetPatientIDByMobile(item.[to], oConnection)
                        If iPatientId <> 0 Then

                            sSqlQuery = "insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt, msg_content, message_sent_dt) values "
                            sSqlQuery &= "(" & iPatientId.ToString & ",'','" & FixQuotesForSql(sStatus) & "', '" & sDate & "', '" & FixQuotesForSql(item.error_message) & "', '" & sMsgDateCreated & "') "
                            iPatientId = 0
                            If gSystemDebugLevel Then
                                LogErrorToFile("Twilio: GetOutboundStatusReceipts:: Insert into sms_reply_receipt")
                                LogErrorToFile("SQL:" & sSqlQuery)
                            End If
                            dbHelper.ExecuteNonQuery(oConnection, CommandType.Text, sSqlQuery)
                        End If

                    End If

                Next

            End If
            If gSystemDebugLevel Then
                LogErrorToFile("Twilio: End GetOutboundStatusReceipts")
            End If
            ' Assigning to the function name sets the return value. If an exception skips this
            ' line, the default False is returned.
            GetOutboundStatusReceipts = True
        Catch ex As Exception
            LastErrorString = ex.ToString & ". Result: " & sResult

        Finally
            oConnection.Close()

            If (oConnection IsNot Nothing) Then
                oConnection.Dispose()
                oConnection = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Lists messages sent to TwilioNo since datesent and inserts a status row for each one that
    ''' has a body. This includes rows where the mobile matched no patient, which are written with
    ''' patient id 0. ValidateUserPass uses validation-only mode to test the credentials.
    ''' </summary>
    Public Function GetDeliveryReceipts(TwilioNo As String, datesent As String, Optional bValidationRoutinOnly As Boolean = False) As Boolean

        Dim oTwilioJson As Twilio_JSON_OBJ
        Dim sDate As String
        Dim strParameters As String = ""
        Dim sResult As String = ""
        Dim sRequestUrl As String
        Dim sSqlQuery As String = ""
        sRequestUrl = "https://api.twilio.com/2010-04-01/Accounts/" & AccountSID & "/Messages.json?"

        Dim oConnection As New SqlConnection

        strParameters = ""
        If datesent <> "" Then
            strParameters &= "To=+1" & TwilioNo & "&DateSent>=" & datesent
        End If
        Try
            getResponse(sRequestUrl, strParameters, sResult)
            If sResult <> "" Then
                oTwilioJson = JsonConvert.DeserializeObject(Of Twilio_JSON_OBJ)(sResult)
            End If

            If oTwilioJson.Messages.Length > 0 Then
                If bValidationRoutinOnly = True Then
                    Return True
                End If
                oConnection = CType(gDBConnection1, ICloneable).Clone()
                oConnection.Open()
                For Each item As Twilio.Messages In oTwilioJson.Messages
                    If item.body <> "" Then

                        Dim sStatus As String = item.status
                        Dim dtDate As DateTime
                        dtDate = item.date_created.Date()
                        ' Same truncation as in GetOutboundStatusReceipts, producing the day at
                        ' 00:00:00 with no zone letter.
                        sDate = dtDate.ToString("u").Substring(0, 19)
                        sSqlQuery = "insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt) values "
                        sSqlQuery &= "(" & Me.GetPatientIDByMobile(item.from, oConnection).ToString & ",'','" & FixQuotesForSql(sStatus) & "', '" & sDate & "') "
                        dbHelper.ExecuteNonQuery(oConnection, CommandType.Text, sSqlQuery)
                    End If

                Next

            End If
            GetDeliveryReceipts = True

        Catch ex As Exception
            LastErrorString = ex.ToString & ". Result: " & sResult

        Finally
            oConnection.Close()

            If (oConnection IsNot Nothing) Then
                oConnection.Dispose()
                oConnection = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Sends a form POST with Basic authentication and discards the response body. It returns True
    ''' if no exception occurred, and fills result only on failure.
    ''' </summary>
    Public Function getPostResponseBool(requestURL As String, parameters As String, ByRef result As String) As Boolean
        Try
            Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(requestURL), System.Net.HttpWebRequest)
            Dim oEncoding As New System.Text.UTF8Encoding()
            Dim data As Byte() = oEncoding.GetBytes(parameters)

            Dim authInfo As String = AccountSID & ":" & AuthToken
            authInfo = Convert.ToBase64String(System.Text.Encoding.[Default].GetBytes(authInfo))
            request.Headers("Authorization") = "Basic " & authInfo

            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = data.Length
            Using stream As System.IO.Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            request.GetResponse().Close()
            Return True
        Catch ex As Exception
            result = "Error on web service request: " & ex.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends a form POST to Twilio and returns the response body, or "" with the error text in
    ''' result when any step throws.
    ''' </summary>
    Public Function getPostResponse(requestURL As String, parameters As String, ByRef result As String) As String
        Try
            ' This sets the protocol for every later connection in the process, not just this
            ' request.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(requestURL), System.Net.HttpWebRequest)
            Dim oEncoding As New System.Text.UTF8Encoding()
            ' In a form-encoded body a bare "+" decodes as a space. Escaping it keeps "+1" in the
            ' To and From numbers intact.
            parameters = parameters.Replace("+", "%2B")
            Dim data As Byte() = oEncoding.GetBytes(parameters)

            Dim authInfo As String = AccountSID & ":" & AuthToken
            authInfo = Convert.ToBase64String(System.Text.Encoding.[Default].GetBytes(authInfo))
            request.Headers("Authorization") = "Basic " & authInfo
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = data.Length
            Using stream As System.IO.Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
            Dim response As String

            Dim myRes As System.Net.WebResponse = request.GetResponse()
            ' The body is decoded as ASCII, so any byte above 127 in the reply becomes "?".
            Dim myReader As New System.IO.StreamReader(myRes.GetResponseStream(), System.Text.Encoding.ASCII)
            Using myReader
                response = myReader.ReadToEnd()
            End Using

            Return response
        Catch ex As Exception
            result = "Error on web service request: " & ex.ToString()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sends a GET with Basic authentication and returns True with the body in result, or False
    ''' with error text in result. Callers test result, not the return value, so the error text
    ''' reaches their JSON parse and throws there.
    ''' </summary>
    Public Function getResponse(requestURL As String, parameters As String, ByRef result As String) As Boolean
        Try
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim wReq As System.Net.WebRequest


            ' Callers pass either "" or a filter string. The URL they build already ends in "?",
            ' so the parameters follow it directly.
            requestURL &= If(parameters <> "?", parameters, "")

            ' Create a new request to the above mentioned URL.
            wReq = System.Net.WebRequest.Create(requestURL)

            wReq.Method = "GET"
            ' The timeout is given in milliseconds, so a call can wait up to four minutes.
            wReq.Timeout = 240000
            ' The empty proxy makes the request bypass any system proxy settings.
            wReq.Proxy = Net.GlobalProxySelection.GetEmptyWebProxy
            wReq.ContentType = "application/json"

            Dim authInfo As String = AccountSID & ":" & AuthToken
            authInfo = Convert.ToBase64String(System.Text.Encoding.[Default].GetBytes(authInfo))
            wReq.Headers("Authorization") = "Basic " & authInfo
            Dim myRes As System.Net.WebResponse = wReq.GetResponse()
            Dim myStream As System.IO.Stream = myRes.GetResponseStream()
            Dim myReader As New System.IO.StreamReader(myStream)
            Dim strResult As String = myReader.ReadToEnd()
            myReader.Close()
            myStream.Close()
            myRes.Close()
            result = strResult
            Return True
        Catch ex As Exception
            result = "Error on web service request: " & ex.ToString()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Serializes the appointment details as an ApptData record with confirm set to False, encrypts
    ''' the JSON through the web app, and appends the ciphertext to the web app's appointment page
    ''' link. The web app later returns the record with confirm possibly set, where
    ''' GetConfirmationResponsesFromWebApp decrypts it.
    ''' </summary>
    Public Function GenerateExternalConfirmationLink(PatientID As Integer, ApptId As Integer, PatientNumber As String, PatientName As String, ApptTime As Date, OfficeNumber As String, TwilioNo As String) As String
        Dim extConfirmationLink As String = ""
        Dim sServerURL As String = "http://www.appointments.example/ApptConfirmation/home/Index?Appointment="
        Dim sApptConfirm As String
        Dim thisApptData As ApptData = New ApptData()
        Dim sApptConfirmEncrypted As String = ""

        thisApptData.appointmentID = ApptId
        thisApptData.patientId = PatientID
        thisApptData.patientName = PatientName
        thisApptData.patientNumber = PatientNumber
        thisApptData.ApptTime = ApptTime
        thisApptData.officeNumber = OfficeNumber
        thisApptData.TwilioNo = TwilioNo
        thisApptData.confirm = False

        sApptConfirm = JsonConvert.SerializeObject(thisApptData)

        sApptConfirmEncrypted = Me.Encrypt(sApptConfirm)

        extConfirmationLink = sServerURL & sApptConfirmEncrypted
        thisApptData = Nothing

        Return extConfirmationLink
    End Function
    ''' <summary>
    ''' The JSON shape exchanged with the web app in both directions. Field names must match what it
    ''' reads and writes, because Json.NET maps them by name.
    ''' </summary>
    Public Structure ApptData
        Dim patientId As Integer
        Dim appointmentID As Integer
        Dim officeNumber As String
        Dim patientName As String
        Dim confirm As Boolean
        Dim ApptTime As DateTime
        Dim patientNumber As String
        Dim TwilioNo As String
    End Structure
    Structure ConfirmationRequest
        Dim patient_id As Object
        Dim appointment_id As Integer
        Dim request_sent As Boolean
        Dim response_received As Boolean
        Dim response As String
        Dim request_msg As String
        Dim create_dt As DateTime
        Dim response_dt As DateTime
        Dim mobile As String
        Dim appt_date As DateTime
        Dim request_status As String
    End Structure
    Structure ConfirmationRequestResponse
        Dim mobile As String
        Dim response As String
        Dim msg_id As Integer

    End Structure
    ''' <summary>
    ''' Deserialization target for Twilio's message list. Json.NET's case-insensitive name matching
    ''' lets Messages bind to the lower-case messages array.
    ''' </summary>
    Structure Twilio_JSON_OBJ
        Dim Messages As Messages()
        Dim error_code As String
    End Structure
    Structure Twilio_TimeStamp

        Dim [date] As DateTime
        Dim timezone_type As String
        Dim timezone As String


    End Structure
    ''' <summary>
    ''' Fields mirror Twilio's snake_case message properties. The field to is bracketed because To
    ''' is a VB keyword.
    ''' </summary>
    Structure Messages
        Dim account_sid As String
        Dim api_version As String
        Dim body As String
        Dim date_created As DateTime
        Dim date_sent As DateTime
        Dim date_updated As DateTime
        Dim direction As String
        Dim error_code As String
        Dim error_message As String
        Dim from As String
        Dim messaging_service_sid As String
        Dim num_media As String
        Dim num_segments As String
        Dim price As String
        Dim price_unit As String
        Dim sid As String
        Dim status As String
        Dim subresource_uris As SubResource_uris
        Dim [to] As String
        Dim uri As String


    End Structure

    Structure SubResource_uris
        Dim media As String
        Dim feedback As String


    End Structure
    ''' <summary>
    ''' Holds the web app's list of encrypted ApptData strings, one per collected answer.
    ''' </summary>
    Structure Responses
        Dim ApptDataString() As String
    End Structure
    ''' <summary>
    ''' Maps a Twilio number to a patient and, through the ByRef ApptID, to a pending appointment.
    ''' The caller supplies an already open connection.
    ''' </summary>
    Public Function GetPatientIDByMobile(Mobile_Phone_1 As String, ByRef TmpConnection As SqlConnection, Optional ByRef ApptID As Integer = 0) As Integer
        Dim iPatientId As Integer
        Dim arPatientIds As ArrayList = New ArrayList
        Dim drResult As SqlDataReader
        Dim MobilePhone As String
        Dim sSql As String
        ' For example, "+15551234567" loses "+1", becomes 5551234567 through CLng, and is
        ' formatted as "(555) 123-4567", the form the patient query compares against. Input that
        ' is not all digits after the strip makes CLng throw into the caller's catch.
        MobilePhone = Replace(Mobile_Phone_1, "+1", "")
        MobilePhone = CLng(MobilePhone).ToString("(###) ###-####")
        arPatientIds.Clear()
        sSql = "select patient_id from patient where mobile_phone_1 = '" & MobilePhone & "'"
        drResult = dbHelper.ExecuteReader(TmpConnection, CommandType.Text, sSql)

        While drResult.Read
            iPatientId = intNullToEmpty(drResult("patient_id"))
            arPatientIds.Add(iPatientId)
        End While

        drResult.Close()
        ' Without a matching patient the function returns 0 and ApptID keeps the caller's value.
        If arPatientIds.Count >= 1 Then
            Dim strPatientArray As String = ""
            For Each item As Integer In arPatientIds
                If strPatientArray <> "" Then
                    strPatientArray &= ", "
                End If
                strPatientArray &= item.ToString
            Next
            ' Only requests still 'waiting' for a future appointment are considered.
            sSql = "select a.patient_id, a.appointment_id from confirmation_request a  "
            sSql &= "where a.patient_id IN (" & strPatientArray & ") and a.request_status = 'waiting' and a.appt_date > getdate() "
            drResult = dbHelper.ExecuteReader(TmpConnection, CommandType.Text, sSql)
            ' When several rows come back, the last one read wins for both ids. If none come back,
            ' the last patient from the first query is returned and ApptID is left unchanged.
            While drResult.Read
                iPatientId = intNullToEmpty(drResult("patient_id"))
                ApptID = intNullToEmpty(drResult("appointment_id"))
            End While
            drResult.Close()
        End If

        arPatientIds.Clear()
        arPatientIds = Nothing
        Return iPatientId
    End Function


End Class
