Imports DevExpress.Utils.Drawing
Imports System.IO

Namespace Modules
''' <summary>
''' Members of a VB module are shared and callable without qualification. Several of them read or
''' write project-wide state: the G_Von and G_Bis date range, the GBasisData connection and the
''' m_CancelAction flag on G_RE.m_HelpClass.
''' </summary>
Module Helper
    ''' <summary>
    ''' Report database that FillUpSelTable truncates and refills. It must be assigned before
    ''' FillUpSelTable is called, because that method uses it without a check.
    ''' </summary>
    Public GBasisDataReport As Daten.LocalDb


    ''' <summary>
    ''' Returns a boxed Boolean. True needs both the key lookup and the CStr conversion to succeed,
    ''' so an existing entry that cannot be turned into a string also yields False.
    ''' </summary>
    Public Function CollectionValueExists(ByVal c As Collection, ByVal v As String) As Object
        On Error GoTo gle
        Dim x = CStr(c.Item(v))
        Return True
gle:
        Return False
    End Function

    ''' <summary>
    ''' Resets the identity seed of sTable to the current maximum of sFeld. With an increment of 1,
    ''' the next inserted row then gets max plus one.
    ''' </summary>
    Public Sub SetzeAutowertZurueck(ByVal sFeld As String, ByVal sTable As String)
        Dim MaxAutowert As String

        Dim dataTable1 As New System.Data.DataTable

        ' MAX over an empty table returns a single row holding NULL, and NULL becomes an empty
        ' string through ToString. That case is mapped to "1" below.
        dataTable1.Load(GBasisData.ExecuteQueryReader("Select MAX(" & sFeld & ") From " & sTable & ";", "", "", False))
        If dataTable1.Rows(0).ItemArray(0).ToString = "" Then
            MaxAutowert = "1"
        Else
            MaxAutowert = dataTable1.Rows(0).ItemArray(0).ToString
        End If
        ' Runs on GBasisData, the main connection, not on the report database.
        GBasisData.ExecuteCommandNonQuery("DBCC CHECKIDENT ('" & sTable & "', RESEED, " & MaxAutowert & ")")
    End Sub


    ''' <summary>
    ''' Unlike CollectionValueExists, no conversion is done, so any stored object, including
    ''' Nothing, counts as present.
    ''' </summary>
    Public Function CollectionObjectExists(ByVal c As Collection, ByVal v As String) As Object
        On Error GoTo gle
        Dim x = c.Item(v)
        Return True
gle:
        Return False
    End Function

    ''' <summary>
    ''' Late-bound variant: any object with an Item member taking a string key works, and any
    ''' failure, including a missing Item member, returns False.
    ''' </summary>
    Public Function CollectionObjectExistsEx(ByVal c As Object, ByVal v As String) As Object
        On Error GoTo gle
        Dim x = c.Item(v)
        Return True
gle:
        Return False
    End Function

    ''' <summary>
    ''' Copies values from a grid view into the report table repTabName. The table is truncated
    ''' first, rows are collected in a DataTable with the table's schema, and that DataTable is
    ''' bulk-inserted at the end. The return value is a counter whose meaning depends on the branch
    ''' taken, not the number of rows written.
    ''' </summary>
    Public Function FillUpSelTable(ByVal repTabName As String, ByVal feldName As String, ByRef lbox As DevExpress.XtraGrid.Views.Grid.GridView, Optional ByVal feldname2 As String = "", Optional ByVal feldname3 As String = "", Optional ByVal mustbeselected As Boolean = False, Optional ByVal fillifnotenabled As Boolean = True) As Long
        'tags greifen nicht!!!
        Dim rValue As Long = 0
        Dim repDB = GBasisDataReport

        Dim cnt As Long = 0

        ' The truncate runs before the enabled check. A disabled grid with fillifnotenabled False
        ' therefore leaves the table empty and returns 0.
        repDB.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo]." & repTabName, "", "")


        If Not fillifnotenabled And Not lbox.GridControl.Enabled Then
            Return rValue

        End If

        '<---------------------------------
        '<- neue Daten zuwerfen, sofern vorhanden
        '---------------------------------
        Using shTab = repDB.GetSchemaDataTable("Select * From " & repTabName)
            ' Rows are only collected for a multi-select grid that has rows. In every other case
            ' shTab stays empty, and the insert below writes nothing.
            If lbox.RowCount > 0 And lbox.IsMultiSelect Then
                ' With an active filter, each row the view currently shows is copied, whether or
                ' not it is selected.
                If lbox.ActiveFilterString <> "" Then
                    For i As Integer = 0 To lbox.RowCount - 1
                        With shTab
                            Dim tRow = shTab.newrow
                            If i < 0 Then
                                GoTo NeuText
                            End If
                            Dim tRow1 = lbox.GetDataRow(i)
                            Try

                                ' Source values are taken by column position 0 to 2, so the data
                                ' source's first columns must line up with feldName, feldname2 and
                                ' feldname3. An empty second or third value leaves that target
                                ' column at its default.
                                tRow(feldName) = tRow1.ItemArray(0)
                                If feldname2 <> "" AndAlso tRow1.ItemArray(1) <> "" Then
                                    tRow(feldname2) = tRow1.ItemArray(1)
                                End If
                                If feldname3 <> "" AndAlso tRow1.ItemArray(2) <> "" Then
                                    tRow(feldname3) = tRow1.ItemArray(2)
                                End If
                                shTab.rows.add(tRow)

                            Catch ex As Exception
                                ' A duplicate-key error, recognised by the word "eindeutig" in the
                                ' message, jumps to NeuText. Any other error also falls through to
                                ' the same place, so in both cases the row is skipped and the loop
                                ' goes on.
                                If ex.Message.ToLower.Contains("eindeutig") Then
GoTo_DoubleEntry:
                                    GoTo NeuText
                                End If

                            End Try


                        End With

NeuText:
                        ' Counts every visited row, including rows that were skipped because of an
                        ' error.
                        cnt += 1
                    Next

                Else
                    'Liste aller msv
                    If lbox.SelectedRowsCount = 0 And Not mustbeselected Then
                        ' No filter and no selection: the whole data source is used through a
                        ' late-bound ToTable call. Here columns are picked by name, not by
                        ' position.
                        Dim lwtips As DataTable = CType(lbox.DataSource, Object).totable
                        Dim dv As DataView = New DataView(lwtips)
                        Dim v2 As DataTable
                        If feldname2 <> "" Then
                            If feldname3 <> "" Then
                                ' ToTable(True, ...) keeps only distinct combinations of the named
                                ' columns. For example, the source rows (A,1), (A,1) and (B,2)
                                ' give two rows.
                                v2 = dv.ToTable(True, feldName, feldname2, feldname3)
                            Else
                                v2 = dv.ToTable(True, feldName, feldname2)

                            End If
                        Else
                            v2 = dv.ToTable(True, feldName)

                        End If

                        ' This branch never increments cnt, so the function returns 0 here even
                        ' when rows are written.
                        For Each v3 As DataRow In v2.Rows
                            Dim tRow = shTab.newrow
                            Try
                                With shTab
                                    tRow(feldName) = v3(0)
                                    If feldname2 <> "" AndAlso v3(1) <> "" Then
                                        tRow(feldname2) = v3(1)
                                    End If
                                    If feldname3 <> "" AndAlso v3(2) <> "" Then
                                        tRow(feldname3) = v3(2)
                                    End If


                                    .Rows.Add(tRow)

                                End With
                            Catch ex As Exception
                                If ex.Message.ToLower.Contains("eindeutig") Then
                                End If

                            End Try
                            ' The shared cancel flag stops collecting further rows. The rows
                            ' already added are still inserted after the loop.
                            If G_RE.m_HelpClass.m_CancelAction Then
                                Exit For
                            End If
                        Next

                    ElseIf lbox.SelectedRowsCount = 0 And Not mustbeselected Then
                        '--------------------------------------
                        '<- neue Daten zuwerfen, sofern vorhanden
                        '---------------------------------------
                        For i As Integer = 0 To lbox.RowCount - 1
                            With shTab
                                Dim tRow = shTab.newrow
                                If i < 0 Then
                                    GoTo NeuText2
                                End If
                                Dim tRow1 = lbox.GetDataRow(i)
                                Try

                                    tRow(feldName) = tRow1.ItemArray(0)
                                    If feldname2 <> "" AndAlso tRow1.ItemArray(1) <> "" Then
                                        tRow(feldname2) = tRow1.ItemArray(1)
                                    End If
                                    If feldname3 <> "" AndAlso tRow1.ItemArray(2) <> "" Then
                                        tRow(feldname3) = tRow1.ItemArray(2)
                                    End If
                                    shTab.rows.add(tRow)

                                Catch ex As Exception
                                    If ex.Message.ToLower.Contains("eindeutig") Then
GoTo_DoubleEntry2:
                                        GoTo NeuText2
                                    End If

                                End Try


                            End With

NeuText2:
                            cnt += 1
                        Next

                    Else
                        '--------------------------------------
                        '<- neue Daten zuwerfen, sofern vorhanden
                        '---------------------------------------
                        With shTab

                            ' Rows are copied by their row handles. Negative handles are skipped.
                            ' Columns 2 and 3 are copied even when empty, and every error silently
                            ' drops that row.
                            For Each row As Integer In lbox.GetSelectedRows
                                Dim tRow = .newrow
                                If row >= 0 Then

                                    Try
                                        Dim tRow1 As DataRowView = CType(lbox.GetRow(row), DataRowView)

                                        tRow(feldName) = tRow1.Row.ItemArray(0)
                                        If feldname2 <> "" Then
                                            tRow(feldname2) = tRow1.Row.ItemArray(1)
                                        End If
                                        If feldname3 <> "" Then
                                            tRow(feldname3) = tRow1.Row.ItemArray(2)
                                        End If
                                        .Rows.Add(tRow)
                                    Catch

                                    End Try
                                End If

                            Next
                        End With
                        ' Incremented once after the loop, so this branch returns 1 however many
                        ' rows were selected.
                        cnt += 1

                    End If
c_kl:

                End If


            End If

            ' Runs for every path that reaches this point, including an empty shTab.
            repDB.InsertDataTableToSQlTable(shTab, repTabName)
        End Using


cp:
        Return cnt
    End Function

    ''' <summary>
    ''' The browser document only serves as a factory for a detached element. Setting its InnerHtml
    ''' and reading InnerText lets the browser drop the tags and decode the entities. Any exception
    ''' returns an empty string.
    ''' </summary>
    Public Function HtmlToText2(ByVal shtml As String) As String
        ' Uses the WebBrowser1 control on the main form, so the main form must exist when this is
        ' called.
        Dim frm = WelneVio.Forms.RibbonMainForm1.GetMainForm
        frm.WebBrowser1.DocumentText = "<html><body>Please enter your name:<br/><input type='text' name='userName'/><br/><a href='http://www.microsoft.com'>continue</a></body></html>"

        Dim doc As HtmlDocument = frm.WebBrowser1.Document
        Dim head As HtmlElement = doc.CreateElement("TH")
        Try
            head.InnerHtml = shtml
            Return head.InnerText
        Catch
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Strips HTML with regular expressions and string replacements alone; no browser is involved.
    ''' </summary>
    Public Function HTMLToText(ByVal HTMLCode As String) As String
        ' Remove new lines since they are not visible in HTML
        HTMLCode = HTMLCode.Replace(vbLf, " ")

        ' Remove tab spaces
        HTMLCode = HTMLCode.Replace(vbTab, " ")

        ' Remove multiple white spaces from HTML
        HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "\s+", " ")

        ' Remove HEAD tag
        HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<head.*?</head>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

        ' Remove any JavaScript
        HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<script.*?</script>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

        ' Replace special characters like &, <, >, " etc.
        Dim sbHTML As New System.Text.StringBuilder(HTMLCode)
        ' Note: There are many more special characters, these are just
        ' most common. You can add new characters in this arrays if needed.
        Dim OldWords() As String = {"&nbsp;", "&amp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}
        Dim NewWords() As String = {" ", "&", """", "<", ">", "Â®", "Â©", "â€¢", "â„¢"}
        ' Entities are replaced in array order, before the tags are stripped.
        Dim i As Integer
        For i = 0 To OldWords.Length - 1
            sbHTML.Replace(OldWords(i), NewWords(i))
        Next
        ' Check if there are line breakers (<p>, <br>)
        ' and replace the HTML tag with new line character
        ' that helps to eaisly distinguish between two lines.
        sbHTML.Replace("<br>", vbCrLf & "<br>")
        ' A CRLF is inserted before br and p tags after whitespace has already been collapsed. The
        ' break therefore survives the tag stripping: "a<br>b" becomes "a", CRLF, "b".
        sbHTML.Replace("<br ", vbCrLf & "<br ")
        sbHTML.Replace("<p ", vbCrLf & "<p ")

        ' Now strips all the HTML tags. The text inside < and > is
        ' considered as a HTML tag. Hence the Regular expression
        ' clears all the instance.
        Return System.Text.RegularExpressions.Regex.Replace(sbHTML.ToString(), "<[^>]*>", "")
    End Function

    ''' <summary>
    ''' Executes a stored SQL statement read from Query_&lt;queryname&gt;.txt in m_CfgStatementPath,
    ''' unless the shared cancel flag is already set.
    ''' </summary>
    Public Sub DoKursReportQuery(ByVal queryname As String, Optional ByVal suchbegriff As String = "")
        Dim sql As String
        If G_RE.m_HelpClass.m_CancelAction Then
            Exit Sub
        End If
        ' The file is read as UTF-8 and passed through Decrypt. Text without the "[C]" prefix is
        ' executed unchanged.
        sql = Decrypt(New StreamReader(System.IO.Path.Combine(m_CfgStatementPath, "Query_" & queryname & ".txt"), System.Text.Encoding.UTF8).ReadToEnd())
        Dim start As DateTime = Now
        GBasisData.ExecuteCommandNonQuery(sql, "", "")

    End Sub


    ''' <summary>
    ''' Zeichen anpassen vermutlich beim kopieren von aus in excel
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Friend Function ZeichensatzAnpassen(input As String) As String
        ' Encodes the text to UTF-8 and converts it to ISO-8859-1 before decoding it again with
        ' ISO-8859-1. Latin-1 characters come back unchanged, and any other character is replaced
        ' by the target encoding's fallback.
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8") ' Ausgangscodepage
        Dim target As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1") ' Zielcodepage
        Dim inputBytes As Byte() = encoding.GetBytes(input)
        Dim convertedBytes As Byte() = System.Text.Encoding.Convert(encoding, target, inputBytes)
        Dim convertedText As String = target.GetString(convertedBytes)
        Return convertedText
    End Function

    ''' <summary>
    ''' Reads the newest row of s_kurs_imports, sets the shared G_Von and G_Bis range from it, and
    ''' returns the import value as text.
    ''' </summary>
    Public Function GetLetzterOSPKursImport() As String
        Dim dataTable1 As New System.Data.DataTable
        Dim LetzterImport As String
        ' The query aliases import as letzterwertvonimpdate. DataTable column lookup is
        ' case-insensitive, so r("LetzterWertvonImpDate") finds it.
        dataTable1.Load(GBasisData.ExecuteQueryReader("select top 1 import as letzterwertvonimpdate, importdatumvon, importdatumbis from s_kurs_imports  order by import desc;", "", ""))
        If dataTable1.Rows.Count > 0 Then

            For Each r As DataRow In dataTable1.Rows
                G_Von = CDate(IIf(IsDBNull(r("importDatumVon")), "1.1.1900", r("importDatumVon")))
                ' Without an explicit end date, G_Bis becomes the day before the import value.
                ' DateSerial drops the time of day.
                G_Bis = CDate(IIf(IsDBNull(r("importDatumBis")), DateSerial(Year(CDate(r("LetzterWertvonImpDate"))), Month(CDate(r("LetzterWertvonImpDate"))), DateAndTime.Day(CDate(r("LetzterWertvonImpDate")))).AddDays(-1), r("importDatumBis")))
                LetzterImport = CStr(IIf(IsDBNull(r("LetzterWertvonImpDate")), "---", r("LetzterWertvonImpDate")))
                Exit For
            Next
        Else
            ' With no import recorded, the range is opened very wide and "---" is returned.
            G_Von = CDate("1.1.1900")
            G_Bis = CDate("31.12.3000")
            LetzterImport = "---"
        End If
        Return LetzterImport
    End Function

    ''' <summary>
    ''' Splits s at delimiter, except inside single-quoted sections. Quotes stay in the parts:
    ''' "a,'b,c',d" with "," gives "a", "'b,c'" and "d".
    ''' </summary>
    Public Function SplitIgnoreStrings(s As String, delimiter As String) As String()
        Dim sA As String() = New String() {}
        If s.Contains("'") Then
            Dim i As Long = 1
            Dim lastfound As Long = 1
            Dim idx As Long = 0
            ' Mid is 1-based, so i and lastfound are 1-based, and the Substring calls subtract 1.
            While i <= Len(s)
                If Mid(s, CInt(i), 1) = "'" Then
                    i += 1
                    While i <= Len(s)
                        If Mid(s, CInt(i), 1) = "'" Then
                            Exit While
                        End If
                        i += 1
                    End While
                ElseIf Mid(s, CInt(i), 1) = delimiter Then
                    ' The array is grown one slot ahead and trimmed by the final ReDim, which
                    ' stores the text after the last delimiter.
                    ReDim Preserve sA(idx + 1)
                    sA(idx) = s.Substring(CInt(lastfound) - 1, CInt(i) - CInt(lastfound))
                    idx += 1
                    lastfound = i + 1
                End If
                i += 1
            End While
            ReDim Preserve sA(idx)
            sA(idx) = s.Substring(CInt(lastfound) - 1, CInt(i) - CInt(lastfound))
        Else
            ' Without quotes, String.Split is used with the first character of delimiter. In the
            ' quote-aware loop the delimiter is compared with single characters, so only
            ' one-character delimiters match there.
            sA = s.Split(CChar(delimiter))
        End If
        Return sA
    End Function
    ''' <summary>
    ''' splites strings,wobei inhalte von klammern ignoriert werden
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="delimiter"></param>
    ''' <returns></returns>
    Public Function SplitIgnoreBracs(s As String, delimiter As String) As String()
        Dim sA As String() = New String() {}
        If s.Contains("(") Then
            Dim i As Long = 1
            Dim lastfound As Long = 1
            Dim idx As Long = 0
            Dim lclbraccnt As Integer
            ' lclbraccnt tracks nesting depth, so "g(h(1,2),3),x" with "," gives "g(h(1,2),3)" and
            ' "x". Only "(" triggers this path; a string with just ")" goes to String.Split.
            While i <= Len(s)
                If Mid(s, CInt(i), 1) = "(" Then
                    i += 1
                    lclbraccnt = 1
                    While i <= Len(s)
                        If Mid(s, CInt(i), 1) = ")" Then
                            lclbraccnt -= 1
                            If lclbraccnt = 0 Then
                                Exit While
                            End If
                            i += 1
                        ElseIf Mid(s, CInt(i), 1) = "(" Then
                            lclbraccnt += 1
                            i += 1
                        Else
                            i += 1
                        End If
                    End While

                ElseIf Mid(s, CInt(i), 1) = delimiter Then
                    ReDim Preserve sA(idx + 1)
                    sA(idx) = s.Substring(CInt(lastfound) - 1, CInt(i) - CInt(lastfound))
                    idx += 1
                    lastfound = i + 1
                End If
                i += 1
            End While
            ReDim Preserve sA(idx)
            sA(idx) = s.Substring(CInt(lastfound) - 1, CInt(i) - CInt(lastfound))
        Else
            sA = s.Split(CChar(delimiter))
        End If
        Return sA
    End Function


    ''' <summary>
    ''' Sets the shared range to a single day. Convert.ToDateTime parses with the current culture.
    ''' </summary>
    Public Sub SetStichtag(ByVal stichtag As String)
        G_Von = Convert.ToDateTime(stichtag)
        G_Bis = Convert.ToDateTime(stichtag)

    End Sub
    ''' <summary>
    ''' Reports whether the installed Excel executable matches a 64-bit byte pattern. It returns
    ''' False when Excel is not registered or when neither pattern is found.
    ''' </summary>
    Public Function IsOffice64Bit() As Boolean

        Dim excelpath As String
        ' Registry.GetValue returns Nothing when the key is absent, so the concatenation yields
        ' just "EXCEL.EXE" and the next line returns False. The Path value must end in a
        ' separator, since the file name is appended directly.
        excelpath = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\excel.exe", "Path", "Key does not exist") & "EXCEL.EXE"
        If excelpath = "EXCEL.EXE" Then Return False 'excel not installed

        ' FileShare.ReadWrite lets the file be opened while other processes hold it open.
        Using br As BinaryReader = New BinaryReader(File.Open(excelpath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim i As Integer = 0
            Do Until i >= br.BaseStream.Length - 5
                Dim byte1 As Byte = br.ReadByte()
                Dim byte2 As Byte = br.ReadByte()
                Dim byte3 As Byte = br.ReadByte()
                Dim byte4 As Byte = br.ReadByte()
                Dim byte5 As Byte = br.ReadByte()
                Dim byte6 As Byte = br.ReadByte()

                ' Each of the six bytes is written in decimal and joined without separators, and
                ' the result is compared with two fixed strings.
                Select Case CStr(byte1) & CStr(byte2) & CStr(byte3) & CStr(byte4) & CStr(byte5) & CStr(byte6)
                    Case "806900761" 'PE header found --> 32 Bit
                        Return False
                    Case "806900100134" 'PE32+ header found --> 64 Bit
                        Return True
                End Select

                i += 1
                ' Seeking back five bytes after reading six moves the window forward by exactly
                ' one byte. That keeps i equal to the window's start offset.
                br.BaseStream.Seek(-5, SeekOrigin.Current)
            Loop
        End Using

        Return False
    End Function
    ''' <summary>
    ''' Only text that starts with "[C]" is decrypted: the part after those three characters goes to
    ''' AES_ECB, and any other text is returned unchanged.
    ''' </summary>
    Public Function Decrypt(ByVal s As String) As String
        If Left(s, 3) <> "[C]" Then
            Return s
        Else
            Return CyveDex.BRATELIOCrypt.AES_ECB(Mid(s, 4), "YOUR-ENCRYPTION-KEY", False)
        End If
    End Function
End Module
End Namespace
