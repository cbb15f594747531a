''' <summary>
''' Provides 1-based string helpers built on VB's Mid, InStr and Left for tokenizing, splitting and
''' reshaping text such as SQL. The token, value and comma readers take a position ByRef and leave
''' it just past what they return, so a caller loops by passing the same variable back. The line
''' readers instead consume the string itself ByRef, cutting the consumed part off its front;
''' RemoveSQLComments drives GetNextLine this way until nothing is left. Searches compare
''' case-insensitively by upper-casing both text and pattern, and the remaining functions rewrite
''' text for SQL display or filenames.
''' </summary>
Public Module BRATELIOStringFuncs
    ''' <summary>
    ''' Walks backwards from pos, or from the end when pos is 0 or negative, comparing Len(v)
    ''' characters at each index, and returns the 1-based start of the rightmost match at or before
    ''' that point, else 0; e.g. "a.b.c" with "." gives 4.
    ''' </summary>
    Public Function InStrMyRev(str As String, v As String, Optional pos As Long = 0) As Long

        Dim i As Long

        If pos > 0 Then
            i = pos
        Else
            i = Len(str)
        End If

        While i > 0
            ' Near the end Mid returns fewer than Len(v) characters, so a start too close to the
            ' end just fails to match instead of raising an error.
            If Mid(str, i, Len(v)) = v Then
                Return i
            End If
            i -= 1
        End While
        Return 0
    End Function


    ''' <summary>
    ''' Deletes every identifier (a letter followed by letters, digits or characters comparing at or
    ''' above "_") and keeps the rest; e.g. "a1+b" becomes "+b" on the first pass and "+" on the
    ''' second.
    ''' </summary>
    Function RemoveVariableNames(txt As String) As String


        Dim i As Long
        Dim startPos As Long
        Dim fnd As Boolean

        ' The scan restarts from position 1 after each removal because txt has shrunk and i would
        ' point into the old layout; the loop ends when a full pass finds no letter.
        Do
            fnd = False
            For i = 1 To Len(txt)
                Select Case Mid(txt, i, 1)
                    Case "a" To "z", "A" To "Z"
                        startPos = i
                        While i <= Len(txt)
                            Select Case Mid(txt, i, 1)
                                Case "a" To "z", "A" To "Z", "0" To "9", Is >= "_"
                                Case Else
                                    Exit While
                            End Select
                            i += 1
                        End While
                        ' e is the first position after the identifier, or Len+1 at the end, so
                        ' Mid(txt, e) keeps exactly the remainder.
                        Dim e As Long = i
                        Dim s As String = ""
                        If startPos > 1 Then s = Left(txt, startPos - 1)
                        If e <= Len(txt) Then s &= Mid(txt, e)
                        txt = s
                        fnd = True
                        Exit For
                End Select
            Next
        Loop While fnd


        Return txt
    End Function

    ''' <summary>
    ''' Repeatedly cuts from the first remstr through the first character of the following remstr2,
    ''' case-insensitively, until either marker is missing; e.g. "a(b)c" with "(" and ")" gives
    ''' "ac".
    ''' </summary>
    Function RemoveTextInbetween(txt As String, remstr As String, remstr2 As String) As String


        Dim pos1, pos2 As Integer

        While True
            pos1 = InStr(UCase(txt), UCase(remstr))
            If pos1 <= 0 Then Exit While
            ' The end search starts after the whole begin marker, so identical begin and end
            ' markers are not matched at the same spot.
            pos2 = InStr(pos1 + Len(remstr), UCase(txt), UCase(remstr2))
            If pos2 <= 0 Then Exit While
            Dim s As String = ""
            If pos1 > 1 Then s = Left(txt, pos1 - 1)
            If pos2 < Len(txt) Then s &= Mid(txt, pos2 + 1)
            txt = s
        End While


        Return txt
    End Function


    ''' <summary>
    ''' Returns the text strictly between the first srchBegin and the next srchEnd; pos1 gets the
    ''' start of the begin marker and pos2 the start of the end marker, e.g. "x[ab]y" gives "ab", 2
    ''' and 5. On failure pos1 may still hold a found begin position.
    ''' </summary>
    Public Function GetTextInbetween(txt As String, srchBegin As String, srchEnd As String, ByRef foundstring As String, ByRef pos1 As Integer, ByRef pos2 As Integer) As Boolean
        foundstring = ""
        pos1 = InStr(UCase(txt), UCase(srchBegin))
        If pos1 > 0 Then
            pos2 = InStr(pos1 + Len(srchBegin), UCase(txt), UCase(srchEnd))
            If pos2 > 0 Then
                foundstring = Mid(txt, pos1 + Len(srchBegin), pos2 - pos1 - Len(srchBegin))
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Sets pos1 and pos2 to the first and last character of srch, an inclusive range ready for
    ''' ReplaceTextFromTo; e.g. "abc" with "BC" gives 2 and 3. pos2 is left untouched when nothing
    ''' is found.
    ''' </summary>
    Public Function GetTextInbetween(txt As String, srch As String, ByRef pos1 As Integer, ByRef pos2 As Integer) As Boolean

        pos1 = InStr(UCase(txt), UCase(srch))
        If pos1 > 0 Then
            pos2 = pos1 + Len(srch) - 1
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Replaces the inclusive range pos1..pos2; e.g. pos1 2, pos2 3 on "abcd" with "X" gives "aXd".
    ''' </summary>
    Function ReplaceTextFromTo(pos1 As Integer, pos2 As Integer, txt As String, replaceText As String) As String


        Dim s As String = ""
        If pos1 > 1 Then s = Left(txt, pos1 - 1)
        s &= replaceText
        If pos2 < Len(txt) Then s &= Mid(txt, pos2 + 1)


        Return s
    End Function

    Public Function GetNextToken(s As String) As String
        ' A literal is passed to the ByRef overload, so each call tokenizes from the start and no
        ' position is returned.
        Return GetNextToken(s, 1)
    End Function


    ''' <summary>
    ''' Moves i past spaces, CR, LF and tabs; past the end Mid yields "", which stops the loop
    ''' without error.
    ''' </summary>
    Private Sub OverreadBlanks(s As String, ByRef i As Integer)

        If i > Len(s) Then Return
        While Mid(s, i, 1) = " " Or Mid(s, i, 1) = Chr(13) Or Mid(s, i, 1) = Chr(10) Or Mid(s, i, 1) = Chr(9) 'tab
            i += 1
        End While

    End Sub

    ''' <summary>
    ''' Skips whitespace, classifies the token by its first character, advances i past it and
    ''' returns Mid(s, pos1, i - pos1).
    ''' </summary>
    Public Function GetNextToken(s As String, ByRef i As Integer) As String

        If i > Len(s) Then Return ""

        OverreadBlanks(s, i)

        Dim pos1 As Long = i

        ' The i + 4 <= Len(s) test means a "--<-" ending on the last character is not taken whole
        ' and falls through to the two-character "--" case.
        If i + 4 <= Len(s) AndAlso Mid(s, i, 4) = "--<-" Then
            i += 4
            GetNextToken = "--<-"

        ElseIf Mid(s, i, 1) = Chr(34) Then 'has spaces between "
            i += 1
            ' A lone quote as the last character is returned as a one-character token.
            If i > Len(s) Then Return Chr(34)
            While True

                Dim ok As Boolean = True
                ' A doubled quote inside a quoted token skips its first half here and its second
                ' at the shared increment below, so it never closes the token; the returned token
                ' keeps its quotes and both halves.
                If i < Len(s) AndAlso Mid(s, i, 2) = """""" Then i += 1 : ok = False
                If ok AndAlso Mid(s, i, 1) = Chr(34) Then
                    i += 1 'änderung 25.2.01;
                    Exit While
                End If
                i += 1

                ' An unterminated quote makes the token run to the end of s.
                If i > Len(s) Then Exit While
            End While

        ElseIf (Mid(s, i, 1) >= "a" And Mid(s, i, 1) <= "z") Or
               (Mid(s, i, 1) >= "A" And Mid(s, i, 1) <= "Z") Then
            ' Past the end Mid returns "", which fails every character test, so the loop stops at
            ' Len+1 even though the bounds check comes last.
            While ((Mid(s, i, 1) >= "a" And Mid(s, i, 1) <= "z") Or
                   (Mid(s, i, 1) >= "A" And Mid(s, i, 1) <= "Z") Or
                   (Mid(s, i, 1) >= "0" And Mid(s, i, 1) <= "9") Or
                   (Mid(s, i, 1) = "_") Or
                   (Mid(s, i, 1) = "Ä") Or
                   (Mid(s, i, 1) = "Ö") Or
                   (Mid(s, i, 1) = "Ü") Or
                   (Mid(s, i, 1) = "ä") Or
                   (Mid(s, i, 1) = "ö") Or
                   (Mid(s, i, 1) = "ü") Or
                   (Mid(s, i, 1) = "ß")) And i <= Len(s)
                i += 1
            End While

        ElseIf i < Len(s) Then

            ' Two-character tokens are only possible when at least two characters remain; anything
            ' not listed is a single character.
            Select Case Mid(s, i, 2)
                Case "--"  ' kommentarzeile
                    i += 2

                Case "<=", ">-", "+=", "-="
                    i += 2
                Case Else
                    i += 1
            End Select
        Else
            i += 1
        End If
        GetNextToken = Mid(s, pos1, i - pos1)
    End Function


    ''' <summary>
    ''' Reads one delim-separated field from startIndex and moves startIndex past its delimiter; a
    ''' leading quote lets the field contain delimiters. E.g. `"a;b";c` from 1 yields "a;b" with
    ''' startIndex 7, then "c" with 9, then "" with startIndex unchanged.
    ''' </summary>
    Public Function GetNextValue(sbsValue As String, ByRef startIndex As Long, Optional ByVal delim As String = ";") As String

        Dim k As Long, anfhochkommas As Long

        Dim n As Long = Len(sbsValue)
        Dim s As String, i As Long
        s = ""

        If startIndex <= n Then ' letztes Zeichen, nix folgt

            i = 0
            If Mid(sbsValue, startIndex, 1) = Chr(34) Then ' hochkommazeichen
                k = 1
                anfhochkommas = 1
                startIndex += 1
            End If

            Do While startIndex + i <= n
                Dim ch As String = Mid(sbsValue, startIndex + i, 1)
                If ch = Chr(34) And anfhochkommas = 1 Then
                    ' doppelte Hochkommas
                    ' läßt Unterscheidung einfache <--> doppelte chr(34) zu
                    ' "Mit weiteren "" Absätzen" = Mit weiteren "; "" Absätzen"
                    ' wäre sonst "Mit weiteren ""
                    If Mid(sbsValue, startIndex + i, 2) = Chr(34) & Chr(34) Then
                        ' doppelte Hochkommas überspringen
                        i += 2
                    Else ' einf. chr(34)
                        anfhochkommas = 1 - anfhochkommas
                        i += 1
                        Exit Do
                    End If

                ElseIf ch = delim Then
                    If (anfhochkommas = 1) Then
                        i += 1
                    Else
                        Exit Do
                    End If

                Else
                    i += 1
                End If
            Loop

            ' k is 1 only for quoted fields and drops the closing quote counted in i.
            s = Mid(sbsValue, startIndex, i - k)

            ' The + 1 skips the delimiter, or the character after a closing quote.
            startIndex += i + 1

        End If
        GetNextValue = s
    End Function


    Public Function GetNextText(s As String) As String
        Return GetNextText(s, 1)
    End Function

    ''' <summary>
    ''' Splits on commas without quoting and trims each field; after the last field pos is Len+1,
    ''' and the following call returns "" with pos -1, so callers tell the end from an empty field
    ''' by pos.
    ''' </summary>
    Function GetNextText(s As String, ByRef pos As Integer) As String
        If Len(s) > 0 And pos > 0 Then
            Dim pos1 As Integer = pos
            pos = InStr(pos, s, ",")
            If pos > 0 Then
                GetNextText = Trim(Mid(s, pos1, pos - pos1))
                pos = pos + 1
                Return GetNextText
            Else
                If pos1 <= Len(s) Then
                    GetNextText = Trim(Mid(s, pos1))
                    pos = Len(s) + 1
                    Return GetNextText
                End If
            End If
        End If
        pos = -1
        Return ""
    End Function


    ''' <summary>
    ''' Pulls lines off s until one is non-blank and returns it trimmed; when none remains s is
    ''' emptied and "" returned.
    ''' </summary>
    Function GetNextLine(ByRef s As String) As String

        Do
            Dim line As String = GetLine(s)
            If Len(Trim(line)) > 0 Then
                Return Trim(line)
            End If
        Loop While Len(Trim(s)) > 0

        GetNextLine = ""
        s = ""
    End Function


    Public Function GetLine(ByRef codeValRet As String) As String
        Dim ret As String = ""
        On Error GoTo 0

        ' After this, the first character is neither space nor line break, so i below stays 0 only
        ' for an empty string.
        OverreadBlanks(codeValRet)

        Dim i As Integer = 0
        While i < Len(codeValRet)
            If Mid(codeValRet, i + 1, 1) = Chr(13) Or Mid(codeValRet, i + 1, 1) = Chr(10) Then
                Exit While
            End If
            i += 1
        End While

        If i > 0 Then
            ret = Left(codeValRet, i)
            codeValRet = Mid(codeValRet, i + 1) '= all lines after first one
        End If

        ' Exactly one line break (CRLF, CR or LF) is removed after the line.
        If Left(codeValRet, 2) = Chr(13) & Chr(10) Then
            codeValRet = Mid(codeValRet, 3)
        ElseIf Left(codeValRet, 1) = Chr(13) Then
            codeValRet = Mid(codeValRet, 2)
        ElseIf Left(codeValRet, 1) = Chr(10) Then
            codeValRet = Mid(codeValRet, 2)
        End If

        GetLine = ret
    End Function


    ''' <summary>
    ''' Cuts leading spaces, CR and LF off the string itself; unlike the private overload it does
    ''' not skip tabs.
    ''' </summary>
    Public Sub OverreadBlanks(ByRef codeValRet As String)
        On Error GoTo 0
        Dim i As Integer = 1
        While Mid(codeValRet, i, 1) = " " Or Mid(codeValRet, i, 1) = Chr(13) Or Mid(codeValRet, i, 1) = Chr(10)
            i += 1
        End While

        If i > 1 Then
            codeValRet = Mid(codeValRet, i)
        End If
    End Sub

    Public Function FindNextLineStart(s As String, pos As Integer) As Integer
        ' Sucht ab Position pos das Ende der Zeile und die Position § auf den Anfang der neuen Zeile oder auf Len(s)
        pos = InStr(pos, s, vbCrLf)
        ' With no CRLF the result is Len(s); a CRLF that ends s gives Len(s)+1.
        If pos <= 0 Then Return Len(s)

        pos = pos + 2
        While pos < Len(s) And Mid(s, pos, 1) = " "
            pos = pos + 1
        End While

        Return pos
    End Function


    ''' <summary>
    ''' Drops lines whose trimmed text starts with "--", "REM " in any case, or "'", and rejoins the
    ''' rest with CRLF; because GetNextLine trims and skips blanks, kept lines come back trimmed and
    ''' blank lines vanish.
    ''' </summary>
    Public Function RemoveSQLComments(sql As String) As String
        Dim srsql As String = ""
        While True
            If Len(sql) = 0 Then Exit While
            Dim zeile As String = GetNextLine(sql)
            If Not Left(Trim(zeile), 2) = "--" Then
                If Not UCase(Left(Trim(zeile), 4)) = "REM " Then
                    If Not Left(Trim(zeile), 1) = "'" Then
                        srsql = srsql & IIf(srsql <> "", vbCrLf, "") & zeile
                    End If
                End If
            End If
        End While

        Return srsql
    End Function

    Public Function ContainsAnyCharacter(t As String, startIndex As String, endIndex As String)
        ' Tests only lowercase a to z and "*" over the zero-based range startIndex to endIndex,
        ' exclusive; both bounds are declared As String and converted to numbers here.
        Return t.IndexOfAny(New Char() {"a", "b", "c", "d", "e", "f", "g", "h",
                                        "i", "j", "k", "l", "m", "n", "o", "p",
                                        "q", "r", "s", "t", "u", "v", "w", "x",
                                        "y", "z", "*"},
                                        startIndex,
                                        endIndex - startIndex) >= 0
    End Function

    Public Function SQLDataSourceToSQL(s As String) As String
        If s = "" Then
            Return ""
        Else
            s = Replace(s, """dbo"".", "")
            ' The placeholder keeps doubled quotes while the next step strips single ones, and the
            ' one after restores them.
            s = Replace(s, """""", "|DBLCHR|")
            s = Replace(s, """", "")
            s = Replace(s, "|DBLCHR|", """""")
            ' The comma and join replacements are case-sensitive, so only lowercase "inner join "
            ' gets its blank line; the final step turns every LF into CRLF.
            s = Replace(s, ",", vbLf & vbTab & ",")
            s = Replace(s, "inner join ", vbLf & vbLf & "inner join ")
            s = Replace(s, vbLf, vbCrLf)
            Return s
        End If
    End Function

    Public Function ToFilenamePart(s As String) As String
        ' Each of \ " : / $ % ? * becomes "_", e.g. "a/b:c" gives "a_b_c".
        Return s.Replace("\", "_").Replace(Chr(34), "_").Replace(":", "_").Replace("/", "_").Replace("$", "_").Replace("%", "_").Replace("?", "_").Replace("*", "_")
    End Function


    Public Function ToFilenameDate(d As Date, Optional useDate As Boolean = True, Optional useTime As Boolean = True) As String
        Dim s As String = ""
        If useDate Then s = Format(d, "yyyy-MM-dd")
        ' Time uses 24-hour HH_mm_ss and gets a space only when a date part precedes it; with both
        ' flags off the result is "".
        If useTime Then s = s & IIf(s <> "", " ", "") & Format(d, "HH_mm_ss")
        Return s
    End Function

End Module
