''' <summary>
''' Holds one property record: a count, a check flag, an explanation, three lower/upper bound pairs
''' and an include/exclude flag. GetFromRS fills the fields from a DataRow, turning DBNull into "",
''' and then builds m_CompStr. Comp uses that string or the raw fields to test equality, and Copy
''' clones every field, including the cached string. DumpAll renders the bounds as text. AusOE
''' detects the "AUS OE" placeholder, and SetAusOE replaces it from another row without rebuilding
''' m_CompStr, so the string keeps the placeholder until SetCompStr runs again.
''' </summary>
Public Class Eigenschaft
    Public m_BREC_4APZ_BDNR_ANZ As Long
    Public m_BREC_ZUO_PRFG_KZ As String
    Public m_KAErläuterung As String
    Public m_UGRZ1 As String
    Public m_UGRZ2 As String
    Public m_UGRZ3 As String
    Public m_OGRZ1 As String
    Public m_OGRZ2 As String
    Public m_OGRZ3 As String
    Public m_BREC_WRTB_EASL_KZ As String
    Public m_Comp As Boolean
    Public m_CompStr As String
    Public Function DumpAll(Optional ByVal oneLine As Boolean = False) As String
        Dim erg As String

        ' Only a value whose third character from the end is a comma and that IsNumeric accepts is
        ' reformatted with "#,##0.00". Under a comma-decimal culture, "1234,50" becomes
        ' "1.234,50", while "12,5" and "abc" pass through unchanged.
        Dim tmp11 As String = IIf(Left(Right(m_UGRZ1, 3), 1) = ",", IIf(IsNumeric(m_UGRZ1), Format(m_UGRZ1, "#,##0.00"), m_UGRZ1), m_UGRZ1)
        Dim tmp21 As String = IIf(Left(Right(m_OGRZ1, 3), 1) = ",", IIf(IsNumeric(m_OGRZ1), Format(m_OGRZ1, "#,##0.00"), m_OGRZ1), m_OGRZ1)
        Dim tmp12 As String = IIf(Left(Right(m_UGRZ2, 3), 1) = ",", IIf(IsNumeric(m_UGRZ2), Format(m_UGRZ2, "#,##0.00"), m_UGRZ2), m_UGRZ2)
        Dim tmp22 As String = IIf(Left(Right(m_OGRZ2, 3), 1) = ",", IIf(IsNumeric(m_OGRZ2), Format(m_OGRZ2, "#,##0.00"), m_OGRZ2), m_OGRZ2)
        Dim tmp13 As String = IIf(Left(Right(m_UGRZ3, 3), 1) = ",", IIf(IsNumeric(m_UGRZ3), Format(m_UGRZ3, "#,##0.00"), m_UGRZ3), m_UGRZ3)
        Dim tmp23 As String = IIf(Left(Right(m_OGRZ3, 3), 1) = ",", IIf(IsNumeric(m_OGRZ3), Format(m_OGRZ3, "#,##0.00"), m_OGRZ3), m_OGRZ3)
        If Not oneLine Then
            ' A pair is printed only when its lower bound is non-empty. The upper bound is added
            ' only when it is non-empty and differs, so "5"/"5" gives "Von/Bis 1: 5", and an upper
            ' bound without a lower one is dropped. The flag/count/explanation line is always
            ' appended.
            erg = IIf(Len(tmp11) > 0, IIf(Len(tmp21) > 0 And tmp11 <> tmp21, "Von/Bis 1: " & tmp11 & " bis " & tmp21, "Von/Bis 1: " & tmp11) & vbCrLf, "") & IIf(Len(tmp12) > 0, IIf(Len(tmp22) > 0 And tmp12 <> tmp22, "Von/Bis 2: " & tmp12 & " bis " & tmp22, "Von/Bis 2: " & tmp12) & vbCrLf, "") & IIf(Len(tmp13) > 0, IIf(Len(tmp23) > 0 And tmp13 <> tmp23, "Von/Bis 3: " & tmp13 & " bis " & tmp23, "Von/Bis 3: " & tmp13) & vbCrLf, "") & "Ein-/Ausschl.: " & m_BREC_WRTB_EASL_KZ & "    4A-Anz: " & m_BREC_4APZ_BDNR_ANZ & "    Komp.: " & m_KAErläuterung & vbCrLf
        Else
            Dim Data1 As String = IIf(Len(tmp11) > 0, IIf(Len(tmp21) > 0 And tmp11 <> tmp21, tmp11 & " bis " & tmp21, tmp11), "")
            Dim Data2 As String = IIf(Len(tmp12) > 0, IIf(Len(tmp22) > 0 And tmp12 <> tmp22, tmp12 & " bis " & tmp22, tmp12), "")
            Dim Data3 As String = IIf(Len(tmp13) > 0, IIf(Len(tmp23) > 0 And tmp13 <> tmp23, tmp13 & " bis " & tmp23, tmp13), "")
            ' The three columns are padded to 20, 35 and 34 characters. Longer text is never cut,
            ' so it shifts every later column to the right.
            Data1 = Data1 & Space(IIf(Len(Data1) < 20, 20 - Len(Data1), 0))
            Data2 = Data2 & Space(IIf(Len(Data2) < 35, 35 - Len(Data2), 0))
            Data3 = Data3 & Space(IIf(Len(Data3) < 34, 34 - Len(Data3), 0))
            ' The flag and the count are each padded to three characters, again without cutting
            ' longer values.
            erg = Data1 & Data2 & Data3 & " " & m_BREC_WRTB_EASL_KZ & Space(IIf(Len(m_BREC_WRTB_EASL_KZ) < 3, 3 - Len(m_BREC_WRTB_EASL_KZ), 0)) & CStr(m_BREC_4APZ_BDNR_ANZ) & Space(IIf(Len(CStr(m_BREC_4APZ_BDNR_ANZ)) < 3, 3 - Len(CStr(m_BREC_4APZ_BDNR_ANZ)), 0)) & m_KAErläuterung
        End If
        DumpAll = erg
    End Function
    Public Function AusOE() As Boolean
        Dim erg As Boolean

        ' UCase makes the match case-insensitive, so "aus oe" in any of the six bounds counts.
        If UCase(m_UGRZ1) = "AUS OE" Or UCase(m_UGRZ2) = "AUS OE" Or UCase(m_UGRZ3) = "AUS OE" Or UCase(m_OGRZ1) = "AUS OE" Or UCase(m_OGRZ2) = "AUS OE" Or UCase(m_OGRZ3) = "AUS OE" Then
            erg = True
        Else
            erg = False
        End If

        AusOE = erg
    End Function
    Public Function Comp(ByVal eig As Eigenschaft) As Boolean
        Dim erg As Boolean
        erg = False
        ' The result is True when the cached strings match or when all ten listed fields match.
        ' m_Comp is never compared, and a stale m_CompStr can still compare equal through the
        ' field check.
        If m_CompStr = eig.m_CompStr Then erg = True
        If Not (m_BREC_4APZ_BDNR_ANZ <> eig.m_BREC_4APZ_BDNR_ANZ Or
                    m_UGRZ1 <> eig.m_UGRZ1 Or
                    m_OGRZ1 <> eig.m_OGRZ1 Or
                    m_UGRZ2 <> eig.m_UGRZ2 Or
                    m_OGRZ2 <> eig.m_OGRZ2 Or
                    m_UGRZ3 <> eig.m_UGRZ3 Or
                    m_OGRZ3 <> eig.m_OGRZ3 Or
                    m_BREC_WRTB_EASL_KZ <> eig.m_BREC_WRTB_EASL_KZ Or
                    m_BREC_ZUO_PRFG_KZ <> eig.m_BREC_ZUO_PRFG_KZ Or
                    m_KAErläuterung <> eig.m_KAErläuterung) Then erg = True
        Comp = erg
    End Function
    Public Sub SetCompStr()
        ' The leading "E" keeps these strings from matching the "F"-prefixed strings built by
        ' Feindefinition.
        m_CompStr = "E" & m_BREC_4APZ_BDNR_ANZ & "|" & m_BREC_WRTB_EASL_KZ & "|" & m_UGRZ1 & "|" & m_OGRZ1 & "|" & m_UGRZ2 & "|" & m_OGRZ2 & "|" & m_UGRZ3 & "|" & m_OGRZ3 & "|" & m_BREC_ZUO_PRFG_KZ & "|" & m_KAErläuterung
    End Sub
    Public Sub SetAusOE(ByRef rs As DataRow)
        ' Only bounds that hold the placeholder are overwritten, each from the same-named column
        ' of rs, with DBNull becoming "". The other bounds keep their values.
        If UCase(m_UGRZ1) = "AUS OE" Then m_UGRZ1 = IIf(rs!UGRZ1 Is DBNull.Value, "", rs!UGRZ1)
        If UCase(m_UGRZ2) = "AUS OE" Then m_UGRZ2 = IIf(rs!UGRZ2 Is DBNull.Value, "", rs!UGRZ2)
        If UCase(m_UGRZ3) = "AUS OE" Then m_UGRZ3 = IIf(rs!UGRZ3 Is DBNull.Value, "", rs!UGRZ3)
        If UCase(m_OGRZ1) = "AUS OE" Then m_OGRZ1 = IIf(rs!OGRZ1 Is DBNull.Value, "", rs!OGRZ1)
        If UCase(m_OGRZ2) = "AUS OE" Then m_OGRZ2 = IIf(rs!OGRZ2 Is DBNull.Value, "", rs!OGRZ2)
        If UCase(m_OGRZ3) = "AUS OE" Then m_OGRZ3 = IIf(rs!OGRZ3 Is DBNull.Value, "", rs!OGRZ3)
    End Sub
    Public Sub Copy(ByRef eig As Eigenschaft)
        m_BREC_4APZ_BDNR_ANZ = eig.m_BREC_4APZ_BDNR_ANZ
        m_BREC_ZUO_PRFG_KZ = eig.m_BREC_ZUO_PRFG_KZ
        m_KAErläuterung = eig.m_KAErläuterung
        m_UGRZ1 = eig.m_UGRZ1
        m_UGRZ2 = eig.m_UGRZ2
        m_UGRZ3 = eig.m_UGRZ3
        m_OGRZ1 = eig.m_OGRZ1
        m_OGRZ2 = eig.m_OGRZ2
        m_OGRZ3 = eig.m_OGRZ3
        m_BREC_WRTB_EASL_KZ = eig.m_BREC_WRTB_EASL_KZ
        m_Comp = eig.m_Comp
        m_CompStr = eig.m_CompStr
    End Sub
    ''' <summary>
    ''' m_BREC_4APZ_BDNR_ANZ and m_Comp are not read from the row, so they keep their earlier
    ''' values, yet the count still goes into the string built below.
    ''' </summary>
    Public Sub GetFromRS(ByRef rs As DataRow)
        m_BREC_WRTB_EASL_KZ = IIf(Not rs!BREC_WRTB_EASL_KZ Is DBNull.Value, rs!BREC_WRTB_EASL_KZ, "")
        m_BREC_ZUO_PRFG_KZ = IIf(Not rs!BREC_ZUO_PRFG_KZ Is DBNull.Value, rs!BREC_ZUO_PRFG_KZ, "")
        m_KAErläuterung = IIf(Not rs!KAErläuterung Is DBNull.Value, rs!KAErläuterung, "")
        m_UGRZ1 = IIf(rs!UGRZ1 Is DBNull.Value, "", rs!UGRZ1)
        m_UGRZ2 = IIf(rs!UGRZ2 Is DBNull.Value, "", rs!UGRZ2)
        m_UGRZ3 = IIf(rs!UGRZ3 Is DBNull.Value, "", rs!UGRZ3)
        m_OGRZ1 = IIf(rs!OGRZ1 Is DBNull.Value, "", rs!OGRZ1)
        m_OGRZ2 = IIf(rs!OGRZ2 Is DBNull.Value, "", rs!OGRZ2)
        m_OGRZ3 = IIf(rs!OGRZ3 Is DBNull.Value, "", rs!OGRZ3)
        SetCompStr()
    End Sub
End Class
