' Stands in for SQL Server: a small T-SQL tokenizer and parser. The parser splits a batch
' into statements (T-SQL needs no ';' between them) and understands the control flow the
' library uses: DECLARE, SET/SELECT @var =, IF [NOT] EXISTS ... BEGIN ... END ELSE ...
Imports System.Text

Namespace SqlServerStandIn

    Public Enum TK
        Ident
        QIdent
        Var
        Num
        Str
        Op
        Raw
        Eof
    End Enum

    Public Class Token
        Public Kind As TK
        Public Text As String

        Sub New(kind As TK, text As String)
            Me.Kind = kind : Me.Text = text
        End Sub

        ''' <summary>True for the keyword or punctuation given (keywords case-insensitive).</summary>
        Function [Is](word As String) As Boolean
            Return (Kind = TK.Ident OrElse Kind = TK.Op) AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function

        Function IsAny(ParamArray words As String()) As Boolean
            Return words.Any(Function(w) [Is](w))
        End Function

        Public Overrides Function ToString() As String
            Select Case Kind
                Case TK.Str : Return "'" & Text.Replace("'", "''") & "'"
                Case TK.QIdent : Return "[" & Text & "]"
                Case Else : Return Text
            End Select
        End Function
    End Class

    Public Class TSqlSyntaxError
        Inherits Exception
        Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Module Lexer
        Public ReadOnly EofToken As New Token(TK.Eof, "")

        Function Tokenize(s As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim i = 0, n = s.Length
            While i < n
                Dim c = s(i)
                Dim nx = If(i + 1 < n, s(i + 1), ChrW(0))
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "-"c AndAlso nx = "-"c Then
                    While i < n AndAlso s(i) <> vbLf : i += 1 : End While
                ElseIf c = "/"c AndAlso nx = "*"c Then
                    Dim e = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(e < 0, n, e + 2)
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                    If c <> "'"c Then i += 1
                    Dim sb As New StringBuilder()
                    i += 1
                    Do
                        If i >= n Then Throw New TSqlSyntaxError("Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                        If s(i) = "'"c Then
                            If i + 1 < n AndAlso s(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue Do
                            i += 1 : Exit Do
                        End If
                        sb.Append(s(i)) : i += 1
                    Loop
                    list.Add(New Token(TK.Str, sb.ToString()))
                ElseIf c = "["c OrElse c = """"c Then
                    Dim close = If(c = "["c, "]"c, """"c)
                    ' A ]] inside a bracketed name ends the identifier here, whereas SQL Server
                    ' reads ]] as one literal ].
                    Dim e = s.IndexOf(close, i + 1)
                    If e < 0 Then Throw New TSqlSyntaxError("Unclosed quoted identifier.")
                    list.Add(New Token(TK.QIdent, s.Substring(i + 1, e - i - 1)))
                    i = e + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                    Dim st = i
                    While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                    list.Add(New Token(TK.Num, s.Substring(st, i - st)))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                    Dim st = i
                    i += 1
                    While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "@"c OrElse s(i) = "#"c OrElse s(i) = "$"c) : i += 1 : End While
                    list.Add(New Token(If(c = "@"c, TK.Var, TK.Ident), s.Substring(st, i - st)))
                Else
                    Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                    If {"<=", ">=", "<>", "!=", "!<", "!>", "+=", "-="}.Contains(two) Then
                        list.Add(New Token(TK.Op, two)) : i += 2
                    Else
                        list.Add(New Token(TK.Op, c.ToString())) : i += 1
                    End If
                End If
            End While
            Return list
        End Function
    End Module

    ''' <summary>One parsed T-SQL statement.</summary>
    Public Class Stmt
        Public Kind As String          ' plain, if, block, declare, set, tx, function, return, noop
        Public Toks As List(Of Token)  ' the statement (plain, function), the condition (if), the value (set)
        Public Name As String          ' the variable (set), begin/commit/rollback (tx)
        Public Body As New List(Of Stmt) ' block; for if: then, else (Nothing when absent)
        Public Decls As New List(Of (Name As String, Type As String, Init As List(Of Token)))
    End Class

    Public Class Parser
        Private ReadOnly _t As List(Of Token)
        Private _pos As Integer

        Private Shared ReadOnly StatementStarts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "WHILE", "RETURN",
            "PRINT", "EXEC", "EXECUTE", "CREATE", "DROP", "ALTER", "TRUNCATE", "COMMIT", "ROLLBACK", "GO"}

        Sub New(tokens As List(Of Token))
            _t = tokens
        End Sub

        Private Function Peek(Optional k As Integer = 0) As Token
            Return If(_pos + k < _t.Count, _t(_pos + k), EofToken)
        End Function

        Function ParseAll() As List(Of Stmt)
            Dim list As New List(Of Stmt)
            While Peek().Kind <> TK.Eof
                list.Add(ParseStatement())
            End While
            Return list
        End Function

        Private Function Expect(word As String) As Token
            If Not Peek().Is(word) Then Throw New TSqlSyntaxError($"Incorrect syntax near '{Peek().Text}', expected {word}.")
            _pos += 1
            Return _t(_pos - 1)
        End Function

        Private Function ParseStatement() As Stmt
            Dim t = Peek()
            If t.Is(";") Then _pos += 1 : Return New Stmt With {.Kind = "noop"}
            If t.Kind <> TK.Ident Then Throw New TSqlSyntaxError($"Incorrect syntax near '{t.Text}'.")
            Select Case t.Text.ToUpperInvariant()
                Case "BEGIN"
                    If Peek(1).IsAny("TRAN", "TRANSACTION") Then
                        _pos += 2
                        If Peek().Kind = TK.Ident AndAlso Not StatementStarts.Contains(Peek().Text) Then _pos += 1
                        Return New Stmt With {.Kind = "tx", .Name = "begin"}
                    End If
                    _pos += 1
                    Dim block As New Stmt With {.Kind = "block"}
                    While Not Peek().Is("END")
                        If Peek().Kind = TK.Eof Then Throw New TSqlSyntaxError("Incorrect syntax: BEGIN without END.")
                        block.Body.Add(ParseStatement())
                    End While
                    _pos += 1
                    Return block
                Case "IF"
                    _pos += 1
                    Dim s As New Stmt With {.Kind = "if", .Toks = CollectExpression()}
                    If s.Toks.Count = 0 Then Throw New TSqlSyntaxError("Incorrect syntax near 'IF'.")
                    s.Body.Add(ParseStatement())
                    While Peek().Is(";") : _pos += 1 : End While
                    If Peek().Is("ELSE") Then
                        _pos += 1
                        s.Body.Add(ParseStatement())
                    Else
                        s.Body.Add(Nothing)
                    End If
                    Return s
                Case "DECLARE"
                    _pos += 1
                    Dim s As New Stmt With {.Kind = "declare"}
                    Do
                        Dim v = Peek()
                        If v.Kind <> TK.Var Then Throw New TSqlSyntaxError($"Incorrect syntax near '{v.Text}'.")
                        _pos += 1
                        If Peek().Is("AS") Then _pos += 1
                        Dim typeName = Peek().Text : _pos += 1
                        If Peek().Is("(") Then
                            While Not Peek().Is(")") AndAlso Peek().Kind <> TK.Eof : _pos += 1 : End While
                            _pos += 1
                        End If
                        Dim init As List(Of Token) = Nothing
                        If Peek().Is("=") Then _pos += 1 : init = CollectExpression(stopAtComma:=True)
                        s.Decls.Add((v.Text, typeName, init))
                        If Not Peek().Is(",") Then Exit Do
                        _pos += 1
                    Loop
                    Return s
                Case "SET"
                    If Peek(1).Kind = TK.Var Then
                        Dim name = Peek(1).Text
                        _pos += 2
                        Dim op = Peek().Text
                        ' Only =, += and -= are accepted here. SQL Server also allows *=, /=, %=,
                        ' &=, |= and ^=, which this lexer splits into two tokens, so they fail
                        ' here.
                        If Not {"=", "+=", "-="}.Contains(op) Then Throw New TSqlSyntaxError($"Incorrect syntax near '{op}'.")
                        _pos += 1
                        Dim value = CollectExpression()
                        If op <> "=" Then ' SET @x += e is SET @x = @x + (e)
                            Dim full As New List(Of Token) From {New Token(TK.Var, name), New Token(TK.Op, op(0)), New Token(TK.Op, "(")}
                            full.AddRange(value) : full.Add(New Token(TK.Op, ")"))
                            value = full
                        End If
                        Return New Stmt With {.Kind = "set", .Name = name, .Toks = value}
                    End If
                    _pos += 1
                    ' SET options such as NOCOUNT are read and discarded here without effect,
                    ' unlike in SQL Server.
                    CollectExpression() ' SET NOCOUNT ON and the like
                    Return New Stmt With {.Kind = "noop"}
                Case "COMMIT", "ROLLBACK"
                    _pos += 1
                    Dim kind = t.Text.ToLowerInvariant()
                    If Peek().IsAny("TRAN", "TRANSACTION", "WORK") Then _pos += 1
                    If Peek().Kind = TK.Ident AndAlso Not StatementStarts.Contains(Peek().Text) Then _pos += 1
                    Return New Stmt With {.Kind = "tx", .Name = kind}
                Case "RETURN"
                    _pos += 1
                    Return New Stmt With {.Kind = "return"}
                ' PRINT text is dropped here instead of being sent to the client as a message.
                Case "PRINT", "GO"
                    _pos += 1
                    CollectExpression()
                    Return New Stmt With {.Kind = "noop"}
                Case "CREATE"
                    If Peek(1).IsAny("FUNCTION", "PROCEDURE", "PROC", "VIEW", "TRIGGER") Then
                        Dim rest = _t.GetRange(_pos, _t.Count - _pos)
                        _pos = _t.Count
                        Return New Stmt With {.Kind = "function", .Toks = rest}
                    End If
                    Return New Stmt With {.Kind = "plain", .Toks = CollectPlain()}
                Case "SELECT", "INSERT", "UPDATE", "DELETE", "DROP", "ALTER", "TRUNCATE", "WITH"
                    Return New Stmt With {.Kind = "plain", .Toks = CollectPlain()}
                ' WHILE, EXEC and EXECUTE count as statement starts but have no case, so they
                ' raise a syntax error here, whereas SQL Server runs loops and procedures.
                Case Else
                    Throw New TSqlSyntaxError($"Incorrect syntax near '{t.Text}'.")
            End Select
        End Function

        ''' <summary>An expression or condition: up to the next statement at nesting depth 0.</summary>
        Private Function CollectExpression(Optional stopAtComma As Boolean = False) As List(Of Token)
            Dim list As New List(Of Token)
            Dim depth = 0, caseDepth = 0
            Do
                Dim t = Peek()
                If t.Kind = TK.Eof Then Exit Do
                If depth = 0 Then
                    If t.Is(";") OrElse t.Is(")") Then Exit Do
                    If stopAtComma AndAlso t.Is(",") Then Exit Do
                    If t.Is("CASE") Then caseDepth += 1
                    If t.Is("END") AndAlso caseDepth > 0 Then
                        caseDepth -= 1
                    ElseIf caseDepth = 0 AndAlso t.Kind = TK.Ident AndAlso StatementStarts.Contains(t.Text) Then
                        Exit Do
                    End If
                End If
                If t.Is("(") Then depth += 1
                If t.Is(")") Then depth -= 1
                list.Add(t) : _pos += 1
            Loop
            Return list
        End Function

        ''' <summary>A SELECT/INSERT/UPDATE/DELETE/DDL statement, up to where the next one starts.</summary>
        Private Function CollectPlain() As List(Of Token)
            Dim first = Peek()
            Dim list As New List(Of Token) From {first}
            _pos += 1
            Dim depth = 0, caseDepth = 0
            Dim isInsert = first.Is("INSERT"), isUpdate = first.Is("UPDATE")
            Dim sawSelect = first.Is("SELECT"), sawSet = False, sawValues = False
            Do
                Dim t = Peek()
                If t.Kind = TK.Eof Then Exit Do
                If depth = 0 Then
                    If t.Is(";") Then _pos += 1 : Exit Do
                    If t.Is(")") Then Exit Do
                    If t.Is("CASE") Then caseDepth += 1
                    If t.Is("VALUES") Then sawValues = True
                    If t.Is("END") AndAlso caseDepth > 0 Then
                        caseDepth -= 1
                    ElseIf caseDepth = 0 AndAlso t.Kind = TK.Ident AndAlso StatementStarts.Contains(t.Text) Then
                        Dim continues = False
                        If t.Is("SELECT") Then
                            Dim prev = list(list.Count - 1)
                            If prev.IsAny("UNION", "ALL", "EXCEPT", "INTERSECT") Then
                                continues = True
                            ElseIf isInsert AndAlso Not sawSelect AndAlso Not sawValues Then
                                continues = True : sawSelect = True
                            End If
                        ElseIf t.Is("SET") AndAlso isUpdate AndAlso Not sawSet Then
                            continues = True : sawSet = True
                        End If
                        If Not continues Then Exit Do
                    End If
                End If
                If t.Is("(") Then depth += 1
                If t.Is(")") Then depth -= 1
                list.Add(t) : _pos += 1
            Loop
            Return list
        End Function
    End Class

End Namespace
