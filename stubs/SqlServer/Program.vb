' Stands in for SQL Server: starts a private PostgreSQL cluster, loads the project's schema
' through the T-SQL translator and listens for TDS clients on 127.0.0.1.
'
'   dotnet run --project stubs/SqlServer -c Release [-- --reset]
'
' Settings (environment): SCHEDULERGLOBALS_SQL_PORT (11433), SCHEDULERGLOBALS_PG_DIR
' (/tmp/schedulerglobals-pg), SCHEDULERGLOBALS_PG_PORT (54329), SCHEDULERGLOBALS_SCHEMA
' (db/schema.sql found by walking up from the program's folder).
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports Npgsql

Namespace SqlServerStandIn

    Public Module Program
        Public PgDir As String = Setting("SCHEDULERGLOBALS_PG_DIR", "/tmp/schedulerglobals-pg")
        Public PgPort As String = Setting("SCHEDULERGLOBALS_PG_PORT", "54329")
        Public SqlPort As Integer = CInt(Setting("SCHEDULERGLOBALS_SQL_PORT", "11433"))
        Public Const PgBin As String = "/usr/lib/postgresql/15/bin"
        Public Const Database As String = "scheduler"

        Public ReadOnly Property ConnectionString(Optional db As String = Database) As String
            Get
                Return $"Host=127.0.0.1;Port={PgPort};Username=postgres;Database={db};Search Path=dbo,tsql,public;" &
                       "Pooling=true;Maximum Pool Size=200;Timeout=30;Command Timeout=120;Include Error Detail=true"
            End Get
        End Property

        Private Function Setting(name As String, fallback As String) As String
            Dim v = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrWhiteSpace(v), fallback, v)
        End Function

        Function Main(args As String()) As Integer
            Try
                Dim reset = args.Any(Function(a) a = "--reset")
                StartPostgres()
                PrepareDatabase(reset)
                Listen()
                Return 0
            Catch ex As Exception
                Console.Error.WriteLine("stand-in: " & ex.Message)
                Return 1
            End Try
        End Function

        ' ---- the PostgreSQL cluster ----

        Private ReadOnly IsRoot As Boolean = Environment.UserName = "root"

        Private Function Run(exe As String, ParamArray args As String()) As (Code As Integer, Output As String)
            Dim psi As New ProcessStartInfo(If(IsRoot, "runuser", exe)) With {
                .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
            If IsRoot Then
                For Each a In {"-u", "postgres", "--", exe}
                    psi.ArgumentList.Add(a)
                Next
            End If
            For Each a In args
                psi.ArgumentList.Add(a)
            Next
            Using p = Process.Start(psi)
                Dim err = p.StandardError.ReadToEndAsync()
                Dim out = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return (p.ExitCode, out & err.Result)
            End Using
        End Function

        Private Sub StartPostgres()
            Dim dataDir = Path.Combine(PgDir, "data")
            Directory.CreateDirectory(PgDir)
            If IsRoot Then
                Process.Start("chown", {"-R", "postgres:postgres", PgDir}).WaitForExit()
                Process.Start("chmod", {"700", PgDir}).WaitForExit()
            End If
            If Not File.Exists(Path.Combine(dataDir, "PG_VERSION")) Then
                Console.WriteLine("stand-in: initdb " & dataDir)
                Dim r = Run(PgBin & "/initdb", "-D", dataDir, "-U", "postgres", "--auth=trust", "-E", "UTF8", "--locale=C.UTF-8")
                If r.Code <> 0 Then Throw New Exception("initdb failed: " & r.Output)
            End If
            If Run(PgBin & "/pg_ctl", "-D", dataDir, "status").Code = 0 Then Return
            Console.WriteLine("stand-in: starting PostgreSQL on 127.0.0.1:" & PgPort)
            ' With fsync=off a commit can be lost if the machine crashes, unlike SQL Server, which
            ' writes its log to disk before a commit returns.
            Dim started = Run(PgBin & "/pg_ctl", "-D", dataDir, "-l", Path.Combine(PgDir, "postgresql.log"), "-w", "-t", "60",
                              "-o", $"-p {PgPort} -c listen_addresses=127.0.0.1 -c unix_socket_directories={PgDir} -c max_connections=300 -c fsync=off", "start")
            If started.Code <> 0 Then Throw New Exception("pg_ctl start failed: " & started.Output & " (see " & PgDir & "/postgresql.log)")
        End Sub

        ' ---- the database, the prelude and the schema ----

        Private Function SchemaPath() As String
            Dim configured = Environment.GetEnvironmentVariable("SCHEDULERGLOBALS_SCHEMA")
            If Not String.IsNullOrWhiteSpace(configured) Then Return configured
            Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
            While dir IsNot Nothing
                Dim candidate = Path.Combine(dir.FullName, "db", "schema.sql")
                If File.Exists(candidate) Then Return candidate
                dir = dir.Parent
            End While
            Return Nothing
        End Function

        Private Sub PrepareDatabase(reset As Boolean)
            Using admin As New NpgsqlConnection(ConnectionString("postgres"))
                admin.Open()
                Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = '" & Database & "'", admin)
                    If cmd.ExecuteScalar() Is Nothing Then
                        cmd.CommandText = "CREATE DATABASE " & Database & " TEMPLATE template0 ENCODING 'UTF8'"
                        cmd.ExecuteNonQuery()
                    End If
                End Using
            End Using
            Dim schemaFile = SchemaPath()
            Dim schemaText = If(schemaFile Is Nothing, "", File.ReadAllText(schemaFile))
            Dim hash = Convert.ToHexString(SHA256.HashData(Text.Encoding.UTF8.GetBytes(schemaText & Prelude.Sql)))
            Using conn As New NpgsqlConnection(ConnectionString())
                conn.Open()
                Dim loaded As String = Nothing
                Using cmd As New NpgsqlCommand("SELECT to_regclass('public.stand_in_state') IS NOT NULL", conn)
                    If CBool(cmd.ExecuteScalar()) Then
                        cmd.CommandText = "SELECT schema_hash FROM public.stand_in_state"
                        loaded = TryCast(cmd.ExecuteScalar(), String)
                    End If
                End Using
                If Not reset AndAlso loaded = hash Then
                    Console.WriteLine("stand-in: schema already loaded")
                    Return
                End If
                Console.WriteLine("stand-in: loading schema " & If(schemaFile, "(none found)"))
                Using cmd As New NpgsqlCommand("DROP SCHEMA IF EXISTS dbo CASCADE; DROP SCHEMA IF EXISTS tsql CASCADE; CREATE SCHEMA dbo; CREATE SCHEMA tsql;" & Prelude.Sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
                conn.ReloadTypes() ' citext may be new
            End Using
            NpgsqlConnection.ClearAllPools()
            Using s As New Session()
                Dim batchNo = 0
                For Each batch In SplitOnGo(schemaText)
                    batchNo += 1
                    If batch.Trim() = "" Then Continue For
                    Dim w As New TokenWriter()
                    Dim sink As New ResultSink(w, False)
                    s.Execute(batch, New Dictionary(Of String, Object), sink)
                    If sink.HadError Then Throw New Exception($"schema batch {batchNo} failed: {s.LastError}{vbLf}{batch}")
                Next
                s.RunPg("CREATE TABLE IF NOT EXISTS public.stand_in_state (schema_hash text); DELETE FROM public.stand_in_state; " &
                        "INSERT INTO public.stand_in_state VALUES ('" & hash & "')")
            End Using
        End Sub

        Private Iterator Function SplitOnGo(text As String) As IEnumerable(Of String)
            Dim current As New Text.StringBuilder()
            For Each line In text.Replace(vbCr, "").Split(vbLf)
                ' A line reading GO with a repeat count, which sqlcmd would run that many times,
                ' is not a separator here and stays in the batch text.
                If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                    Yield current.ToString() : current.Clear()
                Else
                    current.AppendLine(line)
                End If
            Next
            Yield current.ToString()
        End Function

        ' ---- the TDS listener ----

        Private Sub Listen()
            Dim listener As New TcpListener(IPAddress.Loopback, SqlPort)
            listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Start(200)
            Console.WriteLine("listening on 127.0.0.1:" & SqlPort)
            Console.Out.Flush()
            Do
                Dim client = listener.AcceptTcpClient()
                client.NoDelay = True
                Dim handler As New TdsSession(client)
                Dim t As New Thread(AddressOf handler.Run) With {.IsBackground = True}
                t.Start()
            Loop
        End Sub
    End Module

End Namespace
