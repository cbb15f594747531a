' Part of the SQL Server stand-in: runs the statements of a batch against the SQLite database and
' writes their results as TDS tokens.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Splits each T-SQL batch into statements and handles session settings, transactions and DDL
''' itself. Every other statement is translated to SQLite SQL and run, and each result is written as
''' TDS tokens followed by a DONE token. Query rows are fully buffered before COLMETADATA is
''' written, because column types are settled from schema information or from the values read.
''' SQLite error messages are mapped onto SQL Server error numbers by pattern. INSERT BULK only
''' records the target table and columns in fields; a later BulkLoad call reads the rows and clears
''' that state, so the two calls must come in that order.
''' </summary>
Friend Class Executor
    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10

    Private ReadOnly m_Session As TdsSession
    Private ReadOnly m_Db As Database
    Private ReadOnly m_Con As SqliteConnection
    Private ReadOnly m_Translator As Translator
    Private m_FmtOnly As Boolean
    Private m_BrowseKeys As Boolean
    ' pending INSERT BULK: table and columns
    Private m_BulkTable As String
    Private m_BulkColumns As List(Of String)
    ''' <summary>With SQLSTANDIN_TRACE set, every batch is written to the console.</summary>
    Private Shared ReadOnly m_Trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") <> ""

    Public Sub New(session As TdsSession, db As Database, con As SqliteConnection)
        m_Session = session
        m_Db = db
        m_Con = con
        m_Translator = New Translator(session)
    End Sub

    Public Sub Reset()
        m_FmtOnly = False
        m_BrowseKeys = False
        m_BulkTable = Nothing
    End Sub

    ''' <summary>Runs every statement of a batch; errors end the statement, not the batch.</summary>
    Public Sub Run(sql As String, params As Dictionary(Of String, Object), w As TdsWriter, inProc As Boolean)
        Dim doneToken As Byte = If(inProc, CByte(&HFF), CByte(&HFD))
        Dim statements As List(Of List(Of Tok))
        Try
            statements = Translator.SplitStatements(Translator.Tokenize(sql))
        Catch ex As SqlError
            w.WriteMessage(True, ex.Number, ex.Severity, ex.Message)
            w.WriteDone(doneToken, DONE_ERROR Or DONE_MORE, 0)
            Return
        End Try
        If m_Trace Then Console.WriteLine("batch: " & sql)
        ' A failing statement only writes an error, and the loop goes on to the next statement.
        ' SQL Server instead rejects the whole batch before running anything when it finds a
        ' syntax error, so earlier statements here may already have taken effect.
        For Each stmt In statements
            If m_Session.AttentionPending() Then Exit For
            Try
                Dim count = Execute(Translator.Significant(stmt), params, w)
                w.WriteDone(doneToken, DONE_MORE Or If(count >= 0, DONE_COUNT, 0), Math.Max(count, 0))
            Catch ex As Exception
                Dim e = AsSqlError(ex)
                If m_Trace Then Console.WriteLine("error: " & e.Message)
                w.WriteMessage(True, e.Number, e.Severity, e.Message)
                w.WriteDone(doneToken, DONE_ERROR Or DONE_MORE, 0)
            End Try
        Next
    End Sub

    ''' <summary>SQLite's messages as SQL Server's errors.</summary>
    Private Shared Function AsSqlError(ex As Exception) As SqlError
        If TypeOf ex Is SqlError Then Return CType(ex, SqlError)
        Dim m = ex.Message
        Dim g As Match
        g = Regex.Match(m, "no such table: (.+?)(\r|\n|$)")
        If g.Success Then Return New SqlError(208, "Invalid object name '" & g.Groups(1).Value.Trim().Replace("main.", "") & "'.")
        g = Regex.Match(m, "no such column: (.+?)(\r|\n|$)")
        If g.Success Then Return New SqlError(207, "Invalid column name '" & g.Groups(1).Value.Trim() & "'.")
        g = Regex.Match(m, "(table|view) ""?(.+?)""? already exists")
        If g.Success Then Return New SqlError(2714, "There is already an object named '" & g.Groups(2).Value & "' in the database.")
        g = Regex.Match(m, "UNIQUE constraint failed: (.+?)(\r|\n|$)")
        If g.Success Then Return New SqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object '" & g.Groups(1).Value.Trim() & "'.", 14)
        g = Regex.Match(m, "NOT NULL constraint failed: (.+)\.(.+?)(\r|\n|$)")
        If g.Success Then Return New SqlError(515, "Cannot insert the value NULL into column '" & g.Groups(2).Value.Trim() & "', table '" & g.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        g = Regex.Match(m, "near ""(.+?)"": syntax error")
        If g.Success Then Return New SqlError(102, "Incorrect syntax near '" & g.Groups(1).Value & "'.", 15)
        g = Regex.Match(m, "no such function: (.+?)(\r|\n|$)")
        If g.Success Then Return New SqlError(195, "'" & g.Groups(1).Value.Trim() & "' is not a recognized built-in function name.", 15)
        g = Regex.Match(m, "(Conversion failed[^\r\n]*)")
        If g.Success Then Return New SqlError(245, g.Groups(1).Value)
        Return New SqlError(50000, m.Replace("SQLite error" & vbCrLf, "").Replace("SQL logic error" & vbLf, "").Trim())
    End Function

    ' ---------------------------------------------------------------- statements

    ''' <summary>Runs one statement; returns its row count (-1: none).</summary>
    Private Function Execute(s As List(Of Tok), params As Dictionary(Of String, Object), w As TdsWriter) As Long
        Dim first = s(0).Text.ToUpperInvariant()
        Dim second = If(s.Count > 1, s(1).Text.ToUpperInvariant(), "")
        Select Case first
            ' Only FMTONLY and NO_BROWSETABLE change anything here. Every other SET option, such
            ' as NOCOUNT, is accepted and ignored, so row counts are still sent with DONE_COUNT
            ' where SQL Server under NOCOUNT ON would leave them out.
            Case "SET"
                If second = "FMTONLY" Then m_FmtOnly = s(2).IsWord("ON")
                If second = "NO_BROWSETABLE" Then m_BrowseKeys = s(2).IsWord("ON")
                Return -1
            ' USE is accepted without changing anything, since there is only the one SQLite
            ' database; SQL Server switches the database context.
            Case "USE"
                Return -1
            Case "BEGIN"
                If second.StartsWith("TRAN") Then
                    m_Session.BeginTransaction()
                    Return -1
                End If
            Case "COMMIT", "ROLLBACK"
                m_Session.EndTransaction(first = "COMMIT")
                Return -1
            Case "DBCC"
                Return CheckIdent(s)
            Case "EXEC", "EXECUTE"
                Return Exec(s, w)
            Case "TRUNCATE"
                Return Truncate(s)
            Case "INSERT"
                If second = "BULK" Then
                    Dim k = 2
                    m_BulkTable = Translator.ObjectName(Translator.ReadName(s, k))
                    m_BulkColumns = New List(Of String)
                    Dim group = s.GetRange(k + 1, Translator.Closing(s, k) - k - 1)
                    Dim last = 0
                    For Each c In Translator.TopLevel(group, ",").Concat({group.Count})
                        m_BulkColumns.Add(group(last).Text)
                        last = c + 1
                    Next
                    Return -1
                End If
            Case "CREATE"
                Dim kind = s.Skip(1).FirstOrDefault(Function(x) x.IsWord("TABLE", "VIEW", "INDEX", "SCHEMA", "FUNCTION"))
                If kind IsNot Nothing Then
                    Select Case kind.Text.ToUpperInvariant()
                        Case "SCHEMA" : Return CreateSchema(s(2).Text)
                        Case "FUNCTION" : Return CreateFunction(s)
                        Case "TABLE" : Return CreateTable(s)
                        Case "VIEW" : Return CreateView(s)
                        Case "INDEX" : Return CreateIndex(s)
                    End Select
                End If
            Case "DROP"
                If second = "SCHEMA" Then Return DropSchema(s)
                If second = "TABLE" OrElse second = "VIEW" Then Return DropObject(s, second)
                If second = "FUNCTION" Then
                    Dim k = If(s(2).IsWord("IF"), 4, 2)
                    Dim name = Translator.ObjectName(Translator.ReadName(s, k))
                    Return NonQuery("DELETE FROM ""sys.functions"" WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
                End If
            Case "ALTER"
                ' ALTER DATABASE is accepted and ignored here, whereas SQL Server applies the
                ' change.
                If second = "DATABASE" Then Return -1
                If second = "TABLE" Then
                    Dim t = m_Translator.Rewrite(s)
                    Dim addAt = t.FindIndex(Function(x) x.IsWord("ADD"))
                    If addAt > 0 AndAlso Not t(addAt + 1).IsWord("COLUMN", "CONSTRAINT") Then t.Insert(addAt + 1, New Tok(TokKind.Word, "COLUMN"))
                    Return NonQuery(Translator.Render(t, 0, t.Count), params)
                End If
            ' Variables, control flow and PRINT are rejected with error 50000, while SQL Server
            ' runs them.
            Case "DECLARE", "IF", "WHILE", "PRINT"
                Throw New SqlError(50000, first & " is not supported by this server.")
        End Select
        If m_FmtOnly AndAlso Not (first = "SELECT" OrElse first = "WITH") Then Return -1
        If first = "INSERT" OrElse first = "UPDATE" Then NormalizeDateLiterals(s)
        Dim sql = m_Translator.ToSqlite(s)
        If first = "SELECT" OrElse first = "WITH" Then Return Query(sql, params, w)
        Return NonQuery(sql, params)
    End Function

    Private Function Command(sql As String, params As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd = m_Con.CreateCommand()
        cmd.CommandText = sql
        cmd.Transaction = m_Session.Transaction
        If params IsNot Nothing Then
            For Each p In params
                If Regex.IsMatch(sql, Regex.Escape(p.Key) & "(?![\w@#$])", RegexOptions.IgnoreCase) Then cmd.Parameters.Add(New SqliteParameter(p.Key, p.Value))
            Next
        End If
        Return cmd
    End Function

    Private Function NonQuery(sql As String, params As Dictionary(Of String, Object)) As Long
        Using cmd = Command(sql, params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(sql As String, params As Dictionary(Of String, Object)) As Object
        Using cmd = Command(sql, params)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Declared column types of a stored table or view, by column name.</summary>
    Private Function ColumnTypes(table As String) As List(Of KeyValuePair(Of String, String))
        Dim r As New List(Of KeyValuePair(Of String, String))
        Using cmd = Command("SELECT name, type FROM pragma_table_info(@t)", New Dictionary(Of String, Object) From {{"@t", table}})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    r.Add(New KeyValuePair(Of String, String)(rd.GetString(0), If(rd.IsDBNull(1), "", rd.GetString(1))))
                End While
            End Using
        End Using
        Return r
    End Function

    Private Function ObjectType(name As String) As String
        Dim t = Scalar("SELECT type FROM sqlite_master WHERE name = @n COLLATE NOCASE AND type IN ('table', 'view')", New Dictionary(Of String, Object) From {{"@n", name}})
        Return If(t Is Nothing OrElse IsDBNull(t), "", CStr(t))
    End Function

    ''' <summary>
    ''' Date literals written into date columns (INSERT … VALUES, UPDATE … SET) are stored as
    ''' dates are stored here: ISO text.
    ''' </summary>
    Private Sub NormalizeDateLiterals(s As List(Of Tok))
        Dim k = If(s(0).IsWord("INSERT"), If(s(1).IsWord("INTO"), 2, 1), 1)
        Dim table = Translator.ObjectName(Translator.ReadName(s, k))
        Dim types = ColumnTypes(table)
        Dim isDate = Function(col As String) As Boolean
                         Dim st = SqlType.FromDeclared(types.FirstOrDefault(Function(x) String.Equals(x.Key, col, StringComparison.OrdinalIgnoreCase)).Value)
                         Return st IsNot Nothing AndAlso (st.Code = SqlType.DATETIMN OrElse st.Code = SqlType.DATETIME2N OrElse st.Code = SqlType.DATEN)
                     End Function
        Dim fix = Sub(at As Integer)
                      Dim d = Translator.ParseDate(s(at).Text)
                      If d.HasValue Then s(at) = New Tok(TokKind.Str, Translator.FormatDate(d.Value))
                  End Sub
        If s(0).IsWord("INSERT") Then
            If k >= s.Count OrElse Not s(k).IsOp("(") Then Return
            Dim close = Translator.Closing(s, k)
            Dim cols = s.GetRange(k + 1, close - k - 1).Where(Function(x) Not x.IsOp(",")).Select(Function(x) x.Text).ToList()
            Dim v = close + 1
            If v >= s.Count OrElse Not s(v).IsWord("VALUES") Then Return
            v += 1
            While v < s.Count AndAlso s(v).IsOp("(")
                Dim vclose = Translator.Closing(s, v)
                Dim commas = Translator.TopLevel(s.GetRange(v + 1, vclose - v - 1), ",")
                Dim starts = {0}.Concat(commas.Select(Function(c) c + 1)).ToList()
                For ci = 0 To Math.Min(cols.Count, starts.Count) - 1
                    Dim at = v + 1 + starts(ci)
                    If s(at).Kind = TokKind.Str AndAlso isDate(cols(ci)) Then fix(at)
                Next
                v = vclose + 1
                If v < s.Count AndAlso s(v).IsOp(",") Then v += 1
            End While
        Else
            For m = k To s.Count - 3
                If s(m + 1).IsOp("=") AndAlso s(m + 2).Kind = TokKind.Str AndAlso s(m).IsName AndAlso isDate(s(m).Text) Then fix(m + 2)
            Next
        End If
    End Sub

    ' ---------------------------------------------------------------- results

    ''' <summary>Runs a query and writes COLMETADATA, (TABNAME, COLINFO,) and the rows.</summary>
    Private Function Query(sql As String, params As Dictionary(Of String, Object), w As TdsWriter) As Long
        Using cmd = Command(sql, params)
            Using rd = cmd.ExecuteReader(If(m_BrowseKeys, CommandBehavior.KeyInfo, CommandBehavior.Default))
                Dim n = rd.FieldCount
                Dim schema As DataTable
                Try
                    schema = rd.GetSchemaTable()
                Catch ex As SqliteException
                    ' columns of table-valued functions have no origin: all are expressions
                    schema = New DataTable
                    schema.Columns.Add("DataTypeName")
                    For i = 0 To n - 1
                        schema.Rows.Add(DBNull.Value)
                    Next
                End Try
                Dim rows As New List(Of Object())
                If Not m_FmtOnly Then
                    While rd.Read()
                        Dim v(n - 1) As Object
                        rd.GetValues(v)
                        rows.Add(v)
                        If rows.Count Mod 500 = 0 AndAlso m_Session.AttentionPending() Then Exit While
                    End While
                End If
                Dim declared As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))(StringComparer.OrdinalIgnoreCase)
                Dim lookup = Function(table As String, column As String) As String
                                 If Not declared.ContainsKey(table) Then declared(table) = ColumnTypes(table)
                                 Return declared(table).FirstOrDefault(Function(x) String.Equals(x.Key, column, StringComparison.OrdinalIgnoreCase)).Value
                             End Function
                Dim cols As New List(Of ResultColumn)
                For i = 0 To n - 1
                    cols.Add(ResultColumn.Describe(rd.GetName(i), schema.Rows(i), rows, i, lookup))
                Next
                WriteColumns(w, cols)
                For Each v In rows
                    w.WriteByte(&HD1)
                    For i = 0 To n - 1
                        cols(i).Type.WriteValue(w, v(i))
                    Next
                Next
                Return rows.Count
            End Using
        End Using
    End Function

    Private Sub WriteColumns(w As TdsWriter, cols As List(Of ResultColumn))
        w.WriteByte(&H81)
        w.WriteUShort(cols.Count)
        For Each c In cols
            w.WriteInt(0)
            Dim flags = If(c.Nullable, 1, 0) Or If(c.BaseTable IsNot Nothing, &H8, 0) Or If(c.Identity, &H10, 0) Or If(c.IsKey AndAlso m_BrowseKeys, &H4000, 0)
            w.WriteUShort(flags)
            c.Type.WriteTypeInfo(w)
            w.WriteBVarChar(c.Name)
        Next
        If Not m_BrowseKeys Then Return
        Dim tables = cols.Where(Function(c) c.BaseTable IsNot Nothing).Select(Function(c) c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        w.WriteToken(&HA4, Sub(t)
                               For Each tb In tables
                                   Dim dot = tb.IndexOf("."c)
                                   t.WriteByte(2)
                                   t.WriteUsVarChar(tb.Substring(0, dot))
                                   t.WriteUsVarChar(tb.Substring(dot + 1))
                               Next
                           End Sub)
        w.WriteToken(&HA5, Sub(t)
                               For i = 0 To cols.Count - 1
                                   Dim c = cols(i)
                                   t.WriteByte(CByte(i + 1))
                                   Dim tn = If(c.BaseTable Is Nothing, 0, tables.FindIndex(Function(x) String.Equals(x, c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1)
                                   t.WriteByte(CByte(tn))
                                   Dim differ = c.BaseColumn IsNot Nothing AndAlso c.BaseColumn <> c.Name
                                   t.WriteByte(CByte(If(tn = 0, &H4, 0) Or If(c.IsKey, &H8, 0) Or If(differ, &H20, 0)))
                                   If differ Then t.WriteBVarChar(c.BaseColumn)
                               Next
                           End Sub)
    End Sub

    ''' <summary>Writes a result set of given columns and rows (for answers built here).</summary>
    Private Sub WriteRows(w As TdsWriter, cols As List(Of ResultColumn), rows As List(Of Object()))
        WriteColumns(w, cols)
        For Each v In rows
            w.WriteByte(&HD1)
            For i = 0 To cols.Count - 1
                cols(i).Type.WriteValue(w, v(i))
            Next
        Next
    End Sub

    ' ---------------------------------------------------------------- DDL and special statements

    Private Function CreateSchema(name As String) As Long
        If Scalar("SELECT count(*) FROM ""sys.schemas"" WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}}) > 0 Then
            Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
        End If
        ' Any AUTHORIZATION clause is ignored and principal_id is always 1, whereas SQL Server
        ' makes the named principal the owner.
        NonQuery("INSERT INTO ""sys.schemas"" (name, schema_id, principal_id) SELECT @n, max(schema_id) + 1, 1 FROM ""sys.schemas"" WHERE schema_id < 16384", New Dictionary(Of String, Object) From {{"@n", name}})
        Return -1
    End Function

    Private Function DropSchema(s As List(Of Tok)) As Long
        Dim ifExists = s(2).IsWord("IF")
        Dim name = s(If(ifExists, 4, 2)).Text
        Dim p As New Dictionary(Of String, Object) From {{"@n", name}}
        If Scalar("SELECT count(*) FROM ""sys.schemas"" WHERE name = @n", p) = 0 Then
            If ifExists Then Return -1
            Throw New SqlError(15151, "Cannot drop the schema '" & name & "', because it does not exist or you do not have permission.")
        End If
        Dim used = Scalar("SELECT o.name FROM ""sys.objects"" o JOIN ""sys.schemas"" s ON s.schema_id = o.schema_id WHERE s.name = @n LIMIT 1", p)
        If used IsNot Nothing AndAlso Not IsDBNull(used) Then Throw New SqlError(3729, "Cannot drop schema '" & name & "' because it is being referenced by object '" & CStr(used) & "'.")
        NonQuery("DELETE FROM ""sys.schemas"" WHERE name = @n", p)
        Return -1
    End Function

    ''' <summary>CREATE [OR ALTER] FUNCTION schema.name(@a type, …) RETURNS type AS BEGIN RETURN expr END</summary>
    Private Function CreateFunction(s As List(Of Tok)) As Long
        Dim k = s.FindIndex(Function(x) x.IsWord("FUNCTION")) + 1
        Dim name = Translator.ObjectName(Translator.ReadName(s, k))
        Dim close = Translator.Closing(s, k)
        Dim def As New FunctionDef With {.Name = name}
        For m = k + 1 To close - 1
            If s(m).Kind = TokKind.Var Then def.Parameters.Add(s(m).Text)
        Next
        Dim ret = s.FindIndex(close, Function(x) x.IsWord("RETURN"))
        If ret < 0 Then Throw New SqlError(455, "The last statement included within a function must be a return statement.")
        Dim body = s.Skip(ret + 1).ToList()
        If body.Count > 0 AndAlso body(body.Count - 1).IsWord("END") Then body.RemoveAt(body.Count - 1)
        If body.Count > 0 AndAlso body(body.Count - 1).IsOp(";") Then body.RemoveAt(body.Count - 1)
        def.Body = String.Join(" ", body.Select(Function(x) x.Sql()))
        Dim orAlter = s(1).IsWord("OR")
        Dim p As New Dictionary(Of String, Object) From {{"@n", name}, {"@p", String.Join(",", def.Parameters)}, {"@b", def.Body}}
        If Not orAlter AndAlso Scalar("SELECT count(*) FROM ""sys.functions"" WHERE name = @n", p) > 0 Then
            Throw New SqlError(2714, "There is already an object named '" & name.Substring(name.IndexOf("."c) + 1) & "' in the database.")
        End If
        NonQuery("INSERT OR REPLACE INTO ""sys.functions"" (name, parameters, body) VALUES (@n, @p, @b)", p)
        Return -1
    End Function

    Friend Function FindFunction(name As String) As FunctionDef
        Using cmd = Command("SELECT name, parameters, body FROM ""sys.functions"" WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                Dim def As New FunctionDef With {.Name = rd.GetString(0), .Body = rd.GetString(2)}
                def.Parameters.AddRange(rd.GetString(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries))
                Return def
            End Using
        End Using
    End Function

    ''' <summary>CREATE TABLE: T-SQL types kept as declared; text columns compare as T-SQL does; IDENTITY counts up.</summary>
    Private Function CreateTable(s As List(Of Tok)) As Long
        Dim t = m_Translator.Rewrite(s)
        Dim open = t.FindIndex(Function(x) x.IsOp("("))
        Dim close = Translator.Closing(t, open)
        Dim inner = t.GetRange(open + 1, close - open - 1)
        Dim defs As New List(Of String)
        Dim last = 0
        Dim hasIdentity = False
        For Each c In Translator.TopLevel(inner, ",").Concat({inner.Count})
            Dim part = inner.GetRange(last, c - last)
            last = c + 1
            If part.Count = 0 Then Continue For
            part.RemoveAll(Function(x) x.IsWord("CLUSTERED", "NONCLUSTERED"))
            If part(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                If Not (hasIdentity AndAlso part.Any(Function(x) x.IsWord("PRIMARY"))) Then defs.Add(Translator.Render(part, 0, part.Count))
                Continue For
            End If
            Dim typeEnd = 2
            If part.Count > 2 AndAlso part(2).IsOp("(") Then typeEnd = Translator.Closing(part, 2) + 1
            Dim typeText = String.Join("", part.Skip(1).Take(typeEnd - 1).Select(Function(x) x.Text))
            Dim rest = part.Skip(typeEnd).ToList()
            Dim identAt = rest.FindIndex(Function(x) x.IsWord("IDENTITY"))
            Dim def As String
            If identAt >= 0 Then
                hasIdentity = True
                If identAt + 1 < rest.Count AndAlso rest(identAt + 1).IsOp("(") Then rest.RemoveRange(identAt, Translator.Closing(rest, identAt + 1) - identAt + 1) Else rest.RemoveAt(identAt)
                rest.RemoveAll(Function(x) x.IsWord("PRIMARY", "KEY"))
                def = part(0).Sql() & " INTEGER PRIMARY KEY AUTOINCREMENT " & Translator.Render(rest, 0, rest.Count)
            Else
                Dim type = SqlType.FromDeclared(typeText)
                If type Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & typeText & ".")
                def = part(0).Sql() & " " & Regex.Replace(typeText, "\(\s*max\s*\)", "(2147483647)", RegexOptions.IgnoreCase) & If(type.IsText, " COLLATE TSQL", "") & " " & Translator.Render(rest, 0, rest.Count)
            End If
            defs.Add(def.Trim())
        Next
        Dim sql = "CREATE TABLE " & t(open - 1).Sql() & " (" & String.Join(", ", defs) & ")"
        Return NonQuery(sql, Nothing)
    End Function

    ''' <summary>CREATE VIEW fails, as on SQL Server, when an object it reads does not exist.</summary>
    Private Function CreateView(s As List(Of Tok)) As Long
        If s(1).IsWord("OR") Then
            Dim k = 4
            Dim name = Translator.ObjectName(Translator.ReadName(s, k))
            NonQuery("DROP VIEW IF EXISTS """ & name.Replace("""", """""") & """", Nothing)
            s = s.Take(1).Concat(s.Skip(3)).ToList()
        End If
        Dim t = m_Translator.Rewrite(s)
        Dim viewName = t(2).Text
        NonQuery(Translator.Render(t, 0, t.Count), Nothing)
        Try
            NonQuery("SELECT * FROM """ & viewName.Replace("""", """""") & """ LIMIT 0", Nothing)
        Catch ex As SqliteException
            NonQuery("DROP VIEW """ & viewName.Replace("""", """""") & """", Nothing)
            Throw AsSqlError(ex)
        End Try
        Return -1
    End Function

    ''' <summary>CREATE INDEX: names are per table; (max)/text columns cannot be keys.</summary>
    Private Function CreateIndex(s As List(Of Tok)) As Long
        Dim t = m_Translator.Rewrite(s)
        Dim idx = t.FindIndex(Function(x) x.IsWord("INDEX"))
        Dim onAt = t.FindIndex(Function(x) x.IsWord("ON"))
        Dim table = t(onAt + 1).Text
        Dim types = ColumnTypes(table)
        If types.Count = 0 Then Throw New SqlError(1088, "Cannot find the object """ & table & """ because it does not exist or you do not have permissions.")
        Dim open = onAt + 2
        Dim close = Translator.Closing(t, open)
        For m = open + 1 To close - 1
            If t(m).Kind = TokKind.Word OrElse t(m).Kind = TokKind.Ident Then
                Dim col = t(m).Text
                Dim ct = types.FirstOrDefault(Function(x) String.Equals(x.Key, col, StringComparison.OrdinalIgnoreCase))
                If ct.Key Is Nothing Then
                    If t(m).IsWord("ASC", "DESC") Then Continue For
                    Throw New SqlError(1911, "Column name '" & col & "' does not exist in the target table or view.")
                End If
                Dim st = SqlType.FromDeclared(ct.Value)
                If st IsNot Nothing AndAlso st.Length = -1 Then
                    Throw New SqlError(1919, "Column '" & col & "' in table '" & table & "' is of a type that is invalid for use as a key column in an index.")
                End If
            End If
        Next
        Dim indexName = table & "." & t(idx + 1).Text
        If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'index' AND name = @n COLLATE NOCASE", New Dictionary(Of String, Object) From {{"@n", indexName}})) > 0 Then
            Throw New SqlError(1913, "The operation failed because an index or statistics with name '" & t(idx + 1).Text & "' already exists on table '" & table & "'.")
        End If
        t(idx + 1) = New Tok(TokKind.Ident, indexName)
        t.RemoveAll(Function(x) x.IsWord("CLUSTERED", "NONCLUSTERED"))
        Return NonQuery(Translator.Render(t, 0, t.Count), Nothing)
    End Function

    ''' <summary>DROP TABLE/VIEW [IF EXISTS] name[, name …]</summary>
    Private Function DropObject(s As List(Of Tok), kind As String) As Long
        Dim k = If(s(2).IsWord("IF"), 4, 2)
        Dim ifExists = k = 4
        While k < s.Count
            Dim parts = Translator.ReadName(s, k)
            Dim name = Translator.ObjectName(parts)
            Dim actual = ObjectType(name)
            Dim expected = If(kind = "TABLE", "table", "view")
            If actual = "" Then
                If Not ifExists Then Throw New SqlError(3701, "Cannot drop the " & kind.ToLowerInvariant() & " '" & String.Join(".", parts) & "', because it does not exist or you do not have permission.", 11)
            ElseIf actual <> expected Then
                Throw New SqlError(3705, "Cannot use DROP " & kind & " with '" & String.Join(".", parts) & "' because '" & String.Join(".", parts) & "' is a " & If(actual = "view", "view", "table") & ". Use DROP " & If(actual = "view", "VIEW", "TABLE") & ".")
            Else
                NonQuery("DROP " & kind & " """ & name.Replace("""", """""") & """", Nothing)
            End If
            If k < s.Count AndAlso s(k).IsOp(",") Then k += 1 Else Exit While
        End While
        Return -1
    End Function

    ''' <summary>TRUNCATE TABLE: empties a table and restarts its identity.</summary>
    Private Function Truncate(s As List(Of Tok)) As Long
        Dim k = 2
        Dim parts = Translator.ReadName(s, k)
        If parts Is Nothing OrElse k < s.Count Then Throw New SqlError(102, "Incorrect syntax near '" & If(k < s.Count, s(k).Text, "TABLE") & "'.", 15)
        Dim name = Translator.ObjectName(parts)
        Dim actual = ObjectType(name)
        If actual <> "table" Then Throw New SqlError(4701, "Cannot find the object """ & String.Join(".", parts) & """ because it does not exist or you do not have permissions.")
        NonQuery("DELETE FROM """ & name.Replace("""", """""") & """", Nothing)
        If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE name = 'sqlite_sequence'", Nothing)) > 0 Then
            NonQuery("DELETE FROM sqlite_sequence WHERE name = @n COLLATE NOCASE", New Dictionary(Of String, Object) From {{"@n", name}})
        End If
        Return -1
    End Function

    ''' <summary>DBCC CHECKIDENT ('table', RESEED, n): the next identity value is n + 1.</summary>
    Private Function CheckIdent(s As List(Of Tok)) As Long
        ' Only CHECKIDENT does something; any other DBCC command returns with no effect and no
        ' output, where SQL Server would run it.
        If Not s(1).IsWord("CHECKIDENT") Then Return -1
        Dim parts = Translator.ReadName(Translator.Significant(Translator.Tokenize(s(3).Text)), 0)
        Dim name = Translator.ObjectName(parts)
        If ObjectType(name) <> "table" Then Throw New SqlError(2501, "Cannot find a table or object with the name '" & s(3).Text & "'. Check the system catalog.")
        ' Without a reseed value (eight tokens or fewer) the sequence is set to 0, so the next
        ' identity is 1. SQL Server's CHECKIDENT without a new value leaves the identity alone
        ' unless it is below the column's largest value, and it also reports the current value.
        Dim value = If(s.Count > 7, CLng(s(7).Text), 0L)
        Dim p As New Dictionary(Of String, Object) From {{"@n", name}, {"@v", value}}
        If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE name = 'sqlite_sequence'", Nothing)) = 0 Then Return -1
        If NonQuery("UPDATE sqlite_sequence SET seq = @v WHERE name = @n COLLATE NOCASE", p) = 0 Then NonQuery("INSERT INTO sqlite_sequence (name, seq) VALUES (@n, @v)", p)
        Return -1
    End Function

    ''' <summary>EXEC of the procedures SqlBulkCopy calls: sp_tablecollations_90/_100.</summary>
    Private Function Exec(s As List(Of Tok), w As TdsWriter) As Long
        Dim k = 1
        Dim parts = Translator.ReadName(s, k)
        Dim proc = parts(parts.Count - 1).ToLowerInvariant()
        ' Every procedure other than these two gives error 2812, including system procedures that
        ' SQL Server would run.
        If proc <> "sp_tablecollations_100" AndAlso proc <> "sp_tablecollations_90" Then
            Throw New SqlError(2812, "Could not find stored procedure '" & String.Join(".", parts) & "'.")
        End If
        Dim arg = If(s(k).Kind = TokKind.Var AndAlso False, "", s(k).Text)
        Dim name = Translator.ObjectName(Translator.ReadName(Translator.Significant(Translator.Tokenize(arg)), 0))
        Dim types = ColumnTypes(name)
        Dim cols As New List(Of ResultColumn) From {
            New ResultColumn With {.Name = "colid", .Type = SqlType.FromDeclared("int")},
            New ResultColumn With {.Name = "name", .Type = SqlType.FromDeclared("nvarchar(128)")},
            New ResultColumn With {.Name = "tds_collation_100", .Type = SqlType.FromDeclared("binary(5)"), .Nullable = True},
            New ResultColumn With {.Name = "collation_name", .Type = SqlType.FromDeclared("nvarchar(128)"), .Nullable = True}}
        Dim rows As New List(Of Object())
        For i = 0 To types.Count - 1
            Dim st = SqlType.FromDeclared(types(i).Value)
            Dim text = st IsNot Nothing AndAlso st.IsText
            ' For every text column, tds_collation_100 is the same default collation and
            ' collation_name is always SQL_Latin1_General_CP1_CI_AS; SQL Server reports each
            ' column's own collation.
            rows.Add(New Object() {CLng(i + 1), types(i).Key, If(text, CObj(SqlType.DefaultCollation), DBNull.Value), If(text, CObj("SQL_Latin1_General_CP1_CI_AS"), DBNull.Value)})
        Next
        WriteRows(w, cols, rows)
        Return rows.Count
    End Function

    ''' <summary>A BULK LOAD message: column metadata and rows for the table named by INSERT BULK.</summary>
    Public Sub BulkLoad(r As TdsReader, w As TdsWriter)
        Dim count = 0L
        Try
            If m_BulkTable Is Nothing Then Throw New SqlError(4804, "While reading current row from host, a premature end-of-message was encountered.")
            If r.ReadByte() <> &H81 Then Throw New SqlError(4804, "Bulk data without column metadata.")
            Dim n = r.ReadUShort()
            Dim types As New List(Of SqlType)
            Dim names As New List(Of String)
            For i = 0 To n - 1
                r.ReadInt()
                r.ReadUShort()
                types.Add(SqlType.Read(r, True))
                names.Add(r.ReadBVarChar())
            Next
            Dim sql = "INSERT INTO """ & m_BulkTable.Replace("""", """""") & """ (" & String.Join(", ", names.Select(Function(x) """" & x.Replace("""", """""") & """")) & ") VALUES (" & String.Join(", ", names.Select(Function(x, i) "@p" & i)) & ")"
            Dim own = m_Session.Transaction Is Nothing
            If own Then m_Session.BeginTransaction()
            Try
                Using cmd = Command(sql, Nothing)
                    For i = 0 To n - 1
                        cmd.Parameters.Add(New SqliteParameter("@p" & i))
                    Next
                    While r.Remaining > 0
                        Dim token = r.ReadByte()
                        If token = &HFD Then Exit While
                        If token <> &HD1 Then Throw New SqlError(4804, "Unexpected token in bulk data.")
                        For i = 0 To n - 1
                            cmd.Parameters(i).Value = types(i).ReadValue(r)
                        Next
                        cmd.ExecuteNonQuery()
                        count += 1
                    End While
                End Using
                If own Then m_Session.EndTransaction(True)
            Catch
                If own AndAlso m_Session.Transaction IsNot Nothing Then m_Session.EndTransaction(False)
                Throw
            End Try
            w.WriteDone(&HFD, DONE_COUNT, count)
        Catch ex As Exception
            Dim e = AsSqlError(ex)
            w.WriteMessage(True, e.Number, e.Severity, e.Message)
            w.WriteDone(&HFD, DONE_ERROR, 0)
        End Try
        m_BulkTable = Nothing
        w.EndMessage()
    End Sub
End Class

''' <summary>A result column: name, SQL Server type, and where it comes from.</summary>
Friend Class ResultColumn
    Public Name As String
    Public Type As SqlType
    Public Nullable As Boolean = True
    Public Identity As Boolean
    Public IsKey As Boolean
    Public BaseTable As String
    Public BaseColumn As String

    ''' <summary>From SQLite's schema row; expression columns take their type from their values.</summary>
    Public Shared Function Describe(name As String, info As DataRow, rows As List(Of Object()), i As Integer, declaredType As Func(Of String, String, String)) As ResultColumn
        ' an expression without alias has no name, as on SQL Server
        Dim fromTable = info.Table.Columns.Contains("BaseTableName") AndAlso Not IsDBNull(info("BaseTableName")) AndAlso CStr(info("BaseTableName")) <> ""
        If Not fromTable AndAlso (IsNumeric(name) OrElse name.IndexOfAny("()'"" .".ToCharArray()) >= 0) Then name = ""
        If name.Length > 128 Then name = name.Substring(0, 128)
        Dim c As New ResultColumn With {.Name = name}
        Dim decl = If(info.Table.Columns.Contains("DataTypeName") AndAlso Not IsDBNull(info("DataTypeName")), CStr(info("DataTypeName")), "")
        Dim baseTable = If(info.Table.Columns.Contains("BaseTableName") AndAlso Not IsDBNull(info("BaseTableName")), CStr(info("BaseTableName")), "")
        If baseTable <> "" AndAlso baseTable.Contains(".") Then
            c.BaseTable = baseTable
            c.BaseColumn = If(IsDBNull(info("BaseColumnName")), name, CStr(info("BaseColumnName")))
            ' an outer join brings NULL into a NOT NULL column
            c.Nullable = IsDBNull(info("AllowDBNull")) OrElse CBool(info("AllowDBNull")) OrElse rows.Exists(Function(r) IsDBNull(r(i)))
            c.IsKey = Not IsDBNull(info("IsKey")) AndAlso CBool(info("IsKey"))
            c.Identity = info.Table.Columns.Contains("IsAutoIncrement") AndAlso Not IsDBNull(info("IsAutoIncrement")) AndAlso CBool(info("IsAutoIncrement"))
        End If
        If c.BaseTable IsNot Nothing Then
            Dim full = declaredType(c.BaseTable, c.BaseColumn)
            c.Type = SqlType.FromDeclared(If(String.IsNullOrEmpty(full), decl, full))
        End If
        If c.Type Is Nothing Then c.Type = FromValues(rows, i)
        c.Type.NotNull = Not c.Nullable
        Return c
    End Function

    ''' <summary>
    ''' Types an expression column from the values it returned rather than from the expression, as
    ''' SQL Server does. For example, values 42 and 7 give int, a value above Integer.MaxValue gives
    ''' bigint, and text gives NVarCharOf the longest length. Three rows of only NULL give
    ''' NVarCharOf(1), and no rows give NVarCharOf(4000), so the same query can report different
    ''' types.
    ''' </summary>
    Private Shared Function FromValues(rows As List(Of Object()), i As Integer) As SqlType
        Dim kind = ""
        Dim maxLen = 1
        For Each r In rows
            Dim v = r(i)
            If v Is Nothing OrElse IsDBNull(v) Then Continue For
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                If kind = "" Then kind = If(Math.Abs(Convert.ToInt64(v)) > Integer.MaxValue, "bigint", "int")
                If kind = "int" AndAlso Math.Abs(Convert.ToInt64(v)) > Integer.MaxValue Then kind = "bigint"
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Decimal Then
                If kind <> "text" AndAlso kind <> "blob" Then kind = "float"
            ElseIf TypeOf v Is Byte() Then
                kind = "blob"
            Else
                kind = "text"
                maxLen = Math.Max(maxLen, AsText(v).Length)
            End If
        Next
        Select Case kind
            Case "int", "bigint", "float" : Return SqlType.FromDeclared(kind)
            Case "blob" : Return SqlType.FromDeclared("varbinary(max)")
            Case Else : Return SqlType.NVarCharOf(Math.Max(maxLen, If(rows.Count = 0, 4000, maxLen)))
        End Select
    End Function
End Class
