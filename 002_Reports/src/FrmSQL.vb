' Builds SQL for a report: the table list comes from the DBTables section of dbfields.cfg under
' the report engine's config path, the selected table's fields fill lvFelder, and double-clicks
' insert table and field names into tbSQL. Execute checks the translated SQL through the report
' engine and opens a report window for the typed text. A DevExpress query builder serves as a
' visual editor. Its query is kept as XML without the connection element in L_VisualQueryXML, and
' its generated SQL in L_VisualQueryResult, which shows whether tbSQL still holds unedited
' generated SQL. Plain SQL and visual query XML can each be saved to and loaded from files.
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.UI.Sql
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Services
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Reports.ReportForms
Imports System.Xml.Linq
Imports CyveDex

Public Class FrmSQL
    ''' <summary>
    ''' XML-Query
    ''' </summary>
    Dim L_VisualQueryXML As String = ""

    ''' <summary>
    ''' SQL-Translation of XML-Query
    ''' </summary>
    Dim L_VisualQueryResult As String = ""

    ''' <summary>
    ''' Set once by the constructor. Every handler reads it for the config path, SQL translation and
    ''' checking, connection parameters and field texts, so it must not be Nothing.
    ''' </summary>
    Private m_ReportEngine As Classes.CReportEngine
    ''' <summary>
    ''' Filled by GetCFG in Load only. The table selection handler reads its sections again later
    ''' without reloading the file.
    ''' </summary>
    Private m_DBFields As CyveDex.SWBLCCfgReader = New CyveDex.SWBLCCfgReader(System.Text.Encoding.UTF8)

    ''' <summary>
    ''' Pairs with LoadWindowPositionAndSize in Load.
    ''' </summary>
    Private Sub FrmSQL_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        BRATELIOWindows.SaveWindowPositionAndSize(Me)
    End Sub

    Private Sub FrmSQL_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim strLine As String
        Dim strReturn() As String

        BRATELIOWindows.LoadWindowPositionAndSize(Me)

        ' Tabellen anzeigen
        If CyveDex.SWBLIOFuncs.FileExists(m_ReportEngine.m_CfgConfigPath & "\dbfields.cfg") Then
            If m_DBFields.GetCFG(m_ReportEngine.m_CfgConfigPath & "\dbfields.cfg", False) = True Then
                strLine = ""
                Dim strReadConfig As String = ""
                strReadConfig = m_DBFields.GetSectionText("DBTables", vbCrLf)
                ' The loop ends only because GetNextLine shortens strReadConfig by the line it
                ' returns. Without that, Len would never reach zero.
                Do While (Len(strReadConfig) > 0)
                    strLine = Trim(CyveDex.BRATELIOStringFuncs.GetNextLine(strReadConfig))
                    If strLine <> "" Then
                        strReturn = Split(strLine, "|")
                        Me.lstBTabellen.Items.Add(strReturn(LBound(strReturn)))
                    End If
                Loop
            End If
        End If

        ' Without visual editor support, all three visual query buttons are hidden, so
        ' L_VisualQueryXML stays empty unless set elsewhere.
        If m_ReportEngine.CanUseVisualEditor() = False Then
            btnVisualEditor.Visible = False
            btnSaveVQuery.Visible = False
            btnLoadVQuery.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The engine is stored before InitializeComponent, so it is available by the time Load runs.
    ''' </summary>
    Public Sub New(re As Classes.CReportEngine)
        m_ReportEngine = re
        ' Dieser Aufruf ist für den Designer erforderlich.

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_36", "Libs")
        Me.BtnCancel.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_31", "Libs")
        Me.btnExecuteSQL.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_38", "Libs")
        Me.btnSave.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_48", "Libs")
        Me.btnLoad.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_49", "Libs")
        Me.lbMeta.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_36", "Libs")
        Me.lbTabellen.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_42", "Libs")
        Me.lbFelder.Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_43", "Libs")

        Me.lvFelder.Columns(0).Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_44", "Libs")
        Me.lvFelder.Columns(1).Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_45", "Libs")
        Me.lvFelder.Columns(2).Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_46", "Libs")
        Me.lvFelder.Columns(3).Text = BRATELIOTranslation.SWBLFMT0("ReportEngine_47", "Libs")

        ' Only the name is set here. The visual editor handlers replace the connection parameters
        ' each time they run.
        Me.SqlDataSource1.ConnectionName = "IDV-Tracker"
        Me.richEditControl1.Options.Search.RegExResultMaxGuaranteedLength = 500
        ' The custom highlighter replaces the default syntax highlight service and is bound to
        ' this control's document.
        Me.richEditControl1.ReplaceService(Of ISyntaxHighlightService)(New CustomSyntaxHighlightService(Me.richEditControl1.Document))
        Me.richEditControl1.ActiveViewType = RichEditViewType.Draft
        ' The 80-inch page width keeps long SQL lines from wrapping in draft view.
        Me.richEditControl1.Document.Sections.Item(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(80)
        Me.richEditControl1.Document.DefaultCharacterProperties.FontName = "Courier New"

    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnExecuteSQL_Click(sender As Object, e As EventArgs) Handles btnExecuteSQL.Click
        Dim rpt As Reports.Classes.Report

        Dim err = ""

        ' The check runs on the translated text, while the Report below receives tbSQL.Text as
        ' typed. When the check fails, err holds the message shown and no report opens.
        If m_ReportEngine.CheckSQLValidity(m_ReportEngine.TranslateSQL(Me.tbSQL.Text), err) = False Then
            CyveDex.BRATELIODialogs.ErrMsgBox(err, Nothing, True)
            Exit Sub
        End If

        Try
            rpt = New Classes.Report(BRATELIOTranslation.SWBLFMT0("ReportEngine_36", "Libs"), 0, Me.tbSQL.Text, m_ReportEngine)
            ' The connection is opened before the report form is shown. Any exception from
            ' building the report, opening the connection or creating the form ends in the message
            ' box instead of a window.
            m_ReportEngine.OpenConnection()
            ReportForms.FrmReports.GetForm(m_ReportEngine, rpt).Show()
        Catch ex As Exception
            BRATELIODialogs.ErrMsgBox(ex.Message, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rescans DBTables for the line whose first part equals the selected name, sets the
    ''' description from its second part, then loads that table's own section and lists one row per
    ''' non-blank line.
    ''' </summary>
    Private Sub lstBTabellen_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstBTabellen.SelectedIndexChanged
        Dim strLine As String
        Dim strReturn() As String

        strLine = ""

        Dim strReadConfig As String = ""
        strReadConfig = m_DBFields.GetSectionText("DBTables", vbCrLf)
        Do While (Len(strReadConfig) > 0)
            strLine = Trim(CyveDex.BRATELIOStringFuncs.GetNextLine(strReadConfig))
            If strLine <> "" Then
                strReturn = Split(strLine, "|")
                If strReturn(LBound(strReturn)) = Me.lstBTabellen.SelectedItem Then
                    ' A line with only a table name has no description, so the label is cleared
                    ' rather than left showing the previous table's text.
                    If LBound(strReturn) <> UBound(strReturn) Then
                        Me.lblDescription.Text = strReturn(LBound(strReturn) + 1)
                    Else
                        Me.lblDescription.Text = ""
                    End If
                    Me.lvFelder.Items.Clear()
                    ' GetSection switches the reader to the section named after the table.
                    ' GetSectionCount and GetSectionLine then refer to it, counted from 1.
                    m_DBFields.GetSection(strReturn(LBound(strReturn)))
                    ' An empty or missing section leaves the field list cleared.
                    If m_DBFields.GetSectionCount <= 0 Then Exit Sub
                    ' Sorting belongs to the ListView, not the column, so each pass sets the same
                    ' property. Setting it to None keeps rows in file order until a header is
                    ' clicked.
                    For i = 0 To Me.lvFelder.Columns.Count - 1
                        Me.lvFelder.Columns(i).ListView.Sorting = Windows.Forms.SortOrder.None
                    Next

                    For j = 1 To m_DBFields.GetSectionCount
                        If Trim(m_DBFields.GetSectionLine(j)) <> "" Then
                            ' A field line "Id|int|Key" gives the row Id, GetDBFieldText("Id"),
                            ' int, Key. Missing parts simply leave later columns empty.
                            Dim temp() As String = Split(m_DBFields.GetSectionLine(j), "|")
                            Dim Arr As Windows.Forms.ListViewItem
                            Arr = New Windows.Forms.ListViewItem(temp(LBound(temp)))
                            Arr.SubItems.Add(m_ReportEngine.GetDBFieldText(temp(LBound(temp))))
                            If LBound(temp) + 1 <= UBound(temp) Then Arr.SubItems.Add(temp(LBound(temp) + 1))
                            If LBound(temp) + 2 <= UBound(temp) Then Arr.SubItems.Add(temp(LBound(temp) + 2))
                            Me.lvFelder.Items.Add(Arr)
                        End If
                    Next
                    ' Only the first matching DBTables line is used. When nothing matches, the
                    ' previous field list stays.
                    Exit Sub
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' With an empty tbSQL, builds a full statement from whatever fields lvFelder lists. For fields
    ''' Id and Name of table T, the text is "Select", then tab Id, then tab ",Name", each on its own
    ''' line, a blank line and "from T". Otherwise the table name and a space are inserted at the
    ''' caret.
    ''' </summary>
    Private Sub lstBTabellen_DoubleClick(sender As Object, e As EventArgs) Handles lstBTabellen.DoubleClick
        Dim startpos As Integer
        Dim strTable As String

        Try
            strTable = Me.lstBTabellen.SelectedItem
            If Me.tbSQL.Text = "" Then
                Me.tbSQL.Text = "Select " & vbCrLf
                Dim firstLine As Boolean = True

                For Each Item As ListViewItem In Me.lvFelder.Items
                    If firstLine Then
                        firstLine = False
                        Me.tbSQL.Text = Me.tbSQL.Text & vbTab & Item.Text & vbCrLf
                    Else
                        Me.tbSQL.Text = Me.tbSQL.Text & vbTab & "," & Item.Text & vbCrLf
                    End If
                Next
                Me.tbSQL.Text = Me.tbSQL.Text & vbCrLf & "from " & strTable
            Else
                startpos = Me.tbSQL.SelectionStart
                Me.tbSQL.Text = Me.tbSQL.Text.Insert(Me.tbSQL.SelectionStart, strTable & " ")
                ' Assigning Text moves the caret, so it is put back just after the inserted name
                ' and its trailing space.
                Me.tbSQL.SelectionStart = startpos + strTable.Length + 1
                startpos = Me.tbSQL.SelectionStart
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For each selected field, looks back from the caret for the nearest of select, from, where,
    ''' group by and order by in lowercase text. That keyword decides whether a comma is needed, and
    ''' "table.field" plus a line break is inserted.
    ''' </summary>
    Private Sub lvFelder_DoubleClick(sender As Object, e As EventArgs) Handles lvFelder.DoubleClick
        Dim startpos As Integer
        Dim strTable As String

        Try
            strTable = Me.lstBTabellen.SelectedItem
            For Each Item As ListViewItem In Me.lvFelder.SelectedItems
                Dim strFeld = Item.Text
                startpos = Me.tbSQL.SelectionStart
                Dim lc As String = Me.tbSQL.Text.ToLower
                Dim pos As Integer
                Dim ContainsFields = False

                pos = lc.LastIndexOf("select", startpos)
                ' After select, a comma is needed only when ContainsAnyCharacter finds content
                ' between the keyword's end (offset 6) and the caret.
                If pos >= 0 Then ContainsFields = BRATELIOStringFuncs.ContainsAnyCharacter(lc, pos + 6, startpos)
                ' After from or where, the inserted name never gets a comma.
                If lc.LastIndexOf("from", startpos) > pos Then
                    pos = lc.LastIndexOf("from", startpos)
                    ContainsFields = False
                End If
                If lc.LastIndexOf("where", startpos) > pos Then
                    pos = lc.LastIndexOf("where", startpos)
                    ContainsFields = False
                End If
                ' The 8 skips the length of "group by" or "order by" before checking for earlier
                ' fields.
                If lc.LastIndexOf("group by", startpos) > pos Then
                    pos = lc.LastIndexOf("group by", startpos)
                    ContainsFields = BRATELIOStringFuncs.ContainsAnyCharacter(lc, pos + 8, startpos)
                End If
                If lc.LastIndexOf("order by", startpos) > pos Then
                    pos = lc.LastIndexOf("order by", startpos)
                    ContainsFields = BRATELIOStringFuncs.ContainsAnyCharacter(lc, pos + 8, startpos)
                End If

                Me.tbSQL.Text = Me.tbSQL.Text.Insert(Me.tbSQL.SelectionStart, IIf(ContainsFields, ", ", "") + strTable + "." + strFeld + System.Environment.NewLine)
                ' With a comma, the insert adds 3 characters besides table, field and line break
                ' (", " and the dot). Without one, it adds only the dot. For T.Id with a comma, 1
                ' + 2 + 3 + 2 = 8. Each later selected item starts from this caret, so it gets a
                ' comma after select.
                Me.tbSQL.SelectionStart = startpos + strTable.Length + strFeld.Length + IIf(ContainsFields, 3, 1) + System.Environment.NewLine.Length
            Next
        Catch ex As Exception
        End Try
    End Sub


    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strFilename As String = ""
        Dim mSave As New SaveFileDialog
        mSave.RestoreDirectory = True
        mSave.Filter = "SQL (*.sql)|*.sql"
        mSave.DefaultExt = ".sql"
        mSave.FileName = ""
        If mSave.ShowDialog = DialogResult.OK Then
            strFilename = mSave.FileName
            ' Passing False overwrites any existing file.
            Dim writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strFilename, False)
            writer.Write(Me.tbSQL.Text)
            writer.Close()
        End If
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        Dim strFilename As String = ""
        Dim mLoad As New OpenFileDialog
        mLoad.RestoreDirectory = True
        mLoad.Filter = "SQL (*.sql)|*.sql"
        mLoad.DefaultExt = ".sql"
        mLoad.FileName = ""
        If mLoad.ShowDialog = DialogResult.OK Then
            strFilename = mLoad.FileName
            Dim reader As StreamReader = New StreamReader(strFilename)
            ' An empty file leaves tbSQL unchanged.
            If reader.EndOfStream = False Then
                Me.tbSQL.Text = reader.ReadToEnd
            End If
            reader.Close()
        End If
    End Sub

    ''' <summary>
    ''' The first click on any header sorts ascending. Later clicks alternate between descending and
    ''' ascending.
    ''' </summary>
    Private Sub lvFelder_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvFelder.ColumnClick
        If sender.Columns.Item(e.Column).ListView.Sorting <> Windows.Forms.SortOrder.Ascending Then
            sender.Columns.Item(e.Column).ListView.Sorting = Windows.Forms.SortOrder.Ascending
            Exit Sub
        End If

        If sender.Columns.Item(e.Column).ListView.Sorting <> Windows.Forms.SortOrder.Descending Then
            sender.Columns.Item(e.Column).ListView.Sorting = Windows.Forms.SortOrder.Descending
            Exit Sub
        End If

    End Sub

    Private Sub btnVisualEditor_Click(sender As Object, e As EventArgs) Handles btnVisualEditor.Click

        ' The editor opens without asking when tbSQL is empty or still equals the last generated
        ' SQL. Otherwise it opens unless the user answers No, and its result replaces any hand
        ' edits.
        If tbSQL.Text = "" OrElse L_VisualQueryResult = tbSQL.Text OrElse
                CyveDex.BRATELIODialogs.QuestionMsgBox(BRATELIOTranslation.SWBLFMT0("ReportEngine_52", "Libs"), MsgBoxStyle.YesNo, "", MsgBoxResult.Yes) <> MsgBoxResult.No Then

            Dim server As String = ""
            Dim database As String = ""
            Dim user As String = ""
            Dim pwd As String = ""
            m_ReportEngine.GetConnectionParameters(server, database, user, pwd)
            Dim parameters = New DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters(server, database, user, pwd, MsSqlAuthorizationType.SqlServer)

            Try
                ' Restores the previous visual query. XML that fails to parse or load is dropped,
                ' so the builder starts from whatever state the data source is in.
                If L_VisualQueryXML <> "" Then
                    Me.SqlDataSource1.LoadFromXml(XElement.Parse(L_VisualQueryXML))
                End If
            Catch
                L_VisualQueryXML = ""
            End Try

            ' Connection parameters are applied after LoadFromXml because the stored XML no longer
            ' contains a connection.
            Me.SqlDataSource1.ConnectionParameters = parameters
            Me.SqlDataSource1.RebuildResultSchema()
            ' With no query, the builder adds a new one. Otherwise it edits the first query, and
            ' any further queries are ignored.
            If Me.SqlDataSource1.Queries.Count = 0 Then
                SqlDataSourceUIHelper.AddQueryWithQueryBuilder(SqlDataSource1, New QueryBuilderEditQueryContext(), AddressOf CreateQueryBuilderRunner)
            Else
                SqlDataSourceUIHelper.EditQueryWithQueryBuilder(SqlDataSource1.Queries(0), New QueryBuilderEditQueryContext(), AddressOf CreateQueryBuilderRunner)
            End If

            If Me.SqlDataSource1.Queries.Count > 0 Then
                Dim xml As String = Me.SqlDataSource1.SaveToXml().ToString()
                ' The Connection element is cut out, so the saved XML holds only the query. The
                ' cut depends on SaveToXml writing it with a leading space and a closing tag
                ' followed by a line break. If either is not found, the previous XML and SQL stay as they
                ' were.
                Dim p1 = InStr(xml, " <Connection Name=")
                If p1 > 0 Then
                    Dim p2 = InStr(p1, xml, "</Connection>" + Environment.NewLine)
                    If p2 > 0 Then
                        L_VisualQueryXML = Strings.Left(xml, p1 - 1) + Mid(xml, p2 + Len("</Connection>" + Environment.NewLine))
                        ' Only a SelectQuery is turned into SQL text. Storing the same string in
                        ' L_VisualQueryResult lets the next open skip the confirmation.
                        Dim query = TryCast(SqlDataSource1.Queries(0), SelectQuery)

                        If Not query Is Nothing Then
                            L_VisualQueryResult = CyveDex.BRATELIOStringFuncs.SQLDataSourceToSQL((query.GetSql(SqlDataSource1.Connection.GetDBSchema())))
                            Me.tbSQL.Text = L_VisualQueryResult

                        End If
                    End If
                End If
                ' Saving is enabled whenever a query exists, even if the connection cut above did
                ' not change L_VisualQueryXML.
                btnSaveVQuery.Enabled = True
            Else
                btnSaveVQuery.Enabled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Passed to both builder helper calls, which use it to get the runner that shows the builder
    ''' for the given schema, connection and context.
    ''' </summary>
    Private Function CreateQueryBuilderRunner(ByVal dbSchema As DevExpress.DataAccess.Sql.DBSchema, ByVal sqlDataConnection As DevExpress.DataAccess.Sql.SqlDataConnection, ByVal context As QueryBuilderEditQueryContext) As QueryBuilderRunner
        Return New MyQueryBuilderRunner(dbSchema, sqlDataConnection, context)
    End Function

    Private Sub btnSaveVQuery_Click(sender As Object, e As EventArgs) Handles btnSaveVQuery.Click
        Dim strFilename As String = ""
        Dim mSave As New SaveFileDialog
        mSave.RestoreDirectory = True
        mSave.Filter = "VQXML (*.vquery.xml)|*.vquery.xml"
        mSave.DefaultExt = ".vquery.xml"
        mSave.FileName = ""
        If mSave.ShowDialog = DialogResult.OK Then
            strFilename = mSave.FileName
            Dim writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strFilename, False)
            ' Writes the connection-free XML, so the file holds no server or login data. Before
            ' any visual query exists, this is an empty string.
            writer.Write(L_VisualQueryXML)
            writer.Close()
        End If
    End Sub

    Private Sub btnLoadVQuery_Click(sender As Object, e As EventArgs) Handles btnLoadVQuery.Click
        Dim strFilename As String = ""
        Dim mLoad As New OpenFileDialog
        mLoad.RestoreDirectory = True
        mLoad.Filter = "VQXML (*.vquery.xml)|*.vquery.xml"
        mLoad.DefaultExt = ".vquery.xml"
        mLoad.FileName = ""
        If mLoad.ShowDialog = DialogResult.OK Then
            strFilename = mLoad.FileName
            Dim reader As StreamReader = New StreamReader(strFilename)
            ' An empty file keeps the previous XML.
            If reader.EndOfStream = False Then
                L_VisualQueryXML = reader.ReadToEnd
            End If
            reader.Close()
            Dim server As String = ""
            Dim database As String = ""
            Dim user As String = ""
            Dim pwd As String = ""
            m_ReportEngine.GetConnectionParameters(server, database, user, pwd)
            Dim parameters = New DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters(server, database, user, pwd, MsSqlAuthorizationType.SqlServer)
            Try
                If L_VisualQueryXML <> "" Then
                    ' The loaded XML has no connection, so the engine's current parameters are
                    ' applied right after it. A file with no queries makes Queries(0) throw, and
                    ' the catch then clears the XML.
                    Me.SqlDataSource1.LoadFromXml(XElement.Parse(L_VisualQueryXML))
                    Me.SqlDataSource1.ConnectionParameters = parameters

                    Me.SqlDataSource1.RebuildResultSchema()

                    Dim query = TryCast(SqlDataSource1.Queries(0), SelectQuery)

                    If Not query Is Nothing Then
                        L_VisualQueryResult = CyveDex.BRATELIOStringFuncs.SQLDataSourceToSQL((query.GetSql(SqlDataSource1.Connection.GetDBSchema())))
                        ' The generated SQL replaces tbSQL without the confirmation the visual
                        ' editor asks for.
                        Me.tbSQL.Text = L_VisualQueryResult

                    End If

                End If
            Catch
                L_VisualQueryXML = ""
            End Try
        End If
    End Sub

End Class
