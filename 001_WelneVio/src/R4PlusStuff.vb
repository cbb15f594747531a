' Builds the display text for one permission row from its documentation columns. Each section is
' switched on by a global R4PLUS_S_ flag, and G_r4PlusDokuAnzeigen switches off the whole text. A
' section is joined with a line break only when text already exists, so the result has no leading
' break, and it ends in one line break when it is not empty. The second function looks up the row
' by permission name in a table and passes it to the first.
Imports WelneVio.Modules

Module R4PlusStuff
    Function GetR4PlusText(ByRef rs As DataRow) As String
        If rs Is Nothing Then Return ""
        If G_r4PlusDokuAnzeigen = False Then Return ""
        Dim r As String = ""
        If R4PLUS_S_Art = True Then
            r = r & "Art: " & rs("art") & "   "
        End If
        If R4PLUS_S_Bezeichnung = True Then
            r = r & IIf(r <> "", vbCrLf, "") & "Bezeichnung: " & rs("Bezeichnung")
        End If

        If R4PLUS_S_Filter = True Then
            r = r & IIf(r <> "", vbCrLf, "") & "Filter:    Anwendungsadministration: " & rs("Anwendungsadministration") & "    Berechtigungsadministration: " & rs("Berechtigungsadministration") & "    Benutzeradministration: " & rs("Benutzeradministration") & vbCrLf & "             GOB: " & rs("GOB") & "    Sensibel: " & rs("Sensibel") & "    Bedarfsgerecht: " & rs("Bedarfsgerecht") & "    Institutsprofil: " & rs("Institutsprofil") & vbCrLf & "             Rezertifizierung - Kritisch: " & rs("Kritisch")
        End If
        ' Columns named ErsterWertVon... are preferred when the row has them, with the plain
        ' column as the fallback. A database null reads as DBNull, whose ToString is empty, so
        ' such a value adds no section.
        If FieldExists(rs, "ErsterWertVonBeschreibung") Then
            If rs("ErsterWertVonBeschreibung") IsNot Nothing Then
                If R4PLUS_S_BeschreibungDesRechts = True Then
                    r = r & IIf(rs("ErsterWertVonBeschreibung").ToString <> "", IIf(r <> "", vbCrLf, "") & "Beschreibung: " & rs("ErsterWertVonBeschreibung"), "")
                End If
            End If
        ElseIf FieldExists(rs, "Beschreibung") Then
            If rs("Beschreibung") IsNot Nothing Then
                If R4PLUS_S_BeschreibungDesRechts = True Then
                    r = r & IIf(rs("Beschreibung").ToString <> "", IIf(r <> "", vbCrLf, "") & "Beschreibung: " & rs("Beschreibung"), "")
                End If
            End If
        End If


        If FieldExists(rs, "ErsterWertvonErläuterung") Then
            If R4PLUS_S_I_Erläuterung = True Then
                ' Institute notes are set off from earlier text by an empty line, that is two line
                ' breaks.
                r = r & IIf(rs("ErsterWertvonErläuterung").ToString <> "", IIf(r <> "", vbCrLf & vbCrLf, "") & "Instituts-Erläuterung: " & rs("ErsterWertvonErläuterung"), "")
            End If
        Else
            If R4PLUS_S_I_Erläuterung = True Then
                r = r & IIf(rs("Erläuterung").ToString <> "", IIf(r <> "", vbCrLf & vbCrLf, "") & "Instituts-Erläuterung: " & rs("Erläuterung"), "")
            End If
        End If


        If FieldExists(rs, "ErsterWertVonBemerkung") Then
            If R4PLUS_S_Bemerkungen = True Then
                ' Every part of the expression is evaluated before r is assigned, so both IIf
                ' tests see the old r. Example: with r = "Art: X   " and the remark "abc", two
                ' line breaks come before "Bemerkungen: abc". With an empty remark one break is
                ' still added. With r empty, no break is added.
                r = r & IIf(r <> "", vbCrLf, "") & IIf(rs("ErsterWertVonBemerkung").ToString <> "", IIf(r <> "", vbCrLf, "") & "Bemerkungen: " & rs("ErsterWertVonBemerkung"), "")
            End If
        Else
            If FieldExists(rs, "Bemerkung") AndAlso R4PLUS_S_Bemerkungen = True Then
                r = r & IIf(r <> "", vbCrLf, "") & IIf(rs("Bemerkung").ToString <> "", IIf(r <> "", vbCrLf, "") & "Bemerkungen: " & rs("Bemerkung"), "")
            End If
        End If
        If R4PLUS_S_I_Handbuch = True Then
            r = r & IIf(rs("Handbuch").ToString <> "", IIf(r <> "", vbCrLf, "") & "Handbuch: " & rs("Handbuch"), "")
        End If
        If r <> "" Then
            r = r & vbCrLf
        End If
        Return r
    End Function

    Function GetR4PlusTextFromBerechtigung(ByRef rs As DataTable, ByVal Berechtigung As String) As String
        ' Single quotes in the name are doubled so the filter stays one string literal, e.g. A'B
        ' becomes Berechtigung='A''B'. FirstOrDefault gives Nothing when no row matches, and
        ' GetR4PlusText turns that into an empty string.
        Dim row As DataRow = rs.Select("Berechtigung='" & Replace(Berechtigung, "'", "''") & "'").FirstOrDefault()

        Return GetR4PlusText(row)
    End Function

End Module
