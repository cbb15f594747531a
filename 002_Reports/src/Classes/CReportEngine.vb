' Serves as the base of a report engine: it resolves the configuration, report and filter
' directories, reads global settings from the report menu configuration, and offers overridable
' hooks whose defaults do nothing, pass strings through or return neutral values. Subclasses must
' supply query execution and system filters. A wait form runs on its own background thread and is
' driven only through the shared m_HelpClass object and the m_SplashScreenVisible flag, and every
' splash method returns at once when the program was started by the scheduler. Init must run
' before Command, which loads the menu configuration, checks each requested report's SQL and opens
' one form per report.
Imports System
Imports System.CodeDom
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading
Imports CyveDex



Namespace Classes
Public MustInherit Class CReportEngine
    Public m_CfgConfigPath As String = ""
    Public m_CfgReportPath As String = ""
    Public m_CfgFilterPath As String = ""
    Public m_CfgReportMenuFilename As String = ""

    Public g_CurrentCommand As System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' Shared with the wait-form thread: ShowSplashScreen and UpdateSplashScreen write its
    ''' headline, text and abort flag, and CloseSplashScreen sets g_CloseForm.
    ''' </summary>
    Public m_HelpClass As InfoClassWaitForm = New InfoClassWaitForm
    ''' <summary>
    ''' Stops repeated ShowSplashScreen calls from starting a second wait form, and turns Update and
    ''' Close into no-ops when nothing is shown.
    ''' </summary>
    Dim m_SplashScreenVisible As Boolean = False

    Public m_ReportParameter As ReportParameter = New ReportParameter

    Public waitFormThread As Threading.Thread

    Public Property ViewItemsSort As Boolean = False                       'Jede Abfrage wird sortiert - berücksichtigt die Spaltenpositionen
    Public Property SaveFilterSelectionPerReport As Boolean = False        'Jederzeit: Durch speichern der Filter gehören sie nun zum Report. Der Report liest die zuletzt gemachte Auswahl. Nur wenn die Filterdatei nicht existiert, wird noch die globale gesucht.
    Public Property EnableShowSQLButton As Boolean = False
    ''' <summary>
    ''' Filled by CheckCFG without a trailing backslash, falling back to an Exports folder under the
    ''' common application data path.
    ''' </summary>
    Public Property UserSavePath As String = ""

    ''' <summary>
    ''' OpenMethodByName has its own parameter of the same name, which shadows this field inside
    ''' that method.
    ''' </summary>
    Public ClassForCallByName As Object

    Public MustOverride Function ExecuteQueryReader(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal useDistinct As Boolean = False) As System.Data.Common.DbDataReader
    Public MustOverride Function ExecuteCommandNonQuery(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal replaceChr34 As Boolean = True) As Integer
    Public MustOverride Sub AddSystemFilterToReport(ByVal report As Report, ByVal FilterName As String)

    ''' <summary>
    ''' Each of the three directories uses a subfolder of cfgRootPath when that subfolder exists,
    ''' and otherwise the root itself. With a root R that contains only a reports folder, the report
    ''' path becomes R\reports while the config and filter paths both stay R.
    ''' </summary>
    Public Sub Init(ByVal cfgRootPath As String, ByVal cfgReportMenuFilename As String)
        If CyveDex.SWBLIOFuncs.PathExists(cfgRootPath & "\config") Then
            m_CfgConfigPath = cfgRootPath & "\config"
        Else
            m_CfgConfigPath = cfgRootPath
        End If

        m_CfgReportMenuFilename = cfgReportMenuFilename

        If CyveDex.SWBLIOFuncs.PathExists(cfgRootPath & "\reports") Then
            m_CfgReportPath = cfgRootPath & "\reports"
        Else
            m_CfgReportPath = cfgRootPath
        End If

        If CyveDex.SWBLIOFuncs.PathExists(cfgRootPath & "\filter") Then
            m_CfgFilterPath = cfgRootPath & "\filter"
        Else
            m_CfgFilterPath = cfgRootPath
        End If

    End Sub

    'Füllt die Auswahl in eine Tabelle
    Public Overridable Function FillUpSelTable(ByVal repTabName As String, ByVal feldName As String, ByRef lbox As DevExpress.XtraGrid.Views.Grid.GridView, Optional ByVal feldname2 As String = "", Optional ByVal feldname3 As String = "", Optional ByVal mustbeselected As Boolean = False, Optional ByVal fillifnotenabled As Boolean = True) As Long
        ' The base overloads fill nothing and return 0; subclasses override the variant for their
        ' filter control.
        Return 0
    End Function
    Public Overridable Function FillUpSelTable(ByVal filterfile As String, ByVal repTabName As String, ByVal fields As String, ByRef lbox As DevExpress.XtraGrid.Views.Grid.GridView, Optional ByVal mustbeselected As Boolean = False, Optional ByVal fillifnotenabled As Boolean = True) As Long
        Return 0
    End Function
    Public Overridable Function FillUpSelTable(ByVal filterfile As String, ByVal repTabName As String, ByVal fields As String, ByRef dtpControl As DateTimePicker, Optional ByVal mustbeselected As Boolean = False, Optional ByVal fillifnotenabled As Boolean = True) As Long
        Return 0
    End Function

    Public Overridable Sub OpenSelectReport(ByVal parentForm As Form, Optional ByVal isMidiContainer As Boolean = False, Optional ByVal fws As FormWindowState = FormWindowState.Maximized)
        Dim frmSelectReports As Form

        ' Whatever form an override of GetReportForm returns is shown modelessly here.
        frmSelectReports = GetReportForm(parentForm, isMidiContainer, fws)
        frmSelectReports.Show()

    End Sub

    Public Overridable Function GetReportForm(ByVal parentForm As Form, Optional ByVal isMidiContainer As Boolean = False, Optional ByVal fws As FormWindowState = FormWindowState.Maximized) As Form
        Dim frmSelectReports As FrmSelectReport

        frmSelectReports = New FrmSelectReport(Me)
        frmSelectReports.IsMdiContainer = isMidiContainer
        ' A non-Nothing parentForm must be an MDI container, because WinForms refuses other forms
        ' as MDI parents; Nothing leaves the form top-level.
        frmSelectReports.MdiParent = parentForm
        frmSelectReports.WindowState = fws

        Return frmSelectReports
    End Function

    Public Shared Sub ShowReportForm()
    End Sub
    Public Overridable Function GetFormByName(ByVal frm As String) As Form
        Return Nothing
    End Function

    Public Overridable Sub ExecutePreFunctions(sFunctions As List(Of String))
        'Nothing to do
    End Sub

    Public Overridable Sub ExecuteFunction(ByVal sFunction As String, ByVal sParameter As String)
        'Nothing to do
    End Sub

    Public Overridable Sub OpenMethodByName(ByVal ClassForCallByName As Object, ByVal sFunction As String)
        ' Late-bound call of a parameterless method; a name not found on the object raises a
        ' MissingMemberException at run time.
        CallByName(ClassForCallByName, sFunction, vbMethod)
    End Sub

    Public Overridable Function GetText(ByVal s As String) As String
        Return s
    End Function
    Public Overridable Function ReplaceStrings(ByVal s As String, Optional ByVal forceSqlFieldNameSyntax As Boolean = False) As String
        Return s
    End Function
    ''' <summary>
    ''' CFilter uses this for Select and PreSelect text; it only forces the SQL field-name mode of
    ''' ReplaceStrings, and the base returns the text unchanged.
    ''' </summary>
    Public Function ReplaceStringsSQL(ByVal s As String) As String
        Return Me.ReplaceStrings(s, True)
    End Function
    Public Overridable Function TranslateSQL(ByVal sql As String) As String
        Return sql
    End Function

    Public Overridable Function OpenConnection() As IDbConnection
        Return Nothing
    End Function
    Public Overridable Function GetOpenConnection() As IDbConnection
        Return Nothing
    End Function
    Public Overridable Sub CloseConnection()
    End Sub
    Public Overridable Function ConnectionOpen() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Hook run on a reader before its file is loaded, in CFilter, LoadState and Command; the base
    ''' adds nothing.
    ''' </summary>
    Public Overridable Sub GetCFGVars(ByRef cfg As SWBLCCfgReader)
    End Sub
    Public Overridable Sub CheckCFG(ByRef cfg As SWBLCCfgReader)
        'Übernahme der Metadatensektion, falls vorhanden.
        Dim sec As String = "Globals"
        If cfg.SectionExists("Metadaten") Then sec = "Metadaten"

        ' Report parameters are taken from the reader before the settings section is chosen.
        Me.m_ReportParameter.GetFromCfg(cfg, Nothing)

        If cfg.GetSection(sec) Then
            'Sortierung 
            If cfg.GetValue("VIEWITEMSSORT") <> "" Then
                Me.ViewItemsSort = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("VIEWITEMSSORT"))
            End If

            If cfg.GetValue("SAVEFILTERSELECTIONPERREPORT") <> "" Then
                Me.SaveFilterSelectionPerReport = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("SAVEFILTERSELECTIONPERREPORT"))
            End If


            If cfg.GetValue("USERSAVEPATH") <> "" Then
                Me.UserSavePath = cfg.GetValue("USERSAVEPATH")
                ' Only one trailing backslash is removed: "D:\Out\" becomes "D:\Out".
                If Right(Me.UserSavePath, 1) = "\" Then
                    Me.UserSavePath = Left(Me.UserSavePath, Len(Me.UserSavePath) - 1)
                End If
            End If
        End If

        ' Also reached when neither Globals nor Metadaten exists, so UserSavePath is never left
        ' empty.
        If Me.UserSavePath = "" Then
            Me.UserSavePath = System.IO.Path.Combine(Application.CommonAppDataPath, "Exports")
        End If

    End Sub

    Public Overridable Function GetDBFieldText(ByVal s As String) As String
        Return s
    End Function


    Public Overridable Function CheckSQLValidity(ByVal sql As String, ByRef errorstr As String) As Boolean
        ' The base accepts every statement and leaves errorstr unchanged, so Command never stops
        ' here unless this is overridden.
        Return True
    End Function
    Public Overridable Function HasIndividualColumnHeaders() As Boolean
        Return False
    End Function
    Public Overridable Function MustFillFilters() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs on waitFormThread; Application.Run starts a message loop on that thread and blocks it
    ''' until the wait form closes.
    ''' </summary>
    Public Overridable Sub Thread_Cancel()
        If CyveDex.BRATELIOGlobals.G_StartedByScheduler Then
            Exit Sub
        End If
        Application.Run(New QueryWaitForm(m_HelpClass))
    End Sub

    Public Overridable Sub ShowSplashScreen(headline As String, txt As String, Optional ByVal isABortVisible As Boolean = True)
        If CyveDex.BRATELIOGlobals.G_StartedByScheduler Then
            Exit Sub
        End If

        If m_SplashScreenVisible Then
            Exit Sub
        End If

        ' The flag and the shared texts are set before the thread starts, so they are in place
        ' before the form runs.
        m_SplashScreenVisible = True

        m_HelpClass.g_Headline = headline
        m_HelpClass.g_txt = txt
        m_HelpClass.m_AbortVisible = isABortVisible

        ' A background thread, so a wait form left open does not keep the program alive after
        ' its main window ended (Mono's Application.Exit ends only the calling thread's loop).
        If waitFormThread Is Nothing Then
            waitFormThread = New Thread(AddressOf Thread_Cancel) With {.IsBackground = True}
        End If

        ' A thread still running from an earlier show is kept as is. A Thread that has finished
        ' cannot be started again, and Start then throws, so the catch replaces it with a fresh
        ' background thread.
        If Not waitFormThread.IsAlive Then
            Try
                waitFormThread.Start()
            Catch ex As Exception
                waitFormThread = New Thread(AddressOf Thread_Cancel) With {.IsBackground = True}
                waitFormThread.Start()
            End Try
        End If


    End Sub

    Public Overridable Sub UpdateSplashScreen(ByVal txt As String, Optional ByVal isABortVisible As Boolean = True)
        If CyveDex.BRATELIOGlobals.G_StartedByScheduler Then
            Exit Sub
        End If

        If Not m_SplashScreenVisible Then
            Exit Sub
        End If

        ' Only the shared fields change here; nothing is passed to the wait-form thread directly.
        m_HelpClass.g_txt = txt
        m_HelpClass.m_AbortVisible = isABortVisible
    End Sub

    Public Overridable Sub CloseSplashScreen()
        If CyveDex.BRATELIOGlobals.G_StartedByScheduler Then
            Exit Sub
        End If

        If Not m_SplashScreenVisible Then
            Exit Sub
        End If

        ' Cleared before the close request so that a later ShowSplashScreen passes its guard. The
        ' call does not wait for the wait thread to end, and if that thread is still alive at the
        ' next show, no new one is started.
        m_SplashScreenVisible = False

        m_HelpClass.g_CloseForm = True
    End Sub

    Public Overridable Sub AddStandardFilters(ByVal report As Report)

    End Sub

    Public Overridable Sub GetConnectionParameters(ByRef server As String, ByRef db As String, ByRef user As String, ByRef pw As String)

    End Sub

    Public Overridable Sub SetVonAndBisDatabaseVariables(ByVal von As String, ByVal bis As String, ByVal reloadCreateStatements As Boolean)

    End Sub

    Public Overridable Function CanUseVisualEditor() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Loads the report menu configuration in the order GetCFGVars, GetCFG, CheckCFG, and then
    ''' opens one report form per name given after /Report:.
    ''' </summary>
    Public Overridable Sub Command(ByVal arg() As String)
        Dim cfg As New CyveDex.SWBLCCfgReader(Nothing)
        Dim cfgPath As String = Path.Combine(m_CfgConfigPath, m_CfgReportMenuFilename)

        Me.GetCFGVars(cfg)

        cfg.GetCFG(cfgPath, False)

        Me.CheckCFG(cfg)

        ' arg needs at least three elements, otherwise this index throws.
        Dim reportname As String = arg(2)

        Dim o As Object = Nothing
        If (CyveDex.BRATELIOCommandLineHelper.CheckArgs(arg, "/Report:", o)) Then
            ' "/Report:a.cfg;b.cfg" yields two names, each resolved relative to the report
            ' directory and shown in its own form.
            Dim rlst() As String = Split(CStr(o), ";")
            Dim rname As String
            For I As Long = LBound(rlst) To UBound(rlst)
                rname = rlst(I)

                Dim rrep As New Report(SWBLIOFuncs.GetFileName(Path.Combine(Me.m_CfgReportPath, rname)), 0, Path.Combine(Me.m_CfgReportPath, rname), Me, False)
                Dim errorstr As String = ""
                ' A rejected statement raises error 513 with the engine's message, which ends the
                ' loop; forms already shown for earlier names stay open.
                If Not Me.CheckSQLValidity(rrep.SSelect, errorstr) Then
                    Err.Raise(513, Nothing, errorstr)
                    Exit Sub
                End If

                ' The connection is opened for each report, before its form is created.
                Me.OpenConnection()
                Dim rfrm As DevExpress.XtraEditors.XtraForm = Reports.ReportForms.FrmReports.GetForm(Me, rrep)
                rfrm.Show()
            Next
        End If
    End Sub

    Public Overridable Sub SetSchedulerAliveText(ByVal txt As String)

    End Sub

End Class
End Namespace
