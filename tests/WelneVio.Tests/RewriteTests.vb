Imports WelneVio.Modules

''' <summary>How the program rewrites its Access-style statements for SQL Server.</summary>
<Collection("sql")>
Public Class RewriteTests
    ''' <summary>
    ''' The server variant puts names in the schema "IKSM-r". The local variant leaves names
    ''' unqualified, and the assertions below compare the two.
    ''' </summary>
    Private ReadOnly m_Sql As Daten.SQL
    Private ReadOnly m_Local As New Daten.LocalDb("IKSM-r", "", False)

    Public Sub New(server As SqlServerFixture)
        Globals.m_CfgStatementPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQL_Statements")
        ' The path is set before Daten.SQL is built, because building it runs the create
        ' statements from that folder.
        m_Sql = New Daten.SQL("IKSM-r", server.ConnectionString("rewrite"))
    End Sub

    <Fact>
    Public Sub NamesLandInTheUsersSchema()
        ' Tables after FROM and JOIN get the schema prefix. Aliases and columns stay as they are.
        Assert.Equal("SELECT A.x FROM [IKSM-r].T_A AS A INNER JOIN [IKSM-r].T_B AS B ON A.id = B.id",
                     m_Sql.ParseSelect("SELECT A.x FROM T_A AS A INNER JOIN T_B AS B ON A.id = B.id"))
        ' An INSERT…SELECT comes back with lowercase keywords and a top 100000000000 after select.
        Assert.Equal("insert into [IKSM-r].T_X (a) select top 100000000000 a FROM [IKSM-r].T_Y", m_Sql.ParseSelect("INSERT INTO T_X (a) SELECT a FROM T_Y"))
        Assert.Equal("DELETE FROM [IKSM-r].T_MA_USER WHERE MA_ID = '1'", m_Sql.ParseSelect("DELETE FROM T_MA_USER WHERE MA_ID = '1'"))
        Assert.Equal("DELETE FROM T_MA_USER WHERE MA_ID = '1'", m_Local.ParseSelect("DELETE FROM T_MA_USER WHERE MA_ID = '1'"))
        ' DELETE * with no WHERE becomes TRUNCATE TABLE, and a DELETE with a WHERE stays a DELETE.
        Assert.Equal("TRUNCATE TABLE [IKSM-r].T_MA_USER", m_Sql.ParseSelect("DELETE * FROM T_MA_USER"))
        ' Bracketed names keep their brackets behind the schema. top goes after DISTINCT.
        ' Comparing the column bis with =0 becomes "is null".
        Assert.Equal("insert into [IKSM-r].[T_X] (a) select DISTINCT top 100000000000 a FROM [IKSM-r].[T_Y] WHERE (T_Y.bis) is null", m_Sql.ParseSelect("INSERT INTO [T_X] (a) SELECT DISTINCT a FROM [T_Y] WHERE (T_Y.bis)=0"))
        Assert.Equal("SELECT a FROM T_Y WHERE (T_Y.bis) is null", m_Local.ParseSelect("SELECT a FROM T_Y WHERE (T_Y.bis)=0"))
        ' An explicit [dbo] schema is replaced by the user's schema.
        Assert.Equal("TRUNCATE TABLE [IKSM-r].T_ProcessPlus", m_Sql.ParseSelect("TRUNCATE TABLE [dbo].T_ProcessPlus"))
        ' The subquery's FROM is prefixed too, and every "from" is written as "FROM".
        Assert.Equal("select * FROM [S].T where x in (select y FROM [S].V)", m_Sql.InsertSchemaAfterFrom("select * from T where x in (select y from V)", "S"))
        ' A join followed by "(" is left alone; only the join onto a table name gets the schema.
        Assert.Equal("select * from T left JOIN [S].U on 1=1 join (SELECT 1) z", m_Sql.InsertSchemaAfterJoin("select * from T left join U on 1=1 join (SELECT 1) z", "S"))
        Assert.Equal("select * from T JOIN [S].[U] on 1=1", m_Sql.InsertSchemaAfterJoin("select * from T join [U] on 1=1", "S"))
    End Sub

    <Fact>
    Public Sub AccessFunctionsBecomeTsqlInBothModes()
        Dim access = "SELECT IIf(IsNull(x), 'leer', Trim(x)) AS y, Mid(n, 2, 3) AS m, Mid(n, 2) AS r FROM T WHERE n LIKE 'Ab*' AND d > #1/31/2021#"
        ' {0} holds the schema prefix, which is empty in local mode. Mid with two arguments gets
        ' Len(n) as its length, * becomes %, and the #m/d/yyyy# literal becomes a quoted date with
        ' time.
        Dim tsql = "SELECT CASE WHEN x is null  THEN  'leer' ELSE  LTRIM(RTRIM(x)) END AS y, SUBSTRING(n, 2, 3) AS m, SUBSTRING(n, 2, Len(n)) AS r FROM {0}T WHERE n LIKE 'Ab%' AND d > '2021-01-31 00:00:00'"
        Assert.Equal(String.Format(tsql, "[IKSM-r]."), m_Sql.ParseSelect(access))
        Assert.Equal(String.Format(tsql, ""), m_Local.ParseSelect(access))
    End Sub

    <Fact>
    Public Sub FunctionCallsArePointedAtDboOnce()
        ' An unqualified call gets "dbo.", and a call that already has it is not prefixed a second
        ' time.
        Assert.Equal("SELECT dbo.ugrzogrz(a, b) AS g FROM [IKSM-r].T", m_Sql.ParseSelect("SELECT ugrzogrz(a, b) AS g FROM T"))
        Assert.Equal("SELECT dbo.ugrzogrz(a, b) AS g FROM [IKSM-r].T", m_Sql.ParseSelect("SELECT dbo.ugrzogrz(a, b) AS g FROM T"))
        Assert.Equal("SELECT dbo.ugrzogrz(a, b) AS g FROM T", m_Local.ParseSelect("SELECT dbo.ugrzogrz(a, b) AS g FROM T"))
    End Sub

    <Fact>
    Public Sub PeriodBoundsBecomeDateLiterals()
        ' ~VON~ and ~BIS~ take dd.MM.yyyy strings. The start becomes midnight and the end 23:59:00
        ' of its day.
        Assert.Equal("SELECT * FROM T WHERE v >= '2021-02-01 00:00:00' AND b <= '2021-02-28 23:59:00'", m_Local.ParseSelect("SELECT * FROM T WHERE v >= ~VON~ AND b <= ~BIS~", "01.02.2021", "28.02.2021"))
        ' True appends 23:59:00 instead of midnight.
        Assert.Equal("2021-12-31 23:59:00", m_Local.ConvertToEnglishDate("31.12.2021", True))
    End Sub

    <Fact>
    Public Sub CreateStatementsGetTheSchemaAndKeepTheirText()
        ' Double-quoted names become bracketed and schema-qualified, with a space left after the
        ' name.
        Assert.Equal("DROP TABLE IF EXISTS [IKSM-r].[T] ;CREATE TABLE [IKSM-r].[T] (a int);", m_Sql.ParseCreateStatements("DROP TABLE IF EXISTS ""T"";CREATE TABLE ""T""(a int);"))
    End Sub

    <Fact>
    Public Sub GroupByAndOrderByAreCut()
        ' RemoveGroupBy cuts only the GROUP BY clause, up to HAVING, and leaves a double space.
        ' RemoveOrderBy cuts from ORDER BY to the end.
        Assert.Equal("SELECT a FROM T  HAVING a > 1 ORDER BY a", m_Local.RemoveGroupBy("SELECT a FROM T GROUP BY a HAVING a > 1 ORDER BY a"))
        Assert.Equal("SELECT a FROM T GROUP BY a ", m_Local.RemoveOrderBy("SELECT a FROM T GROUP BY a ORDER BY a"))
    End Sub
End Class
