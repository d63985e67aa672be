' Drives an external calendar tool, googleinterface.exe under the application directory. It either
' launches the tool directly with a numbered command (0 configure, 1 add, 3 delete, 4 with no
' other arguments) or inserts rows into the google_sync_queue table holding the same argument
' text. Arguments are key="value" pairs, and the access token path has its backslashes doubled. An
' update in either path is a delete followed by an add. Failures are shown in a message box and
' swallowed, so callers never see an exception. Two helpers turn entries of a keyed collection
' into C1Schedule Label and Status objects.
Imports System.Windows.Forms.DialogResult
Imports Newtonsoft.Json
Imports melralin.solutions.swdbhelper.dbHelper
Imports melralin.solutions.patient.MySystemPatient
Imports melralin.solutions.swfrmBase.frmBase
Imports melralin.solutions.globals
Imports melralin.solutions.globals.swglobals
Imports SocketTools
Imports System.Data.SqlClient


Partial Public Class globals

    ''' <summary>
    ''' Starts the tool with command 1 and does not wait for it. externalid is always sent as an
    ''' empty pair (externalid="") because concatenating Nothing yields an empty string.
    ''' </summary>
    Public Shared Sub RunGoogleSyncAdd(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal AppointmentStartTime As String, ByVal AppointmentEndTime As String)
        Dim p As New ProcessStartInfo
        Dim strTokenPath As String

        Try
            ' Doubling backslashes turns C:\tok\a.json into C:\\tok\\a.json before it is quoted in
            ' the arguments.
            strTokenPath = gAccessTokenPath.Replace("\", "\\")
            p.FileName = gApplicationExeDirectory & "googlesync\googleinterface.exe"
            p.WorkingDirectory = gApplicationExeDirectory & "googlesync\"
            p.Arguments = "command=1 file=""" & strTokenPath & """ appointmentid=""" & AppointmentId & """ email=""" & ProviderEmail & """ externalid=""" & Nothing & """ appstart=""" & AppointmentStartTime & """ append=""" & AppointmentEndTime & """ debug=""on"""
            p.WindowStyle = ProcessWindowStyle.Hidden

            ' The file name and arguments are logged before the launch, so a launch that throws
            ' still leaves them in the log.
            LogErrorToFile("START GoogleSync")
            LogErrorToFile(p.FileName)
            LogErrorToFile(p.Arguments)
            ' Process.Start returns once the tool is launched, so getting here means only that it
            ' started, not that the calendar changed.
            Process.Start(p)?.Dispose()

            Return
        Catch ex As Exception
            ' The code G0001 marks an add failure, as opposed to G0003 for delete and G0000 for
            ' configure.
            MessageBox.Show("Failed. Could not sync to user's google calendar. Error G0001" & vbCrLf & ex.ToString)
            Return
        Finally
            p = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Neither call waits for its process to exit. The delete process is started first, but it may
    ''' not have finished when the add starts.
    ''' </summary>
    Public Shared Sub RunGoogleSyncUpdate(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal ExternalId As String, ByVal AppointmentStartTime As String, ByVal AppointmentEndTime As String)
        RunGoogleSyncDelete(ProviderEmail, AppointmentId, ExternalId)
        RunGoogleSyncAdd(ProviderEmail, AppointmentId, AppointmentStartTime, AppointmentEndTime)
    End Sub

    ''' <summary>
    ''' Command 3 is the only direct command that passes ExternalId, and it sends no start or end
    ''' times.
    ''' </summary>
    Public Shared Sub RunGoogleSyncDelete(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal ExternalId As String)
        Dim p As New ProcessStartInfo
        Dim strTokenPath As String

        Try
            strTokenPath = gAccessTokenPath.Replace("\", "\\")
            p.FileName = gApplicationExeDirectory & "googlesync\googleinterface.exe"
            p.WorkingDirectory = gApplicationExeDirectory & "googlesync\"
            p.Arguments = "command=3 file=""" & strTokenPath & """ appointmentid=""" & AppointmentId & """ email=""" & ProviderEmail & """ externalid=""" & ExternalId & """ debug=""on"""
            p.WindowStyle = ProcessWindowStyle.Hidden

            LogErrorToFile("START GoogleSync")
            LogErrorToFile(p.FileName)
            LogErrorToFile(p.Arguments)
            Process.Start(p)?.Dispose()

            Return
        Catch ex As Exception
            MessageBox.Show("Failed. Could not sync to user's google calendar. Error G0003" & vbCrLf & ex.ToString)
            Return
        Finally
            p = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other direct commands, this one blocks until the tool exits while a centered
    ''' StatusMessage form is shown. It returns True once the process exits, whatever its exit code,
    ''' and False only if something throws. appointmentid is fixed at "0".
    ''' </summary>
    Public Shared Function RunGoogleSyncConfig(ByVal ProviderEmail As String) As Boolean
        Dim p As New ProcessStartInfo
        Dim strTokenPath As String

        Dim m As New StatusMessage
        m.StartPosition = FormStartPosition.CenterScreen
        m.Show()

        Try
            strTokenPath = gAccessTokenPath.Replace("\", "\\")
            p.FileName = gApplicationExeDirectory & "googlesync\googleinterface.exe"
            p.WorkingDirectory = gApplicationExeDirectory & "googlesync\"
            p.Arguments = "command=0 file=""" & strTokenPath & """ appointmentid=""0"" email=""" & ProviderEmail & """ externalid=""" & Nothing & """ debug=""on"""
            p.WindowStyle = ProcessWindowStyle.Hidden

            LogErrorToFile("START GoogleSync")
            LogErrorToFile(p.FileName)
            LogErrorToFile(p.Arguments)
            ' If Process.Start returns Nothing, WaitForExit throws a NullReferenceException, and
            ' the Catch reports it as a configuration failure.
            Process.Start(p).WaitForExit()

            RunGoogleSyncConfig = True
        Catch ex As Exception
            MessageBox.Show("Failed. Could not configure user's google calendar. Error G0000" & vbCrLf & ex.ToString)
            RunGoogleSyncConfig = False
        Finally
            p = Nothing
        End Try

        ' This sits after the Try and the Catch does not rethrow, so the status form closes on
        ' both the success and the failure path.
        m.Close()
    End Function

    ''' <summary>
    ''' Builds the same argument string as RunGoogleSyncAdd, but stores it in a queue row instead of
    ''' launching the tool.
    ''' </summary>
    Public Shared Sub QueueGoogleSyncAdd(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal AppointmentStartTime As String, ByVal AppointmentEndTime As String)
        Dim strTokenPath As String
        Dim sql As String
        Dim arguments As String
        Dim syncId As String
        Dim cn As New SqlConnection


        Try
            strTokenPath = ""
            arguments = ""
            syncId = ""

            strTokenPath = gAccessTokenPath.Replace("\", "\\")

            arguments = "command=1 file=""" & strTokenPath & """ appointmentid=""" & AppointmentId & """ email=""" & ProviderEmail & """ externalid=""" & Nothing & """ appstart=""" & AppointmentStartTime & """ append=""" & AppointmentEndTime & """ debug=""on"""
            ' The key comes from GetKey for this table and column, and it is placed into the SQL
            ' text directly rather than passed as a parameter.
            syncId = CStr(GetKey("google_sync_queue", "sync_id"))

            If ProviderEmail = "" Then ProviderEmail = "null"
            ' An empty id becomes the "null" marker, which the parameter below maps to DBNull. The
            ' arguments were built earlier, so they still contain appointmentid="".
            If AppointmentId = "" Then AppointmentId = "null"

            cn.ConnectionString = gDBConnection1.ConnectionString & ";Password=<db-password>"
            cn.Open()

            ' The command column value 1 matches command=1 in the arguments. create_dt is computed
            ' on the server by dbo.offsetdate using gTimeOffset.
            sql = "insert into google_sync_queue (sync_id, command, arguments, appointment_id, create_dt) values " & _
                    "(" & syncId & ",1,@arguments, @appointmentId, dbo.offsetdate(" & gTimeOffset.ToString & ")) "

            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@arguments", arguments)
                cmd.Parameters.AddWithValue("@appointmentId", If(AppointmentId = "null", CObj(DBNull.Value), AppointmentId))
                cmd.ExecuteNonQuery()
            End Using

            Return
        Catch ex As Exception
            MessageBox.Show("Could not update google queue. Error G0004" & vbCrLf & ex.ToString)
            Return
        Finally
            ' The connection is closed even when Open or the insert failed.
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Works like the queued add, but also stores ext_event_id. An empty ExternalId is stored as
    ''' NULL, while the arguments still carry externalid="".
    ''' </summary>
    Public Shared Sub QueueGoogleSyncDelete(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal ExternalId As String)
        Dim strTokenPath As String
        Dim sql As String
        Dim arguments As String
        Dim syncId As String
        Dim externalIdValue As Object
        Dim cn As New SqlConnection

        Try
            strTokenPath = gAccessTokenPath.Replace("\", "\\")

            arguments = "command=3 file=""" & strTokenPath & """ appointmentid=""" & AppointmentId & """ email=""" & ProviderEmail & """ externalid=""" & ExternalId & """ debug=""on"""
            syncId = CStr(GetKey("google_sync_queue", "sync_id"))

            If ExternalId = "" Then
                externalIdValue = DBNull.Value
            Else
                externalIdValue = ExternalId
            End If
            If ProviderEmail = "" Then ProviderEmail = "null"
            If AppointmentId = "" Then AppointmentId = "null"

            cn.ConnectionString = gDBConnection1.ConnectionString & ";Password=<db-password>"
            cn.Open()

            sql = "insert into google_sync_queue (sync_id, command, arguments, appointment_id, ext_event_id, create_dt) values " & _
                    "(" & syncId & ",3,@arguments, @appointmentId, @externalId, dbo.offsetdate(" & gTimeOffset.ToString & ")) "

            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@arguments", arguments)
                cmd.Parameters.AddWithValue("@appointmentId", If(AppointmentId = "null", CObj(DBNull.Value), AppointmentId))
                cmd.Parameters.AddWithValue("@externalId", externalIdValue)
                cmd.ExecuteNonQuery()
            End Using

            Return
        Catch ex As Exception
            MessageBox.Show("Could not update google queue. Error G0005" & vbCrLf & ex.ToString)
            Return
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The two inserts run on separate connections, each with its own sync_id, and they are not in
    ''' one transaction. If the add fails, the delete row stays queued.
    ''' </summary>
    Public Shared Sub QueueGoogleSyncUpdate(ByVal ProviderEmail As String, ByVal AppointmentId As String, ByVal ExternalId As String, ByVal AppointmentStartTime As String, ByVal AppointmentEndTime As String)
        QueueGoogleSyncDelete(ProviderEmail, AppointmentId, ExternalId)
        QueueGoogleSyncAdd(ProviderEmail, AppointmentId, AppointmentStartTime, AppointmentEndTime)
    End Sub

    ''' <summary>
    ''' gGoogleSyncLastRunTime is stored as the short date plus a 12-hour time with AM/PM. The
    ''' launch does not wait, so the Finally resets gGoogleSyncIsActive to False right after
    ''' starting the tool. It is True only while this call runs. The function returns False only
    ''' when the launch throws.
    ''' </summary>
    Public Shared Function RunGoogleSyncQueue() As Boolean
        Dim p As New ProcessStartInfo

        gGoogleSyncIsActive = True
        gGoogleSyncLastRunTime = Now.ToShortDateString + " " + Now.ToString("hh:mm tt")

        Try
            p.FileName = gApplicationExeDirectory & "googlesync\googleinterface.exe"
            p.WorkingDirectory = gApplicationExeDirectory & "googlesync\"
            p.Arguments = "command=4"
            p.WindowStyle = ProcessWindowStyle.Hidden

            LogErrorToFile("START GoogleSync")
            LogErrorToFile(p.FileName)
            LogErrorToFile(p.Arguments)
            Process.Start(p)?.Dispose()

            RunGoogleSyncQueue = True
        Catch ex As Exception
            MessageBox.Show("Could not update google queue. Error G0006" & vbCrLf & ex.ToString)
        Finally
            p = Nothing
            gGoogleSyncIsActive = False
        End Try
    End Function


    ''' <summary>
    ''' Compares each entry's Key(0) with Id using late binding, and copies color and text from the
    ''' first match into a new Label with that Id. If the collection is empty or nothing matches, it
    ''' returns a Label made by the parameterless constructor.
    ''' </summary>
    Public Shared Function GetLabelCollectionItem(ByVal Id As Integer, ByVal collectionList As Object) As Object
        Dim o As New C1.C1Schedule.Label
        For Each item As Object In collectionList
            If item.Key(0) = Id Then
                o = New C1.C1Schedule.Label(Id)
                o.Color = item.color
                o.Text = item.text
                Exit For
            End If
        Next
        Return o
    End Function

    ''' <summary>
    ''' Works like GetLabelCollectionItem but builds a C1Schedule Status. When nothing matches, it
    ''' returns a Status made by the parameterless constructor.
    ''' </summary>
    Public Shared Function GetStatusCollectionItem(ByVal Id As Integer, ByVal collectionList As Object) As Object
        Dim o As New C1.C1Schedule.Status
        For Each item As Object In collectionList
            If item.Key(0) = Id Then
                o = New C1.C1Schedule.Status(Id)
                o.Color = item.color
                o.Text = item.text
                Exit For
            End If
        Next
        Return o
    End Function


End Class
