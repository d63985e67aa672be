' The library's one short example. It does the host's part and no more: connects the host's
' three database connections to the SQL Server stand-in, sets the employee, checks in the patient
' and case given on the command line with globals.AppointmentCheckIn, and prints the appointment
' row that results.
'
'   mono bin/Debug/net48/Example.exe <patient id> <case id> [<patient name>] [<employee id>]
'
' The database needs a cases row for the patient and case (its provider_id becomes the
' appointment's provider), a scheduler_settings row whose walkin_visit_type_id names a visit_type
' row, and that visit_type row.
Imports melralin.solutions.globals
Imports SchedulerGlobals

Module Example

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe <patient id> <case id> [<patient name>] [<employee id>]")
            Return 2
        End If
        Dim patientId = CInt(args(0)), caseId = CInt(args(1))
        Dim patientName = If(args.Length > 2, args(2), "Walk-in patient")

        Dim port = If(Environment.GetEnvironmentVariable("SCHEDULERGLOBALS_SQL_PORT"), "11433")
        Dim connectionString = $"Data Source=127.0.0.1,{port};Initial Catalog=scheduler;User ID=sa;Password=x;Encrypt=false"
        swglobals.gDBConnection1 = Open(connectionString)
        swglobals.gDBConnection2 = Open(connectionString)
        swglobals.gDBConnection3 = Open(connectionString)
        swglobals.gnEmployeeId = If(args.Length > 3, CInt(args(3)), 1)
        swglobals.gTimeOffset = 0

        globals.AppointmentCheckIn(patientId, patientName, caseId)

        ' Today's appointment of this patient, as the check-in booked or re-checked-in it.
        Using cmd As New SqlCommand("select appointment_id, patient_id, case_id, provider_id, visit_type_id, status_id, start_dt, end_dt, check_in_time, subject " &
                                    "from appointments where patient_id = @patient and start_dt between @today and @tomorrow order by appointment_id", swglobals.gDBConnection1)
            cmd.Parameters.AddWithValue("@patient", patientId)
            cmd.Parameters.AddWithValue("@today", Today)
            cmd.Parameters.AddWithValue("@tomorrow", Today.AddDays(1))
            Using reader = cmd.ExecuteReader()
                Dim found = False
                While reader.Read()
                    found = True
                    For i = 0 To reader.FieldCount - 1
                        Console.WriteLine($"{reader.GetName(i)} = {reader(i)}")
                    Next
                End While
                If Not found Then
                    Console.Error.WriteLine("No appointment today for patient " & patientId & ".")
                    Return 1
                End If
            End Using
        End Using
        Return 0
    End Function

    Private Function Open(connectionString As String) As SqlConnection
        Dim connection As New SqlConnection(connectionString)
        connection.Open()
        Return connection
    End Function

End Module
