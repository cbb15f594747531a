' Exports a DevExpress grid to a file chosen by the caller or through a save dialog, dispatching
' on the file extension. Files ending in .xlsx and .xls use the grid's own export, and anything
' else goes through ExportGridToCSV. The CSV path writes visible columns in on-screen order with
' the globally configured separator and UTF-8 encoding. It reports failure by return value, so the
' caller only logs it.
Imports System.Windows.Forms

Module Export

    ''' <summary>
    ''' When no file name is given, a save dialog opens in defaultPath, or in an Exports folder
    ''' under the common app data path, creating that folder first; cancelling leaves fname empty
    ''' and nothing is exported.
    ''' </summary>
    Public Sub ExportToExcel(gridCont As DevExpress.XtraGrid.GridControl, Optional fname As String = "", Optional showMsgBox As Boolean = True, Optional defaultPath As String = "")

        If fname = "" Then
            Dim dia As New SaveFileDialog

            If defaultPath = "" Then
                defaultPath = IO.Path.Combine(Application.CommonAppDataPath, "Exports")
            End If

            CyveDex.SWBLIOFuncs.MkFullDir(defaultPath)
            dia.InitialDirectory = IO.Path.Combine(defaultPath)
            dia.RestoreDirectory = True
            dia.Filter = "CSV  (*.csv)|*.csv|Excel  (*.xlsx)|*.xlsx|Excel  (*.xls)|*.xls"
            dia.DefaultExt = ".csv"
            If dia.ShowDialog() = DialogResult.OK Then
                fname = dia.FileName
            End If
        End If


        If Len(fname) > 0 Then
            ' The target folder is created so that exports into a not-yet-existing directory
            ' succeed.
            CyveDex.SWBLIOFuncs.MkFullDir(CyveDex.SWBLIOFuncs.GetFilePath(fname))

            If UCase(GetExtension(fname)) = ".XLSX" Then
                gridCont.ExportToXlsx(fname)
                If showMsgBox Then
                    CyveDex.BRATELIODialogs.InfoBox(CyveDex.BRATELIOTranslation.SWBLFMT0("ReportEngine_18", "Libs"), "", True, False)
                End If
            ElseIf UCase(GetExtension(fname)) = ".XLS" Then
                gridCont.ExportToXls(fname)
                If showMsgBox Then
                    CyveDex.BRATELIODialogs.InfoBox(CyveDex.BRATELIOTranslation.SWBLFMT0("ReportEngine_18", "Libs"), "", True, False)
                End If
            Else
                ' Any extension other than .xlsx or .xls, including none, is written as CSV; the
                ' cast assumes the grid's main view is a GridView.
                Dim gridView = DirectCast(gridCont.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                If ExportGridToCSV(gridView, fname) Then
                    If showMsgBox Then
                        CyveDex.BRATELIODialogs.InfoBox(CyveDex.BRATELIOTranslation.SWBLFMT0("ReportEngine_19", "Libs"), "", True, False)
                    End If
                Else
                    CyveDex.BRATELIODebug.BRATELIODebugPrint(CyveDex.BRATELIODebug.DebType.tToFileOnly, CyveDex.BRATELIOTranslation.SWBLFMT0("ReportEngine_20", "Libs"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole CSV in memory and writes it at once; any exception shows a translated
    ''' message box and returns False, so ExportToExcel logs instead of showing its success box.
    ''' </summary>
    Public Function ExportGridToCSV(ByRef dataGrid As DevExpress.XtraGrid.Views.Grid.GridView, filename As String) As Boolean
        Dim csv As System.Text.StringBuilder
        Dim colList As SortedDictionary(Of Integer, DevExpress.XtraGrid.Columns.GridColumn)

        Try

            ExportGridToCSV = True

            csv = New System.Text.StringBuilder(1048576)


            ' Columns are keyed by VisibleIndex, so the SortedDictionary yields them in on-screen
            ' order. A second column with the same index gets index+1000 and so sorts after all
            ' others; a third is dropped.
            colList = New SortedDictionary(Of Integer, DevExpress.XtraGrid.Columns.GridColumn)
            For Each c As DevExpress.XtraGrid.Columns.GridColumn In dataGrid.Columns
                If c.Visible = True Then
                    If colList.ContainsKey(c.VisibleIndex) Then
                        If Not colList.ContainsKey(c.VisibleIndex + 1000) Then
                            colList.Add(c.VisibleIndex + 1000, c)
                        End If
                    Else
                        colList.Add(c.VisibleIndex, c)
                    End If
                End If
            Next

            For Each col In colList
                Dim c As DevExpress.XtraGrid.Columns.GridColumn = col.Value
                ' Header cells use the caption, or the field name when the caption is empty,
                ' always quoted and each followed by the separator, so every line ends with a
                ' trailing separator.
                If c.Caption <> "" Then
                    csv.Append("""" + c.Caption + """" + CyveDex.BRATELIOGlobals.G_CSVSeparator)
                Else
                    csv.Append("""" + c.FieldName + """" + CyveDex.BRATELIOGlobals.G_CSVSeparator)
                End If
            Next

            csv.Append(Environment.NewLine)

            For i As Integer = 0 To dataGrid.RowCount - 1
                Dim row As Object = dataGrid.GetRow(i)
                For Each col In colList
                    Dim c As DevExpress.XtraGrid.Columns.GridColumn = col.Value

                    Dim value As String
                    If Not Convert.IsDBNull(dataGrid.GetRowCellDisplayText(i, c.FieldName)) Then
                        value = dataGrid.GetRowCellDisplayText(i, c.FieldName).ToString
                    Else
                        value = ""
                    End If

                    ' Line breaks are flattened so each grid row stays on one CSV line: CrLf
                    ' becomes the literal text \n, and remaining line feeds become spaces.
                    value = value.Replace(vbCrLf, "\n")
                    value = value.Replace(Chr(10), " ")
                    value = value.Replace(Chr(14), " ")

                    ' Quotes are doubled before the check below, so any value that had a quote
                    ' ends up quoted.
                    value = value.Replace("""", """""")

                    ' Values are quoted only when they contain the separator or a quote; for
                    ' example, with separator ";" the text a;b is written as "a;b".
                    If value.Contains(CyveDex.BRATELIOGlobals.G_CSVSeparator) Or value.Contains("""") Then
                        csv.Append("""" + value + """" + CyveDex.BRATELIOGlobals.G_CSVSeparator)
                    Else
                        csv.Append(value + CyveDex.BRATELIOGlobals.G_CSVSeparator)
                    End If

                Next
                csv.Append(Environment.NewLine)

            Next

            ' WriteLine adds one more line break after the last row's own.
            Dim sw As New System.IO.StreamWriter(filename, False, System.Text.Encoding.UTF8)

            sw.WriteLine(csv.ToString)
            sw.Close()

        Catch ex As Exception
            ExportGridToCSV = False
            MessageBox.Show(CyveDex.BRATELIOTranslation.SWBLFMT1("ReportEngine_21", ex.Message, "Libs"))
        End Try
    End Function

End Module
