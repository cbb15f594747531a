' Keeps named translation containers in a shared Collection keyed by container name, "Libs" by
' default, and builds localized, formatted text from them. InitTranslation has to run for a
' container before it is used: it adds a new SWBLCTranslation under that key if none exists and
' asks it to load its files. TR looks up a text id in a container, and the SWBLFMT0 to SWBLFMT6
' helpers hand that looked-up text and up to six arguments to FmtInternal, which leaves
' placeholder replacement to the container's FormatString. It also offers word tests that accept
' English and German spellings of yes, no, true and false.
Imports System.IO

Public Module BRATELIOTranslation
    Public gTranslations As New Collection 'SWBLCTranslation()

    ''' <summary>
    ''' Returns True unless the container's Init fails. In that case it shows a critical message in
    ''' English and German that names the expected files, with langFile filling %1 through
    ''' FmtInternal, and returns False. The container added here stays in the collection even after
    ''' a failed load.
    ''' </summary>
    Public Function InitTranslation(path As String, langFile As String, ByRef cfg As SWBLCCfgReader, Optional textcontainername As String = "Libs") As Boolean
        InitTranslation = True
        ' An existing container is reused, so a second call runs Init again on the same object
        ' instead of replacing it.
        If Not BRATELIOLists.CollectionObjectExists(gTranslations, textcontainername) Then
            gTranslations.Add(New SWBLCTranslation(), textcontainername)
        End If
        If Not gTranslations(textcontainername).Init(path, langFile, cfg) Then
            MsgBox(FmtInternal(textcontainername, "Missing language files ('%1_en-gb.txt')!" & vbCrLf & vbCrLf & "Die Sprachdateien wurden nicht gefunden ('%1_de-de.txt')!", langFile), MsgBoxStyle.Critical)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Even with no arguments, the translated text still passes through the container's
    ''' FormatString.
    ''' </summary>
    Public Function SWBLFMT0(f As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername))
    End Function

    Public Function SWBLFMT1(f As String, arg1 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1)
    End Function

    Public Function SWBLFMT2(f As String, arg1 As String, arg2 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1, arg2)
    End Function

    Public Function SWBLFMT3(f As String, arg1 As String, arg2 As String, arg3 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1, arg2, arg3)
    End Function

    Public Function SWBLFMT4(f As String, arg1 As String, arg2 As String, arg3 As String, arg4 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1, arg2, arg3, arg4)
    End Function

    Public Function SWBLFMT5(f As String, arg1 As String, arg2 As String, arg3 As String, arg4 As String, arg5 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1, arg2, arg3, arg4, arg5)
    End Function

    Public Function SWBLFMT6(f As String, arg1 As String, arg2 As String, arg3 As String, arg4 As String, arg5 As String, arg6 As String, Optional textcontainername As String = "Libs") As String
        Return FmtInternal(textcontainername, TR(f, textcontainername), arg1, arg2, arg3, arg4, arg5, arg6)
    End Function

    ''' <summary>
    ''' Unlike FmtInternal, this does not check for the container first, so indexing the Collection
    ''' with an unknown name raises an error.
    ''' </summary>
    Public Function TR(id As String, Optional textcontainername As String = "Libs") As String
        Return gTranslations(textcontainername).GetString(id)
    End Function

    ''' <summary>
    ''' Unused arguments default to vbNullChar, so FormatString always gets nine values. A missing
    ''' container yields a marker string instead of an error.
    ''' </summary>
    Public Function FmtInternal(textcontainername As String, f As String, Optional arg1 As String = vbNullChar, Optional arg2 As String = vbNullChar, Optional arg3 As String = vbNullChar, Optional arg4 As String = vbNullChar, Optional arg5 As String = vbNullChar, Optional arg6 As String = vbNullChar, Optional arg7 As String = vbNullChar, Optional arg8 As String = vbNullChar, Optional arg9 As String = vbNullChar) As String
        If Not BRATELIOLists.CollectionObjectExists(gTranslations, textcontainername) Then
            Return "MissingTextcontainer " & textcontainername
        End If
        Return gTranslations(textcontainername).FormatString(f, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
    End Function

    Public Function IsYes(s As String) As Boolean
        IsYes = False

        ' UCase makes the test case-insensitive, so "ja" and "Yes" both match, and any other
        ' input, including an empty string, gives False. IsYes and IsNo are not opposites: "maybe"
        ' is False for both, and the same holds for IsTrue and IsFalse.
        If UCase(s) = "JA" Or UCase(s) = "YES" Then
            IsYes = True
        End If
    End Function

    Public Function IsNo(s As String) As Boolean
        IsNo = False

        If UCase(s) = "NEIN" Or UCase(s) = "NO" Then
            IsNo = True
        End If
    End Function

    Public Function IsTrue(s As String) As Boolean
        IsTrue = False

        If UCase(s) = "WAHR" Or UCase(s) = "TRUE" Then
            IsTrue = True
        End If
    End Function

    Public Function IsFalse(s As String) As Boolean
        IsFalse = False

        If UCase(s) = "FALSCH" Or UCase(s) = "FALSE" Then
            IsFalse = True
        End If
    End Function

End Module
