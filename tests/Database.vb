Imports System.Net.Sockets

''' <summary>
''' The database the library's jobs run against: the SQL Server stand-in (stubs/SqlServer) on
''' 127.0.0.1. It is started here when nothing listens on its port. Connects gDBConnection1..3 as
''' the host does, and gives the tests a way to put rows in and read them back.
''' </summary>
Public NotInheritable Class Database
    Public Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SCHEDULERGLOBALS_SQL_PORT"), "11433"))
    Public Shared ReadOnly ConnectionString As String = $"Data Source=127.0.0.1,{Port};Initial Catalog=scheduler;User ID=sa;Password=x;Encrypt=false"
    Private Shared _started As Boolean

    ''' <summary>Makes sure the stand-in runs, connects the host's three connections and empties the tables given.</summary>
    Public Shared Sub Connect(ParamArray tables As String())
        If Not _started Then
            If Not Listening() Then StartStandIn()
            _started = True
        End If
        If swglobals.gDBConnection1 Is Nothing Then
            swglobals.gDBConnection1 = Open()
            swglobals.gDBConnection2 = Open()
            swglobals.gDBConnection3 = Open()
        End If
        swglobals.gnEmployeeId = 7
        swglobals.gTimeOffset = 0
        For Each table In tables
            Execute("delete from " & table)
        Next
    End Sub

    Public Shared Function Open() As SqlConnection
        Dim connection As New SqlConnection(ConnectionString)
        connection.Open()
        Return connection
    End Function

    Private Shared Function Listening() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Shared Sub StartStandIn()
        Dim root = Path.GetDirectoryName(GetType(Database).Assembly.Location)
        Do Until File.Exists(Path.Combine(root, "db", "schema.sql"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim standIn = Path.Combine(root, "stubs", "SqlServer", "bin", "Release", "net10.0", "SqlServerStandIn.dll")
        ' Detached, with its output in a log file, so that it outlives the test run and holds none of its pipes.
        Dim log = Path.Combine(Path.GetTempPath(), "schedulerglobals-sqlserver.log")
        Process.Start(New ProcessStartInfo("sh", $"-c ""exec dotnet '{standIn}' >> '{log}' 2>&1 &""") With {.UseShellExecute = False}).WaitForExit()
        Dim deadline = Now.AddSeconds(90)
        Do Until Listening()
            If Now > deadline Then Throw New TimeoutException("The SQL Server stand-in did not start: " & standIn)
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>Runs a statement; values go in as @p0, @p1, ...</summary>
    Public Shared Function Execute(sql As String, ParamArray values As Object()) As Integer
        Using cmd = Command(sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using cmd = Command(sql, values)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The rows a query returns, each as its column values.</summary>
    Public Shared Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Dim result As New List(Of Object())
        Using cmd = Command(sql, values), reader = cmd.ExecuteReader()
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                result.Add(row)
            End While
        End Using
        Return result
    End Function

    Private Shared Function Command(sql As String, values As Object()) As SqlCommand
        Dim cmd As New SqlCommand(sql, swglobals.gDBConnection1)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function
End Class
