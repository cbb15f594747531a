' Rebuilds the table that maps each MA_ID to its user IDs. It runs a decrypted statement file to
' fill the source view, collects every USER_ID per MA_ID into one comma-separated string, and
' writes one row per MA_ID. The endless variant fills T_MA_USER_Endless with a fixed wide date
' range; otherwise it fills T_MA_USER.
Imports System.IO
Imports System.Text
Imports WelneVio.Classes
Imports WelneVio.Modules
Imports System.Data.SqlClient

Namespace Modules

Public Module ModAlias

    Public Sub AliasErzeugen(Optional endless As Boolean = False)
        Dim reader As SqlDataReader

        ' The statement text is stored encrypted and is turned into executable SQL by Decrypt
        ' before use.
        Dim sql = Decrypt(New StreamReader(Path.Combine(m_CfgStatementPath, "Query_a_MA_USER_OSP_VonBis.txt"), Encoding.UTF8).ReadToEnd())

        If endless Then

            ' The target table is emptied first so the rebuild does not duplicate rows from an
            ' earlier run.
            GBasisData.ExecuteCommandNonQuery("DELETE  FROM T_MA_USER_Endless", "", "", True, False, True)
            ' The endless run passes a fixed date range as the two extra arguments, where the
            ' normal run passes empty strings.
            GBasisData.ExecuteCommandNonQuery(sql, "01.01.1900", "31.12.3999", True, False, True)
        Else
            GBasisData.ExecuteCommandNonQuery("DELETE  FROM T_MA_USER", "", "", True, False, True)
            GBasisData.ExecuteCommandNonQuery(sql, "", "", True, False, True)
        End If

        reader = GBasisData.ExecuteQueryReader("SELECT * FROM a_MA_USER_OSP_VonBis", "", "", False, True, True)
        Dim userList As New Dictionary(Of String, ValItem)
        Dim userItem As ValItem
        Dim tblName As String

        Using reader
            Using dt As New DataTable
                dt.Load(reader)

                For j = 0 To (dt.Rows.Count - 1)
                    ' A cancel request leaves at once, after the target table was emptied and
                    ' before any rows are written.
                    If G_RE.m_HelpClass.m_CancelAction Then Exit Sub

                    Dim drow = dt.Rows(j)

                    Dim strMaId As String = Convert.ToString(drow.Item("MA_ID"))

                    Dim strUser As String = Convert.ToString(drow.Item("USER_ID"))

                    ' Rows are grouped per MA_ID. For example, (M1,"A"), (M1,"B"), (M1,"A") become
                    ' one entry "A, B".
                    If userList.ContainsKey(strMaId) Then
                        ' An ID already in the list is skipped; "AB" after "ABC" is added.
                        If Not Split(userList(strMaId).MVal2, ", ").Contains(Trim(strUser)) Then
                            userList(strMaId).MVal2 = userList(strMaId).MVal2 & ", " & Trim(strUser)
                        End If
                    Else
                        userItem = New ValItem With {
                            .MVal1 = strMaId,
                            .MVal2 = Trim(strUser)
                        }
                        userList.Add(strMaId, userItem)
                    End If
                Next
            End Using
        End Using


        If endless Then
            tblName = "T_MA_USER_Endless"
        Else
            tblName = "T_MA_USER"
        End If

        For Each pair As KeyValuePair(Of String, Classes.ValItem) In userList

            ' MVal2 is cut to 255 characters before the quotes are doubled, and one INSERT is
            ' issued per MA_ID.
            GBasisData.ExecuteCommandNonQuery("INSERT INTO " & tblName & " (MA_ID, USER_ID) Values ('" & Replace(pair.Value.MVal1, "'", "''") & "', '" & Replace(Left(pair.Value.MVal2, 255), "'", "''") & "');", "", "", True, False, True)
        Next


    End Sub


End Module

End Namespace
