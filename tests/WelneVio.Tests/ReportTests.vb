Imports System.Data.SqlClient
Imports Reports.Classes
Imports WelneVio.Modules

''' <summary>The program's reports: its engine, report and filter files, and the calculations over the sample pool.</summary>
<Collection("sql")>
Public Class ReportTests
    ''' <summary>
    ''' Shared across instances, so the pool is imported once and later tests reuse its tables in
    ''' the "reports" database.
    ''' </summary>
    Private ReadOnly m_Server As SqlServerFixture
    Private ReadOnly m_Cs As String
    Private Shared ReadOnly Data As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared m_PoolDb As String

    Public Sub New(server As SqlServerFixture)
        m_Server = server
        m_Cs = server.ConnectionString("reports")
        ' Set on every construction, because other tests in the collection point this path at a
        ' temporary folder.
        Globals.m_CfgStatementPath = Path.Combine(Data, "SQL_Statements")
        logCls = New Logger(server.Folder & "/")
        ' BaseDirectory ends in a separator, which is trimmed before the folder is handed to the
        ' report engine.
        G_RE.Init(Data.TrimEnd("/"c), "ReportMenü.txt")
        ' m_PoolDb stays Nothing until the whole import has run, so a failure before its
        ' assignment makes the next test try again.
        If m_PoolDb Is Nothing Then
            ' the sample pool, imported as "KURS Datenpool öffnen" does it
            GBasisData = New Daten.SQL("IKSM-rep", m_Cs)
            GBasisDataReport = GBasisData
            Dim mdb = Path.Combine(server.Folder, "pool.mdb")
            ' The compressed sample pool comes from the main project's build output, five folders
            ' above the test output. It is unpacked into the fixture's temporary folder.
            DecompressFile(Path.GetFullPath(Path.Combine(Data, "..", "..", "..", "..", "..", "001_WelneVio", "src", "bin", "Debug", "net48", "KURS_Datenpool_Beispiel.gz")), mdb)
            GBasisData.ImportDatenAccessToDb(mdb, "")
            ' Every MIDETRA-Miner database found in that folder is imported into the same schema
            ' after the pool.
            For Each sample In Directory.GetFiles(Path.GetFullPath(Path.Combine(Data, "..", "..", "..", "..", "..", "001_WelneVio", "src", "bin", "Debug", "net48")), "MIDETRA-Miner-*.mdb")
                GBasisData.ImportDatenAccessToDb(sample, "")
            Next
            ' The order matters: the period is taken from the import table, then the create
            ' statements run, and only then are the two tables built that other tests query.
            GBasisData.SetVonAndBis("S_KURS_Imports")
            GBasisData.ExecuteCreateStatements()
            Helper.DoKursReportQuery("a_ProcessPlusErzeugen")
            Helper.DoKursReportQuery("a_BerechtigungenErzeugen")
            m_PoolDb = mdb
        End If
    End Sub

    ''' <summary>
    ''' Runs a query with this class's connection string through AccessImportTests.Table.
    ''' </summary>
    Private Function Table(sql As String) As DataTable
        Return AccessImportTests.Table(m_Cs, sql)
    End Function

    ''' <summary>
    ''' Reads the whole reader into a table, so the engine's query results can be counted and
    ''' searched.
    ''' </summary>
    Private Function Load(reader As Common.DbDataReader) As DataTable
        Dim t As New DataTable
        t.Load(reader)
        Return t
    End Function

    <Fact>
    Public Sub ReportWithListFilterShowsOnlyTheSelectedRows()
        ' Report2 has one filter, "Anwendung", and it starts Off. With the last argument False the
        ' select holds the filter's join. With True the join marker is gone from the select.
        Dim report As New Report("Berechtigungen", 2, Path.Combine(G_RE.m_CfgReportPath, "Report2.cfg"), G_RE, False)
        Assert.Equal("Anwendung", report.Filters.Single().Name)
        Assert.Equal(OnOff.Off, CType(report.Filters(0).OnOff, OnOff))
        Assert.Contains("INNER JOIN T_Sel_Anwendung AS fa ON fa.ANW_ID = b.Anwendung", report.GetSelect())
        Assert.DoesNotContain("--<-FILTERJOIN", New Report("Berechtigungen", 2, Path.Combine(G_RE.m_CfgReportPath, "Report2.cfg"), G_RE, True).GetSelect())

        ' the filter window's grid with FIBU and ZV selected, stored as the window does on OK
        Dim grid As New DevExpress.XtraGrid.GridControl
        Dim view = CType(grid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        view.OptionsSelection.MultiSelect = True
        ' The grid is filled from the filter's own list query, so LocateByValue finds the rows by
        ' ANW_ID.
        grid.DataSource = Load(G_RE.ExecuteQueryReader(report.Filters(0).SSelect))
        view.SelectRow(view.LocateByValue("ANW_ID", "FIBU"))
        view.SelectRow(view.LocateByValue("ANW_ID", "ZV"))
        ' Stores the selected rows in the filter's selection table. The report select's INNER JOIN
        ' reads that table.
        G_RE.FillUpSelTable(report.Filters(0).RepTabName, report.Filters(0).Feldname, view, report.Filters(0).Feldname2)

        Dim rows = Load(G_RE.ExecuteQueryReader(report.GetSelect()))
        ' Only privileges of the two selected applications come back. They are sorted so the order
        ' of the select does not matter.
        Assert.Equal({"FIBU_BUCHEN", "FIBU_FREIGABE", "FIBU_LESEN", "ZV_AUSFUEHREN"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Berechtigung"))).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub WithoutSelectionEveryListValueCounts()
        Dim report As New Report("Berechtigungen", 2, Path.Combine(G_RE.m_CfgReportPath, "Report2.cfg"), G_RE, False)
        Dim grid As New DevExpress.XtraGrid.GridControl
        Dim view = CType(grid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        view.OptionsSelection.MultiSelect = True
        grid.DataSource = Load(G_RE.ExecuteQueryReader(report.Filters(0).SSelect))
        G_RE.FillUpSelTable(report.Filters(0).RepTabName, report.Filters(0).Feldname, view, report.Filters(0).Feldname2)
        ' With no row selected, the select returns all 6 rows of the pool.
        Assert.Equal(6, Load(G_RE.ExecuteQueryReader(report.GetSelect())).Rows.Count)
        ' a list whose selection is required gives nothing without one
        G_RE.FillUpSelTable(report.Filters(0).RepTabName, report.Filters(0).Feldname, view, report.Filters(0).Feldname2, "", True)
        Assert.Equal(0, Load(G_RE.ExecuteQueryReader(report.GetSelect())).Rows.Count)
    End Sub

    <Fact>
    Public Sub KeyDateFilterSetsThePeriod()
        Dim report As New Report("Stichtag", 3, Path.Combine(G_RE.m_CfgReportPath, "Report3.cfg"), G_RE, False)
        Dim f = report.Filters.Single()
        Assert.Equal("SetStichtag", f.ExecuteFunction)
        Assert.Equal(#2024-01-01#, CType(f.Cont, System.Windows.Forms.DateTimePicker).MinDate)
        ' The key date is passed as a day.month.year string, and SetStichtag sets both G_Von and
        ' G_Bis to that day.
        G_RE.ExecuteFunction(f.ExecuteFunction, "15.01.2024")
        Assert.Equal(#2024-01-15#, G_Von)
        Assert.Equal(#2024-01-15#, G_Bis)
        ' DFIS's profile assignment begins in October 2023, the direct privilege of AMUE2 in 2022
        Assert.Equal(8, Load(G_RE.ExecuteQueryReader(report.GetSelect())).Rows.Count)
        ' opened again, the picker offers the pool's whole period, not the key date alone
        Dim again = New Report("Stichtag", 3, Path.Combine(G_RE.m_CfgReportPath, "Report3.cfg"), G_RE, False).Filters.Single()
        Assert.Equal(#2024-01-01#, CType(again.Cont, System.Windows.Forms.DateTimePicker).MinDate)
        Assert.Equal(#2024-02-29#, CType(again.Cont, System.Windows.Forms.DateTimePicker).MaxDate)
        ' Restores the pool's full period, because the key date stays in the globals for later
        ' tests.
        GBasisData.SetVonAndBis("S_KURS_Imports")
    End Sub

    <Fact>
    Public Sub ProfilesAreComparedPairwise()
        ' as the report window runs Report10: its PreFuncSelects, then its PreFunctions
        Dim report As New Report("Profilabweichungen", 10, Path.Combine(G_RE.m_CfgReportPath, "Report10.cfg"), G_RE, False)
        G_RE.ExecuteCommandNonQuery(report.PreFuncSelect)
        G_RE.ExecutePreFunctions(report.PreFunctions)

        Dim pairs = Table("SELECT Profil1, Profil2, Anzahl FROM [IKSM-rep].T_KURS_Profilabweichungen ORDER BY Profil1, Profil2")
        ' Three profiles give three pairs. Each pair appears once, with the lower name first.
        Assert.Equal({"P100-P200", "P100-P300", "P200-P300"}, pairs.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)) & "-" & CStr(r(1))).ToArray())
        Dim diffs = Table("SELECT Unterschied1, Unterschied2 FROM [IKSM-rep].T_KURS_ProfilabweichungenSub WHERE Profil1 = 'P100' AND Profil2 = 'P200'")
        ' Each row's two columns are joined with "~" and the rows with "|", so one Contains covers
        ' every difference of the pair.
        Dim text = String.Join("|", diffs.Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0)) & "~" & Convert.ToString(r(1))))
        Assert.Contains("Wert: 10000", text)
        Assert.Contains("Wert: 50000", text)
        ' the value ranges of the two profiles' FIBU_BUCHEN
        Assert.Contains("0 bis 10000", text)
        Assert.Contains("0 bis 50000", text)
        ' the report shows the pair's header once, and which privilege a row is about
        Dim shown = Load(G_RE.ExecuteQueryReader(report.GetSelect())).Rows.Cast(Of DataRow).Where(Function(r) CStr(r("Profil1")) = "P100" AndAlso CStr(r("Profil2")) = "P200").ToList()
        ' Of all the pair's rows, only one carries the header text.
        Assert.Single(shown, Function(r) Convert.ToString(r("Überschrift")) = "Unterschiede:")
        Assert.Contains(shown, Function(r) Convert.ToString(r("Unterschied1Art")) = "Berechtigung 'FIBU_FREIGABE' fehlt")
    End Sub

    <Fact>
    Public Sub UserPrivilegesFlagConcurrentOnes()
        ' Only this pre-function runs, without loading a report.
        G_RE.ExecutePreFunctions(New List(Of String) From {"OeUserPrivilegienNeu"})

        Dim rows = Table("SELECT USER_ID, BREC_ZUO_WERT, KonkurriertZu FROM [IKSM-rep].T_KURS_UserPrivilegien WHERE Konkurriert = 1 ORDER BY USER_ID")
        ' Each row is written as USER_ID:privilege:KonkurriertZu, in USER_ID order.
        Assert.Equal({"BSCH:FIBU_BUCHEN:FIBU_FREIGABE", "CWEB:KRED_ANLEGEN:KRED_GENEHMIGEN", "DFIS:KRED_ANLEGEN:KRED_GENEHMIGEN"},
                     rows.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)).ToArray())
        Assert.Equal(12, CInt(Table("SELECT count(*) FROM [IKSM-rep].T_KURS_UserPrivilegien").Rows(0)(0)))
        ' T_MA_USER keeps one row per person, with that person's user IDs joined by ", ".
        Assert.Equal("4711", CStr(Table("SELECT MA_ID FROM [IKSM-rep].T_MA_USER WHERE USER_ID = 'AMUE, AMUE2'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UserIdsOfAPersonAreEachListedOnce()
        ' XYZ12 appears twice for person 9001, with different start dates.
        SqlStartTests.Scalar(m_Cs, "INSERT INTO [IKSM-rep].KURS_USER_T VALUES ('XYZ12', '9001', '2020-01-01', '3000-12-31'), ('XYZ1', '9001', '2020-01-01', '3000-12-31'), ('XYZ12', '9001', '2021-01-01', '3000-12-31')")
        Try
            AliasErzeugen()
            ' XYZ12 is listed once even though it has two rows.
            Assert.Equal("XYZ12, XYZ1", CStr(Table("SELECT USER_ID FROM [IKSM-rep].T_MA_USER WHERE MA_ID = '9001'").Rows(0)(0)))
        Finally
            ' The rows are deleted and the aliases rebuilt in Finally, so T_MA_USER matches the
            ' pool again for the other tests.
            SqlStartTests.Scalar(m_Cs, "DELETE FROM [IKSM-rep].KURS_USER_T WHERE PERSONEN_NR = '9001'")
            AliasErzeugen()
        End Try
    End Sub

    <Fact>
    Public Sub EqualPrivilegeProfilesOfUsersAreGrouped()
        Dim report As New Report("Berechtigungsübersicht", 12, Path.Combine(G_RE.m_CfgReportPath, "Report12.cfg"), G_RE, False)
        ' Unlike report 10, only the PreFunctions run here.
        G_RE.ExecutePreFunctions(report.PreFunctions)

        ' the explanations of privileges, one per privilege of the pool
        Assert.Equal(6, G_Berechtigungserläuterung.Count)

        Dim groups = Table("SELECT Profil1, OE_SCHL1, Useranzahl1 FROM [IKSM-rep].T_KURS_Profilabweichungen ORDER BY OE_SCHL1, Useranzahl1")
        Assert.True(groups.Rows.Count >= 3)
        Dim subRows = Table("SELECT count(*) FROM [IKSM-rep].T_KURS_ProfilabweichungenSub")
        ' Every group has its own difference rows, so there are more sub rows than groups.
        Assert.True(CInt(subRows.Rows(0)(0)) > groups.Rows.Count)
        Dim shown = Load(G_RE.ExecuteQueryReader(report.GetSelect())).Rows.Cast(Of DataRow)
        Assert.Contains(shown, Function(r) Convert.ToString(r("Unterschied1Art")) = "FIBU_BUCHEN" AndAlso Convert.ToString(r("Unterschied2")).Contains("0 bis 10000"))
    End Sub
End Class
