' Shows one report's query result in a DevExpress grid and, for scheduled loop runs, exports and
' mails one result for each row of a loop query. GetForm builds the form, and its Load handler
' runs the whole pipeline: optional input dialogs, pre-functions and a pre-select, an optional
' loop query, then on each pass the translated main select, grid binding, header captions, View
' formatting, grouping and layout restore. Between stages, Load polls the engine's cancel flag,
' which Escape raises in KeyDown, and ends the run when it is set. Layouts are written to an XML
' file in the temp folder on Closing and read back in Load, while an in-memory copy of the
' formatted default layout backs the Reset button.
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports CyveDex.SWBLDB
Imports CyveDex.BRATELIODebug
Imports CyveDex.BRATELIODialogs
Imports CyveDex.BRATELIOGlobals
Imports CyveDex.SWBLIOFuncs
Imports CyveDex.BRATELIOMail
Imports CyveDex.BRATELIOPacker
Imports CyveDex.BRATELIOTranslation
Imports CyveDex.BRATELIOWindows

Namespace ReportForms
Public Class FrmReports
    Private _mReport As Classes.Report
    ''' <summary>
    ''' True shows raw field names as captions and False shows the engine's database field texts;
    ''' the swap button toggles it.
    ''' </summary>
    Private m_ColumnState As Boolean = False
    ''' <summary>
    ''' GetForm checks this instance and closes it before building a new form.
    ''' </summary>
    Private Shared _mForm As FrmReports
    ''' <summary>
    ''' Shared by all instances; each constructor replaces it, so every open form uses the engine
    ''' passed last.
    ''' </summary>
    Private Shared m_ReportEngine As Classes.CReportEngine
    ''' <summary>
    ''' Holds the grid layout captured in Load after View formatting; the Reset button reads it
    ''' back.
    ''' </summary>
    Private m_DefaultViewStream As New System.IO.MemoryStream()
    ''' <summary>
    ''' Last translated main select, shown by the SQL button.
    ''' </summary>
    Private m_SQL As String = ""
    ''' <summary>
    ''' Lets the DataSourceChanged handler close the splash screen; Load clears it while it binds
    ''' the grid.
    ''' </summary>
    Private m_CloseSplashscreenOnDataSourceChanged As Boolean = True

    ''' <summary>
    ''' Always returns a new form; if an instance is held in _mForm, that instance is closed first.
    ''' </summary>
    Public Shared Function GetForm(ByVal re As Classes.CReportEngine, ByVal report As Classes.Report) As FrmReports
        If IsNothing(_mForm) = True Then
            GetForm = New FrmReports(re, report)
        Else
            _mForm.Close()
            GetForm = New FrmReports(re, report)
        End If
    End Function

    ''' <summary>
    ''' Private, so instances come only from GetForm. Load replaces the title set here with a
    ''' translated caption. The initial header mode comes from the report's ShowDBFieldnames, where
    ''' True means raw field names.
    ''' </summary>
    Private Sub New(ByVal re As Classes.CReportEngine, ByVal report As Classes.Report)
        _mReport = report

        InitializeComponent()
        m_ReportEngine = re
        m_ColumnState = report.m_ReportParameter.ShowDBFieldnames

        Me.Text = _mReport.Id & " - " & _mReport.Name
    End Sub

    ''' <summary>
    ''' Runs the whole report once per form load, either interactively or under the scheduler
    ''' (G_StartedByScheduler). The numbers sent to SetSchedulerAliveText mark progress: 1 at the
    ''' start, 2 before the connection opens, then 3 upward, rising by three per pass, so pass one
    ''' sends 3, 4, 5 and pass two sends 6, 7, 8. Every early return closes the splash screen.
    ''' Errors fall to the Catch, which closes the form and reports the message.
    ''' </summary>
    Private Sub FrmReports_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim reportTable As DataTable
        Dim ds As System.Data.Common.DbDataReader
        Dim loopRun As Boolean
        Dim loopCounter As Integer
        Dim reportVariables As Collection
        Dim schedulerCounter As Integer

        Try
            Call LoadWindowPositionAndSize(Me)
            m_ReportEngine.SetSchedulerAliveText(SWBLFMT2("ReportEngine_66", _mReport.Name, "1", "Libs"))

            Dim curNow As DateTime = Now

            m_ReportEngine.ShowSplashScreen(SWBLFMT0("ReportEngine_22", "Libs"), "", True)
            Me.Text = SWBLFMT0("ReportEngine_40", "Libs")
            btnExport.Text = SWBLFMT0("ReportEngine_7", "Libs")
            btnSwapColumnHeader.Text = SWBLFMT0("ReportEngine_8", "Libs")
            btnSaveLayout.Text = SWBLFMT0("ReportEngine_9", "Libs")
            btnLoadLayout.Text = SWBLFMT0("ReportEngine_10", "Libs")
            btnResetLayout.Text = SWBLFMT0("ReportEngine_11", "Libs")
            btnSQL.Text = SWBLFMT0("ReportEngine_36", "Libs")

            If m_ReportEngine.EnableShowSQLButton Then
                btnSQL.Visible = True
            End If

            Dim runStart As DateTime = Now

            ' The cancel flag is set by Escape in KeyDown and is polled between the stages. This
            ' first check returns without closing the form; the later checks also close it.
            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            If IsNothing(_mReport.Forms) = False Then
                m_ReportEngine.m_HelpClass.toFront = False

                ' Each non-null dialog of the report is shown modally in order, and the first one
                ' not closed with OK ends the run. toFront is cleared while the dialogs are up and
                ' restored afterwards.
                For Each frm As Form In _mReport.Forms.Where(Function(frm1) frm1 IsNot Nothing)
                    frm.ShowDialog()
                    If frm.DialogResult <> Windows.Forms.DialogResult.OK Then
                        Me.Close()
                        m_ReportEngine.CloseSplashScreen()
                        Return
                    End If
                Next

                m_ReportEngine.m_HelpClass.toFront = True
            End If

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            m_ReportEngine.ShowSplashScreen(SWBLFMT0("ReportEngine_22", "Libs"), "", True)

            ' PrePreFunctions run before the pre-select and PreFunctions run after it; an empty
            ' list is skipped.
            If IsNothing(_mReport.PrePreFunctions) = False Then

                m_ReportEngine.UpdateSplashScreen(SWBLFMT0("ReportEngine_23", "Libs"), True)
                If _mReport.PrePreFunctions.Count > 0 Then
                    m_ReportEngine.ExecutePreFunctions(_mReport.PrePreFunctions)
                End If
            End If

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            m_ReportEngine.ShowSplashScreen(SWBLFMT0("ReportEngine_22", "Libs"), "", True)

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            ' The pre-select runs as a non-query with its stored text, without passing through
            ' SQLTranslateVariables.
            If _mReport.PreFuncSelect <> "" Then
                m_ReportEngine.UpdateSplashScreen(SWBLFMT0("ReportEngine_24", "Libs"), True)
                m_ReportEngine.ExecuteCommandNonQuery(_mReport.PreFuncSelect, "", "", True)
            End If

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            If IsNothing(_mReport.PreFunctions) = False Then
                m_ReportEngine.UpdateSplashScreen(SWBLFMT0("ReportEngine_23", "Libs"), True)
                If _mReport.PreFunctions.Count > 0 Then
                    m_ReportEngine.ExecutePreFunctions(_mReport.PreFunctions)
                End If
            End If

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If
            m_ReportEngine.UpdateSplashScreen(SWBLFMT0("ReportEngine_25", "Libs"), True)

            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If
            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                m_ReportEngine.CloseSplashScreen()
                Return
            End If

            m_ReportEngine.SetSchedulerAliveText(SWBLFMT2("ReportEngine_66", _mReport.Name, "2", "Libs"))

            ' The connection opened here is closed right after the main result is read, and each
            ' further pass reopens it at the end of the pass.
            m_ReportEngine.GetOpenConnection()

            reportTable = New DataTable
            loopRun = False
            schedulerCounter = 0
            reportVariables = New Collection
            ' Loop mode needs a non-empty save path, save file name and loop select; the rows of
            ' the loop select then drive the passes. If the reader comes back Nothing, the report
            ' runs once as if no loop were set.
            If _mReport.m_ReportParameter.SchedulerSavePath <> "" And _mReport.m_ReportParameter.LoopSaveFilename <> "" And _mReport.LoopSelect <> "" Then
                ds = m_ReportEngine.ExecuteQueryReader(SQLTranslateVariables(_mReport.LoopSelect, Nothing, False, True, curNow), "", "", False)
                If Not ds Is Nothing Then
                    reportTable.Load(ds)
                    loopRun = True
                End If
            End If

            ' loopCounter only numbers the alive messages; schedulerCounter is the index of the
            ' current loop row.
            loopCounter = 3
            Do
                m_ReportEngine.SetSchedulerAliveText(SWBLFMT2("ReportEngine_66", _mReport.Name, CStr(loopCounter), "Libs"))
                loopCounter += 1

                ' Variables are rebuilt on every pass. Collection keys cannot repeat, so a loop
                ' column named REPORTNUMBER or REPORTNAME makes Add throw, and the run ends in the
                ' Catch.
                reportVariables = New Collection
                reportVariables.Add(_mReport.Id, "REPORTNUMBER")
                reportVariables.Add(_mReport.Name, "REPORTNAME")

                If loopRun = True Then
                    ' Ends the loop once every loop row has been used; with zero loop rows, the
                    ' main select is never run.
                    If schedulerCounter >= reportTable.Rows.Count Then Exit Do
                    ' Interactive run: all loop rows are folded into one pass. The first row
                    ' supplies each column's value, then each non-empty value from later rows is
                    ' appended after a comma. Collection keys match case-insensitively, so the
                    ' lookup by plain column name finds the upper-cased key. Example: column cust
                    ' with rows 10, empty and 30 gives CUST = 10,30.
                    If G_StartedByScheduler = False Then
                        For Each column As DataColumn In reportTable.Columns()
                            reportVariables.Add(IIf(IsDBNull(reportTable.Rows(schedulerCounter)(column.ColumnName)) = False, reportTable.Rows(schedulerCounter)(column.ColumnName), ""), UCase(column.ColumnName))
                        Next
                        If reportTable.Rows.Count > 1 Then
                            ' schedulerCounter is reused here as the row index; the interactive
                            ' path leaves the loop after this pass, so its final value is never
                            ' used as a loop row.
                            For schedulerCounter = 1 To (reportTable.Rows.Count - 1)
                                Dim joinedValue As String
                                Dim rowValue As String
                                For Each column As DataColumn In reportTable.Columns()
                                    rowValue = CStr(IIf(IsDBNull(reportTable.Rows(schedulerCounter)(column.ColumnName)) = False, reportTable.Rows(schedulerCounter)(column.ColumnName), ""))
                                    If rowValue <> "" Then
                                        joinedValue = CStr(reportVariables(column.ColumnName))
                                        joinedValue &= CStr(IIf(joinedValue <> "", ",", "")) & rowValue
                                        reportVariables.Remove(column.ColumnName)
                                        reportVariables.Add(joinedValue, UCase(column.ColumnName))
                                    End If
                                    If schedulerCounter = 2099 Then Exit For
                                Next
                            Next
                        End If
                    Else
                        ' Scheduled run: one pass per loop row, with only that row's values as
                        ' variables. ShowVarInSplash names a loop column whose value is added to
                        ' the splash text.
                        For Each column As DataColumn In reportTable.Columns()
                            reportVariables.Add(IIf(IsDBNull(reportTable.Rows(schedulerCounter)(column.ColumnName)) = False, reportTable.Rows(schedulerCounter)(column.ColumnName), ""), UCase(column.ColumnName))
                        Next

                        If _mReport.ShowVarInSplash <> "" Then
                            m_ReportEngine.UpdateSplashScreen(SWBLFMT0("ReportEngine_25", "Libs") & " " & reportTable.Rows(schedulerCounter)(_mReport.ShowVarInSplash).ToString(), True)
                        End If
                    End If
                End If

                m_ReportEngine.SetSchedulerAliveText(SWBLFMT2("ReportEngine_66", _mReport.Name, CStr(loopCounter), "Libs"))
                loopCounter += 1

                ' The translated select is kept in m_SQL so the SQL button shows the text that
                ' actually ran.
                m_SQL = SQLTranslateVariables(_mReport.GetSelect, reportVariables, False, True, curNow)
                ds = m_ReportEngine.ExecuteQueryReader(m_SQL, "", "", False)
                If m_ReportEngine.m_HelpClass.m_CancelAction Then
                    m_ReportEngine.CloseConnection()
                    Me.Close()
                    m_ReportEngine.CloseSplashScreen()
                    Return
                End If

                Dim resultcount As Long = 0
                Using reportTableMain As New DataTable
                    If Not ds Is Nothing Then reportTableMain.Load(ds)
                    m_ReportEngine.CloseConnection()

                    ' The flag is cleared around the DataSource assignment so that the
                    ' DataSourceChanged handler leaves the splash screen open while formatting
                    ' continues.
                    m_CloseSplashscreenOnDataSourceChanged = False
                    gcReportData.DataSource = reportTableMain
                    resultcount = reportTableMain.Rows.Count
                    m_CloseSplashscreenOnDataSourceChanged = True

                    ' Captions are set before FormatView, so captions given in the report's View
                    ' entries override the database field texts.
                    Call SetColumnHeaders()
                    GridView1.OptionsBehavior.ReadOnly = True
                End Using

                If m_ReportEngine.m_HelpClass.m_CancelAction Then
                    Me.Close()
                    m_ReportEngine.CloseSplashScreen()
                    Return
                End If

                Call FormatView()
                GridView1.BestFitColumns()

                ' The default layout is captured only on the pass shown on screen, after View
                ' formatting, so Reset returns to the formatted state. Rewinding lets the Reset
                ' handler read the stream from the start.
                If loopRun = False Or G_StartedByScheduler = False Then
                    GridView1.SaveLayoutToStream(m_DefaultViewStream)
                    m_DefaultViewStream.Seek(0, System.IO.SeekOrigin.Begin)
                End If

                ' Shows the row count and the seconds elapsed since runStart, counted as second
                ' boundaries crossed.
                lblDatarecord.Text = SWBLFMT2("ReportEngine_32", GridView1.RowCount.ToString, DateDiff(DateInterval.Second, runStart, Now).ToString, "Libs")
                If m_ReportEngine.m_HelpClass.m_CancelAction Then
                    Me.Close()
                    m_ReportEngine.CloseSplashScreen()
                    Return
                End If

                If loopRun = False Or G_StartedByScheduler = False Then

                    If m_ReportEngine.HasIndividualColumnHeaders Then
                        btnSwapColumnHeader.Visible = True
                    End If

                    If m_ReportEngine.m_HelpClass.m_CancelAction Then
                        Me.Close()
                        m_ReportEngine.CloseSplashScreen()
                        Return
                    End If

                    ' A report-level LoadLayout wins; when it is unset, the engine-wide setting
                    ' applies.
                    If (m_ReportEngine.m_ReportParameter.LoadLayout = True AndAlso _mReport.m_ReportParameter.LoadLayout Is Nothing) OrElse _mReport.m_ReportParameter.LoadLayout = True Then
                        ' The layout file is the one FrmReports_Closing writes: temp folder,
                        ' program short name, -RE-, report Id, .xml.
                        Dim fileName As String = System.IO.Path.GetTempPath() 'filename to restore from
                        If fileName <> "" Then
                            If FileExists(fileName & G_ProgramNameShort & "-RE-" & _mReport.Id.ToString & ".xml") = True Then
                                Dim reReadLayout As Boolean = False

                                ' The saved layout is used only when the report has no definition
                                ' file, that file is gone, or it is older than the saved layout. A
                                ' definition edited after the layout was saved therefore keeps its
                                ' own View formatting.
                                If _mReport.Filename = "" Then
                                    reReadLayout = True
                                ElseIf FileExists(_mReport.Filename) = False Then
                                    reReadLayout = True
                                ElseIf FileDateTime(_mReport.Filename) < FileDateTime(fileName & G_ProgramNameShort & "-RE-" & _mReport.Id.ToString & ".xml") Then
                                    reReadLayout = True
                                End If

                                If reReadLayout = True Then
                                    Dim opt As DevExpress.Utils.OptionsLayoutGrid = New DevExpress.Utils.OptionsLayoutGrid()
                                    opt.Columns.AddNewColumns = True
                                    opt.Columns.RemoveOldColumns = True
                                    ' After the restore, HideNonViewColumns reapplies the View
                                    ' visibility, because the restored layout can show columns the
                                    ' report does not list.
                                    gcReportData.MainView.RestoreLayoutFromXml(fileName & G_ProgramNameShort & "-RE-" & _mReport.Id.ToString & ".xml", opt) ' restore the layout 
                                    Call HideNonViewColumns()
                                End If
                            End If
                        End If
                    End If
                End If

                If m_ReportEngine.m_HelpClass.m_CancelAction Then
                    Me.Close()
                    m_ReportEngine.CloseSplashScreen()
                    Return
                End If

                m_ReportEngine.SetSchedulerAliveText(SWBLFMT2("ReportEngine_66", _mReport.Name, CStr(loopCounter), "Libs"))
                loopCounter += 1

                ' Interactive runs and non-loop runs stop after one pass; only scheduled loop runs
                ' go on to export and mail.
                If loopRun = False Or G_StartedByScheduler = False Then Exit Do
                Dim savefile As String
                ' The save path and file name can hold variables from the current loop row, so
                ' each row can get its own file.
                savefile = SQLTranslateVariables(_mReport.m_ReportParameter.SchedulerSavePath & "\" & _mReport.m_ReportParameter.LoopSaveFilename, reportVariables, True, False, curNow)
                ' And binds tighter than Or, so this reads as (rows > 0) Or (no rows And
                ' LoopSaveEmpty). The mail branch below uses LoopSendEmpty the same way.
                If (_mReport.SchedulerSaveType = "BOTH" Or _mReport.SchedulerSaveType = "FOLDER") AndAlso (resultcount > 0 Or resultcount = 0 And _mReport.m_ReportParameter.LoopSaveEmpty) Then
                    If G_StartedByScheduler Then
                        BRATELIODebugPrint(DebType.tDebug, SWBLFMT1("ReportEngine_64", savefile, "Libs"))
                    End If

                    Call ExportToExcel(gcReportData, savefile, False, "")
                End If

                If (_mReport.SchedulerSaveType = "BOTH" Or _mReport.SchedulerSaveType = "MAIL") AndAlso (resultcount > 0 Or resultcount = 0 And _mReport.m_ReportParameter.LoopSendEmpty) Then
                    ' For mail, the export goes to the temp folder under the same file name and is
                    ' deleted after sending.
                    savefile = IO.Path.GetTempPath() & GetFileNameAndExtension(savefile)

                    ' ==================================================== Check Address and Send mail ====================================================

                    If _mReport.SchedulerSendToField = "" Then
                        ' The send-to field must be set and must exist in the loop table.
                        ' Otherwise error 513 is raised, which ends the whole run in the Catch
                        ' instead of skipping the row.
                        Err.Raise(513, , SWBLFMT1("ReportEngine_62", _mReport.Name, "Libs"))
                    ElseIf FieldExists(reportTable, _mReport.SchedulerSendToField) = False Then
                        Err.Raise(513, , SWBLFMT2("ReportEngine_63", _mReport.SchedulerSendToField, _mReport.Name, "Libs"))
                    Else
                        Dim mailSubject As String = SQLTranslateVariables(_mReport.m_ReportParameter.LoopMailHeader, reportVariables, True, False, curNow)
                        Dim mailBody As String = SQLTranslateVariables(_mReport.m_ReportParameter.LoopMailBody, reportVariables, True, False, curNow)
                        ' LoopFallbackMail is used when the current row's send-to value is null or
                        ' empty; if both are empty, nothing is exported or sent for this row.
                        Dim mailTo As String = _mReport.m_ReportParameter.LoopFallbackMail

                        If IsDBNull(reportTable.Rows(schedulerCounter)(_mReport.SchedulerSendToField)) = False Then
                            If reportTable.Rows(schedulerCounter)(_mReport.SchedulerSendToField).ToString <> "" Then mailTo = reportTable.Rows(schedulerCounter)(_mReport.SchedulerSendToField).ToString
                        End If
                        If mailTo <> "" Then

                            Call ExportToExcel(gcReportData, savefile, False, "")

                            If FileExists(savefile) = False Then
                                BRATELIODebugPrint(DebType.tERROR, SWBLFMT1("ReportEngine_61", savefile, "Libs"))
                            Else
                                ' CSV exports are zipped before sending, and the zip copy is
                                ' deleted afterwards. If zipping fails, the plain file is sent
                                ' instead.
                                If UCase(GetFileExtension(savefile)) = "CSV" Then
                                    If BRATELIOZipFile(savefile, savefile & ".Zip") Then
                                        Call BRATELIOSendMail(mailTo, mailSubject, mailBody, "", savefile & ".Zip", "")
                                        Call MyKill(savefile & ".Zip")
                                    Else
                                        Call BRATELIOSendMail(mailTo, mailSubject, mailBody, "", savefile, "")
                                    End If
                                Else
                                    Call BRATELIOSendMail(mailTo, mailSubject, mailBody, "", savefile, "")
                                End If

                                If G_StartedByScheduler Then
                                    BRATELIODebugPrint(DebType.tDebug, SWBLFMT2("ReportEngine_65", GetFileNameAndExtension(savefile), mailTo, "Libs"))
                                End If
                                Call MyKill(savefile)
                            End If
                        End If
                    End If
                End If
                ' Moves to the next loop row and reopens the connection that was closed after the
                ' main read, ready for the next pass's select.
                schedulerCounter += 1
                m_ReportEngine.OpenConnection()
            Loop

            ' Scheduled loop runs close the connection reopened at the end of the last pass and
            ' report completion; interactive runs re-apply the stored window position.
            If loopRun = False Or G_StartedByScheduler = False Then
                Call LoadWindowPositionAndSize(Me)
            Else
                m_ReportEngine.CloseConnection()
                m_ReportEngine.CloseSplashScreen()
                Call InfoBox(SWBLFMT0("ReportEngine_18", "Libs"), "", True, False)
            End If
        Catch ex As Exception
            ' On failure the form closes. Scheduled runs wrap the message in a translated text,
            ' while interactive runs show it bare.
            m_ReportEngine.CloseSplashScreen()
            m_ReportEngine.m_HelpClass.g_CloseForm = True
            Me.Close()
            If G_StartedByScheduler = True Then
                Call ErrMsgBox(SWBLFMT1("ReportEngine_56", ex.Message, "Libs"), Nothing, True)
                m_ReportEngine.CloseSplashScreen()
            Else
                Call ErrMsgBox(ex.Message, Nothing, True)
            End If

        Finally
            ' Runs on every exit, including the early returns, so the splash close and the
            ' g_CloseForm flag happen on every path.
            m_ReportEngine.CloseSplashScreen()
            m_ReportEngine.m_HelpClass.g_CloseForm = True
            Me.BringToFront()
        End Try
    End Sub
    ''' <summary>
    ''' Shows only the grid columns listed in the report's View, applying each entry's settings, and
    ''' hides the rest. It does nothing unless View has entries and OnlyViewItems is in force, taken
    ''' from the report or, when the report's value is unset, from the engine. Entries read
    ''' field;visible;caption;format string;format type. A column matches by its Name against COL
    ''' plus the field, ignoring case, so entry price matches a column named colPrice.
    ''' </summary>
    Private Sub HideNonViewColumns()
        If _mReport.View IsNot Nothing AndAlso _mReport.View.Count > 0 Then
            If (m_ReportEngine.m_ReportParameter.OnlyViewItems = True AndAlso _mReport.m_ReportParameter.OnlyViewItems Is Nothing) OrElse _mReport.m_ReportParameter.OnlyViewItems = True Then
                For Each gc As GridColumn In GridView1.Columns
                    ' Check if COL + Fieldname = gc name
                    Dim visibleState As Boolean = False
                    For Each col As String In _mReport.View
                        Try
                            Dim colPart As String() = col.Split(";")
                            If UCase(gc.Name) = "COL" & UCase(colPart(0)) Then
                                visibleState = True
                                ' An entry with only a field name makes the column visible, and an
                                ' empty second part keeps the current visibility. Non-empty
                                ' visibility text is converted to Boolean; text that does not
                                ' convert throws and is rethrown.
                                If colPart.Length >= 1 Then
                                    If colPart.Length >= 2 Then
                                        If Trim(colPart(1)) <> "" Then gc.Visible = Trim(colPart(1))
                                    Else
                                        gc.Visible = True
                                    End If

                                    If colPart.Length >= 3 Then
                                        If Trim(colPart(2)) <> "" Then gc.Caption = Trim(colPart(2))
                                    End If

                                    ' Format type and format string apply only when all five parts
                                    ' are present, so a format string alone in the fourth part is
                                    ' ignored.
                                    If colPart.Length >= 5 Then
                                        If Trim(colPart(4)) <> "" Then
                                            gc.DisplayFormat.FormatType = GetDisplayFormatType(Trim(colPart(4)))
                                        End If
                                        If Trim(colPart(3)) <> "" Then
                                            gc.DisplayFormat.FormatString = Trim(colPart(3))
                                        End If
                                    End If
                                End If
                                Exit For
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                    Next
                    ' Columns with no matching entry are hidden, even if the restored layout
                    ' showed them.
                    If visibleState = False Then gc.Visible = False
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the report's View entries to the grid by field name and can order the listed columns
    ''' by list position. It hides unlisted columns when OnlyViewItems applies, then groups columns
    ''' from the report's Group list. Entries use the same layout as in HideNonViewColumns, but a
    ''' one-part entry leaves visibility unchanged.
    ''' </summary>
    Private Sub FormatView()
        If IsNothing(_mReport.View) = False AndAlso _mReport.View.Count > 0 Then
            Dim viewItems As Integer = 0
            For Each col As String In _mReport.View
                Try
                    Dim colPart As String() = col.Split(";")
                    If colPart.Length >= 1 Then
                        ' The field is looked up as written, then upper-cased. If neither matches,
                        ' error 513 names the field and the report file, and the load ends in its
                        ' Catch.
                        Dim gc As GridColumn = GridView1.Columns(Trim(colPart(0)))
                        If gc Is Nothing Then
                            gc = GridView1.Columns(UCase(Trim(colPart(0))))
                            If gc Is Nothing Then
                                Err.Raise(513, , SWBLFMT2("ReportEngine_30", colPart(0), _mReport.Filename, "Libs"))
                            End If
                        End If
                        If colPart.Length >= 2 Then
                            If Trim(colPart(1)) <> "" Then gc.Visible = Trim(colPart(1))
                        End If

                        If colPart.Length >= 3 Then
                            If Trim(colPart(2)) <> "" Then gc.Caption = Trim(colPart(2))
                        End If

                        If colPart.Length >= 5 Then
                            If Trim(colPart(4)) <> "" Then
                                gc.DisplayFormat.FormatType = GetDisplayFormatType(Trim(colPart(4)))
                            End If
                            If Trim(colPart(3)) <> "" Then
                                gc.DisplayFormat.FormatString = Trim(colPart(3))
                            End If
                        End If

                        ' Sorting follows the same rule as OnlyViewItems: the report's setting
                        ' first, the engine's when the report's is unset. Listed columns get
                        ' visible indexes 0, 1, 2 and so on in View order, and viewItems ends as
                        ' their count.
                        If _mReport.m_ReportParameter.ViewItemsSort = True Or (m_ReportEngine.ViewItemsSort And _mReport.m_ReportParameter.ViewItemsSort Is Nothing) Then
                            gc.VisibleIndex = viewItems
                            viewItems += 1
                        End If
                    End If
                Catch ex As Exception
                    Throw
                End Try
            Next

            If (m_ReportEngine.m_ReportParameter.OnlyViewItems = True AndAlso _mReport.m_ReportParameter.OnlyViewItems Is Nothing) OrElse _mReport.m_ReportParameter.OnlyViewItems = True Then
                ' Hides every column placed after the listed ones. Example: 3 View items and 5
                ' columns hides those at visible index 3 and 4. Columns already hidden have index
                ' -1 and are unaffected. Without sorting the listed columns keep their places, so
                ' the columns not listed are hidden by name.
                If viewItems = 0 Then
                    HideNonViewColumns()
                ElseIf viewItems <= GridView1.Columns.Count - 1 Then
                    For Each col As GridColumn In GridView1.Columns
                        If col.VisibleIndex >= viewItems Then
                            col.Visible = False
                        End If
                    Next
                End If
            End If
        End If
        ' Group entries read either field or field;group index. Each grid column takes the first
        ' entry that starts with its field name, compared in lower case, so field cust also
        ' matches entry custno;1. The column brec_zuo_wert is never grouped. A column with no
        ' match gets Nothing, which compares equal to an empty string, so the column is skipped.
        If IsNothing(_mReport.Group) = False Then
            Dim grCount As Integer = 0
            For Each gc As GridColumn In GridView1.Columns
                Dim groupCol As String = ""
                groupCol = _mReport.Group.Find(Function(x) x.ToLower.StartsWith(gc.FieldName.ToLower))
                If gc.FieldName.ToLower <> "brec_zuo_wert" Then
                    If groupCol <> "" Then
                        Dim colPart As String() = groupCol.Split(";")
                        ' An explicit index is used as given and lifts grCount to it; an entry
                        ' without one takes grCount. Each grouped column then raises grCount by
                        ' one. Example, in column order: a;2 gives 2 and grCount becomes 3, then b
                        ' gives 3. A non-numeric index throws.
                        If colPart.Length >= 2 Then
                            gc.GroupIndex = colPart(1)
                            If CInt(colPart(1)) >= grCount Then grCount = colPart(1)
                            gc.Group()
                        Else
                            gc.GroupIndex = grCount
                            gc.Group()
                        End If
                        grCount += 1
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Exports the grid with an empty file name, True and the engine's UserSavePath; the scheduled
    ''' calls instead pass a full path and False.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Call ExportToExcel(gcReportData, "", True, m_ReportEngine.UserSavePath)
    End Sub

    ''' <summary>
    ''' Toggles between raw field names and database field texts as captions; any captions
    ''' FormatView set from View are overwritten.
    ''' </summary>
    Private Sub btnSwapColumnHeader_Click(sender As Object, e As EventArgs) Handles btnSwapColumnHeader.Click

        If m_ColumnState = False Then
            m_ColumnState = True
            Call SetColumnHeaders()
        Else
            m_ColumnState = False
            Call SetColumnHeaders()
        End If

    End Sub
    ''' <summary>
    ''' When m_ColumnState is False, captions are the engine's database field texts, falling back to
    ''' the field name where the engine has none. When it is True, captions are raw field names. It
    ''' works on the focused view, which must be a GridView.
    ''' </summary>
    Private Sub SetColumnHeaders()
        Dim viewGrid As GridView

        viewGrid = TryCast(gcReportData.FocusedView, GridView)
        If m_ColumnState = False Then
            For loopCounter As Integer = 0 To viewGrid.Columns.Count - 1
                Dim headerText As String = m_ReportEngine.GetDBFieldText(viewGrid.Columns(loopCounter).FieldName)
                If headerText <> "" Then
                    viewGrid.Columns(loopCounter).Caption = headerText
                Else
                    viewGrid.Columns(loopCounter).Caption = viewGrid.Columns(loopCounter).FieldName
                End If
            Next
        Else
            For loopCounter As Integer = 0 To viewGrid.Columns.Count - 1
                viewGrid.Columns(loopCounter).Caption = viewGrid.Columns(loopCounter).FieldName
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes the current grid layout to a file the user picks, suggested as Id-Name.xml.
    ''' Cancelling leaves fileName empty and writes nothing, and FileMode.Create overwrites an
    ''' existing file.
    ''' </summary>
    Private Sub btnSaveLayout_Click(sender As Object, e As EventArgs) Handles btnSaveLayout.Click
        Dim fileName As String = "" ' full file name and path to load to.

        Dim SaveFD As New SaveFileDialog()
        SaveFD.RestoreDirectory = True
        SaveFD.Filter = "Layout (*.xml)|*.xml"
        SaveFD.DefaultExt = ".xml"
        SaveFD.FileName = _mReport.Id & "-" & _mReport.Name & ".xml"
        If SaveFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            fileName = SaveFD.FileName
        End If

        If Len(fileName) > 0 Then
            Dim stream As New System.IO.FileStream(fileName, System.IO.FileMode.Create)
            gcReportData.MainView.SaveLayoutToStream(stream)
            stream.Close()
        End If
    End Sub
    ''' <summary>
    ''' Restores a layout file chosen by the user with the same options as the automatic restore in
    ''' Load, but without calling HideNonViewColumns afterwards.
    ''' </summary>
    Private Sub btnLoadLayout_Click(sender As Object, e As EventArgs) Handles btnLoadLayout.Click
        Dim fileName As String = "" ' full file name and path to load to.

        Dim OpenFD As New OpenFileDialog()
        OpenFD.RestoreDirectory = True
        OpenFD.Filter = "Layout (*.xml)|*.xml"
        OpenFD.DefaultExt = ".xml"
        OpenFD.FileName = _mReport.Id & "-" & _mReport.Name & ".xml"
        If OpenFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            fileName = OpenFD.FileName
        End If

        If Len(fileName) > 0 Then
            Dim opt As DevExpress.Utils.OptionsLayoutGrid = New DevExpress.Utils.OptionsLayoutGrid()
            opt.Columns.AddNewColumns = True
            opt.Columns.RemoveOldColumns = True
            gcReportData.MainView.RestoreLayoutFromXml(fileName, opt) ' restore the layout 
        End If
    End Sub
    ''' <summary>
    ''' Saves the window placement and the grid layout to the temp-folder file that Load reads back
    ''' the next time the same report Id runs, replacing any earlier file.
    ''' </summary>
    Private Sub FrmReports_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Call SaveWindowPositionAndSize(Me)

        Dim fileName As String = System.IO.Path.GetTempPath() ' full file name and path to save to
        If fileName <> "" Then
            Dim stream As New System.IO.FileStream(fileName & G_ProgramNameShort & "-RE-" & _mReport.Id.ToString() & ".xml", System.IO.FileMode.Create)
            gcReportData.MainView.SaveLayoutToStream(stream)
            stream.Close()
        End If
    End Sub
    ''' <summary>
    ''' Restores the layout captured in Load after View formatting, and rewinds the stream so the
    ''' next reset reads it from the start. Does nothing when the report has no View.
    ''' </summary>
    Private Sub btnResetLayout_Click(sender As Object, e As EventArgs) Handles btnResetLayout.Click
        If IsNothing(_mReport.View) = False Then
            GridView1.RestoreLayoutFromStream(m_DefaultViewStream)
            m_DefaultViewStream.Seek(0, System.IO.SeekOrigin.Begin)
        End If
    End Sub
    ''' <summary>
    ''' Shows the main select as last translated, with the report and loop variables filled in.
    ''' </summary>
    Private Sub btnSQL_Click(sender As Object, e As EventArgs) Handles btnSQL.Click
        Call InfoBox(m_SQL, "", False, True)
    End Sub
    ''' <summary>
    ''' Maps a View entry's format type text to a DevExpress format type, ignoring case; for example
    ''' numeric gives Numeric, and unknown text gives None.
    ''' </summary>
    Public Shared Function GetDisplayFormatType(ByVal formatType As String) As DevExpress.Utils.FormatType
        Select Case UCase(formatType)
            Case "NUMERIC"
                GetDisplayFormatType = DevExpress.Utils.FormatType.Numeric
            Case "DATETIME"
                GetDisplayFormatType = DevExpress.Utils.FormatType.DateTime
            Case "CUSTOM"
                GetDisplayFormatType = DevExpress.Utils.FormatType.Custom
            Case Else
                GetDisplayFormatType = DevExpress.Utils.FormatType.None
        End Select
    End Function

    ''' <summary>
    ''' Escape only raises the cancel flag; Load checks the flag between stages and closes the form
    ''' there.
    ''' </summary>
    Private Sub FrmReports_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then m_ReportEngine.m_HelpClass.m_CancelAction = True
    End Sub
    ''' <summary>
    ''' Load clears m_CloseSplashscreenOnDataSourceChanged around its own DataSource assignment, so
    ''' this handler closes the splash only on other data source changes.
    ''' </summary>
    Private Sub gcReportData_DataSourceChanged(sender As Object, e As EventArgs) Handles gcReportData.DataSourceChanged
        ' Hack ReportEngine close Splashscreen and than DataSourcechanges.
        ' If this function called reopen Splashscreen
        If m_CloseSplashscreenOnDataSourceChanged Then m_ReportEngine.CloseSplashScreen()
    End Sub
End Class
End Namespace
