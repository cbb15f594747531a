' Holds one fine definition: a property name, a value, a check status, an attribute flag with
' seven attribute codes, and a free text. DumpAll renders it multi-line or as one padded line and
' uses the global G_r4PlusFeindefErlaeuterung to choose between m_Txt and the name/value pair.
' Comp looks only at the strings built by SetCompStr, so later field changes count only after
' SetCompStr is rerun. Copy clones every field, including that string.
Imports WelneVio.Modules

Public Class Feindefinition
    Public m_Eigenschaft As String
    Public m_BREC_ZUO_PRFG_KZ As String
    Public m_Wert As String
    Public m_Attr As Boolean
    Public m_ENFG As String
    Public m_AEND As String
    Public m_LOES As String
    Public m_DRCK As String
    Public m_EXPO As String
    Public m_GRPK As String
    Public m_AUSF As String
    Public m_Txt As String
    Public m_CompStr As String
    Public Function DumpAll(Optional ByVal oneLine As Boolean = False) As String
        Dim erg As String
        Dim info As String
        If Not oneLine Then
            If G_r4PlusFeindefErlaeuterung Then
                info = m_Txt
            Else
                info = IIf(Len(Trim(m_Eigenschaft)) > 0, Trim(m_Eigenschaft), "") & "  Wert: " & Trim(m_Wert)
            End If
            ' The attribute line is appended only when m_Attr is True.
            erg = info & "  Prüfstatus: " & Trim(m_BREC_ZUO_PRFG_KZ) & vbCrLf & IIf(m_Attr, "E: " & m_ENFG & "    Ä: " & m_AEND & "    L: " & m_LOES & "    D: " & m_DRCK & "    X: " & m_EXPO & "    G: " & m_GRPK & "    F: " & m_AUSF & vbCrLf, "")
        Else
            If G_r4PlusFeindefErlaeuterung Then
                ' With m_Attr set, the attribute codes go to a new line indented by 33 spaces.
                info = m_Txt & " " & m_BREC_ZUO_PRFG_KZ & " " & IIf(m_Attr, vbCrLf & Space(33), "")
            Else
                ' The property name is padded to 13 and the value to 20, but neither is cut.
                info = m_Eigenschaft & Space(IIf(Len(m_Eigenschaft) < 13, 13 - Len(m_Eigenschaft), 0)) & m_Wert & Space(IIf(Len(m_Wert) < 20, 20 - Len(m_Wert), 0)) & " " & m_BREC_ZUO_PRFG_KZ & " "
            End If
            ' The attribute codes are joined by four spaces and are not padded, so their columns
            ' line up only when the codes have equal lengths.
            erg = info & IIf(m_Attr, m_ENFG & "    " & m_AEND & "    " & m_LOES & "    " & m_DRCK & "    " & m_EXPO & "    " & m_GRPK & "    " & m_AUSF, "")
        End If
        DumpAll = erg
    End Function
    Public Sub SetCompStr()
        ' Only the property name is trimmed, and m_Txt is left out, so two definitions that differ
        ' only in text compare equal. The codes follow "J" or "N" with no separator, and they are
        ' appended even when m_Attr is False.
        m_CompStr = "F" & Trim(m_Eigenschaft) & "|" & m_BREC_ZUO_PRFG_KZ & "|" & m_ENFG & "|" & m_Wert & "|" & IIf(m_Attr, "J", "N") & m_AEND & m_LOES & m_DRCK & m_EXPO & m_GRPK & m_AUSF
    End Sub
    Public Function Comp(ByVal fd As Feindefinition) As Boolean
        Dim erg As Boolean
        erg = False
        ' Unlike Eigenschaft.Comp, there is no field-by-field fallback.
        If m_CompStr = fd.m_CompStr Then erg = True
        Comp = erg
    End Function
    Public Sub Copy(ByRef fdef As Feindefinition)
        m_Eigenschaft = fdef.m_Eigenschaft
        m_BREC_ZUO_PRFG_KZ = fdef.m_BREC_ZUO_PRFG_KZ
        m_Wert = fdef.m_Wert
        m_Attr = fdef.m_Attr
        m_ENFG = fdef.m_ENFG
        m_AEND = fdef.m_AEND
        m_LOES = fdef.m_LOES
        m_DRCK = fdef.m_DRCK
        m_EXPO = fdef.m_EXPO
        m_GRPK = fdef.m_GRPK
        m_AUSF = fdef.m_AUSF
        m_Txt = fdef.m_Txt
        m_CompStr = fdef.m_CompStr
    End Sub
End Class
