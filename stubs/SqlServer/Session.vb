' Stands in for SQL Server: runs one client's T-SQL batches on its own PostgreSQL connection.
' Control flow and variables are interpreted here; each plain statement is rewritten into
' PostgreSQL (Translator.vb) and its result set or row count is handed to the TDS side.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports Npgsql

Namespace SqlServerStandIn

    Public Class VarSlot
        Public Type As String   ' declared T-SQL type; Nothing for a parameter
        Public Value As Object = DBNull.Value
        Public RawText As String ' a name to put in its place instead of a value (function parameters)
    End Class

    Public Class Session
        Implements IDisposable

        Private ReadOnly _conn As NpgsqlConnection
        Private _tx As NpgsqlTransaction
        Private _sink As ResultSink
        Friend Vars As New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
        Friend LastRowCount As Long
        Public LastError As String

        Private Class ReturnSignal
            Inherits Exception
        End Class

        Private Class BatchAbort
            Inherits Exception
        End Class

        Sub New()
            _conn = New NpgsqlConnection(Program.ConnectionString())
            _conn.Open()
        End Sub

        Sub Dispose() Implements IDisposable.Dispose
            Try
                _tx?.Rollback()
            Catch
            End Try
            _conn.Dispose()
        End Sub

        ''' <summary>A pooled connection is being reused: drop what the last user left open.</summary>
        Sub Reset()
            EndTransaction(False)
        End Sub

        Sub BeginTransaction()
            ' A second BEGIN TRAN is ignored here, so the first COMMIT commits everything, whereas
            ' SQL Server nests transactions by raising @@TRANCOUNT and only the outermost COMMIT
            ' commits.
            If _tx Is Nothing Then _tx = _conn.BeginTransaction()
        End Sub

        Sub EndTransaction(commit As Boolean)
            ' In this stub, COMMIT or ROLLBACK with no open transaction silently does nothing,
            ' while SQL Server raises error 3902 or 3903.
            If _tx Is Nothing Then Return
            Try
                If commit Then _tx.Commit() Else _tx.Rollback()
            Finally
                _tx.Dispose() : _tx = Nothing
            End Try
        End Sub

        Sub RunPg(sql As String)
            Using cmd As New NpgsqlCommand(sql, _conn, _tx)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Runs a batch; parameters (from sp_executesql) become its first variables.</summary>
        Sub Execute(sql As String, parameters As Dictionary(Of String, Object), sink As ResultSink)
            _sink = sink
            Vars = New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
            For Each p In parameters
                ' Parameters get no declared type, so later assignments keep whatever type the
                ' expression yields, unlike SQL Server, where sp_executesql parameters are typed
                ' by their definitions.
                Vars(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key)) = New VarSlot With {.Value = p.Value}
            Next
            Dim statements As List(Of Stmt)
            Try
                statements = New Parser(Lexer.Tokenize(sql)).ParseAll()
            Catch ex As TSqlSyntaxError
                Fail(102, ex.Message, sql, Nothing)
                Return
            End Try
            Try
                For Each s In statements
                    Run(s)
                Next
            Catch ex As ReturnSignal
            Catch ex As BatchAbort
            Catch ex As Exception When TypeOf ex Is TSqlSyntaxError OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
                Fail(102, ex.Message, sql, Nothing)
            Catch ex As Exception
                Fail(50000, "stand-in failure: " & ex.Message, sql, Nothing)
            End Try
        End Sub

        Private Sub Fail(number As Integer, message As String, tsql As String, pgsql As String)
            LastError = message
            Console.Error.WriteLine($"stand-in: error {number}: {message}{vbLf}  T-SQL: {tsql}{If(pgsql Is Nothing, "", vbLf & "  PostgreSQL: " & pgsql)}")
            _sink.Error(number, message)
        End Sub

        Private Sub Run(s As Stmt)
            If s Is Nothing Then Return
            Select Case s.Kind
                Case "plain" : RunPlain(s.Toks)
                Case "block"
                    For Each inner In s.Body
                        Run(inner)
                    Next
                Case "if"
                    Dim value = Scalar("CASE WHEN " & Translate(s.Toks) & " THEN 1 ELSE 0 END", s.Toks)
                    Run(If(Convert.ToInt32(value) = 1, s.Body(0), s.Body(1)))
                Case "declare"
                    For Each d In s.Decls
                        Dim slot As New VarSlot With {.Type = d.Type}
                        Vars(d.Name) = slot
                        If d.Init IsNot Nothing Then slot.Value = Coerce(Scalar(Translate(d.Init), d.Init), d.Type)
                    Next
                Case "set"
                    Dim slot As VarSlot = Nothing
                    If Not Vars.TryGetValue(s.Name, slot) Then Fail(137, $"Must declare the scalar variable ""{s.Name}"".", s.Name, Nothing) : Throw New BatchAbort()
                    slot.Value = Coerce(Scalar(Translate(s.Toks), s.Toks), slot.Type)
                Case "tx"
                    If s.Name = "begin" Then BeginTransaction() Else EndTransaction(s.Name = "commit")
                Case "function"
                    Execute(Translator.CreateFunction(s.Toks, Me), s.Toks, 0)
                Case "return"
                    Throw New ReturnSignal()
            End Select
        End Sub

        Friend Function Translate(toks As List(Of Token)) As String
            Try
                Return Translator.Translate(toks, Me)
            Catch ex As TSqlSyntaxError
                Fail(102, ex.Message, String.Join(" ", toks), Nothing)
                Throw New BatchAbort()
            End Try
        End Function

        ''' <summary>The value of one expression, run as SELECT expr.</summary>
        Private Function Scalar(pgExpr As String, source As List(Of Token)) As Object
            Dim result As Object = DBNull.Value
            Execute("SELECT " & pgExpr, source, 0, Sub(cols, rows) If rows.Count > 0 Then result = rows(rows.Count - 1)(0))
            Return result
        End Function

        Private Sub RunPlain(toks As List(Of Token))
            Dim first = toks(0)
            ' SELECT @a = expr, @b = expr [FROM ...]: the last row's values go into the variables
            If first.Is("SELECT") AndAlso toks.Count > 2 AndAlso toks(1).Kind = TK.Var AndAlso toks(2).Is("=") Then
                Dim names As New List(Of String)
                Dim query As New List(Of Token) From {first}
                Dim i = 1, depth = 0
                While i < toks.Count
                    Dim t = toks(i)
                    If depth = 0 AndAlso (i = 1 OrElse toks(i - 1).Is(",")) AndAlso t.Kind = TK.Var AndAlso i + 1 < toks.Count AndAlso toks(i + 1).Is("=") Then
                        names.Add(t.Text) : i += 2 : Continue While
                    End If
                    If t.Is("(") Then depth += 1
                    If t.Is(")") Then depth -= 1
                    query.Add(t) : i += 1
                End While
                For Each name In names
                    If Not Vars.ContainsKey(name) Then Fail(137, $"Must declare the scalar variable ""{name}"".", name, Nothing) : Throw New BatchAbort()
                Next
                Execute(Translate(query), toks, 0, Sub(cols, rows)
                                                       If rows.Count = 0 Then Return
                                                       Dim last = rows(rows.Count - 1)
                                                       For k = 0 To Math.Min(names.Count, last.Length) - 1
                                                           Vars(names(k)).Value = Coerce(last(k), Vars(names(k)).Type)
                                                       Next
                                                   End Sub)
                Return
            End If
            Dim cmdCode = 0
            If first.Is("INSERT") Then cmdCode = TokenWriter.CMD_INSERT
            If first.Is("UPDATE") Then cmdCode = TokenWriter.CMD_UPDATE
            If first.Is("DELETE") Then cmdCode = TokenWriter.CMD_DELETE
            Dim pgsql = Translate(toks)
            Execute(pgsql, toks, cmdCode)
            If first.IsAny("CREATE", "ALTER", "DROP") Then ColumnCatalog.Forget()
        End Sub

        ''' <summary>Runs one PostgreSQL statement; a result set goes to the client unless a handler takes it.</summary>
        Private Sub Execute(pgsql As String, source As List(Of Token), cmdCode As Integer,
                            Optional handler As Action(Of List(Of ColInfo), List(Of Object())) = Nothing)
            If _tx IsNot Nothing Then _tx.Save("stmt")
            Try
                Using cmd As New NpgsqlCommand(pgsql, _conn, _tx)
                    Using r = cmd.ExecuteReader()
                        If r.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            While r.Read()
                                Dim values(r.FieldCount - 1) As Object
                                For k = 0 To r.FieldCount - 1
                                    values(k) = If(r.IsDBNull(k), DBNull.Value, r.GetValue(k))
                                Next
                                rows.Add(values)
                            End While
                            Dim cols = Describe(r, rows)
                            LastRowCount = rows.Count
                            If handler IsNot Nothing Then handler(cols, rows) Else _sink.ResultSet(cols, rows)
                        Else
                            LastRowCount = Math.Max(r.RecordsAffected, 0)
                            ' Row counts are sent even after SET NOCOUNT ON, because the parser
                            ' discards that option, whereas SQL Server would suppress these
                            ' counts.
                            If cmdCode <> 0 Then _sink.Count(cmdCode, LastRowCount)
                        End If
                    End Using
                End Using
                If _tx IsNot Nothing Then _tx.Release("stmt")
            Catch ex As PostgresException
                If _tx IsNot Nothing Then _tx.Rollback("stmt")
                Fail(ErrorNumber(ex.SqlState), ex.MessageText, String.Join(" ", source), pgsql)
                ' a broken constraint ends the statement only; other errors end the batch
                If handler IsNot Nothing OrElse Not ex.SqlState.StartsWith("23") Then Throw New BatchAbort()
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is NotSupportedException
                Fail(8114, ex.Message, String.Join(" ", source), pgsql)
                Throw New BatchAbort()
            End Try
        End Sub

        Private Shared Function ErrorNumber(state As String) As Integer
            Select Case state
                Case "23505" : Return 2627
                Case "23502" : Return 515
                Case "23503" : Return 547
                Case "22001" : Return 8152
                Case "22003" : Return 8115
                Case "22012" : Return 8134
                Case "42P01" : Return 208
                Case "42703" : Return 207
                Case "42883" : Return 195
                Case "42601" : Return 102
                Case "22P02", "22007", "22008" : Return 245
                ' Every unmapped PostgreSQL state becomes 50000 here, rather than the specific
                ' number SQL Server would raise.
                Case Else : Return 50000
            End Select
        End Function

        ''' <summary>The TDS column types for a PostgreSQL result, as SQL Server would type them.</summary>
        Private Shared Function Describe(r As NpgsqlDataReader, rows As List(Of Object())) As List(Of ColInfo)
            Dim schema = r.GetColumnSchema()
            Dim cols As New List(Of ColInfo)
            For k = 0 To r.FieldCount - 1
                Dim c As New ColInfo With {.Name = r.GetName(k)}
                If c.Name = "?column?" Then c.Name = ""
                Dim pgType = schema(k).PostgresType.InternalName
                Dim computed = schema(k).TableOID = 0UI
                Dim column = k
                Select Case pgType
                    Case "int2" : c.Kind = ColKind.Int : c.Size = 2
                    Case "int4" : c.Kind = ColKind.Int : c.Size = 4
                    Case "int8"
                        ' count(*) and sum(int) are int in SQL Server
                        c.Kind = ColKind.Int
                        c.Size = If(computed AndAlso rows.All(Function(row) TypeOf row(column) Is DBNull OrElse Math.Abs(CLng(row(column))) <= Integer.MaxValue), 4, 8)
                    Case "bool" : c.Kind = ColKind.Bit
                    Case "float4" : c.Kind = ColKind.Float : c.Size = 4
                    Case "float8" : c.Kind = ColKind.Float : c.Size = 8
                    Case "numeric", "money"
                        c.Kind = ColKind.Dec
                        If schema(k).NumericScale.HasValue AndAlso schema(k).NumericPrecision.GetValueOrDefault() > 0 Then
                            c.Precision = schema(k).NumericPrecision.Value : c.Scale = schema(k).NumericScale.Value
                        Else
                            c.Precision = 38
                            c.Scale = rows.Select(Function(row) If(TypeOf row(column) Is Decimal, (Decimal.GetBits(CDec(row(column)))(3) >> 16) And &HFF, 0)).DefaultIfEmpty(0).Max()
                        End If
                    Case "timestamp", "timestamptz", "date"
                        c.Kind = ColKind.DateTime
                        For Each row In rows
                            If TypeOf row(k) Is DateTime AndAlso CDate(row(k)).Kind = DateTimeKind.Utc Then row(k) = CDate(row(k)).ToLocalTime()
                        Next
                    Case "bytea" : c.Kind = ColKind.VarBinaryMax
                    ' Types without a case here, such as uuid, reach the client as nvarchar text,
                    ' whereas SQL Server sends a uniqueidentifier column with its own type.
                    Case Else
                        For Each row In rows
                            If Not TypeOf row(k) Is DBNull AndAlso Not TypeOf row(k) Is String Then row(k) = Convert.ToString(row(k), CultureInfo.InvariantCulture)
                        Next
                        c.Kind = If(rows.Any(Function(row) TypeOf row(column) Is String AndAlso CStr(row(column)).Length > 4000), ColKind.NVarCharMax, ColKind.NVarChar)
                End Select
                cols.Add(c)
            Next
            Return cols
        End Function

        ''' <summary>Converts a value to a variable's declared type, as assigning it in SQL Server would.</summary>
        Friend Shared Function Coerce(v As Object, typeName As String) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse typeName Is Nothing Then Return If(v Is Nothing, DBNull.Value, v)
            Select Case typeName.ToLowerInvariant()
                ' Decimals are rounded here: 2.7 becomes 3, and 2.5 becomes 2 by banker's
                ' rounding. SQL Server truncates 2.7 to 2. smallint and tinyint get no range
                ' check, where SQL Server raises an arithmetic overflow for 300 into a tinyint. A
                ' string such as '1.5' converts here, while SQL Server reports a conversion error.
                Case "int", "integer", "smallint", "tinyint" : Return Convert.ToInt32(If(TypeOf v Is String, CDec(v), v))
                Case "bigint" : Return Convert.ToInt64(v)
                Case "decimal", "numeric", "money", "smallmoney" : Return Convert.ToDecimal(v)
                Case "float", "real" : Return Convert.ToDouble(v)
                Case "bit" : Return Convert.ToBoolean(v)
                Case "datetime", "smalldatetime", "date", "datetime2" : Return Convert.ToDateTime(v)
                ' The parser skips declared lengths, so a varchar(3) variable keeps all of
                ' 'abcdef' here, where SQL Server would truncate it to 'abc'.
                Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                    Return If(TypeOf v Is String, v, Convert.ToString(v, CultureInfo.InvariantCulture))
                Case Else : Return v
            End Select
        End Function
    End Class

    Public Module ColumnCatalog
        Private ReadOnly Cache As New ConcurrentDictionary(Of String, Dictionary(Of String, String))

        ''' <summary>Column name to PostgreSQL type of a table in schema dbo (ordered as declared).</summary>
        Function Columns(table As String) As Dictionary(Of String, String)
            Return Cache.GetOrAdd(table.ToLowerInvariant(), Function(name)
                Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using conn As New NpgsqlConnection(Program.ConnectionString())
                    conn.Open()
                    Using cmd As New NpgsqlCommand("SELECT column_name, udt_name FROM information_schema.columns WHERE table_schema = 'dbo' AND table_name = @t ORDER BY ordinal_position", conn)
                        cmd.Parameters.AddWithValue("t", name)
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                d(r.GetString(0)) = r.GetString(1)
                            End While
                        End Using
                    End Using
                End Using
                Return d
            End Function)
        End Function

        Sub Forget()
            Cache.Clear()
        End Sub
    End Module

End Namespace
