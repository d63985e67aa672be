' Sends text messages through an SMS REST service and copies its inbound replies and delivery
' reports into the database. SendMessage posts a form-encoded message through getPostResponse.
' GetMessages and GetDeliveryReceipts fetch reports through getResponse, parse the JSON into
' TOuchSMS_JSON_OBJ, and write each item that carries a reference into sms_reply_receipt, updating
' appointments.sms_status as well. Both HTTP helpers authenticate with the token pair given to the
' constructor, and the database work runs on a clone of gDBConnection1. SendMessage, GetMessages,
' GetDeliveryReceipts and ValidateUserPass catch exceptions and record them in LastErrorString
' instead of throwing.
Imports System
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports melralin.solutions
Imports melralin.solutions.globals
Imports melralin.solutions.swdbhelper
Imports melralin.solutions.dbErrorLog

Public Class TouchSMS
    ''' <summary>
    ''' Sent with TokenID as the user and password pair of the HTTP Basic Authorization header on
    ''' every request.
    ''' </summary>
    Private AccessToken As String
    Private TokenID As String
    ''' <summary>
    ''' Holds the exception text plus any raw response from the latest failed call. It is only
    ''' written on failure, so an older message can remain after later successful calls.
    ''' </summary>
    Public LastErrorString As String
    ''' <summary>
    ''' Timestamp object as nested in the service's JSON; only its date field is read when building
    ''' create_dt.
    ''' </summary>
    Public Structure TouchSMS_TimeStamp
        Dim [date] As Date
        Dim timezone_type As String
        Dim timezone As String
    End Structure
    ''' <summary>
    ''' One shape is used for every response: top-level fields such as code, the inbounds and
    ''' reports arrays, and each item in those arrays all deserialize into this same structure.
    ''' Being a value type, an unfilled instance has Nothing in every reference field.
    ''' </summary>
    Public Structure TOuchSMS_JSON_OBJ
        Public errors As String
        Public message As String
        Public start, finish As Date
        ''' <summary>
        ''' Filled from the inbound-replies report; each element uses reference, content and
        ''' createdTimestamp.
        ''' </summary>
        Public inbounds() As TOuchSMS_JSON_OBJ
        Public reports() As TOuchSMS_JSON_OBJ

        Public code As String
        Public status As String
        Public reference As String
        Public senderid As String
        Public number As String
        Public created As TouchSMS_TimeStamp

        'Inbound
        Public content As String
        Public createdTimestamp As TouchSMS_TimeStamp
    End Structure
    ''' <summary>
    ''' Flat, all-text record of one message: time, zone, reference, sender, number, text and
    ''' status.
    ''' </summary>
    Public Structure Message


        Public TimeStamp As String
        Public TimeZone As String
        Public Reference As String
        Public SenderID As String
        Public Number As String
        Public MessageText As String
        Public Status As String
    End Structure
    Public Sub New(ByVal psAccessToken As String, psTokenId As String)
        AccessToken = psAccessToken
        TokenID = psTokenId

    End Sub
    ''' <summary>
    ''' Checks the credentials by requesting today's delivery report without touching the database.
    ''' It returns the Boolean outcome converted to text, and any exception leaves it False.
    ''' </summary>
    Public Function ValidateUserPass() As String
        Dim result As Boolean = False
        Dim strResult As String = ""
        Try
            ' The two format strings give midnight and 23:59:59 of the current day. Passing True
            ' makes GetDeliveryReceipts stop after confirming a 200 code.
            result = GetDeliveryReceipts(Today.ToString("yyyy-MM-dd 00:00:00"), Today.ToString("yyyy-MM-dd 23:59:59"), True)
        Catch ex As System.Exception
            LastErrorString = ex.ToString + ". Result: " + strResult
        End Try
        Return result
    End Function
    Public Function SendMessage(ByVal number As String, ByVal message As String, Optional ByVal senderID As String = "", Optional ByVal reference As String = "")
        Dim result As Boolean = False
        Dim params As String = ""
        Dim responseString As String = ""
        Dim URI As String = ""
        Dim smsResponse As TOuchSMS_JSON_OBJ

        URI = "https://platform.touchsms.com.au/rest/v1/messages"
        ' Builds a form body, for example "number=...&message=...", URL-encoding each value.
        ' Sender ID and reference are appended only when non-empty, so the service's defaults
        ' apply otherwise.
        params = "number=" & WebUtility.UrlEncode(number) & "&message=" & WebUtility.UrlEncode(message)
        If Not senderID = "" Then params &= "&senderid=" & WebUtility.UrlEncode(senderID)
        If Not reference = "" Then params &= "&reference=" & WebUtility.UrlEncode(reference)
        Try
            ' Diagnostic logging is gated by the two global settings.
            If (gLogEmailTextReminders And gSystemDebugLevel) Then
                LogErrorToFile("TouchSMS.SendMessage...")
                LogErrorToFile("From: " & senderID)
                LogErrorToFile("To: " & number)
                LogErrorToFile("Reference: " & reference)
            End If
            ' The Boolean result is not checked. On failure responseString holds "Error on web
            ' service request: ...", which is not JSON, so the next deserialization throws and the
            ' text ends up in LastErrorString.
            getPostResponse(URI, params, responseString)
            If (gLogEmailTextReminders And gSystemDebugLevel) Then
                LogErrorToFile("Executed SendMessage...")
            End If

            If Not responseString = "" Then
                LogErrorToFile("Formatting response...")
                smsResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TOuchSMS_JSON_OBJ)(responseString)
            End If

            ' An empty response leaves smsResponse at its default, with code Nothing, so this
            ' test fails and result stays False.
            If smsResponse.code = "200" Then
                result = True
                If (gLogEmailTextReminders And gSystemDebugLevel) Then
                    LogErrorToFile("Success For Reference: " & reference & "...")
                    LogErrorToFile("To: " & number & "...")
                End If
            End If
        Catch ex As System.Exception
            LastErrorString = ex.ToString + ". Result: " + responseString
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Pulls inbound replies for an optional start/finish window and stores each one. A reply of
    ''' exactly "yes" or "no" (any case) also sets the appointment's sms_status.
    ''' </summary>
    Public Sub GetMessages(Optional ByVal start As String = "", Optional ByVal finish As String = "")
        Dim params As String = ""
        Dim responseString As String = ""
        Dim URI As String = ""
        Dim smsResponse As TOuchSMS_JSON_OBJ
        Dim referenceParts() As String
        Dim patient_id As String
        Dim appointment_id As String
        Dim sms_status As String
        Dim create_dt As String
        Dim sql As String = ""
        Dim content As String

        URI = "https://platform.touchsms.com.au/rest/v1/report/inbounds"

        Dim cnnDB As New SqlClient.SqlConnection

        ' The query starts as "?" alone; getResponse drops it when neither bound is given, so an
        ' unbounded request has no query string.
        params = "?"
        If Not start = "" Then params &= "start=" & start
        If Not finish = "" Then params &= "&finish=" & finish
        Dim message As TOuchSMS_JSON_OBJ
        Try
            ' If this fails, responseString holds the error text and deserialization below throws
            ' into the Catch.
            getResponse(URI, params, responseString)

            If Not responseString = "" Then smsResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TOuchSMS_JSON_OBJ)(responseString)

            If smsResponse.code = "200" Then
                ' Cloning gives a separate connection with the same settings, so opening and
                ' closing it here leaves the shared global connection untouched.
                cnnDB = CType(gDBConnection1, ICloneable).Clone()
                cnnDB.Open()
                For Each message In smsResponse.inbounds
                    If Not message.reference = "" Then
                        ' References are expected as "patient_appointment", so "12_345" gives
                        ' patient 12 and appointment 345. A reference without an underscore
                        ' has no appointment part, which is stored as "0" like an empty one.
                        referenceParts = message.reference.Split("_")
                        patient_id = referenceParts(0)
                        If patient_id = "" Then patient_id = "0"
                        appointment_id = If(referenceParts.Length > 1, referenceParts(1), "")
                        If appointment_id = "" Then appointment_id = "0"
                        sms_status = ""
                        content = message.content
                        ' Only an exact match counts, so "Yes please" or " yes" are stored as
                        ' replies without changing sms_status.
                        If content.Length > 0 Then
                            If content.ToLower = "yes" Then
                                sms_status = "yes"
                            End If
                            If content.ToLower = "no" Then
                                sms_status = "no"
                            End If
                        End If
                        ' The "u" pattern yields "yyyy-MM-dd HH:mm:ssZ". Taking the first 19
                        ' characters drops the trailing "Z" and leaves a plain date-time string
                        ' for the insert.
                        create_dt = message.createdTimestamp.date.ToString("u").Substring(0, 19)
                        ' The insert and the optional update run as one batch in a single command,
                        ' sharing the parameters. The status column always gets the literal
                        ' 'reply'.
                        sql = "insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt, msg_content) values "
                        sql &= "(@patient_id,@appointment_id,'reply', @create_dt,@content) "
                        If Not sms_status = "" Then
                            sql &= " update appointments set sms_status = @sms_status where appointment_id = @appointment_id"
                        End If
                        Using cmd As New SqlClient.SqlCommand(sql, cnnDB)
                            cmd.CommandType = CommandType.Text
                            cmd.Parameters.AddWithValue("@patient_id", patient_id)
                            cmd.Parameters.AddWithValue("@appointment_id", appointment_id)
                            cmd.Parameters.AddWithValue("@create_dt", create_dt)
                            cmd.Parameters.AddWithValue("@content", content)
                            ' Added even when the update is absent; the batch then simply leaves
                            ' it unused.
                            cmd.Parameters.AddWithValue("@sms_status", sms_status)
                            cmd.ExecuteNonQuery()
                        End Using
                        Array.Clear(referenceParts, 0, referenceParts.Length)
                        referenceParts = Nothing
                    End If
                Next
            End If
        Catch ex As System.Exception
            LastErrorString = ex.ToString + ". Result: " + responseString
        Finally
            ' Runs on every path, including when the connection was never opened because the code
            ' was not 200.
            cnnDB.Close()
            If Not cnnDB Is Nothing Then cnnDB = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Reads delivery reports for an optional window. Each report with a reference gets a receipt
    ''' row, and its status is written to the appointment. With bValidationRoutinOnly set, it only
    ''' confirms that the service answered with code 200.
    ''' </summary>
    Public Function GetDeliveryReceipts(Optional ByVal start As String = "", Optional ByVal finish As String = "", Optional ByVal bValidationRoutinOnly As Boolean = False) As Boolean
        Dim params As String = ""
        Dim responseString As String = ""
        Dim URI As String = ""
        Dim smsResponse As TOuchSMS_JSON_OBJ
        Dim referenceParts() As String
        Dim patient_id As String
        Dim appointment_id As String
        Dim sms_status As String
        Dim create_dt As String
        Dim sql As String = ""

        URI = "https://platform.touchsms.com.au/rest/v1/report/users"

        Dim cnnDB As New SqlClient.SqlConnection

        params = "?"
        If Not start = "" Then params &= "start=" & start
        If Not finish = "" Then params &= "&finish=" & finish
        Dim message As TOuchSMS_JSON_OBJ
        Try
            getResponse(URI, params, responseString)

            If Not responseString = "" Then smsResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TOuchSMS_JSON_OBJ)(responseString)

            If smsResponse.code = "200" Then

                ' True is returned only from this branch. The storing path below does not assign
                ' the function's result, so it returns False. Exit Try still runs the Finally
                ' block, which closes the unopened connection without error.
                If bValidationRoutinOnly Then
                    GetDeliveryReceipts = True
                    Exit Try
                End If

                cnnDB = CType(gDBConnection1, ICloneable).Clone()
                cnnDB.Open()
                For Each message In smsResponse.reports
                    If Not message.reference = "" Then
                        ' The reference is split on "_" into patient and appointment ids exactly
                        ' as in GetMessages. A missing part becomes "0".
                        referenceParts = message.reference.Split("_")
                        patient_id = referenceParts(0)
                        If patient_id = "" Then patient_id = "0"
                        appointment_id = If(referenceParts.Length > 1, referenceParts(1), "")
                        If appointment_id = "" Then appointment_id = "0"
                        sms_status = message.status
                        create_dt = message.created.date.ToString("u").Substring(0, 19)
                        sql = "insert into sms_reply_receipt (patient_id, appointment_id, status, create_dt) values "
                        sql &= "(@patient_id,@appointment_id,@sms_status, @create_dt) "
                        ' Unlike GetMessages, every report updates the appointment, whatever its
                        ' status value.
                        sql &= " update appointments set sms_status = @sms_status where appointment_id = @appointment_id"
                        Using cmd As New SqlClient.SqlCommand(sql, cnnDB)
                            cmd.CommandType = CommandType.Text
                            cmd.Parameters.AddWithValue("@patient_id", patient_id)
                            cmd.Parameters.AddWithValue("@appointment_id", appointment_id)
                            ' A report without a status gives Nothing here. It is replaced by an
                            ' empty string so the parameter has a value.
                            cmd.Parameters.AddWithValue("@sms_status", If(sms_status, ""))
                            cmd.Parameters.AddWithValue("@create_dt", create_dt)
                            cmd.ExecuteNonQuery()
                        End Using
                        Array.Clear(referenceParts, 0, referenceParts.Length)
                        referenceParts = Nothing
                    End If
                Next
            End If
        Catch ex As System.Exception
            LastErrorString = ex.ToString + ". Result: " + responseString
        Finally
            cnnDB.Close()
            If Not cnnDB Is Nothing Then cnnDB = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sends parameters as a UTF-8 form body by POST and returns the response text through result.
    ''' It returns False with an error description in result when any step throws.
    ''' </summary>
    Public Function getPostResponse(ByVal requestURL As String, ByVal parameters As String, ByRef result As String) As Boolean
        Try


            ' This sets the protocol for the whole process, not just this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(requestURL)
            request.Method = "POST"
            ' The timeout is in milliseconds, so 240000 is four minutes.
            request.Timeout = 240000
            ' An empty proxy makes the request go directly to the host, ignoring any system proxy.
            request.Proxy = GlobalProxySelection.GetEmptyWebProxy()
            Dim byteArray As Byte()
            Dim dataStream As System.IO.Stream

            byteArray = System.Text.Encoding.UTF8.GetBytes(parameters)
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the byte count of the UTF-8 body, not its character count, so
            ' non-ASCII text still matches.
            request.ContentLength = byteArray.Length
            Dim authInfo As String
            ' Basic authentication encodes "token:id" in Base64, using the system's default code
            ' page for the bytes.
            authInfo = AccessToken & ":" & TokenID
            authInfo = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(authInfo))
            request.Headers("Authorization") = "Basic " & authInfo
            dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()

            Dim response As System.Net.WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            Dim responseString As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            result = responseString
        Catch ex As Exception
            result = "Error on web service request: " & ex.ToString
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' GET counterpart of getPostResponse. parameters is a ready-made query string that is appended
    ''' to the URL, and failures are reported in the same way.
    ''' </summary>
    Public Function getResponse(ByVal requestURL As String, ByVal parameters As String, ByRef result As String) As Boolean
        Try


            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' "?" alone means no bounds were given, so the bare URL is used. For instance
            ' "?start=X" is appended as is.
            requestURL &= If(parameters <> "?", parameters, "")

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(requestURL)
            request.Method = "GET"
            request.Timeout = 240000
            request.Proxy = GlobalProxySelection.GetEmptyWebProxy()
            Dim dataStream As System.IO.Stream
            ' No body is sent with a GET, so this content type only labels the request.
            request.ContentType = "application/json"


            Dim authInfo As String
            authInfo = AccessToken & ":" & TokenID
            authInfo = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(authInfo))
            request.Headers("Authorization") = "Basic " & authInfo

            Dim response As System.Net.WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            Dim responseString As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()
            result = responseString
        Catch ex As Exception
            result = "Error on web service request: " & ex.ToString
            Return False
        End Try
        Return True
    End Function
End Class
