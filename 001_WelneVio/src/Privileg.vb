' Holds one privilege of a profile and compares it with the same privilege from a second profile.
' A privilege here is nine action flags, object and origin identifiers, and two keyed collections:
' fine-definition sets and properties. Init reads the flags from one row, and Add then merges
' further rows into the collections. Entries whose value is "AUS OE" are expanded by running a
' decrypted per-org-unit query once for each org-unit row. DumpAll renders the privilege as text,
' and Comp writes each difference between two privileges as a row to a database table. Both
' collections are keyed by each entry's m_CompStr, so duplicates are skipped and comparison is a
' key lookup.
Imports WelneVio.Modules

Public Class Privileg
    ''' <summary>
    ''' Set by Init from BREC_ZUO_WERT. It labels every difference row written by Comp and appears
    ''' trimmed inside their messages.
    ''' </summary>
    Public m_Name As String = ""
    ''' <summary>
    ''' The nine action flags hold the column text exactly as read, or "-" where Init found the
    ''' column empty or DBNull. Comp compares them as plain strings, and DumpAll treats "-" as the
    ''' default for all of them except m_NGTN.
    ''' </summary>
    Public m_ENFG As String = ""
    Public m_AEND As String = ""
    Public m_LOES As String = ""
    Public m_DRCK As String = ""
    Public m_EXPO As String = ""
    Public m_GRPK As String = ""
    Public m_4APZ As String = ""
    Public m_NGTN As String = ""
    Public m_UEST As String = ""
    ''' <summary>
    ''' Stays empty unless the row has this column with a non-null value. Only the value "J" makes
    ''' DumpAll print the special-privilege header.
    ''' </summary>
    Public m_BREC_ZUO_SO_KZ As String = ""
    ''' <summary>
    ''' These three ids and the four origin fields are filled only by Add with pg True. Comp copies
    ''' them into the _1 and _2 columns of every difference row, so each row can be traced to its
    ''' source objects.
    ''' </summary>
    Public m_KRS_ZUO_OBJEKT_ID As String = ""
    Public m_BREC_ZUO_TYP As String = ""
    Public m_KRS_OBJEKT_TYP As String = ""
    Public m_UrsprungID As String = ""
    Public m_UrsprungID2 As String = ""
    Public m_UrsprungObjektTyp As String = ""
    Public m_UrsprungObjektTyp2 As String = ""
    ''' <summary>
    ''' Keyed by each set's m_CompStr. A set whose key is already present is not added again, and
    ''' Comp matches sets between two privileges only through this key.
    ''' </summary>
    Public m_Feindefinitionssatz As Dictionary(Of String, FeindefinitionsSatz)
    ''' <summary>
    ''' Keyed by m_CompStr in the same way as the fine-definition sets, with the same
    ''' skip-on-duplicate rule.
    ''' </summary>
    Public m_Eigenschaften As Dictionary(Of String, Eigenschaft)
    Public m_Erläuterungen As String = ""
    Public m_UrsprungText As String = ""        'aus welchem Ursprung kommt ein Unterschied
    ''' <summary>
    ''' Runs from New, so both dictionaries exist before Init, Add, DumpAll, Comp or Copy touch
    ''' them.
    ''' </summary>
    Private Sub InitializeCollections()
        m_Feindefinitionssatz = New Dictionary(Of String, FeindefinitionsSatz)
        m_Eigenschaften = New Dictionary(Of String, Eigenschaft)
    End Sub
    Public Sub New()
        InitializeCollections()
    End Sub
    ''' <summary>
    ''' Every flag column read here must exist in the row, because it is indexed directly. Only
    ''' BREC_ZUO_SO_KZ is checked with FieldExists first.
    ''' </summary>
    Public Sub Init(ByVal row As DataRow)
        m_Name = Convert.ToString(row("BREC_ZUO_WERT"))
        ' Convert.ToString turns DBNull into an empty string, so a null column and an empty column
        ' both give "-". Any other value is stored unchanged, for example "j" stays "j".
        m_LOES = IIf(UCase$(Convert.ToString(row("BREC_LOES_KPTZ"))) = "", "-", row("BREC_LOES_KPTZ"))
        m_AEND = IIf(UCase$(Convert.ToString(row("BREC_AEND_KPTZ"))) = "", "-", row("BREC_AEND_KPTZ"))
        m_ENFG = IIf(UCase$(Convert.ToString(row("BREC_ENFG_KPTZ"))) = "", "-", row("BREC_ENFG_KPTZ"))
        m_DRCK = IIf(UCase$(Convert.ToString(row("BREC_DRCK_KPTZ"))) = "", "-", row("BREC_DRCK_KPTZ"))
        m_EXPO = IIf(UCase$(Convert.ToString(row("BREC_EXPO_KPTZ"))) = "", "-", row("BREC_EXPO_KPTZ"))
        m_GRPK = IIf(UCase$(Convert.ToString(row("BREC_GRPK_KPTZ"))) = "", "-", row("BREC_GRPK_KPTZ"))
        m_4APZ = IIf(UCase$(Convert.ToString(row("BREC_4APZ_KZ"))) = "", "-", row("BREC_4APZ_KZ"))
        m_NGTN = IIf(UCase$(Convert.ToString(row("BREC_NGTN_KZ"))) = "", "-", row("BREC_NGTN_KZ"))
        m_UEST = IIf(UCase$(Convert.ToString(row("BREC_UEST_KZ"))) = "", "-", row("BREC_UEST_KZ"))
        If FieldExists(row, "BREC_ZUO_SO_KZ") Then
            If Not IsDBNull(row("BREC_ZUO_SO_KZ")) Then
                m_BREC_ZUO_SO_KZ = Convert.ToString(row("BREC_ZUO_SO_KZ"))
            End If
        End If
        ' The explanatory text is stored as returned. DumpAll appends it only when it is not
        ' empty.
        m_Erläuterungen = GetR4PlusText(row)
    End Sub
    ''' <summary>
    ''' With pg True the row also sets the object and origin ids and pulls the matching property
    ''' from eigColl. The fine-definition part below runs on every call, whatever pg is.
    ''' </summary>
    Public Sub Add(ByVal rs As DataRow, ByVal pg As Boolean, ByVal eigColl As Dictionary(Of String, Eigenschaft))
        'pg = Privilegiengruppe
        Dim fds As New FeindefinitionsSatz
        ' Receives org-unit query results. It is replaced after the property query so that the
        ' fine-definition query loads into an empty table instead of adding to the earlier rows.
        Dim oeTab As New DataTable
        Dim ausOeMaske As Integer, addIt As Boolean

        If pg Then
            ' IIf evaluates both branches, so these three columns must exist in every row even
            ' when they are null. The origin columns that follow are guarded with FieldExists
            ' because not every row source carries them.
            m_KRS_ZUO_OBJEKT_ID = IIf(IsDBNull(rs("KRS_ZUO_OBJEKT_ID")), "", rs("KRS_ZUO_OBJEKT_ID"))
            m_BREC_ZUO_TYP = IIf(IsDBNull(rs("BREC_ZUO_TYP")), "", rs("BREC_ZUO_TYP"))
            m_KRS_OBJEKT_TYP = IIf(IsDBNull(rs("KRS_OBJEKT_TYP")), "", rs("KRS_OBJEKT_TYP"))
            If FieldExists(rs, "UrsprungID") Then
                m_UrsprungID = IIf(IsDBNull(rs("UrsprungID")), "", rs("UrsprungID"))
            End If
            If FieldExists(rs, "UrsprungID2") Then
                m_UrsprungID2 = IIf(IsDBNull(rs("UrsprungID2")), "", rs("UrsprungID2"))
            End If
            If FieldExists(rs, "UrsprungID") And FieldExists(rs, "UrsprungObjektTyp") Then
                ' The type is blanked when UrsprungID is null, not when the type column is null.
                ' So a type is kept only together with an id.
                m_UrsprungObjektTyp = IIf(IsDBNull(rs("UrsprungID")), "", rs("UrsprungObjektTyp"))
            End If
            If FieldExists(rs, "UrsprungObjekttyp2") Then
                ' The same pairing applies to the second origin: the type is blanked when
                ' UrsprungID2 is null.
                m_UrsprungObjektTyp2 = IIf(IsDBNull(rs("UrsprungID2")), "", rs("UrsprungObjektTyp2"))
            End If
            ' The lookup key is "C" followed by value, object id, assignment type and object type,
            ' joined with "|". For example, value X, id 17, type T and object type O give
            ' "CX|17|T|O". The lookup is skipped if any of the three ids is null.
            If Not IsDBNull(rs("KRS_ZUO_OBJEKT_ID")) And Not IsDBNull(rs("BREC_ZUO_TYP")) And Not IsDBNull(rs("KRS_OBJEKT_TYP")) Then
                If eigColl.ContainsKey("C" & rs("BREC_ZUO_WERT") & "|" & rs("KRS_ZUO_OBJEKT_ID") & "|" & rs("BREC_ZUO_TYP") & "|" & rs("KRS_OBJEKT_TYP")) Then
                    Dim e As Eigenschaft = eigColl("C" & rs("BREC_ZUO_WERT") & "|" & rs("KRS_ZUO_OBJEKT_ID") & "|" & rs("BREC_ZUO_TYP") & "|" & rs("KRS_OBJEKT_TYP"))
                    If e.AusOE() And FieldExists(rs, "OE_ID") Then
                        If Not IsDBNull(rs("OE_ID")) Then
                            'Wert holen, Eigenschaften der OEs!!
                            Dim s As String = Decrypt(New System.IO.StreamReader(System.IO.Path.Combine(m_CfgStatementPath, "Query_a_OE_Soll_Profil_Kompetenz.txt"), System.Text.Encoding.UTF8).ReadToEnd)
                            s = Replace(s, "[OEDID]", Replace(Convert.ToString(rs("OE_ID")), "'", "''"), , , vbTextCompare)
                            s = Replace(s, "[BERECHTIGUNG]", Replace(Convert.ToString(rs("BREC_ZUO_WERT")), "'", "''"), , , vbTextCompare)
                            oeTab.Load(GBasisData.ExecuteQueryReader(s, "", "", False, True, True))
                            ' Each org-unit row yields its own copy of the property, with the
                            ' value taken from that row. One property marked as coming from the
                            ' org unit can therefore become several entries, one per distinct
                            ' m_CompStr.
                            For Each r As DataRow In oeTab.Rows
                                Dim myEig As New Eigenschaft    'Copy er bestehenden und ändere den Wert = AUS OE
                                With myEig
                                    myEig.Copy(e)
                                    myEig.SetAusOE(r)
                                    myEig.SetCompStr()
                                    If Not m_Feindefinitionssatz.ContainsKey(myEig.m_CompStr) Then
                                        AddEigenschaftKopie(myEig)
                                    End If
                                End With
                                myEig = Nothing
                            Next
                            oeTab = New DataTable
                        Else
                            AddEigenschaftKopie(e)
                        End If
                    Else
                        ' When the property is not marked as coming from the org unit, or the row
                        ' has no OE_ID column, it is likewise copied unchanged.
                        AddEigenschaftKopie(e)
                    End If
                    e = Nothing
                End If
            End If
        End If

        ' A definition counts as active only when its flag column reads "J" in either case.
        ' Inactive definitions are not read from the row at all.
        fds.m_FD1_Aktiv = UCase$(Convert.ToString(rs("EIGS_FDEF_KZ_1"))) = "J"
        fds.m_FD2_Aktiv = UCase$(Convert.ToString(rs("EIGS_FDEF_KZ_2"))) = "J"
        fds.m_FD3_Aktiv = UCase$(Convert.ToString(rs("EIGS_FDEF_KZ_3"))) = "J"
        ' Bit mask of definitions whose value comes from the organisational unit: FD1 adds 1, FD2
        ' adds 2, FD3 adds 4. If FD1 and FD3 both read "AUS OE", ausOeMaske is 5.
        ausOeMaske = 0
        ' AddFDef fills the definition from this row even when it returns 1. The value "AUS OE"
        ' therefore stays in fds and is what gets stored if no org-unit row replaces it.
        If fds.m_FD1_Aktiv Then ausOeMaske += IIf(AddFDef(rs, fds.m_FD1, "1") > 0, 1, 0)
        If fds.m_FD2_Aktiv Then ausOeMaske += IIf(AddFDef(rs, fds.m_FD2, "2") > 0, 2, 0)
        If fds.m_FD3_Aktiv Then ausOeMaske += IIf(AddFDef(rs, fds.m_FD3, "3") > 0, 4, 0)
        addIt = True            'Dumm, bei ausOeMaske = 0 darf aber der Fall nicht verloren gehen, da Profil das prüft
        ' Org-unit expansion needs an OE_ID column with a non-null, non-empty value. Without one,
        ' addIt stays True and the base set, still carrying "AUS OE", is stored further down.
        If ausOeMaske > 0 Then
            If FieldExists(rs, "OE_ID") Then
                If Not IsDBNull(rs("OE_ID")) Then
                    If rs("OE_ID") <> "" Then
                        'Wert holen, Feindefinitionen der OEs!!
                        Dim s As String = Decrypt(New System.IO.StreamReader(System.IO.Path.Combine(m_CfgStatementPath, "Query_a_OE_Soll_Profil_FDEF.txt"), System.Text.Encoding.UTF8).ReadToEnd)
                        s = Replace(s, "[OEDID]", Replace(Convert.ToString(rs("OE_ID")), "'", "''"), , , vbTextCompare)
                        s = Replace(s, "[BERECHTIGUNG]", Replace(Convert.ToString(rs("BREC_ZUO_WERT")), "'", "''"), , , vbTextCompare)
                        oeTab.Load(GBasisData.ExecuteQueryReader(s, "", "", False, True, True))
                        ' For each org-unit row the base set is copied, and only the definitions
                        ' whose bit is set in ausOeMaske are re-read from that row. With mask 5,
                        ' FD1 and FD3 come from the org-unit row and FD2 keeps what was read from
                        ' rs. The org-unit row therefore needs the same EIGS_FDEF_n and FDnWert
                        ' columns as rs.
                        For Each r As DataRow In oeTab.Rows
                            Dim myFDS As New FeindefinitionsSatz
                            myFDS.Copy(fds)
                            If ausOeMaske And 1 Then
                                AddFDef(r, myFDS.m_FD1, "1")
                            End If
                            If ausOeMaske And 2 Then
                                AddFDef(r, myFDS.m_FD2, "2")
                            End If
                            If ausOeMaske And 4 Then
                                AddFDef(r, myFDS.m_FD3, "3")
                            End If
                            myFDS.SetCompStr()
                            If Not m_Feindefinitionssatz.ContainsKey(myFDS.m_CompStr) Then
                                m_Feindefinitionssatz.Add(myFDS.m_CompStr, myFDS)
                                ' addIt becomes False only when at least one org-unit row produced
                                ' a new key. If the query returns no rows, or only keys already
                                ' present, the base set is added below instead.
                                addIt = False
                            End If
                            myFDS = Nothing
                        Next
                    End If
                End If
            End If
        End If
        If addIt Then
            'Wenn nicht aus Feindefinitionen, dann die Fds prüfen
            fds.SetCompStr()
            ' A set with no active definition is never stored, even if its key is new.
            If fds.m_FD1_Aktiv Or fds.m_FD2_Aktiv Or fds.m_FD3_Aktiv Then
                If Not m_Feindefinitionssatz.ContainsKey(fds.m_CompStr) Then
                    m_Feindefinitionssatz.Add(fds.m_CompStr, fds)
                End If
            End If
        End If
        fds = Nothing
    End Sub
    ''' <summary>
    ''' Returns 1 when the definition's value is "AUS OE", otherwise 0. The check flag comes from
    ''' the shared BREC_ZUO_PRFG_KZ column when the row has one, and otherwise from the numbered
    ''' column BREC_ZUO_PRFG_KZ1, 2 or 3.
    ''' </summary>
    Private Function AddFDef(ByVal rs As DataRow, ByRef fdef As Feindefinition, ByVal fdefnr As String) As Integer
        fdef.m_Eigenschaft = Convert.ToString(rs("EIGS_FDEF_" & fdefnr))
        If FieldExists(rs, "BREC_ZUO_PRFG_KZ") Then
            fdef.m_BREC_ZUO_PRFG_KZ = Convert.ToString(IIf(Not IsDBNull(rs("BREC_ZUO_PRFG_KZ")), rs("BREC_ZUO_PRFG_KZ"), ""))
        Else
            fdef.m_BREC_ZUO_PRFG_KZ = Convert.ToString(IIf(Not IsDBNull(rs("BREC_ZUO_PRFG_KZ" & fdefnr)), rs("BREC_ZUO_PRFG_KZ" & fdefnr), ""))
        End If
        ' A null value column leaves m_Wert as it was, and reading continues with the text and
        ' attributes.
        If Not IsDBNull(rs("FD" & fdefnr & "Wert")) Then
            fdef.m_Wert = Convert.ToString(rs("FD" & fdefnr & "Wert"))
            ' "AUS OE" returns before the text and attribute columns are read, so those fields
            ' stay empty for this definition. The caller counts a return of 1 towards ausOeMaske.
            If fdef.m_Wert = "AUS OE" Then Return 1
        End If
        ' The text column is optional. When it is missing or null, m_Txt keeps its previous
        ' content.
        If FieldExists(rs, "Txt" & fdefnr) Then
            If Not IsDBNull(rs("Txt" & fdefnr)) Then
                fdef.m_Txt = Convert.ToString(rs("Txt" & fdefnr))
            End If
        End If
        ' The attribute flag is read from EIGS_ATTR_KZ_1 for every definition number. The seven
        ' FDn attribute columns are read only when it is "J", and they are stored upper-cased,
        ' with null becoming an empty string.
        fdef.m_Attr = UCase$(Convert.ToString(rs("EIGS_ATTR_KZ_1"))) = "J"
        If fdef.m_Attr Then
            fdef.m_AEND = IIf(IsDBNull(rs("FD" & fdefnr & "AEND")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "AEND"))))
            fdef.m_ENFG = IIf(IsDBNull(rs("FD" & fdefnr & "ENFG")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "ENFG"))))
            fdef.m_LOES = IIf(IsDBNull(rs("FD" & fdefnr & "LOES")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "LOES"))))
            fdef.m_DRCK = IIf(IsDBNull(rs("FD" & fdefnr & "DRCK")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "DRCK"))))
            fdef.m_EXPO = IIf(IsDBNull(rs("FD" & fdefnr & "EXPO")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "EXPO"))))
            fdef.m_GRPK = IIf(IsDBNull(rs("FD" & fdefnr & "GRPK")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "GRPK"))))
            fdef.m_AUSF = IIf(IsDBNull(rs("FD" & fdefnr & "AUSF")), "", UCase$(Convert.ToString(rs("FD" & fdefnr & "AUSF"))))
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Stores a new instance filled by Copy rather than e itself, so one eigColl entry can be added
    ''' to several privileges as separate objects. A key that is already present is skipped without
    ''' notice.
    ''' </summary>
    Public Sub AddEigenschaftKopie(ByVal e As Eigenschaft)
        Dim myEig As New Eigenschaft
        myEig.Copy(e)
        If Not m_Eigenschaften.ContainsKey(myEig.m_CompStr) Then
            m_Eigenschaften.Add(myEig.m_CompStr, myEig)
        End If
    End Sub
    ''' <summary>
    ''' Builds the property from the row through GetFromRS and keeps it only if its m_CompStr is not
    ''' yet present.
    ''' </summary>
    Public Sub AddEigenschaft(ByVal rs As DataRow)
        Dim e As New Eigenschaft
        e.GetFromRS(rs)
        If Not m_Eigenschaften.ContainsKey(e.m_CompStr) Then
            m_Eigenschaften.Add(e.m_CompStr, e)
        End If
    End Sub
    Private Function CrunchUrsprung(ByVal U As String) As String
        Dim tU() As String = Split(U, vbCrLf), r As String = ""

        ' Split always returns at least one element, so this test holds even for an empty string,
        ' and the result is then "".
        If UBound(tU) >= 0 Then
            For i As Integer = 0 To UBound(tU)
                Dim add As Boolean = True
                If i >= 2 Then
                    If tU(i - 2) = tU(i) Then add = False
                End If
                If add Then r &= IIf(r <> "", vbCrLf, "") & tU(i)
            Next
        End If
        Return r
    End Function
    ''' <summary>
    ''' Returns the main text. subpart is cleared first and receives tabular rows for the sets and
    ''' properties only when oneLine is True. With oneLine False, everything goes into the return
    ''' value.
    ''' </summary>
    Public Function DumpAll(ByRef subpart As String, Optional ByVal oneLine As Boolean = False, Optional ByVal compUrsprung As String = "", Optional ByVal storeUrsprung As Boolean = True) As String
        Dim s As String = ""
        subpart = ""
        ' The special-privilege header always comes first, before the origin text and the flags.
        If m_BREC_ZUO_SO_KZ = "J" Then
            s = "*** SONDERBERECHTIGUNG! ***" & vbCrLf
        End If
        If oneLine Then
            If storeUrsprung Then
                ' The origin text is shown only if it differs from the one passed in, so repeated
                ' origins across consecutive privileges appear once. It follows the special-privilege
                ' header.
                If compUrsprung <> m_UrsprungText Then
                    s &= m_UrsprungText
                End If
            End If
            ' The flag line appears only when at least one flag differs from its default. The
            ' default is "-" for every flag except m_NGTN, whose default is "N". Because Init
            ' stores "-" for an empty NGTN column, such a privilege always shows this line.
            If m_ENFG <> "-" Or m_AEND <> "-" Or m_LOES <> "-" Or m_DRCK <> "-" Or m_EXPO <> "-" Or m_GRPK <> "-" Or m_4APZ <> "-" Or m_NGTN <> "N" Or m_UEST <> "-" Then
                s = s & IIf(s <> "", vbCrLf & vbCrLf, "") & "Einfügen: " & m_ENFG & "   " & "Ändern: " & m_AEND & "   " & "Löschen: " & m_LOES & "   " & "Drucken: " & m_DRCK & "   " & "Exportieren: " & m_EXPO & "   " & "Grafik: " & m_GRPK & "   " & "Negiert: " & m_NGTN & "   " & "Übersteuern: " & m_UEST & "   " & "4-Augen-Vorfall: " & m_4APZ
            End If
        Else
            If m_ENFG <> "-" Or m_AEND <> "-" Or m_LOES <> "-" Or m_DRCK <> "-" Or m_EXPO <> "-" Or m_GRPK <> "-" Or m_4APZ <> "-" Or m_NGTN <> "N" Or m_UEST <> "-" Then
                ' The short form is appended straight after any header text, without a separating
                ' line break.
                s = s & "E: " & m_ENFG & "   " & "Ä: " & m_AEND & "    " & "L: " & m_LOES & "    " & "D: " & m_DRCK & "    " & "X: " & m_EXPO & "    " & "G: " & m_GRPK & "    " & "N: " & m_NGTN & "    " & "Ü: " & m_UEST & "    " & "4: " & m_4APZ
            End If
        End If
        If m_Erläuterungen <> "" Then
            s = s & IIf(s <> "", vbCrLf & vbCrLf, "") & m_Erläuterungen
        End If
        ' The column header is written only in oneLine mode. Each set then adds one line below it.
        If m_Feindefinitionssatz.Count > 0 Then
            If oneLine Then
                subpart = "Feindefinitionen    Wert                  Ein. Änd. Lös. Drk. Exp. Grf. Aus."
            End If
            For Each fs As FeindefinitionsSatz In m_Feindefinitionssatz.Values
                If oneLine Then
                    subpart = subpart & vbCrLf & fs.DumpAll(oneLine)
                Else
                    ' In the multi-line form each set's text is appended directly, with no
                    ' separator here. Any line breaks come from FeindefinitionsSatz.DumpAll.
                    s = s & fs.DumpAll(oneLine)
                End If
                fs = Nothing
            Next
        End If
        If m_Eigenschaften.Count > 0 Then
            If oneLine Then
                ' A line break separates the property header from the set rows only when set rows
                ' were written before it.
                If subpart <> "" Then
                    subpart = subpart & vbCrLf
                End If
                subpart = subpart & "Von/Bis:            Von/Bis:                           Von/Bis:                          E/A 4A Komp."
            Else
                If s <> "" Then s = s & vbCrLf
            End If
            For Each ign As Eigenschaft In m_Eigenschaften.Values
                If oneLine Then
                    subpart = subpart & IIf(subpart <> "", vbCrLf, "") & ign.DumpAll(oneLine)
                Else
                    s = s & IIf(s <> "", vbCrLf, "") & ign.DumpAll(oneLine)
                End If
                ign = Nothing
            Next
        End If
        Return s
    End Function
    ''' <summary>
    ''' Compares this privilege (the p1 side) with priv (the p2 side) in three stages: flags,
    ''' fine-definition sets, then properties. One row per difference goes to tabName, and unt
    ''' counts the differences. ersteAbweichung is passed by reference, so StoreProfilInfo runs only
    ''' before the first difference row. With dt Nothing the call only tests for difference: unt
    ''' becomes 1 on the first difference and the method returns.
    ''' </summary>
    Public Sub Comp(ByVal dt As DataTable, ByVal p1 As Profil, ByVal p2 As Profil, ByVal priv As Privileg, ByRef unt As Integer, ByRef ersteAbweichung As Boolean, ByVal storeProfile As Boolean, ByVal ignoreSecondUser As Boolean, ByVal tabName As String)
        ' m_4APZ is not part of this test, so a difference only there writes no row. It is still
        ' listed in the row when some other flag differs.
        If m_ENFG <> priv.m_ENFG Or m_AEND <> priv.m_AEND Or m_LOES <> priv.m_LOES Or m_DRCK <> priv.m_DRCK Or m_EXPO <> priv.m_EXPO Or m_GRPK <> priv.m_GRPK Or m_NGTN <> priv.m_NGTN Or m_UEST <> priv.m_UEST Then
            If dt Is Nothing Then
                unt = 1
                Exit Sub
            End If
            If ersteAbweichung Then
                ersteAbweichung = False
                StoreProfilInfo(p1, p2, dt, storeProfile, ignoreSecondUser, tabName)
            End If
            Dim r As DataRow = dt.NewRow

            r("Profil1") = p1.m_Profilnummer
            r("Profil2") = p2.m_Profilnummer

            r("Unterschied1Art") = "'" & Trim(m_Name) & "' Attribute unterschiedlich"
            r("Unterschied2Art") = "'" & Trim(m_Name) & "' Attribute unterschiedlich"

            ' u1 and u2 list only the differing flags, separated by two spaces. If only ENFG ("J"
            ' against "-") and LOES ("-" against "J") differ, u1 is "E: J  L: -" and u2 is "E: -
            ' L: J".
            Dim u1 As String = "", u2 As String = ""
            If m_ENFG <> priv.m_ENFG Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "E: " & m_ENFG
                u2 = u2 & IIf(u2 <> "", "  ", "") & "E: " & priv.m_ENFG
            End If
            If m_AEND <> priv.m_AEND Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "Ä: " & m_AEND
                u2 = u2 & IIf(u2 <> "", "  ", "") & "Ä: " & priv.m_AEND
            End If
            If m_LOES <> priv.m_LOES Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "L: " & m_LOES
                u2 = u2 & IIf(u2 <> "", "  ", "") & "L: " & priv.m_LOES
            End If
            If m_DRCK <> priv.m_DRCK Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "D: " & m_DRCK
                u2 = u2 & IIf(u2 <> "", "  ", "") & "D: " & priv.m_DRCK
            End If
            If m_EXPO <> priv.m_EXPO Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "X: " & m_EXPO
                u2 = u2 & IIf(u2 <> "", "  ", "") & "X: " & priv.m_EXPO
            End If
            If m_GRPK <> priv.m_GRPK Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "G: " & m_GRPK
                u2 = u2 & IIf(u2 <> "", "  ", "") & "G: " & priv.m_GRPK
            End If
            If m_NGTN <> priv.m_NGTN Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "N: " & m_NGTN
                u2 = u2 & IIf(u2 <> "", "  ", "") & "N: " & priv.m_NGTN
            End If
            If m_UEST <> priv.m_UEST Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "Ü: " & m_UEST
                u2 = u2 & IIf(u2 <> "", "  ", "") & "Ü: " & priv.m_UEST
            End If
            If m_4APZ <> priv.m_4APZ Then
                u1 = u1 & IIf(u1 <> "", "  ", "") & "4: " & m_4APZ
                u2 = u2 & IIf(u2 <> "", "  ", "") & "4: " & priv.m_4APZ
            End If
            r("Unterschied1") = u1
            r("Unterschied2") = u2
            r("KRS_ZUO_OBJEKT_ID_1") = m_KRS_ZUO_OBJEKT_ID
            r("BREC_ZUO_TYP_1") = m_BREC_ZUO_TYP
            r("KRS_OBJEKT_TYP_1") = m_KRS_OBJEKT_TYP
            r("UrsprungID_1") = m_UrsprungID
            r("UrsprungID2_1") = m_UrsprungID2
            r("UrsprungObjekttyp_1") = m_UrsprungObjektTyp
            r("UrsprungObjekttyp2_1") = m_UrsprungObjektTyp2
            r("KRS_ZUO_OBJEKT_ID_2") = priv.m_KRS_ZUO_OBJEKT_ID
            r("BREC_ZUO_TYP_2") = priv.m_BREC_ZUO_TYP
            r("KRS_OBJEKT_TYP_2") = priv.m_KRS_OBJEKT_TYP
            r("UrsprungID_2") = priv.m_UrsprungID
            r("UrsprungID2_2") = priv.m_UrsprungID2
            r("UrsprungObjekttyp_2") = priv.m_UrsprungObjektTyp
            r("UrsprungObjekttyp2_2") = priv.m_UrsprungObjektTyp2

            dt.Rows.Add(r)
            ' Each row is inserted at once and the table is cleared. dt therefore holds at most
            ' one row, and every insert sends only the new row.
            GBasisData.InsertDataTableToSQlTable(dt, tabName)
            dt.Clear()
            unt += 1
            ' Once unt exceeds G_NeededMatch, the remaining stages are skipped. The same check
            ' follows every row written below.
            If unt > G_NeededMatch Then Exit Sub
        End If
        ' Clears m_Comp on all of priv's sets and properties before the key comparisons.
        priv.ResetComp()
        ' Sets are matched only by m_CompStr. A set whose key differs between the two sides yields
        ' one row in each direction, which is why the messages say "missing or attributes
        ' different".
        If m_Feindefinitionssatz.Count > 0 And priv.m_Feindefinitionssatz.Count > 0 Then
            For Each fs As FeindefinitionsSatz In m_Feindefinitionssatz.Values
                If Not priv.m_Feindefinitionssatz.ContainsKey(fs.m_CompStr) Then
                    If dt Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If
                    If ersteAbweichung Then
                        ersteAbweichung = False
                        StoreProfilInfo(p1, p2, dt, storeProfile, ignoreSecondUser, tabName)
                    End If
                    Dim r As DataRow = dt.NewRow

                    r("Unterschied1Art") = m_Name
                    r("Unterschied2Art") = "Feindefinition '" & Trim(m_Name) & "' fehlt oder Attribute unterschiedlich"
                    r("Profil1") = p1.m_Profilnummer
                    r("Profil2") = p2.m_Profilnummer
                    r("Unterschied1") = fs.DumpAll(False)
                    r("KRS_ZUO_OBJEKT_ID_1") = m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_1") = m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_1") = m_KRS_OBJEKT_TYP
                    r("UrsprungID_1") = m_UrsprungID
                    r("UrsprungID2_1") = m_UrsprungID2
                    r("UrsprungObjekttyp_1") = m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_1") = m_UrsprungObjektTyp2
                    r("KRS_ZUO_OBJEKT_ID_2") = priv.m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_2") = priv.m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_2") = priv.m_KRS_OBJEKT_TYP
                    r("UrsprungID_2") = priv.m_UrsprungID
                    r("UrsprungID2_2") = priv.m_UrsprungID2
                    r("UrsprungObjekttyp_2") = priv.m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_2") = priv.m_UrsprungObjektTyp2

                    dt.Rows.Add(r)
                    GBasisData.InsertDataTableToSQlTable(dt, tabName)
                    dt.Clear()
                    unt += 1
                    If unt > G_NeededMatch Then Exit Sub
                End If
                fs = Nothing
            Next
            ' The reverse pass reports sets present only in priv. Their text goes into
            ' Unterschied2 and Unterschied1 stays empty.
            For Each fs As FeindefinitionsSatz In priv.m_Feindefinitionssatz.Values
                If Not m_Feindefinitionssatz.ContainsKey(fs.m_CompStr) Then
                    If dt Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If
                    If ersteAbweichung Then
                        ersteAbweichung = False
                        StoreProfilInfo(p1, p2, dt, storeProfile, ignoreSecondUser, tabName)
                    End If
                    Dim r As DataRow = dt.NewRow

                    r("Unterschied1Art") = "Feindefinition '" & Trim(priv.m_Name) & "' fehlt oder Attribute unterschiedlich"
                    r("Unterschied2Art") = priv.m_Name
                    r("Profil1") = p1.m_Profilnummer
                    r("Profil2") = p2.m_Profilnummer
                    r("Unterschied2") = fs.DumpAll(False)
                    r("KRS_ZUO_OBJEKT_ID_1") = m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_1") = m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_1") = m_KRS_OBJEKT_TYP
                    r("UrsprungID_1") = m_UrsprungID
                    r("UrsprungID2_1") = m_UrsprungID2
                    r("UrsprungObjekttyp_1") = m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_1") = m_UrsprungObjektTyp2
                    r("KRS_ZUO_OBJEKT_ID_2") = priv.m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_2") = priv.m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_2") = priv.m_KRS_OBJEKT_TYP
                    r("UrsprungID_2") = priv.m_UrsprungID
                    r("UrsprungID2_2") = priv.m_UrsprungID2
                    r("UrsprungObjekttyp_2") = priv.m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_2") = priv.m_UrsprungObjektTyp2

                    dt.Rows.Add(r)
                    GBasisData.InsertDataTableToSQlTable(dt, tabName)
                    dt.Clear()
                    unt += 1
                    If unt > G_NeededMatch Then Exit Sub
                End If
                fs = Nothing
            Next
        Else
            ' When either side has no sets, no rows are written. unt only grows by the count
            ' difference, so 3 sets against none adds 3, and this happens even when dt is Nothing.
            unt += Math.Abs(m_Feindefinitionssatz.Count - priv.m_Feindefinitionssatz.Count)
        End If
        If unt > G_NeededMatch Then Exit Sub
        ' Properties are compared whenever either side has any, so properties present on one side
        ' only do produce rows. The Else branch runs only when both sides are empty, so it adds 0.
        If m_Eigenschaften.Count > 0 Or priv.m_Eigenschaften.Count > 0 Then
            For Each ign As Eigenschaft In m_Eigenschaften.Values
                If Not priv.m_Eigenschaften.ContainsKey(ign.m_CompStr) Then
                    If dt Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If
                    If ersteAbweichung Then
                        ersteAbweichung = False
                        StoreProfilInfo(p1, p2, dt, storeProfile, ignoreSecondUser, tabName)
                    End If
                    Dim r As DataRow = dt.NewRow

                    r("Unterschied1Art") = m_Name
                    r("Unterschied2Art") = "Eigenschaft für '" & Trim(m_Name) & "' fehlt"
                    r("Profil1") = p1.m_Profilnummer
                    r("Profil2") = p2.m_Profilnummer
                    r("Unterschied1") = ign.DumpAll(False)
                    r("KRS_ZUO_OBJEKT_ID_1") = m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_1") = m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_1") = m_KRS_OBJEKT_TYP
                    r("UrsprungID_1") = m_UrsprungID
                    r("UrsprungID2_1") = m_UrsprungID2
                    r("UrsprungObjekttyp_1") = m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_1") = m_UrsprungObjektTyp2
                    r("KRS_ZUO_OBJEKT_ID_2") = priv.m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_2") = priv.m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_2") = priv.m_KRS_OBJEKT_TYP
                    r("UrsprungID_2") = priv.m_UrsprungID
                    r("UrsprungID2_2") = priv.m_UrsprungID2
                    r("UrsprungObjekttyp_2") = priv.m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_2") = priv.m_UrsprungObjektTyp2

                    dt.Rows.Add(r)
                    GBasisData.InsertDataTableToSQlTable(dt, tabName)
                    dt.Clear()
                    unt += 1
                    If unt > G_NeededMatch Then Exit Sub
                End If
                ign = Nothing
            Next
            For Each ign As Eigenschaft In priv.m_Eigenschaften.Values
                If Not m_Eigenschaften.ContainsKey(ign.m_CompStr) Then
                    If dt Is Nothing Then
                        unt = 1
                        Exit Sub
                    End If
                    If ersteAbweichung Then
                        ersteAbweichung = False
                        StoreProfilInfo(p1, p2, dt, storeProfile, ignoreSecondUser, tabName)
                    End If
                    Dim r As DataRow = dt.NewRow

                    r("Unterschied1Art") = "Eigenschaft für '" & Trim(priv.m_Name) & "' fehlt"
                    r("Unterschied2Art") = priv.m_Name
                    r("Profil1") = p1.m_Profilnummer
                    r("Profil2") = p2.m_Profilnummer
                    r("Unterschied2") = ign.DumpAll(False)
                    r("KRS_ZUO_OBJEKT_ID_1") = m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_1") = m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_1") = m_KRS_OBJEKT_TYP
                    r("UrsprungID_1") = m_UrsprungID
                    r("UrsprungID2_1") = m_UrsprungID2
                    r("UrsprungObjekttyp_1") = m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_1") = m_UrsprungObjektTyp2
                    r("KRS_ZUO_OBJEKT_ID_2") = priv.m_KRS_ZUO_OBJEKT_ID
                    r("BREC_ZUO_TYP_2") = priv.m_BREC_ZUO_TYP
                    r("KRS_OBJEKT_TYP_2") = priv.m_KRS_OBJEKT_TYP
                    r("UrsprungID_2") = priv.m_UrsprungID
                    r("UrsprungID2_2") = priv.m_UrsprungID2
                    r("UrsprungObjekttyp_2") = priv.m_UrsprungObjektTyp
                    r("UrsprungObjekttyp2_2") = priv.m_UrsprungObjektTyp2

                    dt.Rows.Add(r)
                    GBasisData.InsertDataTableToSQlTable(dt, tabName)
                    dt.Clear()
                    unt += 1
                    If unt > G_NeededMatch Then Exit Sub
                End If
                ign = Nothing
            Next
        Else
            unt += Math.Abs(m_Eigenschaften.Count - priv.m_Eigenschaften.Count)
        End If
    End Sub
    ''' <summary>
    ''' Resets the m_Comp marker on every stored set and property. Comp calls this on the privilege
    ''' it is compared against.
    ''' </summary>
    Public Sub ResetComp()
        If m_Feindefinitionssatz.Count > 0 Then
            For Each fs As FeindefinitionsSatz In m_Feindefinitionssatz.Values
                fs.m_Comp = False
            Next
        End If
        If m_Eigenschaften.Count > 0 Then
            For Each e As Eigenschaft In m_Eigenschaften.Values
                e.m_Comp = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so the target must not already hold any of the
    ''' copied keys, as is the case for an instance fresh from New. Each entry is a new instance
    ''' filled through its own Copy and stored under that copy's m_CompStr.
    ''' </summary>
    Public Sub Copy(ByVal Ber As Privileg)
        m_Name = Ber.m_Name
        m_4APZ = Ber.m_4APZ
        m_AEND = Ber.m_AEND
        m_BREC_ZUO_TYP = Ber.m_BREC_ZUO_TYP
        m_DRCK = Ber.m_DRCK
        m_ENFG = Ber.m_ENFG
        m_EXPO = Ber.m_EXPO
        m_GRPK = Ber.m_GRPK
        m_LOES = Ber.m_LOES
        m_NGTN = Ber.m_NGTN
        m_UEST = Ber.m_UEST
        m_BREC_ZUO_SO_KZ = Ber.m_BREC_ZUO_SO_KZ
        m_UrsprungID = Ber.m_UrsprungID
        m_UrsprungID2 = Ber.m_UrsprungID2
        m_UrsprungObjektTyp = Ber.m_UrsprungObjektTyp
        m_UrsprungObjektTyp2 = Ber.m_UrsprungObjektTyp2
        m_KRS_OBJEKT_TYP = Ber.m_KRS_OBJEKT_TYP
        m_KRS_ZUO_OBJEKT_ID = Ber.m_KRS_ZUO_OBJEKT_ID
        m_Erläuterungen = Ber.m_Erläuterungen
        m_UrsprungText = Ber.m_UrsprungText
        For Each ign As Eigenschaft In Ber.m_Eigenschaften.Values
            Dim myEig As New Eigenschaft
            myEig.Copy(ign)
            m_Eigenschaften.Add(myEig.m_CompStr, myEig)
            ign = Nothing
        Next
        For Each fs As FeindefinitionsSatz In Ber.m_Feindefinitionssatz.Values
            Dim myFDefS As New FeindefinitionsSatz
            myFDefS.Copy(fs)
            m_Feindefinitionssatz.Add(myFDefS.m_CompStr, myFDefS)
            fs = Nothing
        Next

    End Sub
End Class
