' Flags conflicting user privileges. Each KURS_KRS_BREC_EIGS_T row with BREC_EIGS_ART '5' is a
' rule: its BREC_NAME becomes a CFührend listing its EIGS_WERT values, and names from both sides
' go into a lookup set. User privilege rows whose BREC_ZUO_WERT is in that set are grouped per
' person and org unit, keeping each row ID. For each user holding a rule's leading privilege,
' every subordinate privilege the user also holds is updated to Konkurriert = 1, with the leader
' in KonkurriertZu. Errors in either read are swallowed.
Imports System.Data.SqlClient

Namespace Modules
Module KonkurrierendeBerechtigungen

    Public Sub KonkurrierendeBerechtigungenPrüfen()

        ' VB Collections match keys case-insensitively, so names that differ only in case share
        ' one entry.
        Dim führende As Collection = New Collection
        ' Holds both leading and subordinate names; it only filters which user privileges are
        ' kept.
        Dim unterlegende As Collection = New Collection
        Dim führendeObj As Classes.CFührend

        'führende und unterlegende Privilegien ermitteln:
        Try
            Dim rdr As SqlDataReader = GBasisData.ExecuteQueryReader("SELECT * FROM KURS_KRS_BREC_EIGS_T WHERE VON <= ~BIS~ AND BIS >= ~VON~ AND BREC_EIGS_ART = '5'", "", "", False, True, True)
            Using rdr
                Using table As DataTable = New DataTable
                    table.Load(rdr)
                    For i As Integer = 0 To table.Rows.Count - 1
                        ' Cancelling here returns before any row is updated.
                        If Globals.G_RE.m_HelpClass.m_CancelAction Then Exit Sub

                        Dim row As DataRow = table.Rows(i)
                        Dim führend As String = Convert.ToString(row.Item("BREC_NAME"))
                        Dim unterlegend As String = Convert.ToString(row.Item("EIGS_WERT"))

                        If Not führende.Contains(Trim(führend)) Then
                            führendeObj = New Classes.CFührend
                            führendeObj.Init(Trim(führend))
                            führende.Add(führendeObj, (Trim(führend)))
                        End If
                        ' A subordinate is listed once per leader, even when several rule rows
                        ' repeat it.
                        If Not CType(führende(Trim(führend)), Classes.CFührend).M_Unterlegen.Contains(Trim(unterlegend)) Then
                            CType(führende(Trim(führend)), Classes.CFührend).M_Unterlegen.Add(Trim(unterlegend))
                        End If
                        If Not unterlegende.Contains(Trim(führend)) Then
                            unterlegende.Add(Trim(führend), Trim(führend))
                        End If
                        If Not unterlegende.Contains(Trim(unterlegend)) Then
                            unterlegende.Add(Trim(unterlegend), Trim(unterlegend))
                        End If
                    Next
                End Using
            End Using
        Catch ex As Exception

        End Try

        ' No rules, or a failed first read, leaves nothing to compare.
        If unterlegende.Count = 0 Then Exit Sub

        Dim user As Collection = New Collection
        Try
            ' Only rows flagged as changed ('J'), or with all three flags empty, are checked.
            Dim rdr As SqlDataReader = GBasisData.ExecuteQueryReader("SELECT ID, BREC_ZUO_WERT, PERSONEN_NR, OE_STELLE_ID FROM T_KURS_UserPrivilegien WHERE BREC_AEND_KPTZ='J' OR (BREC_AEND_KPTZ='' AND BREC_LOES_KPTZ='' AND BREC_ENFG_KPTZ='')", "", "", False, True, True)
            Using rdr
                Using table As DataTable = New DataTable
                    table.Load(rdr)
                    If table.Rows.Count > 0 Then
                        For i As Integer = 0 To table.Rows.Count - 1
                            If Globals.G_RE.m_HelpClass.m_CancelAction Then Exit Sub

                            Dim row As DataRow = table.Rows(i)
                            Dim gpl As String = ""
                            Dim ausp As String = ""
                            Dim bnr As String = ""
                            ' All three values are read only when ID is not null; Convert.ToString
                            ' turns a null column into "".
                            If Not IsDBNull(row.Item("ID")) Then gpl = Convert.ToString(row.Item("OE_STELLE_ID"))
                            If Not IsDBNull(row.Item("ID")) Then ausp = Convert.ToString(row.Item("BREC_ZUO_WERT"))
                            If Not IsDBNull(row.Item("ID")) Then bnr = Convert.ToString(row.Item("PERSONEN_NR"))

                            If unterlegende.Contains(Trim(ausp)) Then
                                ' The key joins PERSONEN_NR and OE_STELLE_ID without a separator,
                                ' so "12" with "3" and "1" with "23" both give "123".
                                If Not user.Contains(bnr & gpl) Then
                                    Dim usr As Classes.CUserKonk = New Classes.CUserKonk
                                    usr.Init(bnr & gpl)
                                    user.Add(usr, bnr & gpl, , )
                                End If

                                ' Only the first row per user and privilege is kept, so only that
                                ' row's ID can be flagged later.
                                If Not user(bnr & gpl).M_Berechtigungen.Contains(Trim(ausp)) Then
                                    Dim priv As New Classes.CPrivilegKonk
                                    If Not IsDBNull(row.Item("ID")) Then
                                        priv.MDatasetId = Convert.ToInt32(row.Item("ID"))
                                        priv.MBerechtigung = Trim(ausp)
                                        user(bnr & gpl).M_Berechtigungen.Add(priv, Trim(ausp))
                                    End If
                                End If
                            End If

                        Next
                    End If
                End Using
            End Using
        Catch exc As Exception

        End Try

        If user.Count > 0 Then

            ' Collections enumerate in insertion order, which decides which leader is applied
            ' first.
            For Each usr As Classes.CUserKonk In user
                If Globals.G_RE.m_HelpClass.m_CancelAction Then Exit Sub


                For Each fhr As Classes.CFührend In führende
                    If Globals.G_RE.m_HelpClass.m_CancelAction Then Exit Sub

                    If Helper.CollectionObjectExists(usr.m_Berechtigungen, fhr.M_Führend) Then
                        For i As Long = 1 To fhr.M_Unterlegen.Count
                            If Helper.CollectionObjectExists(usr.m_Berechtigungen, fhr.M_Unterlegen(i)) Then
                                ' Apostrophes in the leader name are doubled for the SQL literal.
                                ' The WHERE clause skips rows already flagged. So for a user
                                ' holding A, B and C, with rules A→C and B→C, C's row gets
                                ' KonkurriertZu 'A' when A was read first, and B does not
                                ' overwrite it.
                                GBasisData.ExecuteCommandNonQuery("UPDATE T_KURS_UserPrivilegien SET Konkurriert = 1, KonkurriertZu = '" & Replace(fhr.M_Führend, "'", "''") & "' WHERE ID = " & usr.m_Berechtigungen(fhr.M_Unterlegen(i)).MDatasetId & " AND (Konkurriert <> 1 OR Konkurriert is null)", "", "", True, False, True)
                            End If
                        Next
                    End If

                Next

            Next

        End If

    End Sub

End Module
End Namespace
