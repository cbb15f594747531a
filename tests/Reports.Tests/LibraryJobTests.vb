Imports System.Data.SqlClient
Imports CyveDex
Imports Reports.Classes
Imports Reports.ReportForms
Imports ReportsExample

''' <summary>The report engine's jobs that MIDETRA-Miner does not reach, through the example caller.</summary>
<Collection("sql")>
Public Class LibraryJobTests
    Private ReadOnly m_Engine As ExampleEngine
    Private ReadOnly m_Dir As String

    Public Sub New(server As SqlServerFixture)
        Dim home = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        BRATELIOGlobals.BRATELIOInit("ReportsTests", "RTS", "1.0", 1)
        BRATELIOTranslation.InitTranslation(home, "Libs", Nothing, "Libs")
        m_Engine = New ExampleEngine(server.ConnectionString("library"))
        m_Engine.Init(home, "ReportMenü.txt")
        Try
            m_Engine.ExecuteCommandNonQuery("CREATE TABLE dbo.Kunden (Nr int, Name nvarchar(50), Email nvarchar(100), Umsatz float)")
            m_Engine.ExecuteCommandNonQuery("INSERT INTO dbo.Kunden VALUES (1, 'Alpha GmbH', 'einkauf@alpha.example', 1250.5), (2, 'Beta AG', 'info@beta.example', 980), (3, 'Gamma KG', NULL, 15)")
        Catch ex As SqlException
        End Try
        m_Dir = Path.Combine(server.Folder, "library-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_Dir)
    End Sub

    Private Shared Function ShownRows(f As FrmReports) As Integer
        Return CType(f.gcReportData.MainView, DevExpress.XtraGrid.Views.Grid.GridView).RowCount
    End Function

    <Fact>
    Public Sub UnattendedLoopRunSavesAndMailsOneFilePerRow()
        Dim pickup = Path.Combine(m_Dir, "pickup")
        Directory.CreateDirectory(pickup)
        Environment.CurrentDirectory = m_Dir
        BRATELIOGlobals.G_StartedByScheduler = True
        BRATELIOMail.G_SMTPSendUsing = 1
        BRATELIOMail.G_SMTPServer = pickup
        BRATELIOMail.G_SMTPSender = "reports@example.invalid"
        Try
            Dim report As New Report("", 0, Path.Combine(m_Engine.m_CfgReportPath, "Kunden.cfg"), m_Engine, False)
            Dim form = FrmReports.GetForm(m_Engine, report)
            form.Show()
            form.Close()
        Finally
            BRATELIOGlobals.G_StartedByScheduler = False
        End Try
        Assert.Equal({"Kunde_1.csv", "Kunde_2.csv", "Kunde_3.csv"}, Directory.GetFiles(Path.Combine(m_Dir, "exports")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(x) x).ToArray())
        Assert.Contains("Beta AG", File.ReadAllText(Path.Combine(m_Dir, "exports", "Kunde_2.csv")))
        Assert.DoesNotContain("Alpha", File.ReadAllText(Path.Combine(m_Dir, "exports", "Kunde_2.csv")))
        Dim mails = Directory.GetFiles(pickup).Select(Function(f) File.ReadAllText(f)).ToList()
        Assert.Equal(3, mails.Count)
        Assert.Single(mails, Function(m) m.Contains("To: info@beta.example") AndAlso m.Contains("Anbei der Umsatz von Beta AG") AndAlso m.Contains("filename=Kunde_2.csv.Zip"))
        Assert.Single(mails, Function(m) m.Contains("To: vertrieb@example.invalid") AndAlso m.Contains("Kunde_3.csv.Zip"))
    End Sub

    <Fact>
    Public Sub CommandLineOpensTheNamedReports()
        m_Engine.Command({"ReportsExample.exe", "Server=x", "/Report:Kunden.cfg"})
        Dim form = Application.OpenForms.OfType(Of FrmReports)().Last()
        Assert.Equal(3, ShownRows(form))
        ' the example's engine shows the SQL button, and the headers swap to field names and back to its texts
        Assert.True(form.btnSQL.Visible)
        Dim nr = CType(form.gcReportData.MainView, DevExpress.XtraGrid.Views.Grid.GridView).Columns("Nr")
        form.btnSwapColumnHeader.PerformClick()
        Assert.Equal("Nr", nr.Caption)
        form.btnSwapColumnHeader.PerformClick()
        Assert.Equal("Kundennummer", nr.Caption)
        form.Close()
    End Sub

    <Fact>
    Public Sub SqlWindowListsTablesAndRunsItsSql()
        Using f As New Reports.FrmSQL(m_Engine)
            f.Show()
            Assert.Equal({"dbo.Kunden"}, f.lstBTabellen.Items.Cast(Of Object).Select(Function(x) CStr(x)).ToArray())
            f.lstBTabellen.SelectedIndex = 0
            Assert.Equal({"Nr", "Name", "Email", "Umsatz"}, f.lvFelder.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
            Assert.Equal("E-Mail-Adresse", f.lvFelder.Items(2).SubItems(3).Text)
            f.tbSQL.Text = "SELECT Name, Umsatz FROM dbo.Kunden WHERE Umsatz > 100"
            f.btnExecuteSQL.PerformClick()
            Dim report = Application.OpenForms.OfType(Of FrmReports)().Last()
            Assert.Equal(2, ShownRows(report))
            report.Close()
        End Using
    End Sub
End Class
