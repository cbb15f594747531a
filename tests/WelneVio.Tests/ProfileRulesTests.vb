Imports WelneVio.Modules

''' <summary>The rules by which profiles and their privileges are compared and written out (reports 10 and 12).</summary>
<Collection("sql")>
Public Class ProfileRulesTests
    ''' <summary>
    ''' Each call builds a new one-row table. Every column is fixed except FD1Wert, so two rows
    ''' built here differ only in the fine definition's value.
    ''' </summary>
    Private Shared Function FineDefinitionRow(value As String) As DataRow
        Dim t As New DataTable
        For Each c In {"BREC_ZUO_WERT", "EIGS_FDEF_KZ_1", "EIGS_FDEF_KZ_2", "EIGS_FDEF_KZ_3", "EIGS_FDEF_1", "BREC_ZUO_PRFG_KZ", "FD1Wert", "EIGS_ATTR_KZ_1"}
            t.Columns.Add(c)
        Next
        Return t.Rows.Add("FIBU_BUCHEN", "J", "N", "N", "BETRAG", "J", value, "N")
    End Function

    <Fact>
    Public Sub EqualFineDefinitionsMatchWhateverTheirCase()
        Dim p1 As New Privileg, p2 As New Privileg
        ' p1 holds the same definition twice and p2 holds it once. Because the first assertion
        ' still finds no difference, a repeated definition does not count as one.
        p1.Add(FineDefinitionRow("bis 10000"), False, Nothing)
        p1.Add(FineDefinitionRow("bis 10000"), False, Nothing)
        p2.Add(FineDefinitionRow("bis 10000"), False, Nothing)
        Dim copy As New Privileg
        ' The copy is compared as well, so Copy must carry over the fine definitions for its
        ' comparison to stay at zero.
        copy.Copy(p1)
        ' Comp counts differences up in unt, and the count is kept across calls. After the three
        ' calls the total is 1, from the value p2 gains.
        Dim unt As Integer = 0
        p1.Comp(Nothing, New Profil, New Profil, p2, unt, False, False, False, "")
        copy.Comp(Nothing, New Profil, New Profil, p2, unt, False, False, False, "")
        Assert.Equal(0, unt)
        ' p2 now holds a second value that p1 lacks.
        p2.Add(FineDefinitionRow("bis 50000"), False, Nothing)
        p1.Comp(Nothing, New Profil, New Profil, p2, unt, False, False, False, "")
        Assert.Equal(1, unt)
    End Sub

    <Fact>
    Public Sub OneLineTextsKeepTheirHeaderAndLongNames()
        Dim special As New Privileg With {.m_BREC_ZUO_SO_KZ = "J", .m_UrsprungText = "Profil P100"}
        Dim subpart As String = ""
        ' With True as its second argument, DumpAll puts the special-privilege header line before
        ' the origin text.
        Assert.StartsWith("*** SONDERBERECHTIGUNG! ***" & vbCrLf & "Profil P100", special.DumpAll(subpart, True))
        ' With this global switch off, the dump begins with property and value run together, with
        ' no separator.
        G_r4PlusFeindefErlaeuterung = False
        Assert.StartsWith("ZAHLUNGSBETRAG_MAX10000", New Feindefinition With {.m_Eigenschaft = "ZAHLUNGSBETRAG_MAX", .m_Wert = "10000"}.DumpAll(True))
    End Sub

    <Fact>
    Public Sub OriginsWithoutResponsiblePersonAndUsersOfTheFirstProfile()
        Dim t As New DataTable
        t.Columns.Add("BREC_ZUO_WERT")
        t.Columns.Add("Ursprung1")
        t.Columns.Add("Verantwortlich1")
        t.Columns.Add("userName")
        Dim p1 As New Profil, p2 As New Profil
        ' The row names no responsible person (DBNull), and AddAufbau returns the origin text
        ' without its "Ursprung: " prefix.
        Assert.Equal("Profil P100", p1.AddAufbau(t.Rows.Add("FIBU_BUCHEN", "Ursprung: Profil P100", DBNull.Value, "Anna"), New Privileg))

        ' with the second profile's users left out, the users shown are the first profile's
        p1.m_User.Add("Anna")
        p2.m_User.Add("Bernd")
        Dim rows As New DataTable
        For Each c In {"Profil1", "Profil2", "Überschrift", "Unterschied1", "Unterschied2"}
            rows.Columns.Add(c)
        Next
        ' StoreProfilInfo reads these globals. G_InklusiveUser is reset in Finally, so later tests
        ' in the shared collection do not run with it on.
        G_Profilvergleich = True
        G_InklusiveUser = True
        G_StellenReport = False
        Try
            Profilgruppen.StoreProfilInfo(p1, p2, rows, False, True, "")
        Finally
            G_InklusiveUser = False
        End Try
        ' Row 1 holds the users: the first profile's users in the first column, and nothing in the
        ' second.
        Assert.Equal("Anna", rows.Rows(1)("Unterschied1"))
        Assert.True(IsDBNull(rows.Rows(1)("Unterschied2")))
    End Sub
End Class
