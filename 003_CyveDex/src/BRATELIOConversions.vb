''' <summary>
''' Turns text into a Date. Text the runtime already accepts is converted directly; otherwise a
''' day.month.year form is split at its dots. Any failure returns 1900-01-01.
''' </summary>
Public Module BRATELIOConversions
    Public Function ConvGermanDate(ByVal d As String) As Date
        On Error GoTo fehler
        Dim ret As Date

        ' Das ältestmögliche Datum der Domino-Welt!!
        ret = DateSerial(1900, 1, 1)

        If IsDate(d) Then
            ConvGermanDate = CDate(d)
            Exit Function
        End If
        Dim cnt As Integer = 0
        Dim inpos1 As Integer
        Dim inpos2 As Integer
        Dim inpos3 As Integer
        ' With a one-digit day and month, a four-digit year and a trailing time, the dots sit at 2
        ' and 4 and the space at 9, so the year is the four characters between them. Without a
        ' space, inpos3 is one past the end and no time part is added.
        inpos1 = InStr(d, ".")
        If inpos1 > 0 Then
            cnt = cnt + 1
            inpos2 = InStr(inpos1 + 1, d, ".")
            If inpos2 > 0 Then
                cnt = cnt + 1
                inpos3 = InStr(inpos2 + 1, d, " ")
                If inpos3 <= 0 Then
                    inpos3 = Len(d) + 1
                End If
            End If
        End If

        If cnt = 2 Then
            Dim Tag As String
            Dim Monat As String
            Dim Jahr As String
            Tag = Mid(d, 1, inpos1 - 1)
            Monat = Mid(d, inpos1 + 1, inpos2 - inpos1 - 1)
            Jahr = Mid(d, inpos2 + 1, inpos3 - inpos2 - 1)
            ' A time after the year is taken over as written.
            ret = DateSerial(CInt(Jahr), CInt(Monat), CInt(Tag)) & IIf(inpos3 <= Len(d), " " & Mid(d, inpos3 + 1), "")
        End If
        ' Years before 1900 keep only their time of day, moved onto 1900-01-01.
        If ret < DateSerial(1900, 1, 1) Then
            ' krasse Vergangenheit abfangen und versuchen ohne Datum zu erzeugen
            ret = CDate(DateSerial(1900, 1, 1) & " " & Hour(ret) & ":" & Minute(ret) & ":" & Second(ret))
        End If
ende:
        ConvGermanDate = ret
        Exit Function
' Any conversion error, such as a non-numeric part, returns whatever ret already held, at worst
' the 1900-01-01 floor.
fehler:
        Resume ende

    End Function


    Public Function MyTimeValue24H(ByVal s As String) As String
        MyTimeValue24H = Format(s, "hh:mm:ss")

    End Function

End Module
