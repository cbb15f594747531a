' Builds a two-row grid whose display differs from its table (a caption, a moved column, a hidden
' column and a number format) and checks that Reports.Export.ExportToExcel writes what the grid
' shows, in the format the file's extension names. The workbook test also groups by Nr and reads
' the sheet back with NPOI, whose WorkbookFactory opens both .xls and .xlsx.
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports NPOI.SS.UserModel

''' <summary>Export of a report grid to CSV, XLSX and XLS: the file holds what the grid shows.</summary>
Public Class ExportTests
    Private Shared Function ShownGrid() As GridControl
        Dim t As New DataTable
        t.Columns.Add("Nr", GetType(Integer))
        t.Columns.Add("Name")
        t.Columns.Add("Umsatz", GetType(Double))
        t.Columns.Add("Intern")
        ' The quotes inside "Alpha "Nord"" test that CSV doubles them inside a quoted field.
        t.Rows.Add(1, "Alpha ""Nord""", 1250.5, "x")
        t.Rows.Add(2, "Beta", 980.0, "y")
        Dim grid As New GridControl With {.DataSource = t}
        Dim view = CType(grid.MainView, GridView)
        view.Columns("Umsatz").DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        view.Columns("Umsatz").DisplayFormat.FormatString = "n2"
        view.Columns("Name").Caption = "Kunde"
        ' Moving Name to index 0 puts Kunde first, ahead of Nr; Intern, hidden, is left out.
        view.Columns("Name").VisibleIndex = 0
        view.Columns("Intern").Visible = False
        Return grid
    End Function

    <Fact>
    Public Sub CsvHoldsTheVisibleColumnsAsShown()
        ' A fresh GUID name per run keeps runs from reading each other's files.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        Reports.Export.ExportToExcel(ShownGrid(), file, False)
        Dim lines = IO.File.ReadAllLines(file)
        ' The first line may begin with a byte order mark, which is stripped before comparing;
        ' each field ends with ";".
        Assert.Equal("""Kunde"";""Nr"";""Umsatz"";", lines(0).TrimStart(ChrW(&HFEFF)))
        ' Text is quoted, numbers are not; 1250.5 with "n2" gives 1.250,50, with a point grouping
        ' thousands and a comma before the decimals.
        Assert.Equal("""Alpha """"Nord"""""";1;1.250,50;", lines(1))
    End Sub

    <Theory>
    <InlineData(".xlsx")>
    <InlineData(".xls")>
    Public Sub WorkbooksHoldTheVisibleColumnsAndRowsWithTheirGroups(extension As String)
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        Dim grid = ShownGrid()
        ' Grouping by Nr removes Nr from the data columns and adds a row "Nr: n" above each group.
        CType(grid.MainView, GridView).Columns("Nr").GroupIndex = 0
        Reports.Export.ExportToExcel(grid, file, False)
        Using fs = IO.File.OpenRead(file)
            Dim sheet = WorkbookFactory.Create(fs).GetSheetAt(0)
            Assert.Equal({"Kunde", "Umsatz"}, Enumerable.Range(0, 2).Select(Function(c) sheet.GetRow(0).GetCell(c).StringCellValue).ToArray())
            Assert.Equal("Nr: 2", sheet.GetRow(3).GetCell(0).StringCellValue)
            Assert.Equal("Beta", sheet.GetRow(4).GetCell(0).StringCellValue)
            Assert.Equal(980.0, sheet.GetRow(4).GetCell(1).NumericCellValue)
            ' Header, "Nr: 1", Alpha, "Nr: 2", Beta: five rows, the last at index 4.
            Assert.Equal(4, sheet.LastRowNum)
        End Using
    End Sub
End Class
