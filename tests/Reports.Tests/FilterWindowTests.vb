' Writes a menu, two report configs and their filter files into a folder of its own under the SQL
' fixture's folder, then drives FrmFilter, FrmReports and FrmSelectReport against a dbo.Gruppen
' table. RecordingEngine takes the place of the pre-functions: it records the names a report asks
' for and turns "Abbrechen" into a cancel, so a test can see which functions ran and how a
' cancelled filter window ends. xUnit builds the class anew for each test, so each test gets a
' fresh folder and fresh filter names, while the table lives on in the fixture's database.
Imports System.Data.SqlClient
Imports CyveDex
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports Reports.Classes
Imports Reports.ReportForms
Imports ReportsExample

''' <summary>The report menu, filter window and report window on a menu of their own: list and date filters, pre-functions and columns.</summary>
<Collection("sql")>
Public Class FilterWindowTests
    ''' <summary>The example's engine, recording the pre-functions a report runs; "Abbrechen" cancels as Escape does.</summary>
    Private Class RecordingEngine
        Inherits ExampleEngine
        Public ReadOnly Calls As New List(Of String)

        Public Sub New(cs As String)
            MyBase.New(cs)
        End Sub

        ''' <summary>
        ''' Runs none of the named functions, only records them in the order given; a list holding
        ''' "Abbrechen" sets the same cancel flag that Escape sets.
        ''' </summary>
        Public Overrides Sub ExecutePreFunctions(sFunctions As List(Of String))
            Calls.AddRange(sFunctions)
            If sFunctions.Contains("Abbrechen") Then m_HelpClass.m_CancelAction = True
        End Sub
    End Class

    Private ReadOnly m_Engine As RecordingEngine
    Private ReadOnly m_Dir As String
    ''' <summary>
    ''' "F" plus eight hex digits; filter names and the control names built from them ("gc", "dtp"
    ''' plus name) stay unique to this test's folder.
    ''' </summary>
    Private ReadOnly m_Name As String = "F" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(server As SqlServerFixture)
        BRATELIOGlobals.BRATELIOInit("ReportsTests", "RTS", "1.0", 1)
        BRATELIOTranslation.InitTranslation(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c), "Libs", Nothing, "Libs")
        m_Dir = Path.Combine(server.Folder, "menu-" & m_Name)
        Directory.CreateDirectory(m_Dir)
        ' An empty field file makes GetDBFieldText find no line, so every field keeps its own name
        ' as header text.
        File.WriteAllText(Path.Combine(m_Dir, "dbfields.cfg"), "")
        ' Reports 7 and 8 are later found in the menu tree by these IDs in the first column.
        File.WriteAllLines(Path.Combine(m_Dir, "Menü.txt"), {"[ReportMenu]", "K;Test", vbTab & "R;7;Gruppen;Gruppen mit Filtern;Gruppen.cfg", vbTab & "R;8;Abbruch;Abgebrochen;Abbruch.cfg"})
        ' filter files beside the report, and one filter of the report's own with a view of its own
        For Each f In {"Tag1", "Tag2", "Tag3"}
            ' Tag3 is wider (1000) than the other date filters (900), which decides where the
            ' window places it.
            File.WriteAllLines(Path.Combine(m_Dir, f & "_Filter.cfg"), {"[Globals]", "Name=" & m_Name & f, "Type=DATE", "Width=" & If(f = "Tag3", 1000, 900), "Height=100"})
        Next
        ' The list is 360 high, the bound the placement test checks Tag3 against.
        File.WriteAllLines(Path.Combine(m_Dir, "Liste_Filter.cfg"), {"[Globals]", "Name=" & m_Name & "Liste", "PreselectedValue=2", "Width=900", "Height=360", "", "[Select]", "SELECT Nr, Name FROM dbo.Gruppen", "", "[View]", "Nr;True;Nummer"})
        ' In [Filter], "#Eigen" is the report's own filter, built from its Eigen_ sections; being
        ' fifth, it sits at index 4 of report.Filters.
        File.WriteAllLines(Path.Combine(m_Dir, "Gruppen.cfg"), {
            "[Globals]", "Name=Gruppen", "ONLYVIEWITEMS=True", "VIEWITEMSSORT=False", "",
            "[PrePreFunctions]", "Zaehlen", "",
            "[Filter]", "Liste", "Tag1", "Tag2", "Tag3", "#Eigen", "",
            "[Eigen_Globals]", "Name=" & m_Name & "Eigen", "Type=DATE", "",
            "[Eigen_View]", "Nr;True;Eigen", "",
            "[Select]", "SELECT Nr, Name FROM dbo.Gruppen", "", "[View]", "Nr;True;Nr"})
        ' The pre-filter step names "Abbrechen", so opening this report's filter window is
        ' cancelled.
        File.WriteAllLines(Path.Combine(m_Dir, "Abbruch.cfg"), {"[Globals]", "Name=Abbruch", "", "[PreFilter]", "Abbrechen", "", "[Filter]", "Tag1", "", "[Select]", "SELECT Nr FROM dbo.Gruppen"})
        m_Engine = New RecordingEngine(server.ConnectionString("filterwindow"))
        m_Engine.Init(m_Dir, "Menü.txt")
        ' Both statements share one Try: when the table exists from an earlier test, CREATE throws
        ' and the INSERT is skipped, so the three rows are never added twice.
        Try
            m_Engine.ExecuteCommandNonQuery("CREATE TABLE dbo.Gruppen (Nr bigint, Name nvarchar(20))")
            m_Engine.ExecuteCommandNonQuery("INSERT INTO dbo.Gruppen VALUES (1, 'Eins'), (2, 'Zwei'), (3, 'Drei')")
        Catch ex As SqlException
        End Try
    End Sub

    ''' <summary>
    ''' True where the report window is shown directly, False where its filter window is opened
    ''' first.
    ''' </summary>
    Private Function Gruppen(unfiltered As Boolean) As Report
        Return New Report("Gruppen", 7, Path.Combine(m_Dir, "Gruppen.cfg"), m_Engine, unfiltered)
    End Function

    <Fact>
    Public Sub FilterWindowPlacesItsFiltersAndKeepsTheirValues()
        Dim report = Gruppen(False)
        ' The own filter's view comes from [Eigen_View], not from the report's [View].
        Assert.Equal({"Nr;True;Eigen"}, report.Filters(4).View.ToArray())
        Dim list = Function(f As FrmFilter) CType(CType(f.Controls("gc" & m_Name & "Liste"), GridControl).MainView, GridView)
        Dim day = Function(f As FrmFilter) CType(f.Controls("dtp" & m_Name & "Tag1"), DateTimePicker)
        ' Fixes the local time zone for the date round trip; ClearCachedData makes TimeZoneInfo
        ' read it anew, and the Finally block undoes both for other tests.
        Environment.SetEnvironmentVariable("TZ", "Europe/Berlin")
        TimeZoneInfo.ClearCachedData()
        Try
            Dim first = FrmFilter.GetOpenedForm(m_Engine, report)
            ' the wide filter starts a band below the tall list, not below the short filters beside it
            Assert.True(first.Controls("dtp" & m_Name & "Tag3").Top > 360)
            first.Show()
            list(first).ClearSelection()
            ' 2L, because Nr is bigint and its grid values are Long, so an Integer 2 would not
            ' match.
            list(first).SelectRow(list(first).LocateByValue("Nr", 2L))
            day(first).Value = #2024-03-05 12:00:00#
            first.Close()
            ' opened again, the window shows what it was left with
            Dim second = FrmFilter.GetOpenedForm(m_Engine, Gruppen(False))
            second.Show()
            ' Row handle 1 is the second row, Zwei, whose Nr is 2.
            Assert.Equal({1}, list(second).GetSelectedRows())
            Assert.Equal(#2024-03-05 12:00:00#, day(second).Value)
            second.Close()
        Finally
            Environment.SetEnvironmentVariable("TZ", Nothing)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub PrePreFunctionsRunOnceAndOnlyListedColumnsShow()
        Dim form = FrmReports.GetForm(m_Engine, Gruppen(True))
        form.Show()
        ' Gruppen.cfg names only "Zaehlen" in [PrePreFunctions]; it is recorded once although the
        ' form is shown.
        Assert.Equal({"Zaehlen"}, m_Engine.Calls.ToArray())
        Dim view = CType(form.gcReportData.MainView, GridView)
        Assert.True(view.Columns("Nr").Visible)
        ' ONLYVIEWITEMS=True shows only the columns in [View], which lists just Nr.
        Assert.False(view.Columns("Name").Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub FilterButtonOpensTheMenusFileAndACancelledWindowStaysClosed()
        Dim cancelled = FrmFilter.GetOpenedForm(m_Engine, New Report("Abbruch", 8, Path.Combine(m_Dir, "Abbruch.cfg"), m_Engine, False))
        ' The cancelled window is disposed before any filter control is added.
        Assert.True(cancelled.IsDisposed)
        Assert.Empty(cancelled.Controls)

        ' As a scheduler run, any message goes to RTS-Log-*.txt in m_Dir rather than to a box; the
        ' last assertion checks that none was written.
        BRATELIOGlobals.G_StartedByScheduler = True
        BRATELIOGlobals.G_LogPfad = m_Dir
        BRATELIOGlobals.G_LogEnabled = True
        Try
            Using menu As New Reports.FrmSelectReport(m_Engine)
                menu.Show()
                menu.TreeListReports.FocusedNode = menu.TreeListReports.NodesIterator.All.First(Function(n) CStr(n.GetValue(0)) = "7")
                Assert.True(menu.BtnFilter.Visible)
                menu.BtnFilter.PerformClick()
                ' Single also proves the button opened exactly one filter window.
                Dim filter = Application.OpenForms.OfType(Of FrmFilter)().Single()
                Assert.NotNull(filter.Controls("dtp" & m_Name & "Tag3"))
                filter.Close()
                menu.TreeListReports.FocusedNode = menu.TreeListReports.NodesIterator.All.First(Function(n) CStr(n.GetValue(0)) = "8")
                ' Report 8 cancels in its pre-filter step, so this click must leave no filter
                ' window open.
                menu.BtnFilter.PerformClick()
            End Using
        Finally
            ' These globals are shared by every test, so they are reset even when an assertion
            ' fails.
            BRATELIOGlobals.G_StartedByScheduler = False
            BRATELIOGlobals.G_LogEnabled = False
        End Try
        Assert.Empty(Application.OpenForms.OfType(Of FrmFilter)())
        Assert.Empty(Directory.GetFiles(m_Dir, "RTS-Log-*.txt"))
    End Sub
End Class
