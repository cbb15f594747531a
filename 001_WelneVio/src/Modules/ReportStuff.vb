' Fills the global G_Berechtigungserläuterung collection with one explanatory text per distinct
' Berechtigung from a_ProcessPlusFelder.
Imports System.Data.SqlClient
Imports WelneVio.Classes

Namespace Modules
Module ReportStuff

    Public Sub SetR4PlusBerechtigungserläuterungCollection()
        Dim dt As New DataTable

        dt.Load(GBasisData.ExecuteQueryReader("Select * From a_ProcessPlusFelder", "", "", False, True, True))
        ' The collection is replaced on each call, so earlier entries are dropped. A cancel leaves
        ' it partly filled.
        G_Berechtigungserläuterung = New Collection

        For Each drow As DataRow In dt.Rows
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub

            ' Only the first occurrence of a Berechtigung adds an entry. The whole table dt is
            ' handed over to build its text.
            If Not CollectionValueExists(G_Berechtigungserläuterung, CStr(drow.Item("Berechtigung"))) Then
                G_Berechtigungserläuterung.Add(R4PlusStuff.GetR4PlusTextFromBerechtigung(dt, CStr(drow.Item("Berechtigung"))), CStr(drow.Item("Berechtigung")))

            End If
        Next

        dt.Clear()

    End Sub

End Module
End Namespace
