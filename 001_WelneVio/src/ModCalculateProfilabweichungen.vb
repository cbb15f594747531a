' Computes profile-difference results and writes them into T_KURS_Profilabweichungen and
' T_KURS_ProfilabweichungenSub. One path compares stored profiles pair by pair. The other groups
' privilege rows into profiles per organisational bucket, merges identical profiles, can
' optionally move shared privileges into a common profile, and writes one result row per profile.
' SQL text is read from files under m_CfgStatementPath and passed through Decrypt before it runs.
' Progress goes to Report37, and cancellation is polled from G_RE.m_HelpClass.m_CancelAction and
' G_Abbruch. KursPrivilegienErzeugen rebuilds the privilege work tables before it calls the
' grouping path, so those steps must run in that order.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports WelneVio.Modules

Module ModCalculateProfilabweichungen
    ''' <summary>
    ''' Compares every pair of stored profiles and records how many differences each pair has. The
    ''' global flags set first are shared state for the rest of the run; with G_NeededMatch at
    ''' 1,000,000 the size filter below almost never skips a pair.
    ''' </summary>
    Public Sub CalculateProfilabweichungen()

        G_InklusiveUser = False
        G_StellenReport = False
        G_Profilvergleich = True
        G_NeededMatch = 1000000

        Dim qry As String
        Dim dt As New DataTable
        ' The StreamReader opened here is never closed in this method.
        qry = Decrypt(New StreamReader(Path.Combine(m_CfgStatementPath, "Query_a_KURS_ProfilvergleichPrivilegien.txt"), System.Text.Encoding.UTF8).ReadToEnd)
        dt.Load(GBasisData.ExecuteQueryReader(qry, "", "", False, True, True))


        Dim c As New Dictionary(Of String, Profil)
        Dim p As Profil = Nothing
        ' The Integer 0 is converted to the string "0", so the first row starts a new profile
        ' unless its number is "0".
        Dim act1 As String = 0
        ' Rows must arrive ordered by KRS_PROFIL_NR. A new Profil starts whenever the number
        ' changes, and a number that reappears later would make c.Add throw on the duplicate key.
        For Each r As DataRow In dt.Rows
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            If r("KRS_PROFIL_NR") <> act1 Then
                p = New Profil
                act1 = r("KRS_PROFIL_NR")
                c.Add(act1, p)
                p.m_Profilnummer = act1
                p.m_Name = r("KRS_PROFIL_BZNG_1")
            End If

            p.Add(False, r, False)
        Next

        qry = Decrypt(New StreamReader(Path.Combine(m_CfgStatementPath, "Query_a_KURS_ProfilvergleichEigenschaften.txt"), System.Text.Encoding.UTF8).ReadToEnd)
        dt = New DataTable
        dt.Load(GBasisData.ExecuteQueryReader(qry, "", "", False, True, True))

        ' Each property row is attached to its profile. Rows for profile numbers that were not
        ' loaded from the privilege query are ignored.
        For Each r As DataRow In dt.Rows
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            If c.ContainsKey(r("KRS_PROFIL_NR")) Then
                c(r("KRS_PROFIL_NR")).AddEigenschaft(r)
            End If
        Next

        qry = "SELECT * From T_KURS_Profilabweichungen"
        Dim dtres As New DataTable
        Dim dtressub As New DataTable
        ' The existing result tables are loaded so that new rows get the target schema through
        ' NewRow.
        dtres.Load(GBasisData.ExecuteQueryReader(qry, "", "", False, True, True))
        qry = "SELECT * From T_KURS_ProfilabweichungenSub"
        dtressub.Load(GBasisData.ExecuteQueryReader(qry, "", "", False, True, True))

        ' One sub-step per unordered pair, for example 5 profiles give 5*4/2 = 10 comparisons.
        Report37.SubSteps = c.Count * (c.Count - 1) / 2

        For p1 = 0 To c.Count - 1
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            ' Starting p2 at p1 + 1 visits each unordered pair once and never compares a profile
            ' with itself.
            For p2 = p1 + 1 To c.Count - 1
                If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
                ' On abort both result tables are emptied and nothing is inserted.
                If G_Abbruch Then
                    dtressub.Clear()
                    dtres.Clear()
                    Exit Sub
                End If
                Dim cnt As Long = 0

                ' A pair is only compared when the two privilege counts differ by at most
                ' G_NeededMatch.
                If Math.Abs(c.ElementAt(p1).Value.m_Privilegien.Count - c.ElementAt(p2).Value.m_Privilegien.Count) <= G_NeededMatch Then
                    ' Comp writes detail rows into dtressub, and the cnt passed in here is what
                    ' gets stored as Anzahl. Each ElementAt call walks the dictionary from the
                    ' start.
                    c.ElementAt(p1).Value.Comp(c.ElementAt(p2).Value, dtressub, cnt, True, False, "T_KURS_ProfilabweichungenSub", True)
                    Dim r As DataRow = dtres.NewRow
                    r("Profil1") = c.ElementAt(p1).Value.m_Profilnummer
                    r("Profil2") = c.ElementAt(p2).Value.m_Profilnummer
                    r("Anzahl") = cnt
                    r("Crunch") = False
                    dtres.Rows.Add(r)

                End If

            Next
        Next

        ' Only the pair summary table is written back here; the rows Comp put into dtressub are
        ' not inserted by this method.
        GBasisData.InsertDataTableToSQlTable(dtres, "T_KURS_Profilabweichungen")

    End Sub
    ''' <summary>
    ''' Rebuilds T_KURS_Objekte from scratch by running the object queries in a fixed order, then
    ''' rebuilds the aliases and T_SVZ_KOT. The whole method counts as one progress step.
    ''' </summary>
    Public Sub KursObjekteErzeugen()
        GBasisData.ExecuteCommandNonQuery("DELETE  FROM T_KURS_Objekte", "", "", True, False, True)

        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Person", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Profil", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_OE", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Stelle", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Stellenfunktion", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Funktionsprofil", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Anwendung", "")
        DoKursReportQuery("a_KURS_Objekte_Erzeugen_Berechtigung", "")
        ' Aliases are created only after all object queries above have filled T_KURS_Objekte.
        AliasErzeugen(False)
        GBasisData.ExecuteCommandNonQuery("DELETE FROM T_SVZ_KOT", "", "", True, False, True)
        DoKursReportQuery("a_SVZ_KOT", "")

        Report37.IncStep()

    End Sub
    ''' <summary>
    ''' Rebuilds the user and position privilege work tables, then runs the grouped privilege
    ''' overview on the result.
    ''' </summary>
    Public Sub KursPrivilegienErzeugen()
        ' The index is created before the truncates, so it already exists when the user queries
        ' below fill the table.
        GBasisData.ExecuteCommandNonQuery("CREATE INDEX Idx99 ON [dbo].T_KURS_UserPrivilegien (OE_STELLE_ID, BREC_ZUO_WERT, PERSONEN_NR) ", "", "", True, False, True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_UserPrivilegien", "", "", True, False, True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_StellePrivilegien", "", "", True, False, True)
        Report37.IncStep()
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_FDEF_relevant", "", "", True, False, True)
        DoKursReportQuery("a_KURS_FDEF_relevant_Erzeugen", "")
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_MA_USER_OE", "", "", True, False, True)
        DoKursReportQuery("a_MA_UserOE_Erzeugen", "")

        ' Each of the following user queries is followed by a cancellation check, so an abort
        ' leaves the tables filled only up to the last query that finished.
        DoKursReportQuery("a_KURS_User_Persönlich", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_Profil", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_Stelle", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_Stelle_Profil", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_OE", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_OE_Profil", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        DoKursReportQuery("a_KURS_User_Institut", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub

        DoKursReportQuery("a_T_KURS_UserPrivilegien_Kombekey_Erzeugen", "")
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        ' Runs with users included, without the position report and without merging into one
        ' bucket. Crunch mode follows G_r4PlusCrunch, and no property collection is passed in.
        CalculateBerechtigungsübersicht(True, False, G_r4PlusCrunch, False, Nothing)


    End Sub
    ''' <summary>
    ''' Groups privilege rows into profiles, merges identical profiles inside each organisational
    ''' bucket, optionally moves shared privileges into a common profile, and writes the results.
    ''' Within each bucket the dictionary order is relied on: in crunch mode element 0 is an empty
    ''' placeholder and element 1 is the first real profile.
    ''' </summary>
    Private Sub CalculateBerechtigungsübersicht(inklUser As Boolean, stelleReport As Boolean, Crunch As Boolean, allesEineOE As Boolean, prefetchEigColl As Collection)
        Dim qry As String
        G_InklusiveUser = inklUser
        G_StellenReport = stelleReport
        G_Profilvergleich = False
        ' Results are cleared first, so an early exit further down leaves both tables empty. The
        ' InternalID counter of the detail table is reset along with it.
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_Profilabweichungen", "", "", True, False, True)
        GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_KURS_ProfilabweichungenSub", "", "", True, False, True)
        SetzeAutowertZurueck("InternalID", "T_KURS_ProfilabweichungenSub")
        Dim dt As New DataTable
        Dim cEigenschaften As New Dictionary(Of String, Eigenschaft)

        If prefetchEigColl Is Nothing Then
            Dim dtEigenschaften As New DataTable
            Dim fileReader As StreamReader
            fileReader = New StreamReader(Path.Combine(m_CfgStatementPath, "Query_a_KURS_ErweiterterProfillgruppenvergleichEigenschaften.txt"), System.Text.Encoding.UTF8)
            qry = Decrypt(fileReader.ReadToEnd)
            dtEigenschaften.Load(GBasisData.ExecuteQueryReader(qry, "", "", False, True, True))
            CreateEigenschaftenColl(dtEigenschaften, cEigenschaften)
            dtEigenschaften = Nothing
        End If
        'inkl. user

        Dim fr As StreamReader
        If Not stelleReport Then
            fr = New StreamReader(Path.Combine(m_CfgStatementPath, "Query_AR_KURS_OEUserPrivilegienInklFDefLangInklR4Plus.txt"), System.Text.Encoding.UTF8)
        Else
            fr = New StreamReader(Path.Combine(m_CfgStatementPath, "Query_AR_KURS_OEStellePrivilegienInklFDef.txt"), System.Text.Encoding.UTF8)
        End If
        qry = Decrypt(fr.ReadToEnd)

        Dim rs As SqlDataReader = GBasisData.ExecuteQueryReader(qry, "", "", False, True, True)
        ' A load failure only shows a message; the run goes on with whatever rows were loaded.
        Try
            dt.Load(rs)
        Catch ex As Exception
            MsgBox("FEHLER: " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
        If dt.Rows.Count = 0 Then
            dt = Nothing
            Exit Sub
        End If
        Dim cntrows As Long = dt.Rows.Count


        Dim ObjColl As New Collection
        Dim OBJCp As New ObjCollProf

        Dim orgID As String = ""
        Dim j As Profil = Nothing
        Dim anz As Long
        Dim c As Long
        ' Only the length of this string is used: the bucket key is the first 7 characters of
        ' OE_SCHL.
        Dim objportion As String = "0000000"

        ' With allesEineOE every profile goes into the single bucket "000", and the per-row bucket
        ' lookup below is skipped.
        If allesEineOE Then
            OBJCp = New ObjCollProf
            OBJCp.m_ObjName = "000"
            OBJCp.m_Coll = New Dictionary(Of String, Profil)
            ObjColl.Add(OBJCp, "000")
        End If

        For Each r As DataRow In dt.Rows
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            If G_Abbruch Then
                r = Nothing
                Exit Sub
            End If

            ' Rows must be ordered by SelObj. A change of SelObj closes the current profile j, and
            ' it is filed into the bucket OBJCp still held from the previous group before OBJCp is
            ' switched to the new row's bucket.
            If r("SelObj") <> orgID Then
                If j IsNot Nothing Then 'Sub-combination for OE not ended --> probably no profiles with all items compare otherwise, original profile will be written in result
                    If OBJCp.m_Coll.Count <> 0 Then


                        ' The finished profile is merged into the first existing profile in the
                        ' bucket that IsEqual accepts. Its users and origins are added there, and
                        ' j is dropped.
                        For Each prof In OBJCp.m_Coll.Values.Where(Function(tprof1) j.IsEqual(tprof1, True, False))
                            prof.AddUsersProfilesAndOrigins(j)
                            j = Nothing
                            Exit For
                        Next
                        ' With no equal profile found, j gets the next number from anz. anz runs
                        ' across all buckets, so "PG" keys and profile numbers never repeat.
                        If j IsNot Nothing Then
                            anz += 1
                            j.m_Profilnummer = anz
                            OBJCp.m_Coll.Add("PG" & anz, j)
                        End If
                    Else
                        ' The first profile of a bucket is preceded by an empty placeholder in
                        ' crunch mode. For example, bucket A becomes PG1 (placeholder) and PG2,
                        ' and the next new bucket starts at PG3.
                        If Crunch Then
                            anz += 1
                            Dim pError As New Profil
                            pError.m_Profilnummer = anz
                            OBJCp.m_Coll.Add("PG" & anz, pError)
                        End If
                        anz += 1
                        j.m_Profilnummer = anz
                        OBJCp.m_Coll.Add("PG" & anz, j)
                    End If
                End If

                If Not allesEineOE Then
                    ' The bucket key is the first 7 characters of OE_SCHL. Rows whose keys share
                    ' that prefix land in the same bucket.
                    If ObjColl.Contains(Left(r("OE_SCHL"), Len(objportion))) Then
                        OBJCp = ObjColl(Left(r("OE_SCHL"), Len(objportion)))
                    Else
                        OBJCp = New ObjCollProf
                        OBJCp.m_ObjName = Left(r("OE_SCHL"), Len(objportion))
                        OBJCp.m_Coll = New Dictionary(Of String, Profil)
                        ObjColl.Add(OBJCp, Left(r("OE_SCHL"), Len(objportion)))
                    End If
                End If

                j = New Profil
                orgID = r("SelObj")
            End If


            ' Every row of the current SelObj group is added to j, using the caller's property
            ' collection if given, otherwise the one built above.
            j.Add(stelleReport, r, True, IIf(prefetchEigColl Is Nothing, cEigenschaften, prefetchEigColl))
            c += 1

        Next

        ' The last group has no following row to trigger its flush, so it is filed here with the
        ' same rules as inside the loop.
        If j IsNot Nothing Then 'Sub-combination for OE not ended --> probably no profiles with all items compare
            If OBJCp.m_Coll.Count = 0 Then
                If Crunch Then
                    anz += 1
                    Dim pError As New Profil
                    pError.m_Profilnummer = anz
                    OBJCp.m_Coll.Add("PG" & anz, pError)
                End If
                anz += 1
                j.m_Profilnummer = anz
                OBJCp.m_Coll.Add("PG" & anz, j)
            Else
                For Each prof In OBJCp.m_Coll.Values.Where(Function(tprof1) j.IsEqual(tprof1, True, False))
                    prof.AddUsersProfilesAndOrigins(j)
                    j = Nothing
                    Exit For
                Next
                If j IsNot Nothing Then
                    anz += 1
                    j.m_Profilnummer = anz
                    OBJCp.m_Coll.Add("PG" & anz, j)
                End If
            End If

        End If
        Report37.IncStep()
        If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        'write crunch
        Dim dtCrunched As New Collection


        ' Crunch pass: a privilege of the second real profile (element 2) that every later profile
        ' (element 3 onward) also holds, with Comp reporting zero differences, is moved into the
        ' first real profile (element 1).
        If Crunch Then
            Report37.SubSteps = anz
            c = 0

            For Each OBJCp In ObjColl

                If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
                If G_Abbruch Then Exit Sub

                ' A bucket needs the placeholder plus at least two real profiles for this check to
                ' apply.
                If OBJCp.m_Coll.Count > 2 Then
                    For Each beri In OBJCp.m_Coll.ElementAt(2).Value.m_Privilegien.Values
                        Dim glbcontains As Boolean = True
                        If G_Abbruch Then
                            Exit Sub
                        End If
                        For cntProfiles = 3 To OBJCp.m_Coll.Count - 1
                            Dim found As Boolean = False
                            ' A match requires the same m_Name and a Comp result of zero. One
                            ' match is enough for that profile.
                            For Each ber In OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien.Values.Where(Function(compber1) beri.m_Name = compber1.m_Name)
                                Dim cnt As Long = 0
                                beri.Comp(Nothing, Nothing, Nothing, ber, cnt, False, True, False, "T_KURS_ProfilabweichungenSub")
                                If cnt = 0 Then
                                    found = True
                                    Exit For
                                End If


                            Next
                            If Not found Then
                                glbcontains = False
                                Exit For
                            End If
                        Next
                        If glbcontains Then
                            ' The first real profile receives the shared privilege and is flagged
                            ' as crunched.
                            OBJCp.m_Coll.ElementAt(1).Value.AddBerechtigung(beri)
                            OBJCp.m_Coll.ElementAt(1).Value.m_Crunch = True
                            For cntProfiles = 1 To OBJCp.m_Coll.Count - 1
                                ' For every profile from element 1 on, its users are added to the
                                ' placeholder at element 0.
                                OBJCp.m_Coll.ElementAt(0).Value.AddUsers(OBJCp.m_Coll.ElementAt(cntProfiles).Value)

                                ' Privileges are looked up here by the numeric key cntber; the
                                ' merge target on element 1 is looked up by privilege name.
                                For cntber As Long = 1 To OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien.Count - 1
                                    If OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien.ContainsKey(cntber) Then

                                        If beri.m_Name = OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien(cntber).m_Name Then
                                            Dim cnt As Long = 0
                                            beri.Comp(Nothing, Nothing, Nothing, OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien(cntber), cnt, False, True, False, "T_KURS_ProfilabweichungenSub")
                                            If cnt = 0 Then
                                                ' Origin texts are collected on element 1's copy. A
                                                ' text is appended on a new line only if InStr does
                                                ' not already find it there, so duplicates are not
                                                ' repeated.
                                                If OBJCp.m_Coll.ElementAt(1).Value.m_Privilegien(beri.m_Name).m_UrsprungText = "" Then
                                                    OBJCp.m_Coll.ElementAt(1).Value.m_Privilegien(beri.m_Name).m_UrsprungText = OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien(cntber).m_UrsprungText
                                                Else
                                                    If InStr(OBJCp.m_Coll.ElementAt(1).Value.m_Privilegien(beri.m_Name).m_UrsprungText, OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien(cntber).m_UrsprungText) <= 0 Then
                                                        OBJCp.m_Coll.ElementAt(1).Value.m_Privilegien(beri.m_Name).m_UrsprungText &= vbNewLine & OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien(cntber).m_UrsprungText
                                                    End If
                                                End If
                                                ' The matched copy is removed from that profile so
                                                ' the privilege is not reported twice. Exit For
                                                ' stops after the first match per profile.
                                                OBJCp.m_Coll.ElementAt(cntProfiles).Value.m_Privilegien.Remove(cntber)
                                                Exit For
                                            End If
                                        End If


                                    End If
                                Next
                            Next
                        End If
                    Next
                End If

                c += 1
            Next
        End If
        Dim dtress As New DataTable
        ' The tables were truncated above, so these loads mainly supply the schema used by NewRow.
        dtress.Load(GBasisData.ExecuteQueryReader("Select * From T_KURS_Profilabweichungen", "", "", False, True, True))
        Dim dtressub As New DataTable
        dtressub.Load(GBasisData.ExecuteQueryReader("Select * From T_KURS_ProfilabweichungenSub", "", "", False, True, True))


        Report37.SubSteps = anz * (anz - 1) / 2
        c = 0

        ' One summary row per profile in each bucket, including the placeholders.
        ' AddBerechtigungen writes the profile's privileges as detail rows into dtressub.
        For Each OBJCp In ObjColl
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            If OBJCp.m_Coll.Count > 0 Then
                For p1 = 0 To OBJCp.m_Coll.Count - 1
                    ' On abort the method leaves without inserting anything, so the result tables
                    ' stay truncated.
                    If G_Abbruch Then
                        dtressub = Nothing
                        dtress = Nothing
                        Exit Sub
                    End If
                    OBJCp.m_Coll.ElementAt(p1).Value.AddBerechtigungen(dtressub, G_r4PlusProfileAnzeigen, G_r4PlusUrsprungFührendAnzeigen, False, "T_KURS_ProfilabweichungenSub")

                    Dim r As DataRow = dtress.NewRow
                    r("Profil1") = OBJCp.m_Coll.ElementAt(p1).Value.m_Profilnummer
                    r("Useranzahl1") = OBJCp.m_Coll.ElementAt(p1).Value.m_User.Count
                    r("OE_SCHL1") = OBJCp.m_ObjName
                    r("Crunch") = OBJCp.m_Coll.ElementAt(p1).Value.m_Crunch
                    dtress.Rows.Add(r)
                    c += 1
                Next
            End If
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
        Next

        ' Both tables are written only after every bucket has been processed.
        GBasisData.InsertDataTableToSQlTable(dtress, "T_KURS_Profilabweichungen")
        GBasisData.InsertDataTableToSQlTable(dtressub, "T_KURS_ProfilabweichungenSub")

        dtress.Clear()
        dtressub.Clear()
        dtressub = Nothing
        dtress = Nothing
        Report37.IncStep()

        ' The locally built lookup is released only when no collection was passed in.
        If prefetchEigColl Is Nothing Then
            cEigenschaften = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Builds a property lookup with keys of the form "C" &amp; BREC_ZUO_WERT &amp; "|" &amp;
    ''' KRS_OBJEKT_ID &amp; "|" &amp; BREC_ZUO_TYP &amp; "|" &amp; KRS_OBJEKT_TYP. For example, the
    ''' values A, 5, T and 2 give "CA|5|T|2".
    ''' </summary>
    Public Sub CreateEigenschaftenColl(ByRef dt As DataTable, ByRef c As Dictionary(Of String, Eigenschaft))
        Dim cnt As Long = 0

        For Each r As DataRow In dt.Rows
            ' On cancellation the lookup is left partly filled.
            If G_RE.m_HelpClass.m_CancelAction Then Exit Sub
            Dim e1 As New Eigenschaft
            e1.GetFromRS(r)
            ' When two rows produce the same key, the later row's Eigenschaft replaces the earlier
            ' one, so the last row wins.
            If Not c.ContainsKey("C" & r("BREC_ZUO_WERT") & "|" & r("KRS_OBJEKT_ID") & "|" & r("BREC_ZUO_TYP") & "|" & r("KRS_OBJEKT_TYP")) Then
                c.Add("C" & r("BREC_ZUO_WERT") & "|" & r("KRS_OBJEKT_ID") & "|" & r("BREC_ZUO_TYP") & "|" & r("KRS_OBJEKT_TYP"), e1)
            Else
                c("C" & r("BREC_ZUO_WERT") & "|" & r("KRS_OBJEKT_ID") & "|" & r("BREC_ZUO_TYP") & "|" & r("KRS_OBJEKT_TYP")) = e1
            End If
            cnt += 1
        Next


    End Sub
End Module
