' Stand-in for DevExpress's WinForms controls (XtraGrid), built on System.Windows.Forms.
' The view keeps data, columns and selection itself; a DataGridView in virtual mode only shows them.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    Public Class ViewCollection
        Inherits List(Of BaseView)
    End Class

    ''' <summary>
    ''' Grid control: shows its main view's rows in a DataGridView. Setting DataSource binds the
    ''' table to the main view at once.
    ''' </summary>
    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize
        Public Const InvalidRowHandle As Integer = Integer.MinValue
        Friend ReadOnly Grid As New DataGridView With {
            .Dock = DockStyle.Fill, .VirtualMode = True, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoGenerateColumns = False}
        Private m_MainView As BaseView
        Private m_DataSource As Object
        Public Event DataSourceChanged As EventHandler

        Public Sub New()
            Controls.Add(Grid)
            AddHandler Grid.Click, Sub() OnClick(EventArgs.Empty)
            MainView = New GridView
        End Sub

        Public ReadOnly Property ViewCollection As New ViewCollection

        Public ReadOnly Property Views As ViewCollection
            Get
                Return ViewCollection
            End Get
        End Property

        Public Property MainView As BaseView
            Get
                Return m_MainView
            End Get
            Set(value As BaseView)
                If value Is Nothing OrElse value Is m_MainView Then Return
                If m_MainView IsNot Nothing Then
                    ViewCollection.Remove(m_MainView)
                    m_MainView.Detach()
                End If
                m_MainView = value
                ViewCollection.Remove(value)
                ViewCollection.Insert(0, value)
                value.GridControl = Me
                If m_DataSource IsNot Nothing Then value.SetDataSource(m_DataSource)
            End Set
        End Property

        Public ReadOnly Property DefaultView As BaseView
            Get
                Return m_MainView
            End Get
        End Property

        ''' <summary>
        ''' This always returns the main view. In DevExpress, FocusedView can also be a detail view
        ''' that has focus.
        ''' </summary>
        Public ReadOnly Property FocusedView As BaseView
            Get
                Return m_MainView
            End Get
        End Property

        Public Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(value As Object)
                m_DataSource = value
                m_MainView.SetDataSource(value)
                RaiseEvent DataSourceChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' BeginInit and EndInit do nothing here. In DevExpress, they hold back the control's
        ''' updates until initialization ends.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Writes the visible columns and rows, group rows included, as shown, to an Excel 2007+ workbook.</summary>
        Public Sub ExportToXlsx(filePath As String)
            ExcelExport.Write(CType(m_MainView, GridView), filePath, True)
        End Sub

        ''' <summary>Writes the visible columns and rows, group rows included, as shown, to an Excel 97-2003 workbook.</summary>
        Public Sub ExportToXls(filePath As String)
            ExcelExport.Write(CType(m_MainView, GridView), filePath, False)
        End Sub
    End Class

    ''' <summary>Workbook writer for the grid export (NPOI).</summary>
    Friend Module ExcelExport
        Sub Write(view As GridView, filePath As String, xlsx As Boolean)
            Dim wb As NPOI.SS.UserModel.IWorkbook
            If xlsx Then
                wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
            Else
                wb = New NPOI.HSSF.UserModel.HSSFWorkbook()
            End If
            Dim sheet = wb.CreateSheet("Sheet")
            Dim cols = view.VisibleColumns()
            Dim header = sheet.CreateRow(0)
            For c = 0 To cols.Count - 1
                header.CreateCell(c).SetCellValue(cols(c).Caption)
            Next
            ' Numbers stay numbers; a display format such as "n2" becomes the cell's number format.
            Dim styles As New Dictionary(Of String, NPOI.SS.UserModel.ICellStyle)
            For r = 0 To view.m_Display.Count - 1
                Dim row = sheet.CreateRow(r + 1)
                Dim h = view.m_Display(r)
                If h < 0 Then
                    row.CreateCell(0).SetCellValue(view.m_GroupText(-h - 1).Trim())
                    Continue For
                End If
                For c = 0 To cols.Count - 1
                    Dim v = view.GetRowCellValue(h, cols(c).FieldName)
                    Dim cell = row.CreateCell(c)
                    If TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                        cell.SetCellValue(Convert.ToDouble(v))
                        Dim fmt = cols(c).DisplayFormat.FormatString
                        Dim m = Text.RegularExpressions.Regex.Match(fmt, "^([nNfF])(\d?)$")
                        If m.Success Then
                            Dim digits = If(m.Groups(2).Value = "", 2, CInt(m.Groups(2).Value))
                            fmt = If(m.Groups(1).Value.ToUpper() = "N", "#,##0", "0") & If(digits > 0, "." & New String("0"c, digits), "")
                        End If
                        If cols(c).DisplayFormat.FormatType <> FormatType.None AndAlso fmt <> "" AndAlso Not fmt.Contains("{") Then
                            If Not styles.ContainsKey(fmt) Then
                                styles(fmt) = wb.CreateCellStyle()
                                styles(fmt).DataFormat = wb.CreateDataFormat().GetFormat(fmt)
                            End If
                            cell.CellStyle = styles(fmt)
                        End If
                    Else
                        cell.SetCellValue(view.GetRowCellDisplayText(h, cols(c).FieldName))
                    End If
                Next
            Next
            Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                wb.Write(fs)
            End Using
        End Sub
    End Module
End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Enum ScrollVisibility
        [Auto]
        Always
        Never
    End Enum

    ''' <summary>A view of a grid control's data.</summary>
    Public MustInherit Class BaseView
        Inherits Component
        Public Overridable Property GridControl As GridControl
        Friend MustOverride Sub SetDataSource(value As Object)
        Friend Overridable Sub Detach()
        End Sub
        Public MustOverride Sub SaveLayoutToStream(stream As Stream)
        Public MustOverride Sub RestoreLayoutFromStream(stream As Stream)
        Public MustOverride Sub RestoreLayoutFromXml(xmlFile As String, options As OptionsLayoutGrid)
        Public MustOverride Sub ClearSelection()
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns

    ''' <summary>One field of the bound table, as the view shows it.</summary>
    Public Class GridColumn
        Friend View As GridView
        Private m_Caption As String = ""
        Private m_Width As Integer = 75
        Private m_GroupIndex As Integer = -1

        Public Property Name As String = ""
        Public Property FieldName As String = ""
        Public Property ColumnType As Type = GetType(Object)
        Public ReadOnly Property DisplayFormat As New FormatInfo

        Public Property Caption As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = value
                If View IsNot Nothing Then View.RefreshGrid()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
                If View IsNot Nothing Then View.RefreshGrid()
            End Set
        End Property

        ''' <summary>Position among the visible columns; -1 when hidden. Setting it moves the column.</summary>
        Public Property VisibleIndex As Integer
            Get
                If View Is Nothing Then Return -1
                Return View.VisibleOrder.IndexOf(Me)
            End Get
            Set(value As Integer)
                If View Is Nothing Then Return
                View.VisibleOrder.Remove(Me)
                If value >= 0 Then View.VisibleOrder.Insert(Math.Min(value, View.VisibleOrder.Count), Me)
                View.RefreshGrid()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return VisibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                VisibleIndex = If(value, Integer.MaxValue, -1)
            End Set
        End Property

        ''' <summary>Grouping level of the column; -1 when the view is not grouped by it.</summary>
        Public Property GroupIndex As Integer
            Get
                Return m_GroupIndex
            End Get
            Set(value As Integer)
                m_GroupIndex = value
                If View IsNot Nothing Then View.ApplyGrouping()
            End Set
        End Property

        ''' <summary>Groups the view by this column, after the columns it is grouped by already.</summary>
        Public Sub Group()
            If m_GroupIndex >= 0 OrElse View Is Nothing Then Return
            GroupIndex = View.Columns.Where(Function(c) c.GroupIndex >= 0).Count()
        End Sub
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)
        ''' <summary>The column bound to fieldName, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Enum GridEditingMode
        [Default]
        Inplace
        EditForm
    End Enum

    ''' <summary>
    ''' These settings are only stored, and the grid stays read-only whatever they hold. In
    ''' DevExpress, EditingMode, ReadOnly and Editable decide whether and how cells can be edited.
    ''' </summary>
    Public Class GridOptionsBehavior
        Public Property EditingMode As GridEditingMode
        Public Property [ReadOnly] As Boolean
        Public Property Editable As Boolean = True
    End Class

    Public Class GridOptionsView
        Friend Owner As GridView
        Private m_ColumnAutoWidth As Boolean = True
        ''' <summary>
        ''' RowAutoHeight is only stored and rows keep one height. In DevExpress, it makes rows grow
        ''' to fit their cell content.
        ''' </summary>
        Public Property RowAutoHeight As Boolean
        Public Property ColumnAutoWidth As Boolean
            Get
                Return m_ColumnAutoWidth
            End Get
            Set(value As Boolean)
                m_ColumnAutoWidth = value
                Owner.RefreshGrid()
            End Set
        End Property
    End Class

    Public Class GridOptionsSelection
        Friend Owner As GridView
        Private m_MultiSelect As Boolean
        Public Property MultiSelect As Boolean
            Get
                Return m_MultiSelect
            End Get
            Set(value As Boolean)
                m_MultiSelect = value
                Owner.RefreshGrid()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Table view: rows of the bound DataTable (as a DataView, filtered by ActiveFilterString and
    ''' ordered by the grouped columns), one column per field, and a row selection. Row handles
    ''' 0..RowCount-1 are data rows; group rows shown in the grid have no handle.
    ''' </summary>
    Public Class GridView
        Inherits BaseView
        Implements ISupportInitialize
        Private ReadOnly m_Lock As New Object
        Private m_Control As GridControl
        Private m_Data As DataView
        Private ReadOnly m_Selection As New SortedSet(Of Integer)
        Private m_Focused As Integer = GridControl.InvalidRowHandle
        Private m_Syncing As Boolean
        ' Rows of the display: a data handle (>= 0) or a group row (its text in m_GroupText).
        Friend ReadOnly m_Display As New List(Of Integer)
        Friend ReadOnly m_GroupText As New List(Of String)
        Friend ReadOnly VisibleOrder As New List(Of GridColumn)

        Public Sub New()
            OptionsView.Owner = Me
            OptionsSelection.Owner = Me
        End Sub

        Public Property Name As String = ""
        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection
        ''' <summary>
        ''' This is only stored and the grid's scroll bars are left as they are. In DevExpress, it
        ''' controls when the horizontal scroll bar is shown.
        ''' </summary>
        Public Property HorzScrollVisibility As ScrollVisibility

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Overrides Property GridControl As GridControl
            Get
                Return m_Control
            End Get
            Set(value As GridControl)
                If value Is m_Control Then Return
                m_Control = value
                If value Is Nothing Then Return
                If value.MainView IsNot Me Then value.MainView = Me
                Dim g = value.Grid
                AddHandler g.CellValueNeeded, AddressOf Grid_CellValueNeeded
                AddHandler g.SelectionChanged, AddressOf Grid_SelectionChanged
                AddHandler g.CellFormatting, AddressOf Grid_CellFormatting
                AddHandler g.ColumnWidthChanged, AddressOf Grid_ColumnWidthChanged
                RefreshGrid()
            End Set
        End Property

        Friend Overrides Sub Detach()
            If m_Control Is Nothing Then Return
            Dim g = m_Control.Grid
            RemoveHandler g.CellValueNeeded, AddressOf Grid_CellValueNeeded
            RemoveHandler g.SelectionChanged, AddressOf Grid_SelectionChanged
            RemoveHandler g.CellFormatting, AddressOf Grid_CellFormatting
            RemoveHandler g.ColumnWidthChanged, AddressOf Grid_ColumnWidthChanged
            m_Control = Nothing
        End Sub

        ''' <summary>Binds a DataTable (or DataView); columns are made when the fields change.</summary>
        Friend Overrides Sub SetDataSource(value As Object)
            ' Only a DataTable or a DataView is bound. Any other source, such as a list of
            ' objects, which DevExpress can also bind, leaves the view with no rows and keeps its
            ' old columns.
            Dim table As DataTable = TryCast(value, DataTable)
            If table Is Nothing AndAlso TypeOf value Is DataView Then table = CType(value, DataView).Table
            SyncLock m_Lock
                m_Selection.Clear()
                m_Focused = GridControl.InvalidRowHandle
                If table Is Nothing Then
                    m_Data = Nothing
                Else
                    Dim filter = If(m_Data Is Nothing, "", m_Data.RowFilter)
                    m_Data = New DataView(table)
                    Dim names = table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
                    If Not names.SequenceEqual(Columns.Select(Function(c) c.FieldName)) Then
                        Columns.Clear()
                        VisibleOrder.Clear()
                        For Each dc As DataColumn In table.Columns
                            Dim gc As New GridColumn With {.FieldName = dc.ColumnName, .Name = "col" & dc.ColumnName, .ColumnType = dc.DataType, .View = Me}
                            gc.Caption = dc.ColumnName
                            Columns.Add(gc)
                            VisibleOrder.Add(gc)
                        Next
                    Else
                        Try
                            m_Data.RowFilter = filter
                        Catch ex As InvalidExpressionException
                        End Try
                    End If
                End If
            End SyncLock
            ApplyGrouping()
        End Sub

        ''' <summary>The bound rows as a DataView.</summary>
        Public ReadOnly Property DataSource As Object
            Get
                Return m_Data
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                SyncLock m_Lock
                    Return If(m_Data Is Nothing, 0, m_Data.Count)
                End SyncLock
            End Get
        End Property

        Public Function GetRow(rowHandle As Integer) As Object
            SyncLock m_Lock
                If m_Data Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= m_Data.Count Then Return Nothing
                Return m_Data(rowHandle)
            End SyncLock
        End Function

        Public Function GetDataRow(rowHandle As Integer) As DataRow
            Dim rv = TryCast(GetRow(rowHandle), DataRowView)
            Return If(rv Is Nothing, Nothing, rv.Row)
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim rv = TryCast(GetRow(rowHandle), DataRowView)
            If rv Is Nothing OrElse Not rv.DataView.Table.Columns.Contains(fieldName) Then Return Nothing
            Return rv(fieldName)
        End Function

        ''' <summary>The cell's text as the grid shows it, after the column's DisplayFormat.</summary>
        Public Function GetRowCellDisplayText(rowHandle As Integer, fieldName As String) As String
            Dim v = GetRowCellValue(rowHandle, fieldName)
            Dim col = Columns(fieldName)
            If col Is Nothing Then Return New FormatInfo().GetDisplayText(v)
            Return col.DisplayFormat.GetDisplayText(v)
        End Function

        ''' <summary>Handle of the first row whose field equals value, else InvalidRowHandle.</summary>
        Public Function LocateByValue(fieldName As String, value As Object) As Integer
            SyncLock m_Lock
                If value Is Nothing OrElse m_Data Is Nothing OrElse Not m_Data.Table.Columns.Contains(fieldName) Then Return GridControl.InvalidRowHandle
                For i = 0 To m_Data.Count - 1
                    Dim v = m_Data(i)(fieldName)
                    If Not IsDBNull(v) AndAlso (v.Equals(value) OrElse (v.GetType() IsNot value.GetType() AndAlso IsNumeric(v) AndAlso IsNumeric(value) AndAlso CDec(v) = CDec(value))) Then Return i
                Next
            End SyncLock
            Return GridControl.InvalidRowHandle
        End Function

        Public ReadOnly Property IsMultiSelect As Boolean
            Get
                Return OptionsSelection.MultiSelect
            End Get
        End Property

        ''' <summary>Row filter (DataView expression syntax); "" when the rows are not filtered.</summary>
        Public Property ActiveFilterString As String
            Get
                SyncLock m_Lock
                    Return If(m_Data Is Nothing, "", m_Data.RowFilter)
                End SyncLock
            End Get
            Set(value As String)
                If If(value, "") = ActiveFilterString Then Return
                SyncLock m_Lock
                    If m_Data IsNot Nothing Then
                        ' The string goes straight to DataView.RowFilter, so it follows ADO.NET
                        ' expression rules. DevExpress reads ActiveFilterString in its own
                        ' criteria language, and the two agree only for simple comparisons.
                        m_Data.RowFilter = value
                        m_Selection.Clear()
                    End If
                End SyncLock
                ApplyGrouping()
            End Set
        End Property

        Public Sub SelectRow(rowHandle As Integer)
            SyncLock m_Lock
                If rowHandle < 0 OrElse rowHandle >= RowCount Then Return
                If Not IsMultiSelect Then m_Selection.Clear()
                m_Selection.Add(rowHandle)
            End SyncLock
            ShowSelection()
        End Sub

        Public Overrides Sub ClearSelection()
            SyncLock m_Lock
                m_Selection.Clear()
            End SyncLock
            ShowSelection()
        End Sub

        Public Function GetSelectedRows() As Integer()
            SyncLock m_Lock
                Return m_Selection.ToArray()
            End SyncLock
        End Function

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                SyncLock m_Lock
                    Return m_Selection.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The view raises no events when focus or selection change. In DevExpress,
        ''' FocusedRowChanged and SelectionChanged report these changes.
        ''' </summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return m_Focused
            End Get
            Set(value As Integer)
                m_Focused = If(value >= 0 AndAlso value < RowCount, value, GridControl.InvalidRowHandle)
                If m_Control Is Nothing OrElse m_Syncing Then Return
                m_Syncing = True
                Try
                    Dim g = m_Control.Grid
                    Dim i = m_Display.IndexOf(m_Focused)
                    If m_Focused >= 0 AndAlso i >= 0 AndAlso g.ColumnCount > 0 Then
                        g.CurrentCell = g.Rows(i).Cells(0)
                        ShowSelection()
                    End If
                Catch ex As InvalidOperationException
                Finally
                    m_Syncing = False
                End Try
            End Set
        End Property

        Public Sub BestFitColumns()
            If m_Control Is Nothing Then Return
            Dim g = m_Control.Grid
            Using gr = g.CreateGraphics()
                For Each c In VisibleOrder
                    Dim w = TextRenderer.MeasureText(gr, c.Caption, g.ColumnHeadersDefaultCellStyle.Font).Width + 24
                    For r = 0 To Math.Min(RowCount, 500) - 1
                        w = Math.Max(w, TextRenderer.MeasureText(gr, GetRowCellDisplayText(r, c.FieldName), g.Font).Width + 12)
                    Next
                    c.Width = w
                Next
            End Using
        End Sub

        ''' <summary>Visible columns in VisibleIndex order, grouped columns left out.</summary>
        Friend Function VisibleColumns() As List(Of GridColumn)
            Return VisibleOrder.Where(Function(c) c.GroupIndex < 0).ToList()
        End Function

        ''' <summary>Orders the rows by the grouped columns and builds the group rows shown.</summary>
        Friend Sub ApplyGrouping()
            Dim groups = Columns.Where(Function(c) c.GroupIndex >= 0).OrderBy(Function(c) c.GroupIndex).ToList()
            SyncLock m_Lock
                m_Display.Clear()
                m_GroupText.Clear()
                If m_Data IsNot Nothing Then
                    m_Data.Sort = String.Join(", ", groups.Select(Function(c) "[" & c.FieldName.Replace("]", "\]") & "] ASC"))
                    Dim last(groups.Count - 1) As String
                    For r = 0 To m_Data.Count - 1
                        Dim changed = False
                        For lvl = 0 To groups.Count - 1
                            Dim text = GetRowCellDisplayText(r, groups(lvl).FieldName)
                            If changed OrElse r = 0 OrElse text <> last(lvl) Then
                                changed = True
                                last(lvl) = text
                                m_GroupText.Add(New String(" "c, lvl * 4) & groups(lvl).Caption & ": " & text)
                                m_Display.Add(-m_GroupText.Count)
                            End If
                        Next
                        m_Display.Add(r)
                    Next
                End If
            End SyncLock
            RefreshGrid()
        End Sub

        ''' <summary>Shows the columns and rows in the grid control.</summary>
        Friend Sub RefreshGrid()
            If m_Control Is Nothing OrElse m_Syncing Then Return
            m_Syncing = True
            Try
                Dim g = m_Control.Grid
                Dim cols = VisibleColumns()
                g.MultiSelect = IsMultiSelect
                g.AutoSizeColumnsMode = If(OptionsView.ColumnAutoWidth, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
                g.RowCount = 0
                If g.ColumnCount <> cols.Count Then
                    g.Columns.Clear()
                    For i = 0 To cols.Count - 1
                        g.Columns.Add(New DataGridViewTextBoxColumn With {.SortMode = DataGridViewColumnSortMode.NotSortable})
                    Next
                End If
                For i = 0 To cols.Count - 1
                    g.Columns(i).Name = cols(i).Name
                    g.Columns(i).HeaderText = cols(i).Caption
                    g.Columns(i).Width = Math.Max(cols(i).Width, 5)
                    g.Columns(i).Tag = cols(i)
                Next
                If cols.Count > 0 Then g.RowCount = m_Display.Count
                g.ClearSelection()
                For i = 0 To m_Display.Count - 1
                    If m_Display(i) >= 0 AndAlso m_Selection.Contains(m_Display(i)) Then g.Rows(i).Selected = True
                Next
                g.Invalidate()
            Catch ex As InvalidOperationException
            Finally
                m_Syncing = False
            End Try
        End Sub

        Private Sub ShowSelection()
            If m_Control Is Nothing OrElse m_Syncing Then Return
            If m_Control.InvokeRequired Then Return
            m_Syncing = True
            Try
                Dim g = m_Control.Grid
                For i = 0 To Math.Min(g.RowCount, m_Display.Count) - 1
                    Dim sel = m_Display(i) >= 0 AndAlso m_Selection.Contains(m_Display(i))
                    If g.Rows(i).Selected <> sel Then g.Rows(i).Selected = sel
                Next
            Finally
                m_Syncing = False
            End Try
        End Sub

        Private Sub Grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            If e.RowIndex >= m_Display.Count Then Return
            Dim h = m_Display(e.RowIndex)
            If h < 0 Then
                e.Value = If(e.ColumnIndex = 0, m_GroupText(-h - 1), "")
            Else
                Dim col = TryCast(m_Control.Grid.Columns(e.ColumnIndex).Tag, GridColumn)
                If col IsNot Nothing Then e.Value = GetRowCellDisplayText(h, col.FieldName)
            End If
        End Sub

        Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < m_Display.Count AndAlso m_Display(e.RowIndex) < 0 Then
                e.CellStyle.Font = New Font(m_Control.Grid.Font, FontStyle.Bold)
                e.CellStyle.BackColor = Color.Gainsboro
            End If
        End Sub

        Private Sub Grid_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs)
            If m_Syncing Then Return
            Dim col = TryCast(e.Column.Tag, GridColumn)
            If col IsNot Nothing Then col.Width = e.Column.Width
        End Sub

        ''' <summary>A click in the grid changes the view's selection and focused row.</summary>
        Private Sub Grid_SelectionChanged(sender As Object, e As EventArgs)
            If m_Syncing Then Return
            Dim g = m_Control.Grid
            SyncLock m_Lock
                m_Selection.Clear()
                For Each r As DataGridViewRow In g.SelectedRows
                    If r.Index < m_Display.Count AndAlso m_Display(r.Index) >= 0 Then m_Selection.Add(m_Display(r.Index))
                Next
            End SyncLock
            If g.CurrentCell IsNot Nothing AndAlso g.CurrentCell.RowIndex < m_Display.Count Then
                Dim h = m_Display(g.CurrentCell.RowIndex)
                If h >= 0 Then m_Focused = h
            End If
        End Sub

        ' ---- layout ----

        ''' <summary>Writes the columns (order, visibility, captions, widths, grouping, formats) and the filter as XML.</summary>
        Public Overrides Sub SaveLayoutToStream(stream As Stream)
            Dim root As New XElement("GridLayout", New XAttribute("Filter", ActiveFilterString))
            For Each c In Columns
                root.Add(New XElement("Column",
                    New XAttribute("Name", c.Name), New XAttribute("FieldName", c.FieldName),
                    New XAttribute("Caption", c.Caption), New XAttribute("VisibleIndex", c.VisibleIndex),
                    New XAttribute("Width", c.Width), New XAttribute("GroupIndex", c.GroupIndex),
                    New XAttribute("FormatType", c.DisplayFormat.FormatType.ToString()),
                    New XAttribute("FormatString", c.DisplayFormat.FormatString)))
            Next
            Using w = XmlWriter.Create(stream, New XmlWriterSettings With {.CloseOutput = False, .Indent = True})
                root.WriteTo(w)
            End Using
        End Sub

        ''' <summary>Reads one layout from the stream's current position; what follows it is ignored.</summary>
        Public Overrides Sub RestoreLayoutFromStream(stream As Stream)
            ApplyLayout(ReadLayout(stream), New OptionsLayoutGrid)
        End Sub

        ''' <summary>Applies a layout file; a missing or unreadable file changes nothing.</summary>
        Public Overrides Sub RestoreLayoutFromXml(xmlFile As String, options As OptionsLayoutGrid)
            Dim layout As XElement = Nothing
            Try
                Using fs As New FileStream(xmlFile, FileMode.Open, FileAccess.Read)
                    layout = ReadLayout(fs)
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is UnauthorizedAccessException
                Return
            End Try
            ApplyLayout(layout, options)
        End Sub

        Private Shared Function ReadLayout(stream As Stream) As XElement
            Using r = XmlReader.Create(stream, New XmlReaderSettings With {.CloseInput = False, .IgnoreWhitespace = True})
                r.MoveToContent()
                Return CType(XNode.ReadFrom(r), XElement)
            End Using
        End Function

        Private Sub ApplyLayout(layout As XElement, options As OptionsLayoutGrid)
            ' The layout format is this stub's own. A layout saved by DevExpress, whose root
            ' element is not GridLayout, is skipped without any change to the columns.
            If layout Is Nothing OrElse layout.Name <> "GridLayout" Then Return
            Dim saved = layout.Elements("Column").ToList()
            Dim order As New List(Of KeyValuePair(Of Integer, GridColumn))
            For Each c In Columns
                Dim x = saved.FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = c.Name)
                If x Is Nothing Then
                    If Not options.Columns.AddNewColumns Then VisibleOrder.Remove(c)
                    Continue For
                End If
                c.Caption = CStr(x.Attribute("Caption"))
                c.Width = CInt(x.Attribute("Width"))
                c.DisplayFormat.FormatType = CType([Enum].Parse(GetType(FormatType), CStr(x.Attribute("FormatType"))), FormatType)
                c.DisplayFormat.FormatString = CStr(x.Attribute("FormatString"))
                c.GroupIndex = CInt(x.Attribute("GroupIndex"))
                VisibleOrder.Remove(c)
                Dim vi = CInt(x.Attribute("VisibleIndex"))
                If vi >= 0 Then order.Add(New KeyValuePair(Of Integer, GridColumn)(vi, c))
            Next
            ' Saved columns take their saved places; new columns that stay visible follow them.
            Dim kept = VisibleOrder.ToList()
            VisibleOrder.Clear()
            VisibleOrder.AddRange(order.OrderBy(Function(p) p.Key).Select(Function(p) p.Value))
            VisibleOrder.AddRange(kept)
            Try
                ActiveFilterString = CStr(layout.Attribute("Filter"))
            Catch ex As InvalidExpressionException
                ActiveFilterString = ""
            End Try
            ApplyGrouping()
        End Sub
    End Class
End Namespace
