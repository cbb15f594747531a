' Collects one profile's privileges, the users or positions holding them, and the distinct origin
' names from DataRow input, then reports or compares them. Add is the entry point per row: the
' first row for an assignment value creates and initializes a Privileg, records its origin through
' AddAufbau and records the user or position, and every row is then passed on to that Privileg.
' Comp walks this profile's and another profile's privileges side by side by name. It either
' answers a yes/no check used by IsEqual or writes difference rows into a DataTable that is
' flushed to a named SQL table. AddBerechtigungen writes one row per privilege of a single profile
' into a DataTable instead.
Option Explicit On

Imports WelneVio.Modules

Public Class Profil

    Public m_Profilnummer As String = ""
    Public m_Name As String
    Public m_Crunch As Boolean
    ''' <summary>
    ''' Distinct origin names, each stored with itself as key so that Contains can test for
    ''' duplicates.
    ''' </summary>
    Public m_Aufbau As Collection
    ''' <summary>
    ''' User or position strings, kept in ascending order without duplicates by InternalAddUser.
    ''' </summary>
    Public m_User As Collection

    ''' <summary>
    ''' Keyed by BREC_ZUO_WERT when filled through Add and by m_Name when filled through
    ''' AddBerechtigung.
    ''' </summary>
    Public m_Privilegien As Dictionary(Of String, Privileg)

    Private Sub InitializeCollections()
        m_Privilegien = New Dictionary(Of String, Privileg)
        m_Aufbau = New Collection
        m_User = New Collection
    End Sub

    Sub New()

        InitializeCollections()
    End Sub

    ''' <summary>
    ''' Merges prof's users one by one through InternalAddUser, so the result stays sorted and free
    ''' of duplicates.
    ''' </summary>
    Sub AddUsers(prof As Profil)
        Dim i As Integer

        If prof.m_User.Count = 0 Then Return
        For i = 1 To prof.m_User.Count
            InternalAddUser(prof.m_User.Item(i))
        Next i

    End Sub
    Sub AddUsersProfilesAndOrigins(prof As Profil)
        Dim i As Integer

        ' When prof has no users the method returns here, before any structure entries or origin
        ' texts are merged.
        If prof.m_User.Count = 0 Then Return
        For i = 1 To prof.m_User.Count
            InternalAddUser(prof.m_User.Item(i))
        Next i


        ' Structure entries are keyed by their own text, so an entry already present here is
        ' skipped rather than raising a duplicate-key error.
        If prof.m_Aufbau.Count > 0 Then
            For i = 1 To prof.m_Aufbau.Count
                If Not Me.m_Aufbau.Contains(prof.m_Aufbau(i)) Then
                    Me.m_Aufbau.Add(prof.m_Aufbau(i), prof.m_Aufbau(i))
                End If
            Next
        End If

        ' Only privileges whose name already exists in this profile are touched; privileges found
        ' only in prof are not added.
        If prof.m_Privilegien.Count > 0 Then
            For i = 0 To prof.m_Privilegien.Count - 1
                If m_Privilegien.ContainsKey(prof.m_Privilegien.ElementAt(i).Value.m_Name) Then

                    ' An empty origin text here simply takes prof's text; otherwise prof's text is
                    ' appended on a new line unless it already occurs as a substring, so merging
                    ' the same profile twice adds nothing. An empty incoming text makes InStr
                    ' return 1, so it is never appended.
                    If m_Privilegien(prof.m_Privilegien.ElementAt(i).Value.m_Name).m_UrsprungText = "" Then
                        m_Privilegien(prof.m_Privilegien.ElementAt(i).Value.m_Name).m_UrsprungText = prof.m_Privilegien.ElementAt(i).Value.m_UrsprungText
                    Else
                        If InStr(m_Privilegien(prof.m_Privilegien.ElementAt(i).Value.m_Name).m_UrsprungText,
                                 prof.m_Privilegien.ElementAt(i).Value.m_UrsprungText) <= 0 Then
                            m_Privilegien(prof.m_Privilegien.ElementAt(i).Value.m_Name).m_UrsprungText =
                                m_Privilegien(prof.m_Privilegien.ElementAt(i).Value.m_Name).m_UrsprungText & vbCrLf &
                                prof.m_Privilegien.ElementAt(i).Value.m_UrsprungText
                        End If
                    End If

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Keeps m_User sorted by VB string comparison and free of duplicates by inserting before the
    ''' first larger entry, or returning on an equal one. Example: with "Anna" and "Paul" stored,
    ''' "Max" is not less than "Anna" but is less than "Paul", so it is inserted before index 2,
    ''' giving "Anna", "Max", "Paul".
    ''' </summary>
    Private Sub InternalAddUser(userName As String)
        Dim i As Integer
        Dim Vorhanden As Boolean

        If m_User.Count = 0 Then
            m_User.Add(userName)
            Return
        End If

        For i = 1 To Me.m_User.Count
            If userName < m_User.Item(i) Then
                Vorhanden = True
                Me.m_User.Add(userName, , i)
                Return

            ElseIf userName = m_User.Item(i) Then
                Vorhanden = True
                Return

            End If
        Next i
        ' Reached only when the loop found no larger or equal entry, so the name belongs at the
        ' end.
        If Not Vorhanden Then
            m_User.Add(userName)
        End If
    End Sub

    ''' <summary>
    ''' Builds a display string such as "userA (7 - OE: 12 - St: 3)" from the user name, the
    ''' optional USER_ID, the trimmed OE_SCHL and OE_STLL_LFDN; without USER_ID it reads "userA (OE:
    ''' 12 - St: 3)".
    ''' </summary>
    Sub AddUser(rs As DataRow)
        Dim s_user As String

        ' Rows lacking any of the three required fields are ignored, so no user is recorded for
        ' them.
        If Not (DbStuff.FieldExists(rs, "USERNAME") And DbStuff.FieldExists(rs, "OE_SCHL") And
            DbStuff.FieldExists(rs, "OE_STLL_LFDN")) Then
            Return
        End If
        s_user = ""
        If DbStuff.FieldExists(rs, "USER_ID") Then
            If rs.Table.Columns("USER_ID") IsNot Nothing Then
                s_user = rs.Item("USER_ID") & " - "
            End If

        End If
        s_user = CStr(rs.Item("userName")) & " (" & s_user & "OE: " & Trim(Convert.ToString(rs.Item("OE_SCHL"))) & " - St: " & rs.Item("OE_STLL_LFDN") & ")"

        InternalAddUser(s_user)

    End Sub
    ''' <summary>
    ''' Used instead of AddUser for position reports; the object name is stored as is, through the
    ''' same sorted insert.
    ''' </summary>
    Sub AddStelle(rs As DataRow)
        If DbStuff.FieldExists(rs, "Objektname") Then
            InternalAddUser(rs.Item("Objektname"))
        End If
    End Sub
    ''' <summary>
    ''' Returns the users joined by CRLF in their stored sorted order, or an empty string when there
    ''' are none.
    ''' </summary>
    Function GetUsers() As String
        Dim i As Integer
        Dim s As String
        Dim s1 As String

        s = ""

        If (m_User.Count = 0) Then
            Return s
        End If


        s1 = ""
        For i = 1 To m_User.Count
            If Len(s1) > 0 Then
                s1 = s1 & vbCrLf & m_User(i)
            Else
                s1 = m_User(i)
            End If

        Next i

        s = s1
        Return s

    End Function

    ''' <summary>
    ''' Derives two strings from the row's origin columns. The display text, which can carry the
    ''' user and " Zust: " responsible parts, is written to priv.m_UrsprungText and returned. The
    ''' origin name, without those parts, is added once to m_Aufbau, so several users with the same
    ''' origin share one structure entry.
    ''' </summary>
    Function AddAufbau(rs As DataRow, ByRef priv As Privileg) As String
        Dim xu_Zuweisung As Boolean

        xu_Zuweisung = Not rs.Table.Columns.Contains("Ursprung1") And Not rs.Table.Columns.Contains("Ursprung2")
        Dim priv_Ursprung_2 As String
        Dim priv_Ursprungsname As String

        ' Neither origin column exists, so the privilege counts as directly assigned. When
        ' G_Profilvergleich is set, both strings are just the BREC_ZUO_WERT value; otherwise the
        ' display text gets a second, indented line naming the user.
        If Not rs.Table.Columns.Contains("Ursprung1") And Not rs.Table.Columns.Contains("Ursprung2") Then
            If G_Profilvergleich Then
                priv_Ursprung_2 = Convert.ToString(rs.Item("BREC_ZUO_WERT"))
                priv_Ursprungsname = Convert.ToString(rs.Item("BREC_ZUO_WERT"))
            Else
                priv_Ursprung_2 = "Direkt zugewiesen: " & rs.Item("BREC_ZUO_WERT") & vbCrLf & "         User " &
                                  CStr(rs.Item("userName")) & " (OE: " & Trim(Convert.ToString(rs.Item("OE_SCHL"))) & " - St: " &
                                  rs.Item("OE_STLL_LFDN") & ")"
                priv_Ursprungsname = "Direkt zugewiesen: " & rs.Item("BREC_ZUO_WERT")
            End If
        ElseIf Not rs.Table.Columns.Contains("Ursprung2") Then
            If Microsoft.VisualBasic.Left(Convert.ToString(rs.Item("Ursprung1")), 29) = "Ursprung: Profil 000000000000" Then
                priv_Ursprung_2 = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11)
                priv_Ursprungsname = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11)
            ElseIf Microsoft.VisualBasic.Left(Convert.ToString(rs.Item("Ursprung1")), 10) = "Ursprung: " Then
                priv_Ursprung_2 = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11) & IIf(Microsoft.VisualBasic.Left(Convert.ToString(rs.Item("Ursprung1")), 17) = "Ursprung: Stelle ", " - User " & CStr(rs.Item("userName")), "")
                priv_Ursprungsname = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11)
                ' A responsible party is appended to the display text only when it is non-empty
                ' and not "Unbekannt"; the origin name never carries it.
                If DbStuff.FieldExists(rs, "Verantwortlich1") AndAlso
                    (rs.Item("Verantwortlich1").ToString <> "" And
                    rs.Item("Verantwortlich1").ToString <> "Unbekannt") Then
                    priv_Ursprung_2 = priv_Ursprung_2 & " Zust: " & rs.Item("Verantwortlich1")
                End If
            Else
                priv_Ursprung_2 = Convert.ToString(rs.Item("Ursprung1"))
                priv_Ursprungsname = Convert.ToString(rs.Item("Ursprung1"))
                If DbStuff.FieldExists(rs, "Verantwortlich1") AndAlso
                    (rs.Item("Verantwortlich1").ToString <> "" And
                    rs.Item("Verantwortlich1").ToString <> "Unbekannt") Then
                    priv_Ursprung_2 = priv_Ursprung_2 & " Zust: " & rs.Item("Verantwortlich1")
                End If
            End If

        Else
            ' Ursprung2 exists, so Ursprung1 is shortened as above, without the profile special
            ' case, and then both strings get Ursprung2 as a second line indented by four spaces.
            If Microsoft.VisualBasic.Left(Convert.ToString(rs.Item("Ursprung1")), 10) = "Ursprung: " Then
                priv_Ursprung_2 = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11) &
                                  IIf(Microsoft.VisualBasic.Left(Convert.ToString(rs.Item("Ursprung1")), 17) =
                                     "Ursprung: Stelle ", " - User " & CStr(rs.Item("userName")), "")
                priv_Ursprungsname = Microsoft.VisualBasic.Mid(Convert.ToString(rs.Item("Ursprung1")), 11)

                If DbStuff.FieldExists(rs, "Verantwortlich1") AndAlso
                    (rs.Item("Verantwortlich1").ToString <> "" And rs.Item("Verantwortlich1").ToString <> "Unbekannt") Then
                    priv_Ursprung_2 = priv_Ursprung_2 & " Zust: " & rs.Item("Verantwortlich1")
                End If
            Else
                priv_Ursprung_2 = Convert.ToString(rs.Item("Ursprung1"))
                priv_Ursprungsname = Convert.ToString(rs.Item("Ursprung1"))
                If DbStuff.FieldExists(rs, "Verantwortlich1") AndAlso
                    (rs.Item("Verantwortlich1").ToString <> "" And rs.Item("Verantwortlich1").ToString <> "Unbekannt") Then
                    priv_Ursprung_2 = priv_Ursprung_2 & " Zust: " & rs.Item("Verantwortlich1")
                End If
            End If


            priv_Ursprung_2 = priv_Ursprung_2 & vbCrLf & "    " & rs.Item("Ursprung2")
            priv_Ursprungsname = priv_Ursprungsname & vbCrLf & "    " & rs.Item("Ursprung2")

            If DbStuff.FieldExists(rs, "Verantwortlich2") AndAlso
                (rs.Item("Verantwortlich2").ToString <> "" And rs.Item("Verantwortlich2").ToString <> "Unbekannt") Then
                priv_Ursprung_2 = priv_Ursprung_2 & " Zust: " & rs.Item("Verantwortlich2")
            End If
        End If
        ' The name serves as its own key, so a repeated origin is stored only once.
        If Not Me.m_Aufbau.Contains(priv_Ursprungsname) Then
            Me.m_Aufbau.Add(priv_Ursprungsname, priv_Ursprungsname)
        End If

        priv.m_UrsprungText = priv_Ursprung_2
        Return priv_Ursprung_2
    End Function
    Function GetAufbau() As String
        Dim i As Integer
        Dim s As String
        Dim s1 As String

        s = ""

        If (m_Aufbau.Count = 0) Then
            Return s
        End If


        s1 = ""
        For i = 1 To m_Aufbau.Count - 0
            If Len(s1) > 0 Then
                s1 = s1 & vbCrLf & m_Aufbau(i)
            Else
                s1 = m_Aufbau(i)
            End If

        Next i
        s = s1
        Return s


    End Function

    ''' <summary>
    ''' Convenience overload that forwards to the full Add without property data.
    ''' </summary>
    Overloads Sub Add(stellenReport As Boolean, rs As DataRow, Optional pg As Boolean = False)

        Call Add(stellenReport, rs, pg, Nothing)

    End Sub
    ''' <summary>
    ''' Groups rows by BREC_ZUO_WERT. Only the row that introduces a new value initializes the
    ''' Privileg, sets its origin and records its user or position. Every row, the first included,
    ''' is then passed to Ber.Add together with pg and eigColl.
    ''' </summary>
    Overloads Sub Add(ByVal stellenReport As Boolean, ByVal row As DataRow, ByVal pg As Boolean, ByVal eigColl As Dictionary(Of String, Eigenschaft))
        Dim Ber As Privileg
        If m_Privilegien.ContainsKey(row.Item("BREC_ZUO_WERT")) Then
            Ber = m_Privilegien.Item(row.Item("BREC_ZUO_WERT"))
        Else
            Ber = New Privileg
            Ber.Init(row)
            AddAufbau(row, Ber)
            m_Privilegien.Add(Convert.ToString(row.Item("BREC_ZUO_WERT")), Ber)
            ' stellenReport chooses whether the row is recorded as a user, which needs the user
            ' and OE columns, or as a position by object name.
            If Not stellenReport Then
                AddUser(row)
            Else
                AddStelle(row)
            End If

        End If

        Ber.Add(row, pg, eigColl)
        Ber = Nothing

    End Sub
    ''' <summary>
    ''' Property rows for an assignment value that Add has not yet registered are ignored, so
    ''' privileges must be added first.
    ''' </summary>
    Sub AddEigenschaft(ByVal rs As DataRow)
        If m_Privilegien.ContainsKey(rs.Item("BREC_ZUO_WERT")) Then
            m_Privilegien.Item(rs.Item("BREC_ZUO_WERT")).AddEigenschaft(rs)
        End If
    End Sub

    ''' <summary>
    ''' Runs Comp without a target table, which stops at the first difference; the profiles count as
    ''' equal only when the difference counter stays zero.
    ''' </summary>
    Overloads Function IsEqual(prof As Profil, storeProfile As Boolean, ignoreSecondUser As Boolean) As Boolean
        Dim unt As Integer
        Call Comp(prof, Nothing, unt, storeProfile, ignoreSecondUser, False, True)
        If unt > 0 Then
            IsEqual = False
        Else
            IsEqual = True
        End If
    End Function

    ''' <summary>
    ''' Writes each privilege of this profile alone into dt, one row per privilege. Nothing, not
    ''' even the profile info, is written when the profile has no privileges.
    ''' </summary>
    Sub AddBerechtigungen(ByVal dt As System.Data.DataTable,
                          Optional ByVal storeProfile As Boolean = True,
                          Optional ByVal ursprungFührendAnzeigen As Boolean = True,
                          Optional ByVal ignoreSecondUser As Boolean = False,
                          Optional tabname As String = "")

        If m_Privilegien.Count <= 0 Then
            Return
        End If

        Dim intHelp As Integer
        Dim varHelp As String
        Dim intPrivSize As Integer
        Dim drUnterschied As DataRow
        Dim first As Boolean
        first = True

        intPrivSize = m_Privilegien.Count - 1
        varHelp = ""

        For intHelp = 0 To intPrivSize
            ' The profile info is stored exactly once, just before the first privilege row.
            If first Then
                first = False
                Profilgruppen.StoreProfilInfo(Me, Nothing, dt, ursprungFührendAnzeigen, ignoreSecondUser, tabname)
            End If

            drUnterschied = dt.NewRow
            drUnterschied.Item("Unterschied1Art") = m_Privilegien.ElementAt(intHelp).Value.m_Name
            drUnterschied.Item("Profil1") = m_Profilnummer
            ' varHelp goes to DumpAll together with the current structure list, and whatever it
            ' holds afterwards is written to Unterschied2.
            drUnterschied.Item("Unterschied1") = m_Privilegien.ElementAt(intHelp).Value.DumpAll(varHelp, True, GetAufbau(), storeProfile)
            drUnterschied.Item("Unterschied2") = varHelp
            drUnterschied.Item("KRS_ZUO_OBJEKT_ID_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_KRS_ZUO_OBJEKT_ID
            drUnterschied.Item("BREC_ZUO_TYP_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_BREC_ZUO_TYP
            drUnterschied.Item("KRS_OBJEKT_TYP_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_KRS_OBJEKT_TYP
            drUnterschied.Item("UrsprungID_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_UrsprungID
            drUnterschied.Item("UrsprungID2_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_UrsprungID2
            drUnterschied.Item("UrsprungObjekttyp_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_UrsprungObjektTyp
            drUnterschied.Item("UrsprungObjekttyp2_1") = Me.m_Privilegien.ElementAt(intHelp).Value.m_UrsprungObjektTyp2
            dt.Rows.Add(drUnterschied)

        Next intHelp
    End Sub

    ''' <summary>
    ''' Compares this profile's privileges with prof's by walking both with a cursor each and
    ''' matching on m_Name; names present on one side only become difference rows and increase unt.
    ''' Pairs are matched correctly only when both sides enumerate in ascending name order. When rs
    ''' is Nothing, the first difference sets unt and ends the check; otherwise every difference is
    ''' recorded and rs is flushed to tabname at the end. unt is ByRef and is not reset here, so it
    ''' counts on from the caller's value.
    ''' </summary>
    Sub Comp(prof As Profil, rs As DataTable, ByRef unt As Integer, storeProfile As Boolean, ignoreSecondUser As Boolean, tabname As String, Optional auchUserOhneAbweichungenAndrucken As Boolean = True)
        Dim PrivIndex As Integer
        Dim ProfIndex As Integer
        Dim Same As Boolean
        Dim Sn As String

        Sn = ""
        Same = True

        PrivIndex = 0
        ProfIndex = 0

        ' In this mode the profile info is written up front for every compared pair, and Same is
        ' cleared so that it is not written again before the first difference.
        If auchUserOhneAbweichungenAndrucken And rs IsNot Nothing Then
            Profilgruppen.StoreProfilInfo(Me, prof, rs, storeProfile, ignoreSecondUser, tabname)
            Same = False
        End If

        ' The loop runs until both cursors are past their last element. Example: here {A, C},
        ' there {A, B}: A is matched; C is not less than B, so B becomes a row missing here; then
        ' the other side is exhausted and C becomes a row missing there, so unt grows by 2.
        Do While Not (PrivIndex > m_Privilegien.Count - 1 And ProfIndex > prof.m_Privilegien.Count - 1)
            If PrivIndex <= m_Privilegien.Count - 1 Then
                If ProfIndex <= prof.m_Privilegien.Count - 1 Then

                    If m_Privilegien.ElementAt(PrivIndex).Value.m_Name = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name Then
                        ' Equal names are passed to the privilege comparison, which receives unt
                        ' and Same for its own detail rows.
                        m_Privilegien.ElementAt(PrivIndex).Value.Comp(rs, Me, prof, prof.m_Privilegien.ElementAt(ProfIndex).Value, unt, Same, storeProfile, ignoreSecondUser, tabname)

                        ' In check-only mode any difference found inside the pair ends the walk.
                        If rs Is Nothing And unt > 0 Then
                            Exit Do
                        End If

                        ProfIndex = ProfIndex + 1
                        PrivIndex = PrivIndex + 1
                    Else
                        If rs Is Nothing Then
                            unt = 1
                            Exit Sub
                        End If


                        ' The smaller name cannot appear later on the other side in ordered input,
                        ' so it is reported as missing there and only its own cursor advances.
                        If m_Privilegien.ElementAt(PrivIndex).Value.m_Name < prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name Then
                            ' Same makes sure the profile info is written only once, before the
                            ' first difference, when it was not already written up front.
                            If Same Then
                                Same = False
                                If Not auchUserOhneAbweichungenAndrucken Then
                                    Profilgruppen.StoreProfilInfo(Me, prof, rs, storeProfile, ignoreSecondUser, tabname)
                                End If
                            End If

                            Dim drUnterschied As DataRow
                            drUnterschied = rs.NewRow
                            drUnterschied.Item("Unterschied1Art") = m_Privilegien.ElementAt(PrivIndex).Value.m_Name
                            drUnterschied.Item("Unterschied2Art") = "Berechtigung '" & Trim(m_Privilegien.ElementAt(PrivIndex).Value.m_Name) & "' fehlt"
                            drUnterschied.Item("Profil1") = m_Profilnummer
                            drUnterschied.Item("Profil2") = prof.m_Profilnummer
                            drUnterschied.Item("Unterschied1") = m_Privilegien.ElementAt(PrivIndex).Value.DumpAll(Sn, False, "", True)
                            drUnterschied.Item("KRS_ZUO_OBJEKT_ID_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_KRS_ZUO_OBJEKT_ID
                            drUnterschied.Item("BREC_ZUO_TYP_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_BREC_ZUO_TYP
                            drUnterschied.Item("KRS_OBJEKT_TYP_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_KRS_OBJEKT_TYP
                            drUnterschied.Item("UrsprungID_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungID
                            drUnterschied.Item("UrsprungID2_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungID2
                            drUnterschied.Item("UrsprungObjekttyp_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungObjektTyp
                            drUnterschied.Item("UrsprungObjekttyp2_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungObjektTyp2
                            rs.Rows.Add(drUnterschied)

                            unt = unt + 1

                            PrivIndex = PrivIndex + 1
                        Else

                            ' The other side's name is smaller, so it is reported as missing in
                            ' this profile, with its data in the "_2" columns.
                            If Same Then
                                Same = False
                                If Not auchUserOhneAbweichungenAndrucken Then
                                    Profilgruppen.StoreProfilInfo(Me, prof, rs, storeProfile, ignoreSecondUser, tabname)
                                End If
                            End If

                            Dim drUnterschied As DataRow
                            drUnterschied = rs.NewRow
                            drUnterschied.Item("Unterschied1Art") = "Berechtigung '" & Trim(prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name) & "' fehlt"
                            drUnterschied.Item("Unterschied2Art") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name
                            drUnterschied.Item("Profil1") = m_Profilnummer
                            drUnterschied.Item("Profil2") = prof.m_Profilnummer
                            drUnterschied.Item("Unterschied2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.DumpAll(Sn, False, "", True)
                            drUnterschied.Item("KRS_ZUO_OBJEKT_ID_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_KRS_ZUO_OBJEKT_ID
                            drUnterschied.Item("BREC_ZUO_TYP_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_BREC_ZUO_TYP
                            drUnterschied.Item("KRS_OBJEKT_TYP_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_KRS_OBJEKT_TYP
                            drUnterschied.Item("UrsprungID_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungID
                            drUnterschied.Item("UrsprungID2_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungID2
                            drUnterschied.Item("UrsprungObjekttyp_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungObjektTyp
                            drUnterschied.Item("UrsprungObjekttyp2_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungObjektTyp2
                            rs.Rows.Add(drUnterschied)
                            unt = unt + 1

                            ProfIndex = ProfIndex + 1
                        End If
                    End If
                Else
                    ' The other side is exhausted, so each remaining privilege of this profile is
                    ' reported as missing there.
                    If rs Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If

                    If Same Then
                        Same = False
                        If Not auchUserOhneAbweichungenAndrucken Then
                            Profilgruppen.StoreProfilInfo(Me, prof, rs, True, ignoreSecondUser, tabname)
                        End If
                    End If

                    Dim drUnterschied As DataRow
                    ' Rows.Add() adds the empty row to the table at once, and its fields are
                    ' filled in afterwards.
                    drUnterschied = rs.Rows.Add()
                    drUnterschied.Item("Unterschied1Art") = m_Privilegien.ElementAt(PrivIndex).Value.m_Name
                    drUnterschied.Item("Unterschied2Art") = "Berechtigung '" & Trim(m_Privilegien.ElementAt(PrivIndex).Value.m_Name) & "' fehlt"
                    drUnterschied.Item("Profil1") = m_Profilnummer
                    drUnterschied.Item("Profil2") = prof.m_Profilnummer
                    drUnterschied.Item("Unterschied1") = m_Privilegien.ElementAt(PrivIndex).Value.DumpAll(Sn, False, "", True)
                    drUnterschied.Item("KRS_ZUO_OBJEKT_ID_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_KRS_ZUO_OBJEKT_ID
                    drUnterschied.Item("BREC_ZUO_TYP_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_BREC_ZUO_TYP
                    drUnterschied.Item("KRS_OBJEKT_TYP_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_KRS_OBJEKT_TYP
                    drUnterschied.Item("UrsprungID_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungID
                    drUnterschied.Item("UrsprungID2_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungID2
                    drUnterschied.Item("UrsprungObjekttyp_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungObjektTyp
                    drUnterschied.Item("UrsprungObjekttyp2_1") = Me.m_Privilegien.ElementAt(PrivIndex).Value.m_UrsprungObjektTyp2
                    unt = unt + 1
                    PrivIndex = PrivIndex + 1
                End If

            Else
                ' This profile is exhausted, so each remaining privilege of prof is reported as
                ' missing here.
                If ProfIndex <= prof.m_Privilegien.Count - 1 Then
                    If rs Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If

                    If Same Then
                        Same = False
                        If Not auchUserOhneAbweichungenAndrucken Then
                            Profilgruppen.StoreProfilInfo(Me, prof, rs, True, ignoreSecondUser, tabname)
                        End If
                    End If

                    Dim drUnterschied As DataRow
                    drUnterschied = rs.Rows.Add()
                    drUnterschied.Item("Unterschied1Art") = "Berechtigung '" & Trim(prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name) & "' fehlt"
                    drUnterschied.Item("Unterschied2Art") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_Name
                    drUnterschied.Item("Profil1") = m_Profilnummer
                    drUnterschied.Item("Profil2") = prof.m_Profilnummer
                    drUnterschied.Item("Unterschied2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.DumpAll(Sn, False, "", True)
                    drUnterschied.Item("KRS_ZUO_OBJEKT_ID_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_KRS_ZUO_OBJEKT_ID
                    drUnterschied.Item("BREC_ZUO_TYP_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_BREC_ZUO_TYP
                    drUnterschied.Item("KRS_OBJEKT_TYP_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_KRS_OBJEKT_TYP
                    drUnterschied.Item("UrsprungID_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungID
                    drUnterschied.Item("UrsprungID2_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungID2
                    drUnterschied.Item("UrsprungObjekttyp_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungObjektTyp
                    drUnterschied.Item("UrsprungObjekttyp2_2") = prof.m_Privilegien.ElementAt(ProfIndex).Value.m_UrsprungObjektTyp2
                    unt = unt + 1
                    ProfIndex = ProfIndex + 1
                End If

            End If

            ' Once the count exceeds G_NeededMatch, the method returns at once, so the flush below
            ' is not reached.
            If unt > G_NeededMatch Then Exit Sub

        Loop

        ' The collected rows are sent to tabname and the table is cleared. When no difference was
        ' counted, one "Kein Unterschied" row is written and sent in the same way, so every
        ' compared pair leaves at least one record.
        If Not rs Is Nothing Then
            GBasisData.InsertDataTableToSQlTable(rs, tabname)
            rs.Clear()
            If unt = 0 And Not rs Is Nothing Then
                Dim drUnterschied As DataRow
                drUnterschied = rs.Rows.Add()
                drUnterschied.Item("Profil1") = m_Profilnummer
                drUnterschied.Item("Profil2") = prof.m_Profilnummer
                drUnterschied.Item("Unterschied1") = "Kein Unterschied"
                drUnterschied.Item("Unterschied2") = "Kein Unterschied"
                GBasisData.InsertDataTableToSQlTable(rs, tabname)
                rs.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores a new Privileg filled by Copy instead of the passed instance, keyed by m_Name; when
    ''' that name is already present, the first entry is kept and the new one is dropped.
    ''' </summary>
    Public Sub AddBerechtigung(ByVal Ber As Privileg)
        Dim BerAdd As New Privileg
        BerAdd.Copy(Ber)
        If Not m_Privilegien.ContainsKey(BerAdd.m_Name) Then
            m_Privilegien.Add(BerAdd.m_Name, BerAdd)
        End If
    End Sub

End Class
