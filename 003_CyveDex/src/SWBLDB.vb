' Expands placeholders in SQL, filename or plain text and builds database-specific date literals.
' SQLTranslateVariables substitutes #DATUM#, #OE#, #Var name#, #Datetime spec# and #Date spec#
' from a reference date and the vars collection. Each value is rendered through GetDBDate for SQL,
' through ToFilenamePart for filenames, or by plain conversion otherwise, and isSQL takes
' precedence over isFilename. GetDBDate picks the literal syntax from the global database type and
' uses MakeDBDate's fixed layout. FieldExists checks a DataTable for a named column.
Imports System.Text.RegularExpressions

Public Module SWBLDB

    ''' <summary>
    ''' Colons are escaped so the culture's time separator is never substituted, and HH gives
    ''' 24-hour time.
    ''' </summary>
    Private Function MakeDBDate(ByVal d As Date) As String
        Return Format(d, "yyyy-MM-dd HH\:mm\:ss")
    End Function
    ''' <summary>
    ''' Returns a date literal ready to splice into SQL text. The leading and trailing spaces let
    ''' callers concatenate it without adding their own. Types other than Access and Oracle fall
    ''' through to convert style 120, which expects the same yyyy-mm-dd hh:mi:ss layout that
    ''' MakeDBDate produces.
    ''' </summary>
    Public Function GetDBDate(ByVal d As Date) As String
        Dim s As String

        Select Case BRATELIOGlobals.G_DBType
            Case GC_DBType_Access
                s = " cdate('" & MakeDBDate(d) & "') "
            Case GC_DBType_Oracle
                s = " timestamp '" & MakeDBDate(d) & "' "
            Case Else
                s = " convert(datetime, '" & MakeDBDate(d) & "', 120)  "
        End Select
        Return s
    End Function
    Public Function SQLTranslateVariables(ByVal txt As String, ByRef vars As Collection, ByVal isFilename As Boolean, ByVal isSQL As Boolean, Optional ByVal fixedDate As Date = #1/1/1900#) As String

        Dim replText As String = ""
        Dim f, t As Integer
        Dim x As String = ""
        Dim doit As Boolean = False
        Dim orgTxt As String = txt
        Dim d As Date

        ' Any fixedDate on or before the default means no fixed date was given, so the current
        ' time becomes the reference.
        If fixedDate <= #1/1/1900# Then
            d = Now()
        Else
            d = fixedDate
        End If

        ' Each pass replaces at most one occurrence of each placeholder kind. The loop repeats
        ' until a pass finds none, so repeated placeholders and placeholders brought in by
        ' substituted values are also handled.
        Do
            doit = False

            If BRATELIOStringFuncs.GetTextInbetween(txt, "#DATUM#", f, t) Then
                doit = True
                If isSQL Then
                    x = GetDBDate(d)
                ElseIf isFilename Then
                    x = ToFilenamePart(ToFilenameDate(d, True, False))
                Else
                    ' Outside SQL and filenames, the Date is converted to text in the current
                    ' culture's format.
                    x = d
                End If
                txt = BRATELIOStringFuncs.ReplaceTextFromTo(f, t, txt, x)

            End If

            ' When vars is Nothing, #OE# and #Var# placeholders stay in the text. An unknown name
            ' raises error 513 with a message built from the name and the original text.
            If Not vars Is Nothing AndAlso BRATELIOStringFuncs.GetTextInbetween(txt, "#OE#", f, t) Then
                doit = True
                If BRATELIOLists.CollectionStringExists(vars, "OE") Then
                    x = vars("OE")
                    If isFilename Then
                        x = ToFilenamePart(x)
                    End If
                    txt = BRATELIOStringFuncs.ReplaceTextFromTo(f, t, txt, x)
                Else
                    Err.Raise(513, , SWBLFMT2("ReportEngine_60", "OE", orgTxt, "Libs"))
                End If
            End If

            ' The name between "#Var " and "#" is trimmed and upper-cased before the lookup.
            If Not vars Is Nothing AndAlso BRATELIOStringFuncs.GetTextInbetween(txt, "#Var ", "#", x, f, t) Then
                doit = True
                If BRATELIOLists.CollectionStringExists(vars, Trim(UCase(x))) Then
                    replText = vars(Trim(UCase(x)))
                    If isFilename Then
                        ' For filenames, values that parse as dates go through ToFilenameDate with
                        ' the same flags as #Datetime#.
                        If IsDate(replText) Then
                            replText = ToFilenamePart(ToFilenameDate(CDate(replText), True, True))
                        Else
                            replText = ToFilenamePart(replText)
                        End If

                    End If
                    txt = BRATELIOStringFuncs.ReplaceTextFromTo(f, t, txt, replText)
                Else
                    Err.Raise(513, , SWBLFMT2("ReportEngine_60", Trim(x), orgTxt, "Libs"))
                End If
            End If

            If BRATELIOStringFuncs.GetTextInbetween(txt, "#Datetime ", "#", x, f, t) Then
                doit = True

                If Trim(UCase(x)) = "NOW" Or Trim(UCase(x)) = "" Then
                    If isSQL Then
                        replText = GetDBDate(d)
                    ElseIf isFilename Then
                        replText = ToFilenamePart(ToFilenameDate(d, True, True))
                    Else
                        replText = d
                    End If
                Else
                    ' The layout is year/month/day hour:minute:second. Any part may be R plus a
                    ' signed offset from the reference date, such as R-1 for one less. The day may
                    ' also be L for the last day of the month.
                    Const dpat As String = "(R-?\d+|\d{4})\/(R-?\d+|\d{2})\/(R-?\d+|\d{2}|L) (R-?\d+|\d{2}):(R-?\d+|\d{2}):(R-?\d+|\d{2})"
                    If Not Regex.IsMatch(Trim(x), dpat) Then
                        Err.Raise(513, , SWBLFMT2("ReportEngine_59", x, orgTxt, "Libs"))
                    End If
                    ' Regex.Split returns the text before the match at index 0 and the six
                    ' captured groups at indexes 1 to 6.
                    Dim v() As String = Regex.Split(Trim(x), dpat)
                    Dim yy As Integer = IIf(Left(v(1), 1) = "R", Year(d) + CInt(Mid(v(1), 2)), v(1))
                    Dim mm As Integer = IIf(Left(v(2), 1) = "R", Month(d) + CInt(Mid(v(2), 2)), v(2))
                    Dim dd As Integer
                    ' L raises the month by one and asks for day 0, which DateSerial rolls back to
                    ' the last day of the requested month. For example, R0/R-1/L gives the last
                    ' day of the previous month.
                    If Left(v(3), 1) = "L" Then
                        mm += 1
                        dd = 0
                    Else
                        dd = IIf(Left(v(3), 1) = "R", DateAndTime.Day(d) + CInt(Mid(v(3), 2)), v(3))
                    End If
                    Dim hh As Integer = IIf(Left(v(4), 1) = "R", Hour(d) + CInt(Mid(v(4), 2)), v(4))
                    Dim nn As Integer = IIf(Left(v(5), 1) = "R", Minute(d) + CInt(Mid(v(5), 2)), v(5))
                    Dim ss As Integer = IIf(Left(v(6), 1) = "R", Second(d) + CInt(Mid(v(6), 2)), v(6))
                    ' DateSerial and the Add calls carry overflow, so month 13 becomes January of
                    ' the next year and hour 25 becomes 01:00 the next day.
                    Dim outdt As Date = DateSerial(yy, mm, dd).AddHours(hh).AddMinutes(nn).AddSeconds(ss)
                    If isSQL Then
                        replText = GetDBDate(outdt)
                    ElseIf isFilename Then
                        replText = ToFilenamePart(ToFilenameDate(outdt, True, True))
                    Else
                        replText = outdt
                    End If
                End If

                txt = BRATELIOStringFuncs.ReplaceTextFromTo(f, t, txt, replText)

            End If
            If BRATELIOStringFuncs.GetTextInbetween(txt, "#Date ", "#", x, f, t) Then
                doit = True

                If Trim(UCase(x)) = "NOW" Or Trim(UCase(x)) = "" Then
                    If isSQL Then
                        replText = GetDBDate(d)
                    ElseIf isFilename Then
                        replText = ToFilenamePart(ToFilenameDate(d, True, False))
                    Else
                        replText = d
                    End If
                Else
                    ' This is the same spec without the time part, so #Date R0/R0/R-1# yields the
                    ' reference day minus one.
                    Const dpat As String = "(R-?\d+|\d{4})\/(R-?\d+|\d{2})\/(R-?\d+|\d{2}|L)"
                    If Not Regex.IsMatch(Trim(x), dpat) Then
                        Err.Raise(513, , SWBLFMT2("ReportEngine_59", x, orgTxt, "Libs"))
                    End If

                    Dim v() As String = Regex.Split(Trim(x), dpat)
                    Dim yy As Integer = IIf(Left(v(1), 1) = "R", Year(d) + CInt(Mid(v(1), 2)), v(1))
                    Dim mm As Integer = IIf(Left(v(2), 1) = "R", Month(d) + CInt(Mid(v(2), 2)), v(2))
                    Dim dd As Integer
                    If Left(v(3), 1) = "L" Then
                        mm += 1
                        dd = 0
                    Else
                        dd = IIf(Left(v(3), 1) = "R", DateAndTime.Day(d) + CInt(Mid(v(3), 2)), v(3))
                    End If
                    Dim outdt As Date = DateSerial(yy, mm, dd)
                    If isSQL Then
                        replText = GetDBDate(outdt)
                    ElseIf isFilename Then
                        replText = ToFilenamePart(ToFilenameDate(outdt, True, False))
                    Else
                        replText = outdt
                    End If
                End If
                txt = BRATELIOStringFuncs.ReplaceTextFromTo(f, t, txt, replText)
            End If


        Loop While doit

        Return txt
    End Function

    Public Function FieldExists(ByRef dt As DataTable, ByVal fldname As String) As Boolean

        Try
            ' Columns returns Nothing for an unknown name, so reading ColumnName throws and the
            ' Catch reports False. A Nothing table also ends up there.
            Dim f As String = dt.Columns(fldname).ColumnName
            FieldExists = True
        Catch ex As Exception
            FieldExists = False
        End Try
    End Function
End Module
