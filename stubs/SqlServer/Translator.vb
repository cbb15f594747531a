' Part of the SQL Server stand-in: T-SQL text into tokens, statements and SQLite's dialect.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Enum TokKind
    Word
    Ident
    Str
    Num
    Var
    Op
    Space
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub
    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(o As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = o
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TokKind.Ident OrElse (Kind = TokKind.Word AndAlso Not Translator.Reserved.Contains(Text))
        End Get
    End Property
    ''' <summary>The token in SQLite's syntax.</summary>
    Public Function Sql() As String
        Select Case Kind
            Case TokKind.Ident : Return """" & Text.Replace("""", """""") & """"
            Case TokKind.Str : Return "'" & Text.Replace("'", "''") & "'"
            Case TokKind.Space : Return " "
            Case Else : Return Text
        End Select
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>An error to answer with SQL Server's number and text.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte
    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Friend Class Translator
    Public Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "FULL",
        "CROSS", "GROUP", "ORDER", "BY", "HAVING", "UNION", "ALL", "DISTINCT", "TOP", "CASE", "WHEN", "THEN", "ELSE",
        "END", "IS", "NULL", "LIKE", "IN", "BETWEEN", "EXISTS", "ASC", "DESC", "SET", "VALUES", "INTO", "INSERT",
        "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "TABLE", "VIEW", "INDEX", "TRUNCATE", "EXEC", "EXECUTE",
        "WITH", "EXCEPT", "INTERSECT", "COLLATE", "ESCAPE", "USE", "DBCC", "DECLARE", "LIMIT", "IF", "PRIMARY",
        "KEY", "DEFAULT", "CONSTRAINT", "UNIQUE", "REFERENCES", "FOREIGN", "CHECK", "IDENTITY", "RETURN", "BEGIN",
        "FUNCTION", "RETURNS", "SCHEMA", "ADD", "COLUMN", "OVER", "PERCENT"}

    Private Shared ReadOnly StatementStart As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "TRUNCATE", "SET", "EXEC", "EXECUTE",
        "DBCC", "USE", "DECLARE", "BEGIN", "COMMIT", "ROLLBACK"}

    Private Shared ReadOnly Comparison As New HashSet(Of String) From {"=", "<", ">", "<=", ">=", "<>", "!="}

    ' ---------------------------------------------------------------- tokens and statements

    Public Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf
                    i += 1
                End While
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "["c Then
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If sql(i) = "]"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "]"c Then
                            sb.Append("]"c)
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    sb.Append(sql(i))
                    i += 1
                End While
                If i >= n Then Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.", 15)
                i += 1
                r.Add(New Tok(TokKind.Ident, sb.ToString()))
            ElseIf c = """"c OrElse c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> """"c AndAlso c <> "'"c Then i += 1
                Dim q = sql(i)
                Dim sb As New StringBuilder
                i += 1
                Dim closed = False
                While i < n
                    If sql(i) = q Then
                        If i + 1 < n AndAlso sql(i + 1) = q Then
                            sb.Append(q)
                            i += 2
                            Continue While
                        End If
                        closed = True
                        Exit While
                    End If
                    sb.Append(sql(i))
                    i += 1
                End While
                If Not closed Then Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.", 15)
                i += 1
                r.Add(New Tok(If(q = "'"c, TokKind.Str, TokKind.Ident), sb.ToString()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i))
                        i += 1
                    End While
                End If
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf c = "@"c Then
                Dim s = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                r.Add(New Tok(TokKind.Var, sql.Substring(s, i - s)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim s = i
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c OrElse sql(i) = "#"c)
                    i += 1
                End While
                r.Add(New Tok(TokKind.Word, sql.Substring(s, i - s)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" Then
                    r.Add(New Tok(TokKind.Op, two))
                    i += 2
                Else
                    r.Add(New Tok(TokKind.Op, c.ToString()))
                    i += 1
                End If
            End If
        End While
        Return r
    End Function

    ''' <summary>Splits a batch into statements: at ";" and where a statement keyword begins a new one.</summary>
    Public Shared Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim result As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For Each t In toks
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t.IsOp(";") Then
                If Significant(cur).Count > 0 Then result.Add(cur)
                cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso t.Kind = TokKind.Word AndAlso StatementStart.Contains(t.Text) AndAlso StartsNewStatement(Significant(cur), t) Then
                result.Add(cur)
                cur = New List(Of Tok)
            End If
            cur.Add(t)
        Next
        If Significant(cur).Count > 0 Then result.Add(cur)
        Return result
    End Function

    Private Shared Function StartsNewStatement(cur As List(Of Tok), t As Tok) As Boolean
        If cur.Count = 0 Then Return False
        Dim first = cur(0)
        Dim prev = cur(cur.Count - 1)
        If first.IsWord("CREATE") AndAlso cur.Any(Function(x) x.IsWord("VIEW", "FUNCTION", "PROCEDURE", "TRIGGER")) Then Return False
        If t.IsWord("ALTER") AndAlso prev.IsWord("OR") Then Return False
        If first.IsWord("BEGIN") AndAlso t.IsWord("TRAN", "TRANSACTION") Then Return False
        If t.IsWord("SELECT") Then
            If prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "AS") OrElse prev.IsOp("(") Then Return False
            If first.IsWord("INSERT") AndAlso Not cur.Any(Function(x) x.IsWord("SELECT", "VALUES")) Then Return False
            If first.IsWord("DECLARE") Then Return True
        End If
        If t.IsWord("SET") AndAlso (first.IsWord("UPDATE") OrElse first.IsWord("ALTER")) Then Return False
        If t.IsWord("DELETE", "UPDATE") AndAlso prev.IsWord("ON") Then Return False
        Return True
    End Function

    Public Shared Function Significant(toks As List(Of Tok)) As List(Of Tok)
        Return toks.Where(Function(x) x.Kind <> TokKind.Space).ToList()
    End Function

    ' ---------------------------------------------------------------- names

    ''' <summary>The stored name of a schema object: "schema.name" (dbo when no schema is given).</summary>
    Public Shared Function ObjectName(parts As List(Of String)) As String
        Dim name = parts(parts.Count - 1)
        ' A missing schema always becomes dbo here, where SQL Server would use the caller's
        ' default schema. Any database or server part before schema.name is dropped.
        Dim schema = If(parts.Count >= 2 AndAlso parts(parts.Count - 2) <> "", parts(parts.Count - 2), "dbo")
        Return schema & "." & name
    End Function

    ''' <summary>Reads a dotted name at index i of significant tokens; Nothing when none starts there.</summary>
    Public Shared Function ReadName(s As List(Of Tok), ByRef i As Integer) As List(Of String)
        If i >= s.Count Then Return Nothing
        Dim parts As New List(Of String)
        Dim j = i
        If Not (s(j).IsName OrElse s(j).IsOp(".")) Then Return Nothing
        Do
            If s(j).IsOp(".") Then
                parts.Add("")
            Else
                parts.Add(s(j).Text)
                j += 1
            End If
            If j < s.Count AndAlso s(j).IsOp(".") AndAlso j + 1 < s.Count AndAlso (s(j + 1).IsName OrElse s(j + 1).IsOp(".")) Then
                j += 1
                Continue Do
            End If
            Exit Do
        Loop
        i = j
        Return parts
    End Function

    ' ---------------------------------------------------------------- statement rewriting

    Private ReadOnly m_Session As ISessionContext
    Public Sub New(session As ISessionContext)
        m_Session = session
    End Sub

    ''' <summary>A statement (significant tokens) in SQLite's syntax.</summary>
    Public Function ToSqlite(stmt As List(Of Tok)) As String
        Dim s = Rewrite(stmt)
        Return Render(s, 0, s.Count)
    End Function

    ''' <summary>Names, functions, TOP, variables and date literals; the result has no spaces.</summary>
    Public Function Rewrite(stmt As List(Of Tok)) As List(Of Tok)
        Dim s = Significant(stmt)
        Dim o As New List(Of Tok)
        Dim objectNext = False
        Dim aliasNext = False
        Dim fromDepth = -1
        Dim depth = 0
        Dim limits As New List(Of KeyValuePair(Of Integer, String))
        Dim isCreateIndex = s.Count > 2 AndAlso s(0).IsWord("CREATE") AndAlso s.Take(4).Any(Function(x) x.IsWord("INDEX"))
        Dim onSeen = False
        Dim i = 0
        While i < s.Count
            Dim t = s(i)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then
                For k = limits.Count - 1 To 0 Step -1
                    If limits(k).Key = depth Then
                        o.Add(New Tok(TokKind.Word, "LIMIT"))
                        o.Add(New Tok(TokKind.Num, limits(k).Value))
                        limits.RemoveAt(k)
                    End If
                Next
                depth -= 1
                If depth < fromDepth Then fromDepth = -1
            End If

            ' object names after FROM, JOIN, INTO, UPDATE, TABLE, VIEW, EXISTS, (CREATE INDEX) ON
            If objectNext AndAlso (t.IsName OrElse t.IsOp(".")) Then
                Dim j = i
                Dim parts = ReadName(s, j)
                If j < s.Count AndAlso s(j).IsOp("(") AndAlso Not isCreateIndex AndAlso Not (i > 0 AndAlso s(i - 1).IsWord("INTO", "TABLE", "VIEW")) Then
                    ' a function call: handled below
                Else
                    Dim name = ObjectName(parts)
                    o.Add(New Tok(TokKind.Ident, name))
                    If aliasNext AndAlso Not (j < s.Count AndAlso (s(j).IsWord("AS") OrElse s(j).IsName)) Then
                        o.Add(New Tok(TokKind.Word, "AS"))
                        o.Add(New Tok(TokKind.Ident, parts(parts.Count - 1)))
                    End If
                    objectNext = False
                    aliasNext = False
                    i = j
                    Continue While
                End If
            End If
            objectNext = False
            aliasNext = False

            If t.Kind = TokKind.Word Then
                Dim u = t.Text.ToUpperInvariant()
                Select Case u
                    Case "FROM", "JOIN"
                        objectNext = True
                        aliasNext = Not (s(0).IsWord("DELETE"))
                        If u = "FROM" Then fromDepth = depth
                    Case "INTO", "TABLE", "VIEW", "EXISTS"
                        objectNext = True
                    Case "UPDATE"
                        objectNext = True
                        aliasNext = True
                    Case "ON"
                        If isCreateIndex AndAlso Not onSeen Then
                            onSeen = True
                            objectNext = True
                        End If
                    Case "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "SET"
                        If depth = fromDepth Then fromDepth = -1
                    Case "SELECT"
                        o.Add(t)
                        Dim k = i + 1
                        If k < s.Count AndAlso s(k).IsWord("DISTINCT", "ALL") Then
                            o.Add(s(k))
                            k += 1
                        End If
                        If k < s.Count AndAlso s(k).IsWord("TOP") Then
                            Dim n As String
                            If k + 1 < s.Count AndAlso s(k + 1).IsOp("(") Then
                                n = s(k + 2).Text
                                k += 4
                            Else
                                n = s(k + 1).Text
                                k += 2
                            End If
                            ' SQL Server supports TOP (n) PERCENT; this stub rejects it with error
                            ' 50000.
                            If k < s.Count AndAlso s(k).IsWord("PERCENT") Then Throw New SqlError(50000, "TOP … PERCENT is not supported.")
                            If k < s.Count AndAlso s(k).IsWord("DISTINCT") Then Throw New SqlError(156, "Incorrect syntax near the keyword 'DISTINCT'.", 15)
                            limits.Add(New KeyValuePair(Of Integer, String)(depth, n))
                        End If
                        i = k
                        Continue While
                End Select
                If i + 1 < s.Count AndAlso s(i + 1).IsOp("(") AndAlso (Not Reserved.Contains(t.Text) OrElse t.IsWord("LEFT", "RIGHT")) Then
                    i = RewriteFunction(s, i, o)
                    Continue While
                End If
            End If
            ' comma in a FROM list: the next name is a table
            If t.IsOp(",") AndAlso depth = fromDepth Then
                o.Add(t)
                objectNext = True
                aliasNext = True
                i += 1
                Continue While
            End If
            ' dotted names in expressions: [schema].[table].[column] -> "table"."column"
            If t.IsName Then
                Dim j = i
                Dim parts = ReadName(s, j)
                If j < s.Count AndAlso s(j).IsOp("(") AndAlso parts.Count > 1 Then
                    ' schema-qualified function call, e.g. dbo.ugrzogrz(
                    i = InlineFunction(s, i, j, parts, o)
                    Continue While
                End If
                If parts.Count > 2 Then parts = parts.Skip(parts.Count - 2).ToList()
                For p = 0 To parts.Count - 1
                    If p > 0 Then o.Add(New Tok(TokKind.Op, "."))
                    o.Add(New Tok(If(s(i).Kind = TokKind.Word AndAlso parts.Count = 1, TokKind.Word, TokKind.Ident), parts(p)))
                Next
                i = j
                Continue While
            End If
            If t.Kind = TokKind.Var Then
                Select Case t.Text.ToUpperInvariant()
                    Case "@@TRANCOUNT" : o.Add(New Tok(TokKind.Num, m_Session.TranCount.ToString()))
                    ' changes() counts only the rows changed by the latest INSERT, UPDATE or
                    ' DELETE. SQL Server's @@ROWCOUNT also counts rows returned by a SELECT and is
                    ' reset by most other statements.
                    Case "@@ROWCOUNT" : o.Add(New Tok(TokKind.Word, "changes()"))
                    ' @@IDENTITY and SCOPE_IDENTITY() both become last_insert_rowid(), the rowid
                    ' of the connection's latest insert. SQL Server keeps them apart: @@IDENTITY
                    ' covers any scope, including triggers, while SCOPE_IDENTITY covers the
                    ' current scope only.
                    Case "@@IDENTITY" : o.Add(New Tok(TokKind.Word, "last_insert_rowid()"))
                    ' A fixed string here, whereas SQL Server returns its actual version, build
                    ' and platform text.
                    Case "@@VERSION" : o.Add(New Tok(TokKind.Str, "Microsoft SQL Server 2019 (stand-in)"))
                    Case Else : o.Add(t)
                End Select
                i += 1
                Continue While
            End If
            If t.Kind = TokKind.Str AndAlso IsComparedAsDate(s, i) Then
                Dim d = ParseDate(t.Text)
                If d.HasValue Then
                    o.Add(New Tok(TokKind.Str, FormatDate(d.Value)))
                    i += 1
                    Continue While
                End If
            End If
            o.Add(t)
            i += 1
        End While
        For k = limits.Count - 1 To 0 Step -1
            o.Add(New Tok(TokKind.Word, "LIMIT"))
            o.Add(New Tok(TokKind.Num, limits(k).Value))
        Next
        Return o
    End Function

    Private Shared Function IsComparedAsDate(s As List(Of Tok), i As Integer) As Boolean
        If i > 0 AndAlso (Comparison.Contains(s(i - 1).Text) AndAlso s(i - 1).Kind = TokKind.Op OrElse s(i - 1).IsWord("BETWEEN")) Then Return True
        If i + 1 < s.Count AndAlso s(i + 1).Kind = TokKind.Op AndAlso Comparison.Contains(s(i + 1).Text) Then Return True
        If i > 1 AndAlso s(i - 1).IsWord("AND") AndAlso i > 2 AndAlso s(i - 3).IsWord("BETWEEN") Then Return True
        Return False
    End Function

    ''' <summary>Index of the ")" that closes the "(" at index open.</summary>
    Public Shared Function Closing(s As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For k = open To s.Count - 1
            If s(k).IsOp("(") Then d += 1
            If s(k).IsOp(")") Then
                d -= 1
                If d = 0 Then Return k
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax near '" & s(open).Text & "'.", 15)
    End Function

    ''' <summary>Built-in function at index i (name, then "("); returns the index after what it consumed.</summary>
    Private Function RewriteFunction(s As List(Of Tok), i As Integer, o As List(Of Tok)) As Integer
        Dim name = s(i).Text.ToUpperInvariant()
        Dim open = i + 1
        Dim close = Closing(s, open)
        Dim inner = s.GetRange(open + 1, close - open - 1)
        Select Case name
            Case "CONVERT", "TRY_CONVERT"
                Dim comma = TopLevel(inner, ",")
                Dim typeText = String.Join("", inner.Take(comma(0)).Select(Function(x) x.Text))
                o.Add(New Tok(TokKind.Word, "tsql_convert"))
                o.Add(New Tok(TokKind.Op, "("))
                o.Add(New Tok(TokKind.Str, typeText))
                o.Add(New Tok(TokKind.Op, ","))
                o.AddRange(Rewrite(inner.Skip(comma(0) + 1).ToList()))
                o.Add(New Tok(TokKind.Op, ")"))
                Return close + 1
            Case "CAST"
                Dim asAt = inner.FindLastIndex(Function(x) x.IsWord("AS"))
                Dim typeText = String.Join("", inner.Skip(asAt + 1).Select(Function(x) x.Text))
                o.Add(New Tok(TokKind.Word, "tsql_convert"))
                o.Add(New Tok(TokKind.Op, "("))
                o.Add(New Tok(TokKind.Str, typeText))
                o.Add(New Tok(TokKind.Op, ","))
                o.AddRange(Rewrite(inner.Take(asAt).ToList()))
                o.Add(New Tok(TokKind.Op, ")"))
                Return close + 1
        End Select
        Dim mapped As String
        Select Case name
            Case "LEN" : mapped = "tsql_len"
            ' SQLite's substr counts a negative start from the end of the string. T-SQL SUBSTRING
            ' instead treats positions before 1 as shortening the result.
            Case "SUBSTRING" : mapped = "substr"
            Case "LEFT" : mapped = "tsql_left"
            Case "RIGHT" : mapped = "tsql_right"
            Case "ISNULL" : mapped = "ifnull"
            ' These three map to one function, although SQL Server's SYSDATETIME gives datetime2
            ' precision. In T-SQL, CURRENT_TIMESTAMP is written without parentheses, so that form
            ' never reaches this branch and passes through unchanged as SQLite's
            ' CURRENT_TIMESTAMP, which is UTC text.
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP" : mapped = "tsql_getdate"
            Case "QUOTENAME" : mapped = "tsql_quotename"
            Case "CHARINDEX" : mapped = "tsql_charindex"
            Case "YEAR", "MONTH", "DAY" : mapped = "tsql_" & name.ToLowerInvariant()
            Case "SCOPE_IDENTITY" : mapped = "last_insert_rowid"
            Case "NEWID" : mapped = "tsql_newid"
            Case Else : mapped = s(i).Text
        End Select
        o.Add(New Tok(TokKind.Word, mapped))
        o.Add(New Tok(TokKind.Op, "("))
        o.AddRange(Rewrite(inner))
        o.Add(New Tok(TokKind.Op, ")"))
        Return close + 1
    End Function

    ''' <summary>A user function call (schema.name(args)): its RETURN expression with the arguments put in.</summary>
    Private Function InlineFunction(s As List(Of Tok), i As Integer, openAt As Integer, parts As List(Of String), o As List(Of Tok)) As Integer
        Dim close = Closing(s, openAt)
        Dim def = m_Session.FindFunction(ObjectName(parts))
        If def Is Nothing Then Throw New SqlError(4121, "Cannot find either column """ & parts(parts.Count - 2) & """ or the user-defined function or aggregate """ & String.Join(".", parts) & """, or the name is ambiguous.")
        Dim inner = s.GetRange(openAt + 1, close - openAt - 1)
        Dim args As New List(Of List(Of Tok))
        Dim commas = TopLevel(inner, ",")
        Dim last = 0
        For Each c In commas.Concat({inner.Count})
            args.Add(inner.GetRange(last, c - last))
            last = c + 1
        Next
        If inner.Count = 0 Then args.Clear()
        ' Too many arguments also raise 313 with the "insufficient" text here. SQL Server reports
        ' too many arguments with error 8144.
        If args.Count <> def.Parameters.Count Then Throw New SqlError(313, "An insufficient number of arguments were supplied for the procedure or function " & String.Join(".", parts) & ".")
        Dim body As New List(Of Tok)
        For Each b In Significant(Tokenize(def.Body))
            Dim p = If(b.Kind = TokKind.Var, def.Parameters.FindIndex(Function(x) String.Equals(x, b.Text, StringComparison.OrdinalIgnoreCase)), -1)
            If p >= 0 Then
                body.Add(New Tok(TokKind.Op, "("))
                body.AddRange(args(p))
                body.Add(New Tok(TokKind.Op, ")"))
            Else
                body.Add(b)
            End If
        Next
        o.Add(New Tok(TokKind.Op, "("))
        ' Each parameter use is replaced by its argument's tokens, so an argument used twice in
        ' the body is evaluated twice, while SQL Server evaluates each argument once before
        ' running the function.
        o.AddRange(Rewrite(body))
        o.Add(New Tok(TokKind.Op, ")"))
        Return close + 1
    End Function

    ''' <summary>Indexes of op at nesting depth 0.</summary>
    Public Shared Function TopLevel(s As List(Of Tok), op As String) As List(Of Integer)
        Dim r As New List(Of Integer)
        Dim d = 0
        For k = 0 To s.Count - 1
            If s(k).IsOp("(") Then d += 1
            If s(k).IsOp(")") Then d -= 1
            If d = 0 AndAlso s(k).IsOp(op) Then r.Add(k)
        Next
        Return r
    End Function

    ' ---------------------------------------------------------------- rendering with T-SQL "+"

    ''' <summary>
    ''' Writes tokens [from, until) as SQLite text. "+" follows T-SQL: in each additive chain it
    ''' becomes tsql_add(a, b), which adds numbers and joins text.
    ''' </summary>
    Public Shared Function Render(s As List(Of Tok), from As Integer, until As Integer) As String
        ' items at this level: a token, a parenthesised group or a CASE … END group
        Dim items As New List(Of String)
        Dim kinds As New List(Of Tok)
        Dim k = from
        While k < until
            Dim t = s(k)
            If t.IsOp("(") Then
                Dim c = Closing(s, k)
                items.Add("(" & Render(s, k + 1, c) & ")")
                kinds.Add(Nothing)
                k = c + 1
            ElseIf t.IsWord("CASE") Then
                Dim d = 0
                Dim e = k
                Do
                    If s(e).IsWord("CASE") Then d += 1
                    If s(e).IsWord("END") Then d -= 1
                    If d = 0 Then Exit Do
                    e += 1
                Loop While e < until
                items.Add("CASE " & Render(s, k + 1, e) & " END")
                kinds.Add(Nothing)
                k = e + 1
            Else
                items.Add(t.Sql())
                kinds.Add(t)
                k += 1
            End If
        End While
        Dim out As New StringBuilder
        Dim idx = 0
        While idx < items.Count
            ' an additive chain starts at an operand followed by "+" or "-"
            Dim chainEnd = idx
            Dim hasPlus = False
            Dim operands As New List(Of String)
            Dim ops As New List(Of String)
            Dim cur As New List(Of String)
            Dim j = idx
            While j < items.Count
                Dim kt = kinds(j)
                If kt IsNot Nothing AndAlso IsBoundary(kt) Then Exit While
                If kt IsNot Nothing AndAlso (kt.IsOp("+") OrElse kt.IsOp("-")) AndAlso cur.Count > 0 AndAlso Not IsOperator(kinds(j - 1)) Then
                    operands.Add(String.Join(" ", cur))
                    ops.Add(kt.Text)
                    If kt.IsOp("+") Then hasPlus = True
                    cur = New List(Of String)
                Else
                    cur.Add(items(j))
                End If
                j += 1
            End While
            If cur.Count > 0 Then operands.Add(String.Join(" ", cur))
            If j = idx Then
                out.Append(items(idx)).Append(" "c)
                idx += 1
                Continue While
            End If
            If hasPlus AndAlso operands.Count = ops.Count + 1 Then
                Dim acc = operands(0)
                For o = 0 To ops.Count - 1
                    acc = If(ops(o) = "+", "tsql_add(" & acc & ", " & operands(o + 1) & ")", "(" & acc & " - " & operands(o + 1) & ")")
                Next
                out.Append(acc).Append(" "c)
            Else
                For m = idx To j - 1
                    out.Append(items(m)).Append(" "c)
                Next
            End If
            idx = j
        End While
        Return out.ToString().TrimEnd()
    End Function

    Private Shared Function IsOperator(t As Tok) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = TokKind.Op
    End Function

    Private Shared Function IsBoundary(t As Tok) As Boolean
        If t.Kind = TokKind.Op Then Return Comparison.Contains(t.Text) OrElse t.Text = "," OrElse t.Text = ";"
        Return t.Kind = TokKind.Word AndAlso Reserved.Contains(t.Text) AndAlso Not t.IsWord("NULL")
    End Function

    ' ---------------------------------------------------------------- dates

    Private Shared ReadOnly DateForms() As String = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss",
        "yyyyMMdd", "yy-MM-dd HH:mm:ss", "d.M.yyyy HH:mm:ss", "d.M.yyyy H:mm:ss", "d.M.yyyy HH:mm", "d.M.yyyy", "M/d/yyyy h:mm:ss tt", "M/d/yyyy HH:mm:ss", "M/d/yyyy"}

    ''' <summary>A date in one of the literal forms T-SQL reads here; Nothing when the text is none.</summary>
    Public Shared Function ParseDate(text As String) As Date?
        Dim d As Date
        ' Only these fixed forms are read, whatever the session's language. SQL Server's reading
        ' of ambiguous forms such as d.M.yyyy depends on SET DATEFORMAT and SET LANGUAGE.
        If Date.TryParseExact(text.Trim(), DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>How dates are stored: ISO text, with fractions only when there are any.</summary>
    Public Shared Function FormatDate(d As Date) As String
        Return If(d.Millisecond = 0 AndAlso d.Ticks Mod TimeSpan.TicksPerSecond = 0, d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
    End Function
End Class

''' <summary>What the translator needs of the session.</summary>
Friend Interface ISessionContext
    ReadOnly Property TranCount As Integer
    Function FindFunction(name As String) As FunctionDef
End Interface

''' <summary>A scalar user function: parameter names and its RETURN expression.</summary>
Friend Class FunctionDef
    Public Name As String
    Public Parameters As New List(Of String)
    Public Body As String
End Class
