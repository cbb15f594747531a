Imports CyveDex
Imports Reports
Imports Reports.Classes

''' <summary>
''' Example caller of the report engine (002_Reports) with a SQL Server database:
'''   ReportsExample.exe "connection string" sql                 the SQL window
'''   ReportsExample.exe "connection string" /Report:Kunden.cfg  opens reports, as a scheduler would name them
'''   ReportsExample.exe "connection string" loop Kunden.cfg <mail folder>
'''                                                             unattended loop run: one export per
'''                                                             customer, mailed into the pickup folder
''' It creates its table dbo.Kunden when missing.
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim home = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        BRATELIOGlobals.BRATELIOInit("ReportsExample", "REX", "1.0", 1)
        BRATELIOTranslation.InitTranslation(home, "Libs", Nothing, "Libs")
        Dim engine As New ExampleEngine(args(0))
        engine.Init(home, "ReportMenü.txt")
        Try
            engine.ExecuteCommandNonQuery("CREATE TABLE dbo.Kunden (Nr int, Name nvarchar(50), Email nvarchar(100), Umsatz float)")
        Catch ex As SqlClient.SqlException
            ' the table is there from an earlier run
        End Try
        If CInt(ScalarCount(engine)) = 0 Then
            engine.ExecuteCommandNonQuery("INSERT INTO dbo.Kunden VALUES (1, 'Alpha GmbH', 'einkauf@alpha.example', 1250.5), (2, 'Beta AG', 'info@beta.example', 980), (3, 'Gamma KG', NULL, 15)")
        End If
        Select Case args(1).ToLowerInvariant()
            Case "sql"
                Application.Run(New FrmSQL(engine))
            Case "loop"
                BRATELIOGlobals.G_StartedByScheduler = True
                ' An unattended run shows no box: its messages go to REX-Log-<user>.txt beside the exe.
                BRATELIOGlobals.G_LogPfad = home
                BRATELIOGlobals.G_LogEnabled = True
                BRATELIOMail.G_SMTPSendUsing = 1
                BRATELIOMail.G_SMTPServer = args(3)
                BRATELIOMail.G_SMTPSender = "reports@example.invalid"
                Dim report As New Report("", 0, IO.Path.Combine(engine.m_CfgReportPath, args(2)), engine, False)
                Dim form = ReportForms.FrmReports.GetForm(engine, report)
                form.Show()
                form.Close()
            Case Else
                engine.Command(Environment.GetCommandLineArgs())
                Dim context As New ApplicationContext
                AddHandler Application.Idle, Sub() If Application.OpenForms.Count = 0 Then context.ExitThread()
                Application.Run(context)
        End Select
    End Sub

    Private Function ScalarCount(engine As ExampleEngine) As Object
        Using r = engine.ExecuteQueryReader("SELECT count(*) FROM dbo.Kunden")
            r.Read()
            Return r.GetValue(0)
        End Using
    End Function
End Module
