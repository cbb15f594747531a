Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports WelneVio.Modules

''' <summary>The program's start in SQL mode (Daten.SQL) against the SQL Server stand-in.</summary>
<Collection("sql")>
Public Class SqlStartTests
    Private ReadOnly m_Server As SqlServerFixture

    ''' <summary>
    ''' The statement path is reset for each test, because the other tests here move it to temporary
    ''' folders.
    ''' </summary>
    Public Sub New(server As SqlServerFixture)
        m_Server = server
        Globals.m_CfgStatementPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQL_Statements")
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call. ReportTests also uses it for setup and cleanup.
    ''' </summary>
    Friend Shared Function Scalar(cs As String, sql As String) As Object
        Using c As New SqlConnection(cs)
            c.Open()
            Using cmd As New SqlCommand(sql, c)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts the user tables (type 'U') in the given schema.
    ''' </summary>
    Private Shared Function TableCount(cs As String, schema As String) As Integer
        Return CInt(Scalar(cs, "SELECT count(*) FROM sys.objects o JOIN sys.schemas s ON s.schema_id = o.schema_id WHERE s.name = '" & schema & "' AND o.type = 'U'"))
    End Function

    <Fact>
    Public Sub FirstStartBuildsSchemaAndConfigSecondStartKeepsThem()
        Dim cs = m_Server.ConnectionString("start")
        ' The expected count is the number of CREATE TABLE statements in the statements file.
        Dim created = Regex.Matches(File.ReadAllText(Path.Combine(Globals.m_CfgStatementPath, "CreateStatements.txt")), "CREATE TABLE", RegexOptions.IgnoreCase).Count

        ' Building Daten.SQL on an empty database creates the schema and all of its tables.
        GBasisData = New Daten.SQL("IKSM-start", cs)
        Assert.Equal(created, TableCount(cs, "IKSM-start"))

        ' The same entry is written twice. Reading it back gives the second value, and CONFIG
        ' holds one row for it.
        Assert.True(InitializeApplication.WriteConfig("G_HashData", "0123456789ABCDEF0123456789ABCDEF"))
        Assert.True(InitializeApplication.WriteConfig("G_HashData", "FEDCBA9876543210FEDCBA9876543210"))
        ' Cleared so the assertion proves that GetAllConfig loaded the value from CONFIG.
        G_HashData = ""
        InitializeApplication.GetAllConfig()
        Assert.Equal("FEDCBA9876543210FEDCBA9876543210", G_HashData)
        Assert.Equal(1, CInt(Scalar(cs, "SELECT count(*) FROM [IKSM-start].CONFIG WHERE ConfigEntry = 'G_HashData'")))

        ' A row inserted before the second start is still there afterwards, so the second start
        ' did not recreate the tables.
        Scalar(cs, "INSERT INTO [IKSM-start].T_ProcessPlus (Berechtigung) VALUES ('bleibt')")
        GBasisData = New Daten.SQL("IKSM-start", cs)
        Assert.Equal(1, CInt(Scalar(cs, "SELECT count(*) FROM [IKSM-start].T_ProcessPlus")))
        InitializeApplication.GetAllConfig()
        Assert.Equal("FEDCBA9876543210FEDCBA9876543210", G_HashData)
    End Sub

    <Fact>
    Public Sub CreateStatementsRunAgainOnlyWhenTheirFileChanges()
        Dim cs = m_Server.ConnectionString("hash")
        ' The statements file is copied to its own folder, so appending to it leaves the shared
        ' file unchanged.
        Dim dir = Path.Combine(m_Server.Folder, "statements-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file = Path.Combine(dir, "CreateStatements.txt")
        IO.File.Copy(Path.Combine(Globals.m_CfgStatementPath, "CreateStatements.txt"), file)
        Globals.m_CfgStatementPath = dir
        GBasisData = New Daten.SQL("IKSM-hash", cs)
        ' G_HashCreate is set to the file's current hash, so the first comparison sees no change.
        G_HashCreate = Md5FileHash(file)
        Scalar(cs, "INSERT INTO [IKSM-hash].T_ProcessPlus (Berechtigung) VALUES ('x')")

        ' Both comparisons return True. Whether the create statements ran shows in the row count:
        ' 1 while the file is unchanged, 0 after it changes.
        Assert.True(InitializeApplication.CompareHashOfCreate())
        Assert.Equal(1, CInt(Scalar(cs, "SELECT count(*) FROM [IKSM-hash].T_ProcessPlus")))

        ' A single added line break is enough to change the file's hash.
        IO.File.AppendAllText(file, vbCrLf)
        Assert.True(InitializeApplication.CompareHashOfCreate())
        Assert.Equal(0, CInt(Scalar(cs, "SELECT count(*) FROM [IKSM-hash].T_ProcessPlus")))
        ' After running the create statements, the new hash is stored in CONFIG.
        Assert.Equal(Md5FileHash(file), CStr(Scalar(cs, "SELECT value FROM [IKSM-hash].CONFIG WHERE ConfigEntry = 'G_HashCreate'")))
    End Sub

    <Fact>
    Public Sub ViewsAreBuiltWhatEverTheOrderOfTheirFiles()
        Dim cs = m_Server.ConnectionString("views")
        Dim dir = Path.Combine(m_Server.Folder, "views-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQL_Statements", "CreateStatements.txt"), Path.Combine(dir, "CreateStatements.txt"))
        ' the view that reads another view comes first
        IO.File.WriteAllText(Path.Combine(dir, "Query_a_Zweite.txt"), "SELECT Berechtigung, dbo.ugrzogrz(Berechtigung, Anwendung) AS Bereich FROM a_Erste")
        IO.File.WriteAllText(Path.Combine(dir, "Query_a_Erste.txt"), "SELECT Berechtigung, Anwendung FROM T_ProcessPlus ORDER BY Berechtigung")
        Globals.m_CfgStatementPath = dir
        GBasisData = New Daten.SQL("IKSM-views", cs)
        Scalar(cs, "INSERT INTO [IKSM-views].T_ProcessPlus (Berechtigung, Anwendung) VALUES ('A', 'B'), ('C', NULL)")

        ' Both query files are built as views named after the file, and a_Zweite still resolves
        ' although its file sorts first.
        GBasisData.ExecuteCreateStatements()

        Using c As New SqlConnection(cs)
            c.Open()
            Dim t As New DataTable
            t.Load(New SqlCommand("SELECT * FROM [IKSM-views].a_Zweite ORDER BY Berechtigung", c).ExecuteReader())
            ' ugrzogrz joins its two arguments with " - ", and for a NULL second argument it
            ' returns the first alone.
            Assert.Equal({"A - B", "C"}, t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Bereich"))).ToArray())
        End Using
    End Sub
End Class
