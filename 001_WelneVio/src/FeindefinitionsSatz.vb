''' <summary>
''' Holds up to three Feindefinition slots, each with its own active flag, and turns the active ones
''' into one comparison string so two sets can be compared as text. SetCompStr must run on both sets
''' before Comp, because Comp only compares the stored strings and does not rebuild them. DumpAll
''' renders the active slots as readable text. Copy takes over slots, flags and comparison state
''' from another set.
''' </summary>
Public Class FeindefinitionsSatz
    Public m_FD1_Aktiv As Boolean                           'Ist eine Feindefinition aktiv
    Public m_FD1 As Feindefinition                          'Die Feindefinition an sich
    Public m_FD2_Aktiv As Boolean                           'Ist eine Feindefinition aktiv
    Public m_FD2 As Feindefinition                          'Die Feindefinition an sich
    Public m_FD3_Aktiv As Boolean                           'Ist eine Feindefinition aktiv
    Public m_FD3 As Feindefinition                          'Die Feindefinition an sich
    Public m_Comp As Boolean                                'Ist der SAtz verglichen
    Public m_CompStr As String                              'Wie ist die Compstr

    Public Sub New()
        m_FD1 = New Feindefinition
        m_FD2 = New Feindefinition
        m_FD3 = New Feindefinition
    End Sub
    Public Sub SetCompStr()
        'Die Compstr muss aus den CompStrs der einzelnen Feindefinitionen bestehen
        m_FD1.SetCompStr()
        m_FD2.SetCompStr()
        m_FD3.SetCompStr()

        ' Inactive slots add empty text, but both ">" separators always stay, so slot position is
        ' kept: only slot 1 active with string x gives "Sx>>", while only slot 2 active gives
        ' "S>x>".
        m_CompStr = "S" & IIf(m_FD1_Aktiv, m_FD1.m_CompStr, "") & ">" & IIf(m_FD2_Aktiv, m_FD2.m_CompStr, "") & ">" & IIf(m_FD3_Aktiv, m_FD3.m_CompStr, "")

    End Sub

    Public Function Comp(fd As FeindefinitionsSatz) As Boolean
        Dim c As Boolean

        ' True means the sets differ, not that they match.
        If m_CompStr <> fd.m_CompStr Then
            c = True
        End If

        Return c

    End Function
    Public Function DumpAll(Optional oneLine As Boolean = False) As String
        Dim r As String

        If Not oneLine Then
            ' No separator is added between slots in this mode.
            r = IIf(m_FD1_Aktiv, "Fdef 1: " & m_FD1.DumpAll(oneLine), "") & IIf(m_FD2_Aktiv, "Fdef 2: " & m_FD2.DumpAll(oneLine), "") & IIf(m_FD3_Aktiv, "Fdef 3: " & m_FD3.DumpAll(oneLine), "")
        Else
            Dim fd1 As String = ""
            Dim fd2 As String = ""
            Dim fd3 As String = ""

            If m_FD1_Aktiv Then
                fd1 = "Fdef1: " & m_FD1.DumpAll(oneLine)
            End If
            If m_FD2_Aktiv Then
                fd2 = IIf(fd1 <> "", vbNewLine, "") & "Fdef2: " & m_FD2.DumpAll(oneLine)
            End If
            If m_FD3_Aktiv Then
                fd3 = IIf(fd1 <> "" Or fd2 <> "", vbNewLine, "") & "Fdef3: " & m_FD3.DumpAll(oneLine)
            End If
            ' A trailing newline is added only when slot 2 or 3 produced text, so a lone slot 1
            ' line ends without one.
            r = fd1 & fd2 & fd3 & IIf(fd2 <> "" Or fd3 <> "", vbNewLine, "")
        End If
        Return r
    End Function
    ''' <summary>
    ''' Each slot is filled in place through Feindefinition.Copy, so the instances made in the
    ''' constructor are reused.
    ''' </summary>
    Public Sub Copy(ByRef fdef As FeindefinitionsSatz)

        m_FD1.Copy(fdef.m_FD1)
        m_FD2.Copy(fdef.m_FD2)
        m_FD3.Copy(fdef.m_FD3)

        m_FD1_Aktiv = fdef.m_FD1_Aktiv
        m_FD2_Aktiv = fdef.m_FD2_Aktiv
        m_FD3_Aktiv = fdef.m_FD3_Aktiv
        m_Comp = fdef.m_Comp
        m_CompStr = fdef.m_CompStr
    End Sub
End Class
