' Shows a tree of reports read from a report menu configuration and opens the chosen report either
' directly or through a filter window. FillList builds the tree from the menu file, or from its
' "ReportMenu" section when that has text. AddNode turns each line into a group node or a report
' node, and fills two dictionaries keyed by report id that the buttons, the focus handler and the
' tooltip read later. The tags of expanded nodes are written to a temp file before a report or
' filter window opens and on Cancel, and are re-expanded when the form is next built. Escape sets
' the engine's cancel flag, which the unfiltered path checks between its filter step and its
' report step.
Imports System.IO
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList.ViewInfo
Imports Reports.Classes
Imports Reports.ReportForms
Imports CyveDex

Public Class FrmSelectReport
    Private m_ReportEngine As CReportEngine
    ''' <summary>
    ''' Report id to description text, taken from the fourth menu field and shown as the cell
    ''' tooltip of that report's row.
    ''' </summary>
    Private m_Descriptions As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Report id to report file name, taken from the fifth menu field; ids missing here fall back
    ''' to "Report&lt;id&gt;.cfg" in the report path.
    ''' </summary>
    Private m_Filenames As New Dictionary(Of Integer, String)

    Private Sub FrmSelectReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        BRATELIOWindows.SaveWindowPositionAndSize(Me)
    End Sub

    Private Sub FrmSelectReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BRATELIOWindows.LoadWindowPositionAndSize(Me)
    End Sub

    ''' <summary>
    ''' m_ReportEngine is assigned before InitializeComponent because FillList, called right after,
    ''' reads the configuration paths from it.
    ''' </summary>
    Public Sub New(re As CReportEngine)

        ' This call is required by the designer.
        m_ReportEngine = re
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        FillList()
        Me.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_35", "Libs")
        Me.BtnUngefiltertenReportAnzeigen.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_28", "Libs")
        Me.BtnFilter.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_27", "Libs")
        Me.BtnCancel.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_31", "Libs")

        ' Each line of the temp file is a node tag, and every node with an equal tag is expanded,
        ' so group tags "K:<text>" and report tags "<id>-<name>" both match. A missing or
        ' unreadable file falls into the empty Catch, and the tree stays collapsed.
        Dim tmpPath = System.IO.Path.GetTempPath()
        If tmpPath <> "" Then
            Try
                Dim sr As New StreamReader(tmpPath & G_ProgramNameShort & "-RE-Tree.txt")
                While Not sr.EndOfStream
                    Dim line As String = sr.ReadLine()
                    ' All nodes are scanned for every line, so two nodes with the same tag are
                    ' both expanded.
                    For Each node In TreeListReports.NodesIterator.All.Select(Function(o1) o1)
                        If node.Tag = line Then
                            node.Expand()
                        End If
                    Next
                End While
                sr.Close()
            Catch
            End Try
        End If
    End Sub

    Private Sub BtnShowUnfilteredReport_Click(sender As Object, e As EventArgs) Handles BtnUngefiltertenReportAnzeigen.Click
        m_ReportEngine.CloseSplashScreen()

        Dim reportId As Integer = 0
        Dim reportName As String = ""

        ' The flag is cleared first, so an Escape pressed before this click does not stop the new
        ' run.
        m_ReportEngine.m_HelpClass.m_CancelAction = False
        ' Column 0 holds the report id only on report rows. On group rows the parse fails and
        ' reportId stays 0, which leads to the message below.
        Integer.TryParse(CStr(Me.TreeListReports.Selection(0).GetValue(0)), reportId)
        reportName = CStr(Me.TreeListReports.Selection(0).GetValue(1))

        If reportId = 0 Then
            MessageBox.Show(BRATELIOTranslation.SWBLFMT0("ReportEngine_6", "Libs"))
            Exit Sub
        End If
        Try
            Dim _report As Report
            ' Example: id 12 with no fifth menu field opens "Report12.cfg" under m_CfgReportPath;
            ' with "sales.cfg" given it opens that file instead.
            If m_Filenames.ContainsKey(reportId) Then
                _report = New Report(reportName, reportId,
                                     IO.Path.Combine(m_ReportEngine.m_CfgReportPath, m_Filenames(reportId)),
                                     m_ReportEngine, True)
            Else
                _report = New Report(reportName, reportId,
                                     IO.Path.Combine(m_ReportEngine.m_CfgReportPath,
                                                     "Report" & CStr(reportId) & ".cfg"), m_ReportEngine, True)
            End If

            ' Standard filters are added before the SQL check, so CheckSQLValidity sees the select
            ' as it will run.
            m_ReportEngine.AddStandardFilters(_report)
            Dim errMsg As String = ""
            If Not m_ReportEngine.CheckSQLValidity(_report.SSelect, errMsg) Then
                BRATELIODialogs.ErrMsgBox(errMsg)
                Exit Sub
            End If

            'IF Report has filter defined open filter window
            If Not m_ReportEngine.m_HelpClass.m_CancelAction Then
                If Not IsNothing(_report.Filters) Then
                    m_ReportEngine.OpenConnection()
                    ' With filters defined, the filter form is only used to build its data with
                    ' AllDataToTable and is not shown here. A form already disposed is skipped.
                    Dim frmFilter As FrmFilter = FrmFilter.GetOpenedForm(m_ReportEngine, _report)
                    If Not frmFilter.IsDisposed Then frmFilter.AllDataToTable()
                    m_ReportEngine.CloseConnection()
                End If
            End If
            'IF Report is shown
            If Not m_ReportEngine.m_HelpClass.m_CancelAction Then
                ' The tree state is saved before the report opens, because this form may stay open
                ' and need not pass through Cancel.
                SaveExpandedNodes()
                ' Unlike the filter step, no CloseConnection follows this OpenConnection in this
                ' handler.
                m_ReportEngine.OpenConnection()
                Dim frmReport As FrmReports = FrmReports.GetForm(m_ReportEngine, _report)
                frmReport.Show()
            End If

        Catch ex As Exception
            m_ReportEngine.CloseSplashScreen()
            BRATELIODialogs.ErrMsgBox(ex.Message)
        End Try

    End Sub

    Private Sub FillList()
        ' The menu file is read through the engine's variable setup and CheckCFG before FileExists
        ' is tested, so a missing file leaves the tree empty and without columns.
        Dim file As String = Path.Combine(m_ReportEngine.m_CfgConfigPath, m_ReportEngine.m_CfgReportMenuFilename)

        Dim cfgr As New SWBLCCfgReader(System.Text.Encoding.UTF8)
        m_ReportEngine.GetCFGVars(cfgr)
        cfgr.GetCFG(file)
        m_ReportEngine.CheckCFG(cfgr)
        Dim sectionText As String = cfgr.GetSectionText("ReportMenu")

        If SWBLIOFuncs.FileExists(file) Then

            Dim dictNodes As New Dictionary(Of Integer, TreeListNode)

            'Spaltenköpfe erzeugen
            CreateColumns(TreeListReports)

            TreeListReports.BeginUnboundLoad()

            ' Key 0 maps to Nothing, so lines at depth 1 are appended as root nodes.
            dictNodes.Add(0, Nothing)
            If sectionText = "" Then
                Dim sr As New StreamReader(file)
                FillList(sr, dictNodes)
                sr.Close()
            Else
                ' The section text is turned back into UTF-8 bytes in a memory stream, so the same
                ' line reader handles both sources; StreamReader decodes UTF-8 by default.
                Dim e As New System.Text.UTF8Encoding()
                Dim encodedBytes = e.GetBytes(sectionText)

                Dim ms As New System.IO.MemoryStream
                ms.Write(encodedBytes, 0, encodedBytes.Length)
                ms.Position = 0

                Dim sr As New StreamReader(ms)
                FillList(sr, dictNodes)
                sr.Close()
            End If

            TreeListReports.EndUnboundLoad()
        End If
    End Sub

    ''' <summary>
    ''' A line's depth is its number of tab-separated pieces: "&lt;tab&gt;&lt;tab&gt;K;Sales" gives
    ''' 3 pieces, so the node goes under the node stored for depth 2. Empty lines are skipped, and
    ''' the loop ends when ReadLine returns Nothing.
    ''' </summary>
    Private Sub FillList(ByRef sr As StreamReader, ByRef dictNodes As Dictionary(Of Integer, TreeListNode))
        Dim line As String
        Do
            line = sr.ReadLine()
            If Not IsNothing(line) AndAlso line <> "" Then
                Dim splits() = line.Split(vbTab)

                AddNode(TreeListReports, line, dictNodes, splits.Length)
            End If
        Loop While line IsNot Nothing
    End Sub

    ''' <summary>
    ''' Fields are separated by ";". Group nodes are stored in dict at their depth and replace any
    ''' earlier group stored there, so the lines that follow attach to the most recent group one
    ''' level up. Report nodes are never stored, and a depth with no parent entry raises
    ''' KeyNotFoundException.
    ''' </summary>
    Public Sub AddNode(tl As TreeList, line As String, ByRef dict As Dictionary(Of Integer, TreeListNode), count As Integer)
        Dim parts() = line.Split(";")
        Dim node As TreeListNode
        Try

            ' The test matches "K;" anywhere in the line, not only in the first field.
            If line.Contains("K;") Then
                ' Group rows get only column 0, which holds the translated text. If that text
                ' parses as a number, the handlers treat the row as a report.
                node = tl.AppendNode(New Object() {m_ReportEngine.GetText(parts(1))}, dict(count - 1))

                node.Tag = "K:" & m_ReportEngine.GetText(parts(1))
                If Not dict.ContainsKey(count) Then
                    dict.Add(count, node)
                Else
                    dict.Item(count) = node
                End If
            Else
                ' Report rows hold the id in column 0 and the text in column 1; that id is what
                ' the handlers and the tooltip parse back.
                node = tl.AppendNode(New Object() {parts(1), m_ReportEngine.GetText(parts(2))}, dict(count - 1))
                'since v2.9.1 index: 3=>Description 4=>Reportfile
                node.Tag = parts(1) & "-" & m_ReportEngine.GetText(parts(2))
                ' CInt(parts(1)) throws on a non-numeric id only when a description or a file
                ' field is present, and the Catch rethrows it out of FillList.
                If parts.Count >= 4 Then
                    If Not m_Descriptions.ContainsKey(CInt(parts(1))) Then
                        m_Descriptions.Add(CInt(parts(1)), m_ReportEngine.GetText(parts(3)))
                    Else
                        m_Descriptions(CInt(parts(1))) = m_ReportEngine.GetText(parts(3))
                    End If
                End If
                If parts.Count >= 5 Then
                    If Not m_Filenames.ContainsKey(CInt(parts(1))) Then
                        m_Filenames.Add(CInt(parts(1)), m_ReportEngine.GetText(parts(4)))
                    Else
                        m_Filenames(CInt(parts(1))) = m_ReportEngine.GetText(parts(4))
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Both columns are read-only. The second is set to a third of the form's width at that moment,
    ''' so 900 pixels gives 300.
    ''' </summary>
    Private Sub CreateColumns(tl As TreeList)
        tl.BeginUpdate()

        Dim treeListColumn As TreeListColumn = tl.Columns.Add()
        treeListColumn.Caption = BRATELIOTranslation.SWBLFMT0("ReportEngine_4", "Libs")
        treeListColumn.VisibleIndex = 0
        treeListColumn.OptionsColumn.AllowEdit = False

        Dim treeListColumn2 As TreeListColumn = tl.Columns.Add()
        treeListColumn2.Caption = BRATELIOTranslation.SWBLFMT0("ReportEngine_5", "Libs")
        treeListColumn2.VisibleIndex = 1
        treeListColumn2.Width = Me.Width / 3
        treeListColumn2.OptionsColumn.AllowEdit = False

        tl.EndUpdate()
    End Sub

    Private Sub BtnFilter_Click(sender As Object, e As EventArgs) Handles BtnFilter.Click
        m_ReportEngine.CloseSplashScreen()

        Dim reportId As Integer
        Dim reportName As String = ""

        m_ReportEngine.m_HelpClass.m_CancelAction = False
        Integer.TryParse(CStr(Me.TreeListReports.Selection(0).GetValue(0)), reportId)
        reportName = CStr(Me.TreeListReports.Selection(0).GetValue(1))

        If reportId = 0 Then
            MessageBox.Show(BRATELIOTranslation.SWBLFMT0("ReportEngine_6", "Libs"))
            Exit Sub
        End If

        Try
            ' The report file comes from the fifth menu field when one was given, as for the
            ' unfiltered report.
            Dim report As New Report(reportName, reportId, IO.Path.Combine(m_ReportEngine.m_CfgReportPath, If(m_Filenames.ContainsKey(reportId), m_Filenames(reportId), "Report" & CStr(reportId) & ".cfg")), m_ReportEngine, False)
            m_ReportEngine.AddStandardFilters(report)
            Dim errMsg As String = ""
            If Not m_ReportEngine.CheckSQLValidity(report.SSelect, errMsg) Then
                BRATELIODialogs.ErrMsgBox(errMsg)
                Exit Sub
            End If
            m_ReportEngine.OpenConnection()
            Dim frmFilter As FrmFilter = FrmFilter.GetOpenedForm(m_ReportEngine, report)
            ' The filter window is shown modeless, so the connection is closed as soon as it is
            ' displayed. A window cancelled while it was built is already closed.
            If Not frmFilter.IsDisposed Then frmFilter.Show()
            m_ReportEngine.CloseConnection()
            ' The tree is saved only after the filter window is shown, so an exception before that
            ' point leaves the temp file unchanged.
            SaveExpandedNodes()
        Catch ex As Exception
            BRATELIODialogs.ErrMsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closing also raises FormClosing, which saves the window position; closing by any other route
    ''' saves the window but not the tree.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        m_ReportEngine.m_HelpClass.m_CancelAction = False
        SaveExpandedNodes()
        Me.Close()
    End Sub

    Private Sub SaveExpandedNodes()
        Dim tmpPath = System.IO.Path.GetTempPath()
        If tmpPath <> "" Then
            ' The file is overwritten, not appended to, and gets one tag per expanded node.
            Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(tmpPath & G_ProgramNameShort & "-RE-Tree.txt", False)
            For Each node In TreeListReports.NodesIterator.All.Where(Function(o1) o1.Expanded)
                sw.WriteLine(node.Tag)
            Next
            sw.Close()
        End If
    End Sub

    Private Sub TreeListReports_FocusedNodeChanged(sender As Object, e As FocusedNodeChangedEventArgs) Handles TreeListReports.FocusedNodeChanged
        Dim reportId As Integer
        Dim abFilterDefiniert As Boolean

        ' The report's cfg file is read again on every focus change, so the filter button always
        ' reflects the file's current contents.
        Integer.TryParse(CStr(Me.TreeListReports.Selection(0).GetValue(0)), reportId)
        ' Group rows hide both buttons. A report row shows the filter button only when its cfg file
        ' has values in the "Filter" section.
        If reportId = 0 Then
            BtnFilter.Visible = False
            BtnUngefiltertenReportAnzeigen.Visible = False
        Else
            Dim cfgr As New SWBLCCfgReader(System.Text.Encoding.UTF8)
            m_ReportEngine.GetCFGVars(cfgr)
            cfgr.GetCFG(Path.Combine(m_ReportEngine.m_CfgReportPath, If(m_Filenames.ContainsKey(reportId), m_Filenames(reportId), "Report" & CStr(reportId) & ".cfg")))
            cfgr.GetSection("Filter")
            abFilterDefiniert = cfgr.HasSectionValues()
            BtnFilter.Visible = abFilterDefiniert
            BtnUngefiltertenReportAnzeigen.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' A tooltip is shown for any cell of a row whose column 0 is numeric and has a description.
    ''' Rows without a fourth menu field get none.
    ''' </summary>
    Private Sub ToolTipController1_GetActiveObjectInfo(sender As Object, e As DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventArgs) _
            Handles ToolTipController1.GetActiveObjectInfo
        Dim treeList As TreeList = TryCast(e.SelectedControl, TreeList)
        If treeList Is Nothing Then Return
        Dim hitInfo As TreeListHitInfo = treeList.CalcHitInfo(e.ControlMousePosition)
        If hitInfo.HitInfoType = HitInfoType.Cell Then
            Dim objectInfo = New TreeListCellToolTipInfo(hitInfo.Node, hitInfo.Column, Nothing)
            If IsNumeric(hitInfo.Node(0)) Then
                Dim key As Integer = CInt(hitInfo.Node(0))
                If m_Descriptions.ContainsKey(key) Then
                    e.Info = New DevExpress.Utils.ToolTipControlInfo(objectInfo, m_Descriptions(key))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The focus handler has already set the button visibility. A report with a "Filter" section
    ''' opens the filter window; other reports open directly. A group row has both buttons hidden,
    ''' so it takes the unfiltered path and gets its message.
    ''' </summary>
    Private Sub TreeListReports_DoubleClick(sender As Object, e As EventArgs) Handles TreeListReports.DoubleClick
        m_ReportEngine.m_HelpClass.m_CancelAction = False
        If BtnFilter.Visible Then
            BtnFilter_Click(sender, e)
        Else
            BtnShowUnfilteredReport_Click(sender, e)
        End If
    End Sub

    Private Sub FrmSelectReport_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' The handlers clear this flag when they start, so it only affects an action that is
        ' already running.
        If e.KeyCode = Keys.Escape Then
            m_ReportEngine.m_HelpClass.m_CancelAction = True
        End If
    End Sub

End Class
