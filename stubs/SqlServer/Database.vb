' Part of the SQL Server stand-in: one database = one SQLite file. Schema objects are stored under
' the name "schema.object"; sys.schemas, sys.objects and INFORMATION_SCHEMA.COLUMNS are kept as
' SQLite tables and views. T-SQL's default collation (case-insensitive, trailing blanks ignored)
' and the T-SQL functions the translator calls are registered as SQLite functions.
Imports System.Globalization
Imports Mono.Data.Sqlite

Friend Class Database
    Private Shared m_Registered As Boolean
    Public ReadOnly Name As String
    Public ReadOnly FilePath As String
    ''' <summary>Serialises schema changes across sessions.</summary>
    Public ReadOnly DdlLock As New Object

    Private Shared ReadOnly m_Databases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Private Sub New(name As String, folder As String)
        Me.Name = name
        FilePath = Path.Combine(folder, name & ".sqlite")
        Using con = Open()
            Using cmd = con.CreateCommand()
                ' DATA_TYPE below keeps the declared length, such as NVARCHAR(128), while SQL
                ' Server gives the bare type name. Each function's object_id is -1, while SQL
                ' Server gives every object its own id.
                cmd.CommandText = "PRAGMA journal_mode=WAL;" &
                    "CREATE TABLE IF NOT EXISTS ""sys.schemas"" (name NVARCHAR(128) COLLATE TSQL NOT NULL, schema_id INT NOT NULL, principal_id INT);" &
                    "INSERT INTO ""sys.schemas"" SELECT 'dbo', 1, 1 WHERE NOT EXISTS (SELECT 1 FROM ""sys.schemas"" WHERE name = 'dbo');" &
                    "INSERT INTO ""sys.schemas"" SELECT 'sys', 4, 4 WHERE NOT EXISTS (SELECT 1 FROM ""sys.schemas"" WHERE name = 'sys');" &
                    "INSERT INTO ""sys.schemas"" SELECT 'INFORMATION_SCHEMA', 3, 4 WHERE NOT EXISTS (SELECT 1 FROM ""sys.schemas"" WHERE name = 'INFORMATION_SCHEMA');" &
                    "CREATE TABLE IF NOT EXISTS ""sys.functions"" (name NVARCHAR(256) COLLATE TSQL PRIMARY KEY, parameters NVARCHAR(4000), body NVARCHAR(4000));" &
                    "CREATE VIEW IF NOT EXISTS ""sys.objects"" AS SELECT substr(m.name, length(s.name) + 2) AS name, m.rowid AS object_id, s.schema_id AS schema_id, CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type " &
                    "FROM sqlite_master m JOIN ""sys.schemas"" s ON substr(m.name, 1, length(s.name) + 1) = s.name || '.' WHERE m.type IN ('table', 'view') AND s.schema_id NOT IN (3, 4) " &
                    "UNION ALL SELECT substr(f.name, length(s.name) + 2), -1, s.schema_id, 'FN' FROM ""sys.functions"" f JOIN ""sys.schemas"" s ON substr(f.name, 1, length(s.name) + 1) = s.name || '.';" &
                    "CREATE VIEW IF NOT EXISTS ""INFORMATION_SCHEMA.COLUMNS"" AS SELECT s.name AS TABLE_SCHEMA, substr(m.name, length(s.name) + 2) AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.type AS DATA_TYPE " &
                    "FROM sqlite_master m JOIN ""sys.schemas"" s ON substr(m.name, 1, length(s.name) + 1) = s.name || '.' JOIN pragma_table_info(m.name) p WHERE m.type IN ('table', 'view') AND s.schema_id NOT IN (3, 4);"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The database of that name (its file is made on first use).</summary>
    Public Shared Function GetDatabase(name As String, folder As String) As Database
        SyncLock m_Databases
            If Not m_Registered Then m_Registered = RegisterFunctions()
            Dim db As Database = Nothing
            If Not m_Databases.TryGetValue(name, db) Then
                db = New Database(name, folder)
                m_Databases.Add(name, db)
            End If
            Return db
        End SyncLock
    End Function

    Public Function Open() As SqliteConnection
        Dim con As New SqliteConnection("Data Source=" & FilePath & ";Version=3;Pooling=False;")
        con.Open()
        Using cmd = con.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=60000; PRAGMA foreign_keys=OFF;"
            cmd.ExecuteNonQuery()
        End Using
        Return con
    End Function

    Private Shared Function RegisterFunctions() As Boolean
        For Each t In {GetType(TsqlCollation), GetType(TsqlAdd), GetType(TsqlLen), GetType(TsqlLeft), GetType(TsqlRight),
                       GetType(TsqlGetDate), GetType(TsqlConvert2), GetType(TsqlConvert3), GetType(TsqlQuoteName),
                       GetType(TsqlCharIndex), GetType(TsqlYear), GetType(TsqlMonth), GetType(TsqlDay), GetType(TsqlNewId)}
            SqliteFunction.RegisterFunction(t)
        Next
        Return True
    End Function
End Class

' ---------------------------------------------------------------- T-SQL semantics as SQLite functions

''' <summary>SQL_Latin1_General_CP1_CI_AS as used here: case-insensitive, trailing blanks ignored.</summary>
<SqliteFunction(Name:="TSQL", FuncType:=FunctionType.Collation)>
Friend Class TsqlCollation
    Inherits SqliteFunction
    Public Overrides Function Compare(x As String, y As String) As Integer
        Return String.Compare(If(x, "").TrimEnd(" "c), If(y, "").TrimEnd(" "c), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
    End Function
End Class

Friend Module TsqlValues
    Function IsNumber(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean
    End Function

    Function AsText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Function ToNumber(v As Object) As Object
        If IsNumber(v) Then Return v
        Dim s = AsText(v).Trim()
        Dim l As Long
        If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return l
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Throw New SqliteException("Conversion failed when converting the varchar value '" & s & "' to data type int.")
    End Function
End Module

''' <summary>T-SQL "+": text + text joins, anything with a number adds; NULL gives NULL.</summary>
<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim a = args(0), b = args(1)
        If a Is Nothing OrElse IsDBNull(a) OrElse b Is Nothing OrElse IsDBNull(b) Then Return DBNull.Value
        If Not IsNumber(a) AndAlso Not IsNumber(b) Then Return AsText(a) & AsText(b)
        ' Text beside a number is parsed as an integer or else as a double, so '1.5' + 2 gives
        ' 3.5, while SQL Server converts the text to int and fails.
        Dim x = ToNumber(a), y = ToNumber(b)
        If TypeOf x Is Long AndAlso TypeOf y Is Long Then Return CLng(x) + CLng(y)
        Return Convert.ToDouble(x) + Convert.ToDouble(y)
    End Function
End Class

''' <summary>LEN: characters without trailing blanks.</summary>
<SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlLen
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Return CLng(AsText(args(0)).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Dim s = AsText(args(0))
        ' A negative length is clamped to 0 and gives an empty string, while SQL Server's LEFT
        ' raises an invalid length error; RIGHT below does the same.
        Return s.Substring(0, CInt(Math.Max(0, Math.Min(s.Length, Convert.ToInt64(args(1))))))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Dim s = AsText(args(0))
        Dim n = CInt(Math.Max(0, Math.Min(s.Length, Convert.ToInt64(args(1)))))
        Return s.Substring(s.Length - n)
    End Function
End Class

<SqliteFunction(Name:="tsql_getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class TsqlGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        ' GETDATE's value comes back as text here, not as a datetime value as in SQL Server.
        Return Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>CONVERT/CAST: to text (dates in style 0, "Mon dd yyyy hh:miAM"), numbers or dates.</summary>
Friend Module TsqlConversion
    Function ConvertTo(typeText As String, v As Object, style As Integer) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Dim t = typeText.ToLowerInvariant()
        Dim baseType = If(t.Contains("("), t.Substring(0, t.IndexOf("(")), t).Trim()
        Select Case baseType
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                Dim s As String
                Dim d = If(TypeOf v Is String, Translator.ParseDate(CStr(v)), Nothing)
                If d.HasValue AndAlso CStr(v).Length >= 10 AndAlso CStr(v)(4) = "-"c Then
                    Select Case style
                        Case 104 : s = d.Value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
                        Case 120 : s = d.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                        Case 112 : s = d.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                        ' Styles other than 104, 120 and 112 fall back to style 0 here, so style
                        ' 103 also gives 'Mon dd yyyy', while SQL Server gives dd/mm/yyyy.
                        Case Else : s = d.Value.ToString("MMM dd yyyy h:mmtt", CultureInfo.InvariantCulture).Replace(" 0", "  ")
                    End Select
                Else
                    s = AsText(v)
                End If
                Dim m = Text.RegularExpressions.Regex.Match(t, "\((\d+)\)")
                Dim n = If(m.Success, CInt(m.Groups(1).Value), If(baseType.EndsWith("char") AndAlso Not t.Contains("max"), 30, Integer.MaxValue))
                Return If(s.Length > n, s.Substring(0, n), s)
            Case "int", "bigint", "smallint", "tinyint", "bit"
                Dim x = ToNumber(v)
                ' Text such as '2.7' is parsed as a double and truncated to 2, while SQL Server
                ' fails to convert that varchar to int.
                Return If(TypeOf x Is Double, CLng(Math.Truncate(CDbl(x))), x)
            Case "float", "real", "decimal", "numeric", "money"
                ' Decimal, numeric and money come back as a double, not as an exact decimal as in
                ' SQL Server.
                Return Convert.ToDouble(ToNumber(v), CultureInfo.InvariantCulture)
            Case "datetime", "datetime2", "date", "smalldatetime"
                ' Only text is converted and a number throws, while SQL Server turns an int into a
                ' datetime as a day count.
                Dim d = If(TypeOf v Is String, Translator.ParseDate(CStr(v)), Nothing)
                If Not d.HasValue Then Throw New SqliteException("Conversion failed when converting date and/or time from character string.")
                Return Translator.FormatDate(If(baseType = "date", d.Value.Date, d.Value))
            Case Else
                Return v
        End Select
    End Function
End Module

<SqliteFunction(Name:="tsql_convert", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlConvert2
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return ConvertTo(CStr(args(0)), args(1), 0)
    End Function
End Class

<SqliteFunction(Name:="tsql_convert", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class TsqlConvert3
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return ConvertTo(CStr(args(0)), args(1), CInt(Convert.ToInt64(args(2))))
    End Function
End Class

<SqliteFunction(Name:="tsql_quotename", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlQuoteName
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        ' No length check is made here, while SQL Server's QUOTENAME returns NULL for input longer
        ' than 128 characters.
        Return "[" & AsText(args(0)).Replace("]", "]]") & "]"
    End Function
End Class

''' <summary>CHARINDEX(find, text): 1-based position, 0 when absent; case-insensitive.</summary>
<SqliteFunction(Name:="tsql_charindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class TsqlCharIndex
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
        Return CLng(AsText(args(1)).IndexOf(AsText(args(0)), StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

Friend MustInherit Class TsqlDatePart
    Inherits SqliteFunction
    Protected MustOverride Function Part(d As Date) As Integer
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Dim d = Translator.ParseDate(AsText(args(0)))
        If Not d.HasValue Then Throw New SqliteException("Conversion failed when converting date and/or time from character string.")
        Return CLng(Part(d.Value))
    End Function
End Class

<SqliteFunction(Name:="tsql_year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlYear
    Inherits TsqlDatePart
    Protected Overrides Function Part(d As Date) As Integer
        Return d.Year
    End Function
End Class

<SqliteFunction(Name:="tsql_month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlMonth
    Inherits TsqlDatePart
    Protected Overrides Function Part(d As Date) As Integer
        Return d.Month
    End Function
End Class

<SqliteFunction(Name:="tsql_day", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class TsqlDay
    Inherits TsqlDatePart
    Protected Overrides Function Part(d As Date) As Integer
        Return d.Day
    End Function
End Class

<SqliteFunction(Name:="tsql_newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class TsqlNewId
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return Guid.NewGuid().ToString().ToUpperInvariant()
    End Function
End Class
