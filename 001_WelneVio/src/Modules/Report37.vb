' Builds the user privilege report tables. OeUserPrivilegienNeu runs a fixed sequence of truncates
' and report queries and checks for conflicting privileges at the end. IncStep advances a shared
' progress counter after most stages.
Namespace Modules
Public Module Report37
    ''' <summary>
    ''' CurStep counts completed stages up to Steps. The sub-step fields describe progress within
    ''' the current stage.
    ''' </summary>
    Public CurStep As Long
    Public Steps As Long
    Public CurSubStep As Long
    Public SubSteps As Long
    Public LastSubStepWidth As Long

    Public Sub OeUserPrivilegienNeu()

        ' Cancellation is checked only at the start, after object creation and before the conflict
        ' check, not between the individual queries.
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub

        KursObjekteErzeugen()
        IncStep()
        ' Two steps are counted for KursObjekteErzeugen. The whole routine advances CurStep eleven
        ' times.
        IncStep()

        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub

        DoKursReportQuery("a_SVZ_KOT", "")
        IncStep()

        ' Each result table is emptied right before the query that refills it, so a rerun starts
        ' clean.
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_MA_USER_OE", "", "", True, False, True)
        DoKursReportQuery("a_MA_UserOE_Erzeugen", "")

        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_FDEF_relevant", "", "", True, False, True)
        DoKursReportQuery("a_KURS_FDEF_relevant_Erzeugen", "")

        ' The index is created before the truncate, and TRUNCATE keeps it for the inserts that
        ' follow.
        GBasisData.ExecuteCommandNonQuery("CREATE INDEX Idx99 ON T_KURS_UserPrivilegien (OE_STELLE_ID, BREC_ZUO_WERT, PERSONEN_NR) ", "", "", True, False, True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_UserPrivilegien", "", "", True, False, True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_R4PlusBerechtigungen", "", "", True, False, True)
        ' Grouping by SVZ_DB and SVZ_ID with SVZ_ID = 'PRI' gives one row per distinct SVZ_DB
        ' value.
        GBasisData.ExecuteCommandNonQuery("INSERT INTO T_R4PlusBerechtigungen ( Berechtigung ) SELECT T_SVZ_T.SVZ_DB FROM T_SVZ_T GROUP BY T_SVZ_T.SVZ_DB, T_SVZ_T.SVZ_ID HAVING (((T_SVZ_T.SVZ_ID) = 'PRI')) ORDER BY T_SVZ_T.SVZ_DB", "", "", True, False, True)
        IncStep()

        DoKursReportQuery("a_KURS_User_Persönlich", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_Profil", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_Stelle", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_Stelle_Profil", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_OE", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_OE_Profil", "")
        IncStep()
        DoKursReportQuery("a_KURS_User_Institut", "")
        ' No IncStep separates the Institut query from the key query, so both count as one stage.
        DoKursReportQuery("a_T_KURS_UserPrivilegien_Kombekey_Erzeugen", "")
        IncStep()

        If Not G_RE.m_HelpClass.m_CancelAction Then
            KonkurrierendeBerechtigungen.KonkurrierendeBerechtigungenPrüfen()
        End If

    End Sub
    Public Sub IncStep()
        CurStep = CurStep + 1
        ' CurStep never exceeds Steps. With Steps = 10 and CurStep = 10, another call leaves it at
        ' 10.
        If CurStep > Steps Then CurStep = Steps
        ' A new stage resets all sub-step progress.
        CurSubStep = 0
        SubSteps = 0
        LastSubStepWidth = 0
    End Sub

End Module

End Namespace
