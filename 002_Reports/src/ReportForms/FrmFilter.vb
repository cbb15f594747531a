' Builds a filter dialog for a report at run time, with one block per filter. A block holds either
' a control supplied by the filter, a read-only multi-select grid filled by a query, or a date
' picker, and the blocks are laid out in stacked columns that wrap into new bands. Each control is
' named with a fixed prefix plus the filter name, so event handlers, enabling, saving and loading
' all find the filter again from a control's name. On load, each filter's last grid layout,
' selection, date and on/off state are read back from files in the temp folder, and they are
' written there again on closing. The OK button hands every filter's value to the report engine,
' then shows the report form and closes this one.
Imports System.ComponentModel
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports Reports.Classes
Imports CyveDex

Namespace ReportForms
''' <summary>
''' The constructor is private, so instances come from GetOpenedForm, which first closes the
''' instance held in MForm.
''' </summary>
Public Class FrmFilter
    ''' <summary>
    ''' Report whose Filters drive the layout, saving, loading and AllDataToTable; it is set once in
    ''' the constructor.
    ''' </summary>
    Private _mReport As Report
    ''' <summary>
    ''' Engine used for queries, column captions, the splash screen and filling selection tables; it
    ''' is the constructor's re argument.
    ''' </summary>
    Private m_ReportEngine As CReportEngine
    ''' <summary>
    ''' Holds the last constructed instance; GetOpenedForm closes it before creating a new one.
    ''' </summary>
    Friend Shared MForm As FrmFilter

    ''' <summary>
    ''' Layout measures in pixels. Blocks stack in a column while the stacked height stays within
    ''' C_FilterMaxRowHeight, and columns are added to the right while the total width stays within
    ''' C_MaxFormWidthAfterControlAdd.
    ''' </summary>
    Const C_FormBorderHeight As Integer = 40
    Const C_FormBorderWidth As Integer = 8
    Const C_OnOffCheckboxX As Integer = 0
    Const C_OnOffCheckboxY As Integer = 4
    Const C_FilterViewOffsetY As Integer = 3

    Const C_LabelY As Integer = 8

    ''' <summary>
    ''' Top offset, within a block, of a supplied control or a date picker; it lies below the label
    ''' at C_LabelY.
    ''' </summary>
    Const C_DatepickerY As Integer = 32

    Const C_ButtonY As Integer = 6
    Const C_CheckboxWidth As Integer = 18

    Const C_ButtonWidth As Integer = 70
    Const C_DateTimePickerWidth As Integer = 80 + 10

    Const C_SpaceBetweenControlsX As Integer = 3
    Const C_SpaceBetweenControlsY As Integer = 3
    ''' <summary>
    ''' Gap added after each filter block, both across and down.
    ''' </summary>
    Const C_SpaceBetweenFilterX As Integer = 8 - 2
    Const C_SpaceBetweenFilterY As Integer = 8 - 2
    ''' <summary>
    ''' Total height of a grid block, shared by the label line, the buttons and the grid.
    ''' </summary>
    Const C_FilterViewHeight As Integer = 360
    Const C_FilterMaxRowHeight As Integer = 360 + 6

    Const C_MaxFormWidthBeforeControlAdd As Long = 1500
    Const C_MaxFormWidthAfterControlAdd As Long = 1900

    ''' <summary>
    ''' Closing a previously shown instance runs its Closing handler, so its filter state is written
    ''' to the temp files before the new instance's Load reads them back.
    ''' </summary>
    Public Shared Function GetOpenedForm(re As CReportEngine, report As Report) As FrmFilter
        If IsNothing(MForm) Then
            Return New FrmFilter(re, report)
        Else
            MForm.Close()
            Return New FrmFilter(re, report)
        End If
    End Function

    ''' <summary>
    ''' Runs the report's PreFilter functions before anything is built, then creates and positions
    ''' each filter's controls in filter order. A visible filter goes under the previous one in the
    ''' current column if the column height stays within 366 and the width within 1900. Otherwise it
    ''' opens a new column to the right, or a new band below everything placed so far when another
    ''' column would reach 1900.
    ''' </summary>
    Private Sub New(re As CReportEngine, report As Report)
        If (Not report.PreFilter Is Nothing) AndAlso (report.PreFilter.Count > 0) Then
            re.ExecutePreFunctions(report.PreFilter)
        End If
        _mReport = report
        m_ReportEngine = re
        ' Stored before the controls are built, so that a later GetOpenedForm can close this
        ' instance.
        MForm = Me
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        WindowState = FormWindowState.Maximized
        Dim lastControl As Control = Nothing
        Dim maxWidth As Integer = 0
        Dim maxHeight As Integer = 0
        Dim cont As Control
        ' nextControlX and nextControlY give the top-left of the current column, rowMaxHeight the
        ' height already stacked in it, and rowMaxWidth its widest block including spacing. The
        ' beforeControl values hold the state for the next filter. They are copied back only after
        ' this filter's controls are placed, because those controls must use the position from
        ' before this filter's height is added.
        Dim nextControlX As Long = 0 + C_FormBorderWidth
        Dim nextControlY As Long = 0
        Dim rowMaxHeight As Long = 0
        Dim rowMaxWidth As Long = 0
        Dim beforeControlNextControlX As Long = 0 + C_FormBorderWidth
        Dim beforeControlNextControlY As Long = 0
        Dim beforeControlRowMaxHeight As Long = 0
        ' Example with two filters, each 300 wide and 200 high. The first fits (0+200+6 ≤ 366), is
        ' drawn at x 8, y 0, and leaves rowMaxHeight 206 and rowMaxWidth 306. The second fails the
        ' height test (206+206 > 366); since 8+306+300+6 = 620 < 1900, it opens a column at x 314
        ' with rowMaxHeight 0.
        For Each f1 In _mReport.Filters
            ' A cancel requested through the engine closes the form part-way through building and
            ' leaves the constructor.
            If re.m_HelpClass.m_CancelAction Then
                Me.Close()
                Return
            End If
            ' A hidden filter does not move the layout. Its controls are still created, invisible,
            ' at the current position, so name lookups elsewhere still find them.
            If f1.Visible Then
                ' The filter fits in the current column, so only the next filter's state and the
                ' column width change. This filter is drawn below what is already stacked.
                If rowMaxHeight + f1.Height + C_SpaceBetweenFilterY <= C_FilterMaxRowHeight And nextControlX + f1.Width + C_SpaceBetweenFilterX <= C_MaxFormWidthAfterControlAdd Then
                    beforeControlRowMaxHeight = rowMaxHeight + f1.Height + C_SpaceBetweenFilterY
                    beforeControlNextControlY = nextControlY
                    beforeControlNextControlX = nextControlX
                    If rowMaxWidth < f1.Width + C_SpaceBetweenFilterX Then
                        rowMaxWidth = f1.Width + C_SpaceBetweenFilterX
                    End If
                Else
                    ' Another column would not fit across the width, so the layout wraps to a new
                    ' band at the left border.
                    If nextControlX + rowMaxWidth + f1.Width + C_SpaceBetweenFilterX >= C_MaxFormWidthAfterControlAdd Then
                        ' The new band starts below the tallest column so far.
                        nextControlY = maxHeight + C_SpaceBetweenFilterY
                        nextControlX = 0 + C_FormBorderWidth
                        rowMaxWidth = f1.Width + C_SpaceBetweenFilterX
                        rowMaxHeight = 0
                        beforeControlRowMaxHeight = rowMaxHeight + f1.Height + C_SpaceBetweenFilterY
                        beforeControlNextControlY = nextControlY
                        beforeControlNextControlX = nextControlX
                    Else
                        ' Moves right by the current column's width and starts an empty column.
                        nextControlX += rowMaxWidth
                        rowMaxWidth = f1.Width + C_SpaceBetweenFilterX
                        rowMaxHeight = 0
                        beforeControlRowMaxHeight = rowMaxHeight + f1.Height + C_SpaceBetweenFilterY
                        beforeControlNextControlY = nextControlY
                        beforeControlNextControlX = nextControlX
                    End If
                End If
                ' maxHeight and maxWidth track the lowest and right-most extents reached; after
                ' the loop they place the OK button and size the form.
                If maxHeight < beforeControlNextControlY + beforeControlRowMaxHeight Then
                    maxHeight = beforeControlNextControlY + beforeControlRowMaxHeight
                End If
                If maxWidth < nextControlX + rowMaxWidth Then
                    maxWidth = nextControlX + rowMaxWidth
                End If
            End If
            ' A filter that supplies its own control gets that control placed under a label. The
            ' control is named by its full type name plus the filter name, which is the name
            ' AllDataToTable and ThreadDataToTable look it up by.
            If Not IsNothing(f1.Cont) Then
                cont = f1.Cont
                cont.Name = (f1.Cont.GetType()).ToString() + f1.Name
                cont.Visible = f1.Visible
                cont.Left = CInt(nextControlX)
                cont.Top = CInt(nextControlY + rowMaxHeight + C_DatepickerY)
                Me.Controls.Add(cont)
                Dim lblctrl As DevExpress.XtraEditors.LabelControl = New DevExpress.XtraEditors.LabelControl()
                lblctrl.Text = f1.Name
                lblctrl.Top = CInt(nextControlY + rowMaxHeight + C_LabelY)
                lblctrl.Left = CInt(nextControlX)
                lblctrl.Visible = f1.Visible
                lastControl = cont
                Me.Controls.Add(lblctrl)
            Else
                Dim chkBox As CheckBox = Nothing
                Dim isEnabled As Boolean = True
                Dim onOff As Integer = 0
                ' OnOff 0 gives no checkbox. Any positive value adds one: 2 means checked and
                ' enabled, and any other positive value starts the filter disabled. When a
                ' checkbox is present, the label moves right by the checkbox width plus 3.
                If (f1.OnOff > 0) Then
                    chkBox = New CheckBox()
                    chkBox.Top = CInt(nextControlY + rowMaxHeight + C_OnOffCheckboxY)
                    chkBox.Left = CInt(nextControlX + C_OnOffCheckboxX)
                    chkBox.Width = C_CheckboxWidth
                    chkBox.Visible = f1.Visible
                    chkBox.Name = "cbOnOff" + f1.Name
                    AddHandler chkBox.Click, AddressOf Me.OnOff
                    Me.Controls.Add(chkBox)
                    onOff = chkBox.Width + C_SpaceBetweenControlsX
                    If f1.OnOff = 2 Then
                        chkBox.Checked = True
                    Else
                        isEnabled = False
                    End If
                End If
                Dim lblctrl As DevExpress.XtraEditors.LabelControl = New DevExpress.XtraEditors.LabelControl()
                lblctrl.Text = f1.Name
                lblctrl.Top = CInt(nextControlY + rowMaxHeight + C_LabelY)
                lblctrl.Left = CInt(nextControlX + C_OnOffCheckboxX + onOff)
                lblctrl.Visible = f1.Visible
                lblctrl.Name = "lbl" + f1.Name
                Me.Controls.Add(lblctrl)
                ' Type 0 builds a grid block. Three buttons are right-aligned on the label line:
                ' reset at x+width-70, save at x+width-143 and load at x+width-216. The grid fills
                ' the rest of the block below them.
                If f1.Type = 0 Then
                    Dim resetBtn As DevExpress.XtraEditors.SimpleButton = New DevExpress.XtraEditors.SimpleButton()
                    resetBtn.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_14", "Libs")
                    resetBtn.Width = C_ButtonWidth
                    resetBtn.Height = lblctrl.Height + C_SpaceBetweenControlsY
                    resetBtn.Top = CInt(nextControlY + rowMaxHeight + C_ButtonY)
                    resetBtn.Left = CInt(nextControlX + f1.Width - C_ButtonWidth)
                    resetBtn.Name = "btnReset" + f1.Name
                    resetBtn.Visible = f1.Visible
                    AddHandler resetBtn.Click, AddressOf ResetFilter
                    Me.Controls.Add(resetBtn)
                    Dim saveBtn As DevExpress.XtraEditors.SimpleButton = New DevExpress.XtraEditors.SimpleButton()
                    saveBtn.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_15", "Libs")
                    saveBtn.Width = C_ButtonWidth
                    saveBtn.Height = lblctrl.Height + C_SpaceBetweenControlsY
                    saveBtn.Top = CInt(nextControlY + rowMaxHeight + C_ButtonY)
                    saveBtn.Left = CInt(nextControlX + f1.Width - 1 * C_ButtonWidth - C_SpaceBetweenControlsX - C_ButtonWidth)
                    saveBtn.Name = "btnSave" + f1.Name
                    saveBtn.Visible = f1.Visible
                    AddHandler saveBtn.Click, AddressOf SaveFilter
                    Me.Controls.Add(saveBtn)
                    Dim loadBtn As DevExpress.XtraEditors.SimpleButton = New DevExpress.XtraEditors.SimpleButton()
                    loadBtn.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_34", "Libs")
                    loadBtn.Width = C_ButtonWidth
                    loadBtn.Height = lblctrl.Height + C_SpaceBetweenControlsY
                    loadBtn.Top = CInt(nextControlY + rowMaxHeight + C_ButtonY)
                    loadBtn.Left = CInt(nextControlX + f1.Width - 1 * C_ButtonWidth - C_SpaceBetweenControlsX - C_ButtonWidth - C_SpaceBetweenControlsX - C_ButtonWidth)
                    loadBtn.Name = "btnLoad" + f1.Name
                    loadBtn.Visible = f1.Visible
                    AddHandler loadBtn.Click, AddressOf LoadFilter
                    Me.Controls.Add(loadBtn)
                    Dim gc As DevExpress.XtraGrid.GridControl = New GridControl()
                    ' Top and height use the same offsets with opposite signs, so the grid's
                    ' bottom lands 360 px below the block's top whatever the button height.
                    gc.Top = CInt(nextControlY + rowMaxHeight + C_LabelY + loadBtn.Height + C_SpaceBetweenControlsY + C_SpaceBetweenControlsY)
                    gc.Left = CInt(nextControlX + C_OnOffCheckboxX)
                    gc.Height = C_FilterViewHeight - C_LabelY - loadBtn.Height - C_SpaceBetweenControlsY - C_SpaceBetweenControlsY
                    gc.Width = f1.Width
                    ' The grid name uses the trimmed filter name, matching the lookups built with
                    ' GetControlPrefix in AllDataToTable, Load and Closing.
                    gc.Name = "gc" + Trim(f1.Name)
                    gc.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                    gc.Visible = f1.Visible
                    Dim gv As DevExpress.XtraGrid.Views.Grid.GridView = New DevExpress.XtraGrid.Views.Grid.GridView()
                    ' Rows cannot be edited but many can be selected; AllDataToTable later passes
                    ' this view, with its selection, to FillUpSelTable.
                    gv.OptionsBehavior.ReadOnly = True
                    gv.OptionsBehavior.EditingMode = GridEditingMode.Default
                    gv.OptionsBehavior.Editable = False
                    gv.OptionsSelection.MultiSelect = True
                    gv.FocusedRowHandle = GridControl.InvalidRowHandle
                    gc.MainView = gv
                    lastControl = gc
                    ' A click on the grid marks its label IndianRed, the colour this form uses for
                    ' a filter that has a selection.
                    AddHandler gc.Click, AddressOf ListViewUserClick
                    Me.Controls.Add(lastControl)
                    ' The filter's pre-statement runs as a non-query before the grid's select is
                    ' read.
                    If f1.SPreSelect <> "" Then
                        re.ExecuteCommandNonQuery(f1.SPreSelect, "", "", True)
                    End If
                    ' Columns exist only once data is bound, so clearing the selection, hiding
                    ' columns and best-fitting must come after FillGridView.
                    FillGridView(re, gc, f1.SSelect, f1.Subitems, f1.PreselectedValue)
                    If f1.PreselectedValue = "" Then
                        gv.ClearSelection()
                    End If
                    gv.OptionsView.RowAutoHeight = True
                    gv.OptionsView.ColumnAutoWidth = False
                    HideNonViewColumns(gv, f1)
                    gv.HorzScrollVisibility = ScrollVisibility.Always
                    gv.BestFitColumns()
                ElseIf f1.Type = 1 Then
                    Dim dtp As DateTimePicker = New DateTimePicker()
                    dtp.Top = CInt(nextControlY + rowMaxHeight + C_DatepickerY)
                    dtp.Left = CInt(nextControlX + C_SpaceBetweenControlsX)
                    dtp.Visible = f1.Visible
                    dtp.Name = "dtp" + f1.Name
                    dtp.Format = DateTimePickerFormat.[Short]
                    dtp.Width = C_DateTimePickerWidth
                    dtp.Value = DateAdd("d", f1.NowPlusDays, Now())
                    Me.Controls.Add(dtp)
                End If
                ' EnableFilter finds controls by name, so it runs only after this filter's
                ' controls have been added.
                If Not isEnabled Then
                    EnableFilter(f1, False)
                End If
            End If
            ' A multithreaded filter gets a worker started at once, at below-normal priority.
            ' Exceptions from creating or starting it are ignored, and AllDataToTable later waits
            ' for the worker or aborts it.
            If f1.Multithread Then
                Try
                    f1.gThread = New System.Threading.Thread(Sub() ThreadDataToTable(f1))

                    f1.gThread.Priority = System.Threading.ThreadPriority.BelowNormal
                    f1.gThread.Start()
                Catch
                End Try
            End If
            ' Applies the next-filter state saved above, after this filter's controls have used
            ' the old position.
            If f1.Visible Then
                nextControlY = beforeControlNextControlY
                nextControlX = beforeControlNextControlX
                rowMaxHeight = beforeControlRowMaxHeight
            End If
        Next
        Dim btnOKay As DevExpress.XtraEditors.SimpleButton = New DevExpress.XtraEditors.SimpleButton()
        btnOKay.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_13", "Libs")
        btnOKay.Name = "BtnOKay"
        AddHandler btnOKay.Click, AddressOf BtnOkay_Click
        btnOKay.Left = 0 + C_FormBorderWidth
        ' The OK button goes at the left border, one filter gap below the lowest block.
        btnOKay.Top = CInt(maxHeight + C_SpaceBetweenFilterY)
        btnOKay.Width = C_ButtonWidth
        ' The form height adds the gap, the button, 3 px and the 40 px window border; the width
        ' adds the 8 px border on both sides.
        maxHeight += C_SpaceBetweenFilterY + btnOKay.Height + C_SpaceBetweenControlsY + C_FormBorderHeight
        maxWidth = maxWidth + 2 * C_FormBorderWidth
        Me.Controls.Add(btnOKay)
        WindowState = FormWindowState.Normal
        Me.Width = maxWidth
        Me.Height = maxHeight
    End Sub
    ''' <summary>
    ''' Enables or disables a filter's controls by name. Type 1 toggles only the picker. Any other
    ''' type is treated as a grid block, so its label, three buttons and grid are expected under
    ''' their prefixed names.
    ''' </summary>
    Private Sub EnableFilter(ByRef flt As CFilter, enab As Boolean)
        If flt.Type = 1 Then
            Me.Controls("dtp" + flt.Name).Enabled = enab
        Else
            Me.Controls("lbl" + flt.Name).Enabled = enab
            Me.Controls("btnReset" + flt.Name).Enabled = enab
            Me.Controls("btnLoad" + flt.Name).Enabled = enab
            Me.Controls("btnSave" + flt.Name).Enabled = enab
            Me.Controls("gc" + flt.Name).Enabled = enab
        End If
    End Sub
    ''' <summary>
    ''' Finds the filter by removing the cbOnOff prefix from the checkbox name and handles only the
    ''' first match. OnOff is written back as 2 when checked or 1 when cleared, the same codes the
    ''' constructor and LoadFilter read.
    ''' </summary>
    Private Sub OnOff(sender As Object, e As EventArgs)
        Dim chkBox As CheckBox = sender
        Dim filterName As String = chkBox.Name.Replace("cbOnOff", "")
        For Each rf In _mReport.Filters
            If rf.Name = filterName Then
                EnableFilter(rf, chkBox.Checked)
                If chkBox.Checked Then
                    rf.OnOff = 2
                Else
                    rf.OnOff = 1
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the selection in both the main and the default view of the grid paired with the
    ''' button. The label turns back to black, the colour for a filter with nothing selected.
    ''' </summary>
    Private Sub ResetFilter(ctrl1 As Object, e As EventArgs)
        Dim btn1 As DevExpress.XtraEditors.SimpleButton = ctrl1
        Dim btnName As String = btn1.Name
        Dim lblName As String = btnName.Replace("btnReset", "lbl")
        Dim gridContName As String = btnName.Replace("btnReset", "gc")
        Dim gridCont As DevExpress.XtraGrid.GridControl = Me.Controls(gridContName)
        Dim grd As DevExpress.XtraGrid.Views.Grid.GridView = gridCont.MainView
        grd.ClearSelection()
        Dim defGrd As DevExpress.XtraGrid.Views.Grid.GridView = gridCont.DefaultView
        defGrd.ClearSelection()
        Dim lbl As DevExpress.XtraEditors.LabelControl = Me.Controls(lblName)
        If Not (lbl Is Nothing) Then
            lbl.ForeColor = Color.Black
        End If
    End Sub
    ''' <summary>
    ''' Asks for a file name, suggesting the filter name plus .xml, then saves through the
    ''' file-based overload with no per-report name.
    ''' </summary>
    Private Sub SaveFilter(ctrl1 As Object, e As EventArgs)
        Dim btn1 As DevExpress.XtraEditors.SimpleButton = ctrl1
        Dim btnName As String = btn1.Name
        Dim gridContName As String = btnName.Replace("btnSave", "gc")
        Dim gridCont As DevExpress.XtraGrid.GridControl = Me.Controls(gridContName)
        Dim mSaveLoadDlg As SaveFileDialog = New SaveFileDialog()
        Dim FileName As String = ""
        mSaveLoadDlg.RestoreDirectory = True
        mSaveLoadDlg.Filter = "Layout (*.xml)|*.xml"
        mSaveLoadDlg.DefaultExt = ".xml"
        mSaveLoadDlg.FileName = btnName.Replace("btnSave", "") + ".xml"
        If mSaveLoadDlg.ShowDialog() = DialogResult.OK Then
            FileName = mSaveLoadDlg.FileName
            SaveFilter(FileName, gridCont, "")
        End If
    End Sub

    ''' <summary>
    ''' Writes three files for a grid filter: the view layout to fName, the first field of each
    ''' selected row to a .selected.txt companion, and the filter's own state to a .cfg companion.
    ''' When lokalname is set, the selection is also written to a second companion that carries that
    ''' name, so a per-report selection exists beside the shared one.
    ''' </summary>
    Private Sub SaveFilter(fName As String, gridCont As DevExpress.XtraGrid.GridControl, lokalname As String)
        If Len(fName) > 0 Then
            fName = SWBLIOFuncs.GetValidFilename(fName)
            Dim stream As System.IO.FileStream = New System.IO.FileStream(fName, System.IO.FileMode.Create)
            gridCont.MainView.SaveLayoutToStream(stream)
            stream.Close()
            SaveSelection(SWBLIOFuncs.GetFileNameAndPath(fName) + ".selected.txt", gridCont.MainView, 0)
            If Not lokalname = "" Then
                SaveSelection(SWBLIOFuncs.GetFileNameAndPath(fName) + "." + lokalname + ".selected.txt", gridCont.MainView, 0)
            End If
            ' The filter is found by removing "gc" from the grid name, and every filter with that
            ' name saves its state.
            Dim filterName As String = gridCont.Name.Replace("gc", "")
            For Each rf In _mReport.Filters
                If rf.Name = filterName Then
                    rf.SaveState(SWBLIOFuncs.GetFileNameAndPath(fName) + ".cfg")
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' For a date filter, the .xml file is only created empty. The date goes to the .selected.txt
    ''' companion, converted to UTC and written in invariant year-month-day hour:minute AM/PM form,
    ''' so seconds are not kept.
    ''' </summary>
    Private Sub SaveFilter(fName As String, dtp As DateTimePicker, lokalname As String)
        If Len(fName) > 0 Then
            fName = SWBLIOFuncs.GetValidFilename(fName)
            Dim stream As System.IO.FileStream = New System.IO.FileStream(fName, System.IO.FileMode.Create)

            stream.Close()
            Dim tw = My.Computer.FileSystem.OpenTextFileWriter(SWBLIOFuncs.GetFileNameAndPath(fName) + ".selected.txt", False)
            Dim d As Date = dtp.Value
            d = d.ToUniversalTime()
            tw.WriteLine(d.ToString("yyyy-M-d h:mm tt", System.Globalization.CultureInfo.InvariantCulture))
            tw.Close()
            If Not lokalname = "" Then
                Dim tw2 = My.Computer.FileSystem.OpenTextFileWriter(SWBLIOFuncs.GetFileNameAndPath(fName) + "." + lokalname + ".selected.txt", False)
                Dim d2 As Date = dtp.Value
                d2 = d2.ToUniversalTime()
                tw2.WriteLine(d2.ToString("yyyy-M-d h:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                tw2.Close()
            End If
            Dim filterName As String = dtp.Name.Replace("dtp", "")
            For Each rf In _mReport.Filters
                If rf.Name = filterName Then
                    rf.SaveState(SWBLIOFuncs.GetFileNameAndPath(fName) + ".cfg")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Asks for a layout file, suggesting the filter name plus .xml, and restores it through the
    ''' file-based overload with no per-report name.
    ''' </summary>
    Private Sub LoadFilter(ctrl1 As Object, e As EventArgs)
        Dim btn1 As DevExpress.XtraEditors.SimpleButton = ctrl1
        Dim btnName As String = btn1.Name
        Dim gridContName As String = btnName.Replace("btnLoad", "gc")
        Dim gridCont As DevExpress.XtraGrid.GridControl = Me.Controls(gridContName)
        Dim mSaveLoadDlg As OpenFileDialog = New OpenFileDialog()
        Dim FileName As String = ""
        mSaveLoadDlg.RestoreDirectory = True
        mSaveLoadDlg.Filter = "Layout (*.xml)|*.xml"
        mSaveLoadDlg.DefaultExt = ".xml"
        mSaveLoadDlg.FileName = btnName.Replace("btnLoad", "") + ".xml"
        If mSaveLoadDlg.ShowDialog() = DialogResult.OK Then
            FileName = mSaveLoadDlg.FileName
            LoadFilter(FileName, gridCont, "")
        End If
    End Sub

    ''' <summary>
    ''' Restores a grid filter in the order SaveFilter wrote it: layout, then selection, then filter
    ''' state. The layout restore adds new columns and removes old ones, and a missing or unreadable
    ''' file is ignored. Saved values are matched against the grid's first column, using the
    ''' per-report selection file when lokalname is set and the shared one otherwise.
    ''' </summary>
    Private Sub LoadFilter(fName As String, gridCont As DevExpress.XtraGrid.GridControl, lokalname As String)
        If Len(fName) > 0 Then
            fName = SWBLIOFuncs.GetValidFilename(fName)
            Dim lbl As DevExpress.XtraEditors.LabelControl = Me.Controls(gridCont.Name.Replace("gc", "lbl"))

            Dim options As DevExpress.Utils.OptionsLayoutGrid = New DevExpress.Utils.OptionsLayoutGrid()
            options.Columns.AddNewColumns = True
            options.Columns.RemoveOldColumns = True

            gridCont.MainView.ClearSelection()
            gridCont.DefaultView.ClearSelection()
            Try
                gridCont.MainView.RestoreLayoutFromXml(fName, options)
            Catch
            End Try
            Try
                ' The label turns IndianRed when at least one saved value was found in the grid,
                ' and black otherwise.
                If LoadSelection(SWBLIOFuncs.GetFileNameAndPath(fName) + "." & IIf(Not lokalname = "", lokalname + ".", "") & "selected.txt", gridCont.Views(0), CType(gridCont.Views(0), DevExpress.XtraGrid.Views.Grid.GridView).Columns(0).Name.Replace("col", "")) > 0 Then
                    If Not (lbl Is Nothing) Then
                        lbl.ForeColor = Color.IndianRed
                    End If
                Else
                    If Not (lbl Is Nothing) Then
                        lbl.ForeColor = Color.Black
                    End If
                End If
            Catch
            End Try
            Dim filterName As String = gridCont.Name.Replace("gc", "")

            ' After LoadState, the checkbox and controls follow the loaded OnOff: 1 clears and
            ' disables, 2 checks and enables, and 0 leaves them as they were built.
            For Each rf In _mReport.Filters
                If rf.Name = filterName Then
                    rf.LoadState(SWBLIOFuncs.GetFileNameAndPath(fName) + ".cfg")
                    If rf.OnOff = 1 Then
                        CType(Me.Controls(gridCont.Name.Replace("gc", "cbOnOff")), CheckBox).Checked = False
                        EnableFilter(rf, False)
                    ElseIf rf.OnOff = 2 Then
                        CType(Me.Controls(gridCont.Name.Replace("gc", "cbOnOff")), CheckBox).Checked = True
                        EnableFilter(rf, True)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The .xml file is not read for a date filter. Only the first line of the chosen selection
    ''' file is used, and any error opening or reading it is swallowed.
    ''' </summary>
    Private Sub LoadFilter(fName As String, dtp As DateTimePicker, lokalname As String)
        If Len(fName) > 0 Then
            fName = SWBLIOFuncs.GetValidFilename(fName)
            Try
                Dim lbl As DevExpress.XtraEditors.LabelControl = Me.Controls(dtp.Name.Replace("dtp", "lbl"))

                Try
                    Dim fs As New System.IO.StreamReader(SWBLIOFuncs.GetFileNameAndPath(fName) + "." & If(Not lokalname = "", lokalname + ".", "") & "selected.txt")
                    If Not fs.EndOfStream Then
                        Dim nextLine As String = fs.ReadLine()
                        ' A line that does not parse as a date leaves the picker unchanged. The
                        ' date was saved in UTC.
                        If IsDate(nextLine) Then
                            dtp.Value = CDate(nextLine).ToLocalTime()
                        End If
                    End If
                    fs.Close()
                Catch
                End Try
            Catch
            End Try

            Dim filterName As String = dtp.Name.Replace("dtp", "")

            For Each rf In _mReport.Filters
                If rf.Name = filterName Then
                    rf.LoadState(SWBLIOFuncs.GetFileNameAndPath(fName) + ".cfg")
                    If rf.OnOff = 1 Then
                        CType(Me.Controls(dtp.Name.Replace("dtp", "cbOnOff")), CheckBox).Checked = False
                        EnableFilter(rf, False)
                    ElseIf rf.OnOff = 2 Then
                        CType(Me.Controls(dtp.Name.Replace("dtp", "cbOnOff")), CheckBox).Checked = True
                        EnableFilter(rf, True)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any click on a grid marks its label IndianRed, without checking what was clicked.
    ''' </summary>
    Private Sub ListViewUserClick(sender As Object, e As EventArgs)
        Dim gridCont As DevExpress.XtraGrid.GridControl = sender
        Dim lblName As String = gridCont.Name.Replace("gc", "lbl")
        Dim lbl As DevExpress.XtraEditors.LabelControl = Me.Controls(lblName)
        If Not lbl Is Nothing Then
            lbl.ForeColor = Color.IndianRed
        End If
    End Sub

    ''' <summary>
    ''' Loads the query result into a DataTable bound to the grid. Each column is captioned with the
    ''' engine's text for its field name, or with the field name itself when that text is empty.
    ''' </summary>
    Public Sub FillGridView(re As CReportEngine, gridCont As DevExpress.XtraGrid.GridControl, ByVal sSelect As String, Optional sUbItems As Integer = 0, Optional ByVal preselect As String = "")
        Using reader As System.Data.Common.DbDataReader = re.ExecuteQueryReader(sSelect, "", "", False)
            Using srcData As DataTable = New DataTable()
                srcData.Load(reader)
                gridCont.DataSource = srcData
                Dim grd As DevExpress.XtraGrid.Views.Grid.GridView = gridCont.FocusedView

                For iCol As Integer = 0 To grd.Columns.Count - 1
                    Dim colCaption As String = Me.m_ReportEngine.GetDBFieldText(grd.Columns(iCol).FieldName)

                    If colCaption <> "" Then
                        grd.Columns(iCol).Caption = colCaption
                    Else
                        grd.Columns(iCol).Caption = grd.Columns(iCol).FieldName
                    End If
                Next
            End Using
        End Using
        ' The preselect column is the first selected field of the query: the token after SELECT,
        ' or after SELECT TOP n. For "SELECT t.Id, Name FROM T", the token "t.Id," loses its
        ' prefix and comma and gives "Id".
        If Not preselect = "" Then
            Dim view As String = ""

            If (InStr(sSelect.ToLower(), "select top") <> 0) Then
                view = LTrim(sSelect).Split(" "c)(3)
            Else
                view = LTrim(sSelect).Split(" "c)(1)
            End If

            If (InStr(view, ".") <> 0) Then
                view = view.Split("."c)(1)
            End If
            view = view.Replace(",", "").Replace(")", "").Replace("(", "")

            Dim gridView As DevExpress.XtraGrid.Views.Grid.GridView = gridCont.MainView
            gridView.ClearSelection()
            SelectEntry(gridCont, gridView, view, preselect)
        End If
    End Sub

    ''' <summary>
    ''' col is used both to find the column and, with "col" removed, as the field name passed to
    ''' LocateByValue. A value that cannot be converted throws, which in LoadSelection ends the
    ''' reading.
    ''' </summary>
    Private Function SelectEntry(gridview As DevExpress.XtraGrid.Views.Grid.GridView, col As String, v As String) As Integer
        Dim index As Integer
        ' The text is converted to the column type first. LocateByValue returns a negative handle
        ' when no row matches.
        Select Case gridview.Columns(col).ColumnType.Name
            Case "Int32"
                index = gridview.LocateByValue(col.Replace("col", ""), CInt(v))
            Case "String"
                index = gridview.LocateByValue(col.Replace("col", ""), CStr(v))
            Case "DateTime"
                index = gridview.LocateByValue(col.Replace("col", ""), CDate(v))
            Case Else
                index = gridview.LocateByValue(col.Replace("col", ""), Convert.ChangeType(v, gridview.Columns(col).ColumnType))
        End Select
        Return index
    End Function

    ''' <summary>
    ''' Preselects each value in a "|,|"-separated list; "A|,|B" tries A, then B. A value that is
    ''' not found is retried with two trailing spaces appended. Each row found is selected, and the
    ''' focused row is set only when the list's first value is found.
    ''' </summary>
    Private Sub SelectEntry(gridcont As DevExpress.XtraGrid.GridControl, gridview As DevExpress.XtraGrid.Views.Grid.GridView, col As String, value As String, Optional lbl As DevExpress.XtraEditors.LabelControl = Nothing)
        If value <> "" Then
            Dim preSelArray() As String = Split(value, "|,|")
            Dim index As Integer
            For i1 As Integer = LBound(preSelArray) To UBound(preSelArray)
                index = SelectEntry(gridview, col.Replace("col", ""), preSelArray(i1))
                If index < 0 Then
                    index = SelectEntry(gridview, col.Replace("col", ""), preSelArray(i1) + "  ")
                End If
                If (index >= 0) Then
                    gridview.SelectRow(index)
                    If i1 = LBound(preSelArray) Then
                        gridview.FocusedRowHandle = index
                    End If
                End If
            Next
            If Not lbl Is Nothing Then
                lbl.ForeColor = Color.IndianRed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the engine connection before AllDataToTable and then shows the report form. Closing
    ''' this form afterwards runs Closing, which saves every filter to the temp files.
    ''' </summary>
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs)
        m_ReportEngine.OpenConnection()
        AllDataToTable()
        FrmReports.GetForm(m_ReportEngine, _mReport).Show()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Returns the prefix under which the constructor named a filter's main control. Types other
    ''' than 0 and 1 give "", so lookups then use the bare trimmed name.
    ''' </summary>
    Public Function GetControlPrefix(ByRef f As CFilter) As String
        Select Case f.Type
            Case 0
                Return "gc"
            Case 1
                Return "dtp"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Pushes every filter's current value into the engine. For each filter, it first runs the
    ''' filter's ExecuteFunction with the text of the filter's own control, or with the short date
    ''' when that control is a date picker with empty text. Then grid filters fill their selection
    ''' table from the view, and date filters hand their date to the engine. A cancel through the
    ''' engine is checked before and after ExecuteFunction and closes the form.
    ''' </summary>
    Friend Sub AllDataToTable()
        ' Closes any splash still open and shows the engine's progress splash for the whole pass.
        m_ReportEngine.CloseSplashScreen()
        m_ReportEngine.ShowSplashScreen(BRATELIOTranslation.SWBLFMT0("ReportEngine_16", "Libs"), "", True)
        For Each rf In _mReport.Filters
            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                Return
            End If
            Dim ctrl As Control
            If Not (rf.ExecuteFunction = "") Then
                ctrl = Me.Controls(rf.Cont.GetType.ToString + rf.Name)
                If ctrl.Text <> "" Then
                    m_ReportEngine.ExecuteFunction(rf.ExecuteFunction, ctrl.Text)
                Else
                    If rf.Cont.GetType.ToString() = "System.Windows.Forms.DateTimePicker" Then
                        Dim dtp As DateTimePicker = ctrl
                        m_ReportEngine.ExecuteFunction(rf.ExecuteFunction, dtp.Value.ToShortDateString())
                    End If
                End If
            End If
            If m_ReportEngine.m_HelpClass.m_CancelAction Then
                Me.Close()
                Return
            End If
            ctrl = Me.Controls(GetControlPrefix(rf) + Trim(rf.Name))
            If Not IsNothing(ctrl) Then
                m_ReportEngine.ShowSplashScreen(BRATELIOTranslation.SWBLFMT1("ReportEngine_17", rf.Name, "Libs"), BRATELIOTranslation.SWBLFMT1("ReportEngine_17", rf.Name, "Libs"), True)
                m_ReportEngine.UpdateSplashScreen(BRATELIOTranslation.SWBLFMT1("ReportEngine_17", rf.Name, "Libs"), True)
                Select Case rf.Type
                    Case 0
                        Dim gridv As DevExpress.XtraGrid.Views.Grid.GridView
                        gridv = CType(ctrl, DevExpress.XtraGrid.GridControl).Views.Item(0)

                        ' Temptable with Fields uses the overload that takes Filename and Fields.
                        ' A multithreaded filter uses the user's rows when any are selected,
                        ' aborting its worker if it is still running; otherwise it waits for the
                        ' worker, which fills the table itself.
                        If rf.Temptable And (Not rf.Fields = "") Then
                            m_ReportEngine.FillUpSelTable(rf.Filename, rf.RepTabName, rf.Fields, gridv, False, True)
                        ElseIf rf.Multithread Then
                            If gridv.SelectedRowsCount > 0 Then
                                If rf.gThread.ThreadState = System.Threading.ThreadState.Running Then
                                    rf.gThread.Abort()
                                End If
                                m_ReportEngine.FillUpSelTable(rf.RepTabName, rf.Feldname, gridv, rf.Feldname2, rf.Feldname3, False, True)
                            Else
                                ' Busy-waits until the worker ends. Once the worker has set
                                ' threadready it is aborted so the loop can exit, and a cancel
                                ' aborts it and closes the form.
                                While (rf.gThread.IsAlive())
                                    If m_ReportEngine.m_HelpClass.m_CancelAction Then
                                        rf.gThread.Abort()
                                        Me.Close()
                                        Return
                                    End If
                                    If rf.threadready Then
                                        rf.gThread.Abort()
                                    End If
                                End While
                            End If
                        Else
                            m_ReportEngine.FillUpSelTable(rf.RepTabName, rf.Feldname, gridv, rf.Feldname2, rf.Feldname3, False, True)
                        End If
                    Case 1
                        Dim dtp As DateTimePicker = CType(ctrl, DateTimePicker)
                        ' Both date arguments get the picker's short date string.
                        m_ReportEngine.SetVonAndBisDatabaseVariables(dtp.Value.ToShortDateString(), dtp.Value.ToShortDateString(), True)
                        If rf.Temptable Then m_ReportEngine.FillUpSelTable(rf.Filename, rf.RepTabName, rf.Fields, dtp, False, True)
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Body of the worker started in the constructor for multithreaded filters. It sleeps 3000 ms,
    ''' runs the filter's ExecuteFunction with its control's text, then fills the selection table
    ''' from the grid, passing the filter's Multiselect flag. filter1 is typed Object, so member
    ''' access is late-bound.
    ''' </summary>
    Public Sub ThreadDataToTable(filter1 As Object)
        System.Threading.Thread.Sleep(3000)
        Dim gridv As DevExpress.XtraGrid.Views.Grid.GridView

        If filter1.ExecuteFunction <> "" Then
            Dim cont As Control = Me.Controls.Item(filter1.Cont.GetType.ToString & filter1.Name)
            m_ReportEngine.ExecuteFunction(filter1.ExecuteFunction, cont.Text)
        End If
        Dim ctrl As Control = Me.Controls(GetControlPrefix(filter1) + Trim(filter1.Name))
        If Not IsNothing(ctrl) Then

            Select Case filter1.Type
                Case 0
                    gridv = CType(ctrl, DevExpress.XtraGrid.GridControl).Views.Item(0)
                    m_ReportEngine.FillUpSelTable(filter1.RepTabName, filter1.Feldname, gridv, filter1.Feldname2, filter1.Feldname3, filter1.Multiselect, True)
                Case 1
            End Select
        End If
        ' Setting threadready lets AllDataToTable's wait loop end; the thread then aborts itself.
        filter1.threadready = True
        System.Threading.Thread.CurrentThread.Abort()
    End Sub


    ''' <summary>
    ''' Reads one value per line and selects each row whose column holds it, focusing the first
    ''' match. It returns the number of lines matched. Any error, including a missing file, ends the
    ''' reading and returns the count so far.
    ''' </summary>
    Private Function LoadSelection(fname As String, gridvw As DevExpress.XtraGrid.Views.Grid.GridView, col As String) As Long
        LoadSelection = 0
        Try
            Dim myStreamReader As New System.IO.StreamReader(fname)
            Dim elemIndex As Integer
            While Not myStreamReader.EndOfStream
                elemIndex = SelectEntry(gridvw, col, myStreamReader.ReadLine())
                If elemIndex >= 0 Then
                    gridvw.SelectRow(elemIndex)
                    If LoadSelection = 0 Then
                        gridvw.FocusedRowHandle = elemIndex
                    End If
                    LoadSelection += 1
                End If
            End While
            myStreamReader.Close()
        Catch
        End Try
    End Function

    ''' <summary>
    ''' For each selected row handle that is not negative, writes the value at position itemArrayNr
    ''' of the row's data, one per line, replacing any existing file. Negative handles are group
    ''' rows that have no data row. Errors are swallowed.
    ''' </summary>
    Private Sub SaveSelection(fname As String, gridvw As DevExpress.XtraGrid.Views.Grid.GridView, itemArrayNr As Long)
        Try
            Dim DR As System.Data.DataRowView
            Dim tw As System.IO.StreamWriter
            Dim itemArray As Object
            Dim iIndex() As Integer = gridvw.GetSelectedRows()
            tw = My.Computer.FileSystem.OpenTextFileWriter(fname, False)
            For Each elem In iIndex
                If elem >= 0 Then
                    DR = CType(gridvw.GetRow(elem), System.Data.DataRowView)
                    itemArray = DR.Row.ItemArray(itemArrayNr)
                    tw.WriteLine(itemArray)
                End If
            Next
            tw.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Saves the window position, then each filter's state to files in the temp folder, named from
    ''' the program's short name, "-RE-Filter-" and the filter name. When the engine saves
    ''' selections per report, the report's Id is passed as lokalname, so a per-report selection
    ''' file is written too.
    ''' </summary>
    Private Sub FrmFilter_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        BRATELIOWindows.SaveWindowPosition(Me)
        Dim tempPath As String = System.IO.Path.GetTempPath()

        If tempPath <> "" Then
            For Each rf As CFilter In _mReport.Filters
                ' The lookup uses GetControlPrefix and the trimmed filter name, the same naming
                ' the constructor used for grids and pickers.
                Dim ctrl As Control = Me.Controls(GetControlPrefix(rf) + Trim(rf.Name))
                If Not IsNothing(ctrl) Then
                    Select Case rf.Type
                        Case 0
                            Dim gridcont As DevExpress.XtraGrid.GridControl = ctrl
                            SaveFilter(tempPath + BRATELIOGlobals.G_ProgramNameShort + "-RE-Filter-" + gridcont.Name.Replace("gc", "") + ".xml", gridcont, IIf(m_ReportEngine.SaveFilterSelectionPerReport, CStr(rf.Id), ""))
                        Case 1
                            Dim dtp As DateTimePicker = ctrl
                            SaveFilter(tempPath + BRATELIOGlobals.G_ProgramNameShort + "-RE-Filter-" + dtp.Name.Replace("dtp", "") + ".xml", dtp, IIf(m_ReportEngine.SaveFilterSelectionPerReport, CStr(rf.Id), ""))
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Closes the engine's splash, restores the window position, and reads back what Closing last
    ''' saved for each filter, using the same file names and lokalname rule.
    ''' </summary>
    Private Sub FrmFilter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_ReportEngine.CloseSplashScreen()
        BRATELIOWindows.LoadWindowPosition(Me)

        Dim tempPath As String = System.IO.Path.GetTempPath()

        If tempPath <> "" Then
            For Each rf As CFilter In _mReport.Filters
                Dim ctrl As Control = Me.Controls(GetControlPrefix(rf) + Trim(rf.Name))
                If Not IsNothing(ctrl) Then
                    Select Case rf.Type
                        Case 0
                            Dim gridcont As DevExpress.XtraGrid.GridControl = ctrl
                            LoadFilter(tempPath + BRATELIOGlobals.G_ProgramNameShort + "-RE-Filter-" + gridcont.Name.Replace("gc", "") + ".xml", gridcont, IIf(m_ReportEngine.SaveFilterSelectionPerReport, CStr(rf.Id), ""))
                            ' The restored layout can bring back columns that the filter's View
                            ' hides, so the View settings are applied again after loading.
                            Dim grid As DevExpress.XtraGrid.Views.Grid.GridView = gridcont.MainView
                            HideNonViewColumns(grid, rf)
                            gridcont.MainView = grid
                        Case 1
                            Dim dtp As DateTimePicker = ctrl
                            LoadFilter(tempPath + BRATELIOGlobals.G_ProgramNameShort + "-RE-Filter-" + dtp.Name.Replace("dtp", "") + ".xml", dtp, IIf(m_ReportEngine.SaveFilterSelectionPerReport, CStr(rf.Id), ""))
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Aborts any multithreaded filter's worker that is still running. Errors are ignored, for
    ''' example when a filter's thread was never created.
    ''' </summary>
    Private Sub FrmFilter_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        For Each rf As CFilter In _mReport.Filters
            If rf.Multithread Then
                Try
                    If (rf.gThread.IsAlive()) Then
                        rf.gThread.Abort()
                    End If
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the filter's View list to the grid columns. Each entry reads
    ''' "field;visible;caption;format string;format type" and matches the column named "col" plus
    ''' the field, in any case; a column matched by no entry is hidden. For example,
    ''' "Name;;Customer" matches colName, keeps its visibility and captions it Customer. With no
    ''' View entries, the columns are left untouched.
    ''' </summary>
    Private Sub HideNonViewColumns(ByRef gridview1 As DevExpress.XtraGrid.Views.Grid.GridView, filter1 As CFilter)
        If Not filter1.View Is Nothing Then
            If filter1.View.Count > 0 Then

                For Each col As DevExpress.XtraGrid.Columns.GridColumn In gridview1.Columns
                    Dim colVisible As Boolean = False

                    For Each v In filter1.View
                        Try

                            Dim splitted As String() = v.Split(";")
                            If UCase(col.Name) = "COL" + UCase(splitted(0)) Then
                                colVisible = True
                                If splitted.Length >= 1 Then

                                    ' A blank second part leaves the column's visibility as it is,
                                    ' while an entry with only the field shows the column.
                                    If splitted.Length >= 2 Then
                                        If Trim(splitted(1)) <> "" Then
                                            col.Visible = CType(Trim(splitted(1)), Boolean)
                                        End If
                                    Else
                                        col.Visible = True
                                    End If
                                    If splitted.Length >= 3 Then
                                        If Trim(splitted(2)) <> "" Then
                                            col.Caption = Trim(splitted(2))
                                        End If
                                    End If
                                    ' Format settings apply only when all five parts are present.
                                    ' The type comes from FrmReports.GetDisplayFormatType, and the
                                    ' format string from the fourth part.
                                    If splitted.Length >= 5 Then
                                        If Trim(splitted(4)) <> "" Then
                                            col.DisplayFormat.FormatType = FrmReports.GetDisplayFormatType(Trim(splitted(4)))
                                        End If
                                        If Trim(splitted(3)) <> "" Then
                                            col.DisplayFormat.FormatString = Trim(splitted(3))
                                        End If
                                    End If
                                End If
                                ' The first entry that matches a column wins; later entries for
                                ' the same field are not read.
                                Exit For
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                    Next
                    If Not colVisible Then
                        col.Visible = False

                    End If
                Next
            End If
        End If
    End Sub
End Class
End Namespace
