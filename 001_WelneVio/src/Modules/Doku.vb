' Rebuilds KURS_KRS_OBJ_TEXT_KOMP from the BREC-INFO and BREC-INFO-RZ rows of KURS_KRS_OBJ_TEXT_T.
' CreateOSPElementDoku empties the target and walks the sorted source rows, joining the KRS_TEXT
' of consecutive rows that share art, eigt, key, VON and BIS. It turns each joined text from HTML
' into plain text, cleans it with TrimCrlf, and bulk inserts one output row per group at the end.
' The tp marker records the last step reached, so the error handler can log it.
Imports System.Data.SqlClient
Namespace Modules
Module Doku
    Public Sub CreateOSPElementDoku()

        On Error GoTo fehler

        AddLog("START Erzeuge Doku", True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE KURS_KRS_OBJ_TEXT_KOMP", "", "", True, False, True)

        ' Progress marker whose last value goes into the error log; for example, 91 means setting
        ' KRS_OBJ_art failed.
        Dim tp As Long = 10

        Dim nt As String

        Dim dt2 As New DataTable
        ' This query runs right after the TRUNCATE, so dt2 gets the target's columns but no rows
        ' and serves as the output buffer.
        Dim cmd2 As SqlDataReader = GBasisData.ExecuteQueryReader("Select * From KURS_KRS_OBJ_TEXT_KOMP", "", "", False, True, True)
        dt2.Load(cmd2)

        Dim dt1 As New DataTable
        ' The ORDER BY keeps each group's rows adjacent, which the change detection below relies
        ' on. RANG sets the order in which their texts are joined.
        Dim cmd1 As SqlDataReader = GBasisData.ExecuteQueryReader("SELECT * FROM KURS_KRS_OBJ_TEXT_T WHERE KRS_OBJ_ART = 'BREC-INFO   ' OR KRS_OBJ_ART = 'BREC-INFO-RZ' ORDER BY KRS_OBJ_ART, KRS_OBJ_EIGT, KRS_OBJ_KEY, VON, BIS, RANG", "", "", False, True, True)
        dt1.Load(cmd1)

        ' An empty last row differs from every group, so the loop also stores the last group. Load
        ' takes NOT NULL from the table's columns, so they first must allow that row.
        For Each dc As DataColumn In dt1.Columns
            dc.AllowDBNull = True
        Next
        dt1.Rows.Add()
        tp = 20
        Dim VON As String = ""
        Dim BIS As String = ""
        Dim typ As String = ""
        Dim typei As String = ""
        Dim typek As String = ""
        nt = ""

        For Each drTXT1 As DataRow In dt1.Rows
            tp = 30
            ' nt is empty on the first row and also after a group whose joined text was empty. The
            ' keys are then taken from the current row, so that row continues the empty group,
            ' which is never written by itself.
            If nt = "" Then
                tp = 40
                typ = IIf(IsDBNull(drTXT1("KRS_OBJ_art")), "", drTXT1("KRS_OBJ_art").ToString)
                typei = IIf(IsDBNull(drTXT1("KRS_OBJ_eigt")), "", drTXT1("KRS_OBJ_eigt"))
                typek = IIf(IsDBNull(drTXT1("KRS_OBJ_key")), "", drTXT1("KRS_OBJ_key"))
                VON = IIf(IsDBNull(drTXT1("VON")), "01.01.2000", drTXT1("VON"))
                BIS = IIf(IsDBNull(drTXT1("BIS")), "31.12.3000", drTXT1("BIS"))
            End If
            tp = 50
            ' Null VON and BIS get the same fallback dates as above, so a null and that literal
            ' date compare as equal.
            If (IIf(IsDBNull(drTXT1("KRS_OBJ_art")), "", drTXT1("KRS_OBJ_art")) <> typ Or
            IIf(IsDBNull(drTXT1("KRS_OBJ_eigt")), "", drTXT1("KRS_OBJ_eigt")) <> typei Or
            IIf(IsDBNull(drTXT1("KRS_OBJ_key")), "", drTXT1("KRS_OBJ_key")) <> typek Or
                (CStr(IIf(IsDBNull(drTXT1("VON")), "01.01.2000", drTXT1("VON"))) <> VON) Or
                (CStr(IIf(IsDBNull(drTXT1("BIS")), "31.12.3000", drTXT1("BIS"))) <> BIS)) Then

                tp = 60
                If nt <> "" Then
                    tp = 70
                    Dim drnew As DataRow
                    drnew = dt2.Rows.Add()
                    tp = 80
                    ' Puts a <br> before each closing cell tag before HTMLToText, turns "ÂÂ" into
                    ' a space and trims the ends. One non-overlapping pass then turns each three
                    ' CRLFs into two, so four line breaks become three.
                    drnew("KRS_TEXT") = Replace(TrimCrlf(Replace(Helper.HTMLToText(Replace(nt, "</td>", "<br></td>")), "ÂÂ", " ")), vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
                    tp = 90
                    drnew("KRS_OBJ_art") = typ
                    tp = 91
                    drnew("KRS_OBJ_eigt") = typei
                    tp = 92
                    drnew("KRS_OBJ_key") = typek
                    tp = 93
                    drnew("VON") = VON
                    tp = 94
                    drnew("BIS") = BIS
                    tp = 95
                    tp = 96
                End If
                tp = 100
                nt = IIf(IsDBNull(drTXT1("KRS_TEXT")), "", drTXT1("KRS_TEXT"))
                typ = IIf(IsDBNull(drTXT1("KRS_OBJ_art")), "", drTXT1("KRS_OBJ_art"))
                typei = IIf(IsDBNull(drTXT1("KRS_OBJ_eigt")), "", drTXT1("KRS_OBJ_eigt"))
                typek = IIf(IsDBNull(drTXT1("KRS_OBJ_key")), "", drTXT1("KRS_OBJ_key"))
                VON = IIf(IsDBNull(drTXT1("VON")), "01.01.2000", drTXT1("VON"))
                BIS = IIf(IsDBNull(drTXT1("BIS")), "31.12.3000", drTXT1("BIS"))
                tp = 110
            Else
                tp = 120
                ' Further rows of the group continue its text.
                nt &= IIf(IsDBNull(drTXT1("KRS_TEXT")), "", drTXT1("KRS_TEXT"))
                tp = 130
            End If
            tp = 140
            tp = 150
        Next

        GBasisData.InsertDataTableToSQlTable(dt2, "KURS_KRS_OBJ_TEXT_KOMP")
        dt2.Clear()
        dt1.Clear()
        dt2 = Nothing

        If Not cmd2 Is Nothing Then cmd2.Close()
        If Not cmd1 Is Nothing Then cmd1.Close()

        tp = 160

        AddLog("ENDE Erzeuge Doku", True)

        Exit Sub
' Logs the marker and the error text. Resume Next then continues after the failing statement, so
' one bad row does not stop the run.
fehler:
        AddLog("Fehler in CreateOSPElementDoku Trackpos: " & CStr(tp) & " - " & Err.Description, True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Strips leading and trailing CR, LF and space using a 1-based start p1 and an exclusive end
    ''' p2. For example, CRLF &amp; "ab " gives p1 = 3 and p2 = 5 and returns "ab"; an empty or
    ''' all-blank string returns "".
    ''' </summary>
    Public Function TrimCrlf(ByVal s As String) As String
        Dim p1 As Integer
        Dim p2 As Integer

        p1 = 1
        p2 = Len(s) + 1

        While p1 < p2
            If Mid(s, p1, 1) <> Chr(13) And Mid(s, p1, 1) <> Chr(10) And Mid(s, p1, 1) <> Chr(32) Then
                Exit While
            Else
                p1 = p1 + 1
            End If
        End While

        While p2 > p1
            If Mid(s, p2 - 1, 1) <> Chr(13) And Mid(s, p2 - 1, 1) <> Chr(10) And Mid(s, p2 - 1, 1) <> Chr(32) Then
                Exit While
            Else
                p2 = p2 - 1
            End If
        End While

        If p2 - p1 >= 1 Then
            TrimCrlf = Mid(s, p1, p2 - p1)
        Else
            TrimCrlf = ""
        End If
    End Function

End Module
End Namespace
