' Appends labelled heading and content rows for one profile, or a pair of profiles, to a report
' DataTable. Global flags decide which sections appear, and each section is a heading row followed
' by a content row. A closing heading row is always added.
Imports WelneVio.Classes
Imports WelneVio.Modules

Module Profilgruppen


    Public Sub StoreProfilInfo(ByRef p1 As Profil, ByRef p2 As Profil, ByRef dt As DataTable, ByVal storeProfile As Boolean, ByVal ignoreSecondUser As Boolean, ByVal tabName As String)
        Dim dr As DataRow

        ' Without a table nothing is written.
        If dt Is Nothing Then Exit Sub

        'Beschriftung Profil, wenn kein Vergleichsprofil
        If G_Profilvergleich = False Then
            If storeProfile Then
                dr = dt.NewRow
                ' The row is created before this check. If the Profil1 column is missing, the
                ' method leaves without adding any row.
                If Not dt.Columns.Contains("Profil1") Then Exit Sub
                dr("Profil1") = p1.m_Profilnummer
                If Not p2 Is Nothing Then
                    dr("Profil2") = p2.m_Profilnummer
                End If
                dr("Überschrift") = "Profile/Berechtigungen:"

                dt.Rows.Add(dr)
                dr = dt.NewRow

                dr("Profil1") = p1.m_Profilnummer
                dr("Unterschied1") = p1.GetAufbau
                If Not p2 Is Nothing Then
                    dr("Profil2") = p2.m_Profilnummer
                    dr("Unterschied2") = p2.GetAufbau
                End If
                dt.Rows.Add(dr)
            End If
        End If

        ' Beschriftung Liste inklusive User
        If G_InklusiveUser Then
            dr = dt.NewRow
            dr("Profil1") = p1.m_Profilnummer
            If Not p2 Is Nothing Then
                dr("Profil2") = p2.m_Profilnummer
            End If
            dr("Überschrift") = "Mitarbeiter:"

            dt.Rows.Add(dr)
            dr = dt.NewRow

            dr("Profil1") = p1.m_Profilnummer
            dr("Unterschied1") = p1.GetUsers
            If Not p2 Is Nothing Then
                dr("Profil2") = p2.m_Profilnummer
                ' With ignoreSecondUser, p2's users are left out: Unterschied1 keeps p1's and
                ' Unterschied2 stays unset.
                If Not ignoreSecondUser Then
                    dr("Unterschied2") = p2.GetUsers
                Else
                    dr("Unterschied1") = p1.GetUsers
                End If
            End If
            dt.Rows.Add(dr)
        End If

        ' The Stelle section fills its content row from GetUsers, the same as the user section.
        If G_StellenReport Then
            dr = dt.NewRow
            dr("Profil1") = p1.m_Profilnummer
            If Not p2 Is Nothing Then
                dr("Profil2") = p2.m_Profilnummer
            End If
            dr("Überschrift") = "Stelle:"

            dt.Rows.Add(dr)
            dr = dt.NewRow

            dr("Profil1") = p1.m_Profilnummer
            dr("Unterschied1") = p1.GetUsers
            If Not p2 Is Nothing Then
                dr("Profil2") = p2.m_Profilnummer
                dr("Unterschied2") = p2.GetUsers
            End If
            dt.Rows.Add(dr)
        End If

        ' The last row heads the following rows. It reads "Unterschiede:" with a second profile
        ' and "Berechtigungen:" without one. With all sections on, seven rows are added in total.
        dr = dt.NewRow

        dr("Profil1") = p1.m_Profilnummer
        If Not p2 Is Nothing Then
            dr("Profil2") = p2.m_Profilnummer
            dr("Überschrift") = "Unterschiede:"
        Else
            dr("Überschrift") = "Berechtigungen:"
        End If
        dt.Rows.Add(dr)

    End Sub
End Module
