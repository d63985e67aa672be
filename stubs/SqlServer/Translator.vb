' Stands in for SQL Server: rewrites one T-SQL statement into PostgreSQL. Most of the meaning
' comes from the prelude (Prelude.vb: getdate, datediff, '+' on strings, ...); what is left here
' is syntax: variables, ISNULL, CONVERT/CAST types, TOP, UPDATE alias ... FROM, [names], DDL.
Imports System.Globalization
Imports System.Text

Namespace SqlServerStandIn

    Public Module Translator

        Function Translate(toks As List(Of Token), s As Session) As String
            Dim t = Substitute(toks, s)
            t = RewriteTop(t)
            If t(0).Is("UPDATE") Then t = RewriteUpdate(t)
            If t(0).Is("INSERT") Then t = RewriteInsertSelect(t)
            If t(0).IsAny("INSERT", "UPDATE") Then FixEmptyStrings(t)
            If t(0).Is("SELECT") Then t = BlankUnnamedColumns(t)
            If t(0).Is("CREATE") AndAlso t.Count > 1 AndAlso t(1).Is("TABLE") Then Return CreateTable(t)
            Return Emit(t)
        End Function

        ' ---- variables and parameters become literals ----

        Private Function Substitute(toks As List(Of Token), s As Session) As List(Of Token)
            Dim result As New List(Of Token)
            For Each t In toks
                If t.Kind <> TK.Var Then result.Add(t) : Continue For
                Select Case t.Text.ToLowerInvariant()
                    ' lastval() returns the latest value taken from any sequence in the PostgreSQL
                    ' session and raises an error if none has been taken. SQL Server's @@IDENTITY
                    ' returns the last identity value inserted and is NULL when there is none.
                    Case "@@identity" : result.Add(New Token(TK.Raw, "lastval()")) : Continue For
                    Case "@@rowcount" : result.Add(New Token(TK.Raw, s.LastRowCount.ToString())) : Continue For
                    ' @@ERROR always reads 0 here, unlike SQL Server, which gives the number of
                    ' the error raised by the previous statement.
                    Case "@@error" : result.Add(New Token(TK.Raw, "0")) : Continue For
                End Select
                Dim slot As VarSlot = Nothing
                If Not s.Vars.TryGetValue(t.Text, slot) Then Throw New TSqlSyntaxError($"Must declare the scalar variable ""{t.Text}"".")
                result.Add(If(slot.RawText IsNot Nothing, New Token(TK.Raw, slot.RawText), Literal(slot.Value)))
            Next
            Return result
        End Function

        Function Literal(v As Object) As Token
            Dim raw = Function(text As String) New Token(TK.Raw, text)
            Dim number = Function(text As String) raw(If(text.StartsWith("-"), "(" & text & ")", text))
            Select Case True
                Case v Is Nothing, TypeOf v Is DBNull : Return raw("NULL")
                Case TypeOf v Is String : Return New Token(TK.Str, CStr(v))
                Case TypeOf v Is Boolean : Return raw(If(CBool(v), "1", "0"))
                Case TypeOf v Is Integer, TypeOf v Is Long, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is Decimal
                    Return number(Convert.ToString(v, CultureInfo.InvariantCulture))
                Case TypeOf v Is Double, TypeOf v Is Single
                    Return raw("(" & Convert.ToDouble(v).ToString("R", CultureInfo.InvariantCulture) & ")::float8")
                Case TypeOf v Is DateTime : Return raw("'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'::timestamp")
                Case TypeOf v Is Byte() : Return raw("'\x" & Convert.ToHexString(CType(v, Byte())) & "'::bytea")
                Case Else : Return New Token(TK.Str, Convert.ToString(v, CultureInfo.InvariantCulture))
            End Select
        End Function

        ' ---- helpers over token lists ----

        Private Function FindClose(t As List(Of Token), open As Integer) As Integer
            Dim depth = 0
            For i = open To t.Count - 1
                If t(i).Is("(") Then depth += 1
                If t(i).Is(")") Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Throw New TSqlSyntaxError("Incorrect syntax: missing ')'.")
        End Function

        ''' <summary>The items between positions from and until (exclusive), split at commas of depth 0.</summary>
        Private Function SplitCommas(t As List(Of Token), from As Integer, until As Integer) As List(Of List(Of Token))
            Dim items As New List(Of List(Of Token)) From {New List(Of Token)}
            Dim depth = 0
            For i = from To until - 1
                If t(i).Is("(") Then depth += 1
                If t(i).Is(")") Then depth -= 1
                If depth = 0 AndAlso t(i).Is(",") Then items.Add(New List(Of Token)) : Continue For
                items(items.Count - 1).Add(t(i))
            Next
            Return items
        End Function

        ''' <summary>Index of the first keyword at depth 0 from position start, or -1.</summary>
        Private Function FindTop(t As List(Of Token), start As Integer, ParamArray words As String()) As Integer
            Dim depth = 0
            For i = start To t.Count - 1
                If t(i).Is("(") Then depth += 1
                If t(i).Is(")") Then depth -= 1
                If depth = 0 AndAlso t(i).IsAny(words) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Reads a possibly dotted name at i; returns its last part and moves i past it.</summary>
        Private Function ReadName(t As List(Of Token), ByRef i As Integer) As String
            Dim name = t(i).Text
            i += 1
            While i + 1 < t.Count AndAlso t(i).Is(".")
                name = t(i + 1).Text : i += 2
            End While
            Return name
        End Function

        Function MapType(name As String, args As String) As String
            Select Case name.ToLowerInvariant()
                Case "int", "integer" : Return "integer"
                ' tinyint becomes smallint, so negative values and values above 255 are stored.
                ' SQL Server rejects these for tinyint.
                Case "tinyint", "smallint" : Return "smallint"
                Case "bigint" : Return "bigint"
                Case "decimal", "numeric", "dec" : Return "numeric" & args
                Case "money" : Return "numeric(19,4)"
                Case "smallmoney" : Return "numeric(10,4)"
                ' The arguments are dropped, so float(n) is always eight bytes. In SQL Server,
                ' float(1) to float(24) is stored as a four-byte real.
                Case "float" : Return "float8"
                Case "real" : Return "float4"
                ' The declared length is dropped, so a longer string is stored whole. SQL Server
                ' raises a truncation error on insert or update. citext only keeps comparisons
                ' case-insensitive.
                Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname" : Return "citext"
                ' All three become millisecond timestamps. In SQL Server, datetime2 keeps up to
                ' seven fractional digits and smalldatetime is rounded to the minute.
                Case "datetime", "datetime2", "smalldatetime" : Return "timestamp(3)"
                Case "date" : Return "date"
                Case "time" : Return "time"
                Case "bit" : Return "boolean"
                Case "image", "varbinary", "binary" : Return "bytea"
                Case "uniqueidentifier" : Return "uuid"
                Case Else : Return name & args
            End Select
        End Function

        ''' <summary>The type at position i (name and optional (args)); moves i past it.</summary>
        Private Function ReadType(t As List(Of Token), ByRef i As Integer) As String
            Dim name = t(i).Text
            i += 1
            Dim args = ""
            If i < t.Count AndAlso t(i).Is("(") Then
                Dim close = FindClose(t, i)
                args = String.Concat(t.GetRange(i, close - i + 1).Select(Function(x) x.Text))
                i = close + 1
            End If
            Return MapType(name, args)
        End Function

        ' ---- statement rewrites ----

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n.</summary>
        Private Function RewriteTop(t As List(Of Token)) As List(Of Token)
            For i = 0 To t.Count - 1
                If Not t(i).Is("SELECT") Then Continue For
                Dim j = i + 1
                If j < t.Count AndAlso t(j).IsAny("DISTINCT", "ALL") Then j += 1
                If j + 1 >= t.Count OrElse Not t(j).Is("TOP") Then Continue For
                Dim countEnd = If(t(j + 1).Is("("), FindClose(t, j + 1), j + 1)
                Dim count = t.GetRange(j + 1, countEnd - j)
                t = New List(Of Token)(t)
                t.RemoveRange(j, countEnd - j + 1)
                Dim depth = 0, scopeEnd = t.Count
                For k = i + 1 To t.Count - 1
                    If t(k).Is("(") Then depth += 1
                    If t(k).Is(")") Then
                        If depth = 0 Then scopeEnd = k : Exit For
                        depth -= 1
                    End If
                Next
                If scopeEnd > 0 AndAlso t(scopeEnd - 1).Is(";") Then scopeEnd -= 1
                t.Insert(scopeEnd, New Token(TK.Ident, "LIMIT"))
                t.InsertRange(scopeEnd + 1, count)
            Next
            Return t
        End Function

        ''' <summary>SQL Server gives an expression without an alias no column name (PostgreSQL would say "count", "?column?").</summary>
        Private Function BlankUnnamedColumns(t As List(Of Token)) As List(Of Token)
            Dim start = 1
            While start < t.Count AndAlso t(start).IsAny("DISTINCT", "ALL") : start += 1 : End While
            Dim listEnd = FindTop(t, start, "FROM", "WHERE", "UNION", "ORDER", "GROUP", "LIMIT", "INTO", ";")
            If listEnd < 0 Then listEnd = t.Count
            Dim result = t.GetRange(0, start)
            Dim items = SplitCommas(t, start, listEnd)
            For k = 0 To items.Count - 1
                Dim item = items(k)
                If k > 0 Then result.Add(New Token(TK.Op, ","))
                result.AddRange(item)
                If item.Count = 0 Then Continue For
                Dim last = item(item.Count - 1)
                Dim before = If(item.Count > 1, item(item.Count - 2), Nothing)
                Dim isNamed = last.Kind = TK.QIdent OrElse last.Is("*") OrElse
                    (last.Kind = TK.Ident AndAlso Not last.IsAny("END", "NULL") AndAlso
                     (before Is Nothing OrElse before.Kind <> TK.Op OrElse before.Is(".") OrElse before.Is(")")))
                If Not isNamed Then result.Add(New Token(TK.Raw, "AS ""?column?"""))
                ' an alias keeps its spelling, as in SQL Server, unless the statement refers to it
                Dim isAlias = isNamed AndAlso last.Kind = TK.Ident AndAlso before IsNot Nothing AndAlso Not before.Is(".")
                If isAlias AndAlso last.Text <> last.Text.ToLowerInvariant() AndAlso
                   Not t.Skip(listEnd).Any(Function(x) x.Text.Equals(last.Text, StringComparison.OrdinalIgnoreCase)) Then
                    result(result.Count - 1) = New Token(TK.Raw, """" & last.Text & """")
                End If
            Next
            result.AddRange(t.GetRange(listEnd, t.Count - listEnd))
            Return result
        End Function

        ''' <summary>UPDATE alias SET ... FROM table alias[, ...] WHERE ... becomes UPDATE table alias SET ... [FROM rest] WHERE ...;
        ''' and SET targets lose their qualifier.</summary>
        Private Function RewriteUpdate(t As List(Of Token)) As List(Of Token)
            Dim setIdx = FindTop(t, 1, "SET")
            If setIdx < 0 Then Return t
            Dim fromIdx = FindTop(t, setIdx, "FROM")
            Dim result As New List(Of Token)
            If fromIdx < 0 Then
                result.AddRange(t.GetRange(0, setIdx))
            Else
                Dim whereIdx = FindTop(t, fromIdx, "WHERE")
                If whereIdx < 0 Then whereIdx = t.Count
                Dim target = t(1).Text
                Dim items = SplitCommas(t, fromIdx + 1, whereIdx)
                Dim chosen = items.FirstOrDefault(Function(item) item.Count > 0 AndAlso
                    (item(item.Count - 1).Text.Equals(target, StringComparison.OrdinalIgnoreCase) OrElse
                     (item.Count = 1 AndAlso item(0).Text.Equals(target, StringComparison.OrdinalIgnoreCase))))
                If chosen Is Nothing OrElse items.Any(Function(item) item.Any(Function(x) x.Is("JOIN"))) Then
                    Throw New TSqlSyntaxError("UPDATE ... FROM: only a comma list naming the target is supported.")
                End If
                items.Remove(chosen)
                result.Add(t(0))
                result.AddRange(chosen.Where(Function(x) Not x.Is("AS")))
                Dim setPart = t.GetRange(setIdx, fromIdx - setIdx)
                Dim rest As New List(Of Token)
                If items.Count > 0 Then
                    rest.Add(New Token(TK.Ident, "FROM"))
                    For k = 0 To items.Count - 1
                        If k > 0 Then rest.Add(New Token(TK.Op, ","))
                        rest.AddRange(items(k))
                    Next
                End If
                rest.AddRange(t.GetRange(whereIdx, t.Count - whereIdx))
                t = New List(Of Token)(result.Concat(setPart).Concat(rest))
                setIdx = result.Count
                result.Clear()
                result.AddRange(t.GetRange(0, setIdx))
            End If
            ' strip "alias." from the SET targets
            Dim depth = 0
            Dim i = setIdx
            While i < t.Count
                Dim x = t(i)
                If x.Is("(") Then depth += 1
                If x.Is(")") Then depth -= 1
                If depth = 0 AndAlso x.IsAny("FROM", "WHERE") Then Exit While
                If depth = 0 AndAlso (x.Is("SET") OrElse x.Is(",")) AndAlso i + 4 < t.Count AndAlso t(i + 2).Is(".") AndAlso t(i + 4).Is("=") Then
                    result.Add(x) : result.Add(t(i + 3)) : i += 4 : Continue While
                End If
                result.Add(x) : i += 1
            End While
            result.AddRange(t.GetRange(i, t.Count - i))
            Return result
        End Function

        ''' <summary>INSERT ... SELECT a, b (no FROM) becomes INSERT ... VALUES (a, b), so literals take the column types.</summary>
        Private Function RewriteInsertSelect(t As List(Of Token)) As List(Of Token)
            Dim sel = FindTop(t, 1, "SELECT")
            If sel < 0 OrElse FindTop(t, sel + 1, "FROM", "WHERE", "UNION", "ORDER", "GROUP") >= 0 Then Return t
            Dim result = t.GetRange(0, sel)
            result.Add(New Token(TK.Ident, "VALUES")) : result.Add(New Token(TK.Op, "("))
            result.AddRange(t.GetRange(sel + 1, t.Count - sel - 1).Where(Function(x) Not x.Is(";")))
            result.Add(New Token(TK.Op, ")"))
            Return result
        End Function

        ''' <summary>SQL Server stores '' into a number column as 0 and into a datetime column as 1900-01-01.</summary>
        Private Sub FixEmptyStrings(t As List(Of Token))
            Dim types As Dictionary(Of String, String) = Nothing
            Dim fix = Sub(item As List(Of Token), index As Integer, column As String)
                          If item.Count <> 1 OrElse item(0).Kind <> TK.Str OrElse item(0).Text <> "" Then Return
                          Dim pgType As String = Nothing
                          If column Is Nothing OrElse Not types.TryGetValue(column, pgType) Then Return
                          Select Case pgType
                              Case "int2", "int4", "int8", "numeric", "float4", "float8", "bool" : t(index) = New Token(TK.Num, "0")
                              Case "timestamp", "date" : t(index) = New Token(TK.Str, "1900-01-01")
                          End Select
                      End Sub
            Dim i = 1
            If t(0).Is("INSERT") Then
                If t(i).Is("INTO") Then i += 1
                types = ColumnCatalog.Columns(ReadName(t, i))
                Dim columns = types.Keys.ToList()
                If i < t.Count AndAlso t(i).Is("(") Then
                    Dim close = FindClose(t, i)
                    columns = SplitCommas(t, i + 1, close).Select(Function(c) If(c.Count = 1, c(0).Text, "")).ToList()
                    i = close + 1
                End If
                If i >= t.Count OrElse Not t(i).Is("VALUES") Then Return
                i += 1
                While i < t.Count AndAlso t(i).Is("(")
                    Dim close = FindClose(t, i)
                    Dim pos = i + 1, depth = 0, col = 0
                    Dim start = pos
                    For k = i + 1 To close
                        If t(k).Is("(") Then depth += 1
                        If t(k).Is(")") Then depth -= 1
                        If (depth = 0 AndAlso t(k).Is(",")) OrElse k = close Then
                            fix(t.GetRange(start, k - start), start, If(col < columns.Count, columns(col), Nothing))
                            col += 1 : start = k + 1
                        End If
                    Next
                    i = close + 1
                    If i < t.Count AndAlso t(i).Is(",") Then i += 1
                End While
            Else
                types = ColumnCatalog.Columns(ReadName(t, i))
                Dim depth = 0
                For k = i To t.Count - 3
                    If t(k).Is("(") Then depth += 1
                    If t(k).Is(")") Then depth -= 1
                    If depth = 0 AndAlso t(k).IsAny("FROM", "WHERE") Then Exit For
                    If depth = 0 AndAlso t(k).IsAny("SET", ",") AndAlso t(k + 2).Is("=") AndAlso k + 3 < t.Count AndAlso
                       (k + 4 >= t.Count OrElse t(k + 4).IsAny(",", "WHERE", "FROM", ";")) Then
                        fix(New List(Of Token) From {t(k + 3)}, k + 3, t(k + 1).Text)
                    End If
                Next
            End If
        End Sub

        ' ---- DDL ----

        Private Function CreateTable(t As List(Of Token)) As String
            Dim i = 2
            Dim nameEnd = i
            ReadName(t, nameEnd)
            Dim open = nameEnd
            Dim close = FindClose(t, open)
            Dim defs As New List(Of String)
            For Each item In SplitCommas(t, open + 1, close)
                Dim cleaned = item.Where(Function(x) Not x.IsAny("CLUSTERED", "NONCLUSTERED")).ToList()
                If cleaned(0).IsAny("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                    defs.Add(Emit(cleaned)) : Continue For
                End If
                Dim k = 1
                Dim sb As New StringBuilder(Emit(cleaned.GetRange(0, 1)) & " " & ReadType(cleaned, k))
                Dim rest As New List(Of Token)
                While k < cleaned.Count
                    ' The seed and increment of IDENTITY(seed, increment) are skipped, so the
                    ' column uses PostgreSQL's default start and step rather than the ones
                    ' declared, unlike SQL Server.
                    If cleaned(k).Is("IDENTITY") Then
                        sb.Append(" GENERATED BY DEFAULT AS IDENTITY")
                        k += 1
                        If k < cleaned.Count AndAlso cleaned(k).Is("(") Then k = FindClose(cleaned, k) + 1
                    ElseIf cleaned(k).Is("COLLATE") Then
                        k += 2
                    Else
                        rest.Add(cleaned(k)) : k += 1
                    End If
                End While
                If rest.Count > 0 Then sb.Append(" " & Emit(rest))
                defs.Add(sb.ToString())
            Next
            Return "CREATE TABLE " & Emit(t.GetRange(2, nameEnd - 2)) & " (" & vbLf & "  " & String.Join("," & vbLf & "  ", defs) & vbLf & ")"
        End Function

        ''' <summary>CREATE FUNCTION name(@p type, ...) RETURNS type AS BEGIN RETURN expr END, as a SQL function.</summary>
        Function CreateFunction(t As List(Of Token), s As Session) As String
            If Not t(1).Is("FUNCTION") Then Throw New TSqlSyntaxError("Only CREATE FUNCTION is supported.")
            Dim i = 2
            Dim nameEnd = i
            ReadName(t, nameEnd)
            Dim open = nameEnd, close = FindClose(t, nameEnd)
            Dim parameters As New List(Of String)
            Dim saved = s.Vars
            s.Vars = New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
            For Each item In SplitCommas(t, open + 1, close)
                If item.Count = 0 Then Continue For
                Dim k = 1
                If item(k).Is("AS") Then k += 1
                Dim pname = "p_" & item(0).Text.TrimStart("@"c).ToLowerInvariant()
                parameters.Add(pname & " " & ReadType(item, k))
                s.Vars(item(0).Text) = New VarSlot With {.RawText = pname}
            Next
            i = close + 1
            If Not t(i).Is("RETURNS") Then Throw New TSqlSyntaxError("Incorrect syntax near '" & t(i).Text & "'.")
            i += 1
            Dim returns = ReadType(t, i)
            While i < t.Count AndAlso t(i).IsAny("AS", "BEGIN") : i += 1 : End While
            If i >= t.Count OrElse Not t(i).Is("RETURN") Then Throw New TSqlSyntaxError("Only functions of the form BEGIN RETURN expression END are supported.")
            Dim last = t.Count - 1
            While last > i AndAlso t(last).IsAny(";", "END") : last -= 1 : End While
            Try
                Dim body = Translate(t.GetRange(i + 1, last - i), s)
                Return $"CREATE OR REPLACE FUNCTION {Emit(t.GetRange(2, nameEnd - 2))}({String.Join(", ", parameters)}) RETURNS {returns} LANGUAGE sql VOLATILE AS $fn$ SELECT {body} $fn$"
            Finally
                s.Vars = saved
            End Try
        End Function

        ' ---- writing PostgreSQL text ----

        Function Emit(t As List(Of Token)) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < t.Count
                Dim x = t(i)
                Dim text As String
                Dim nextIsOpen = i + 1 < t.Count AndAlso t(i + 1).Is("(")
                Select Case x.Kind
                    Case TK.Str : text = "'" & x.Text.Replace("'", "''") & "'"
                    Case TK.QIdent : text = """" & x.Text.ToLowerInvariant().Replace("""", """""") & """"
                    Case TK.Op
                        text = If(x.Text = "!<", ">=", If(x.Text = "!>", "<=", x.Text))
                    Case TK.Ident
                        text = x.Text
                        Dim lower = x.Text.ToLowerInvariant()
                        If nextIsOpen Then
                            Select Case lower
                                Case "isnull" : text = "coalesce"
                                ' lastval() is not limited to the current scope as SCOPE_IDENTITY
                                ' is, so a sequence used inside a trigger or function changes the
                                ' result. Where no value has been taken it raises an error,
                                ' whereas SQL Server gives NULL.
                                Case "scope_identity" : text = "lastval"
                                Case "convert", "cast"
                                    Dim close = FindClose(t, i + 1)
                                    Dim parts = SplitCommas(t, i + 2, close)
                                    Dim typeToks As List(Of Token), expr As List(Of Token)
                                    If lower = "convert" Then
                                        ' A third CONVERT argument, the style, is never read, so
                                        ' date and number formats always follow PostgreSQL's cast
                                        ' rules instead of the style code that SQL Server applies.
                                        typeToks = parts(0) : expr = parts(1)
                                    Else
                                        Dim inner = t.GetRange(i + 2, close - i - 2)
                                        Dim asIdx = inner.FindLastIndex(Function(y) y.Is("AS"))
                                        If asIdx < 0 Then Throw New TSqlSyntaxError("Incorrect syntax near 'CAST'.")
                                        typeToks = inner.GetRange(asIdx + 1, inner.Count - asIdx - 1) : expr = inner.GetRange(0, asIdx)
                                    End If
                                    Dim k = 0
                                    Dim pgType = ReadType(typeToks, k)
                                    If pgType = "timestamp(3)" Then pgType = "timestamp"
                                    Append(sb, "CAST(" & Emit(expr) & " AS " & pgType & ")")
                                    i = close + 1
                                    Continue While
                                Case "datediff", "dateadd", "datepart", "datename"
                                    If i + 2 < t.Count AndAlso t(i + 2).Kind = TK.Ident Then
                                        Append(sb, lower & "('" & t(i + 2).Text.ToLowerInvariant() & "'")
                                        i += 3
                                        Continue While
                                    End If
                            End Select
                        End If
                    Case Else : text = x.Text
                End Select
                Dim glue = x.Is(".") OrElse (i > 0 AndAlso t(i - 1).Is("."))
                If glue Then sb.Append(text) Else Append(sb, text)
                i += 1
            End While
            Return sb.ToString()
        End Function

        Private Sub Append(sb As StringBuilder, text As String)
            If sb.Length > 0 Then sb.Append(" "c)
            sb.Append(text)
        End Sub
    End Module

End Namespace
