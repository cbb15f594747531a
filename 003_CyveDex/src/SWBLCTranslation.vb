' Loads one application's translation tables from Unicode text files and answers lookups by string
' id. Init takes the language from the config's GLOBALS section, or from the Windows user locale,
' and probes four folders relative to the install root for "app_lang.txt". If none is found, it
' retries with a fallback language. Table 0 holds that main file and table 1 the optional "_indiv"
' file from the same folder. Lookups upper-case the id and search table 1 before table 0, giving
' an "ID: ***MISSING***" marker when neither has it. FormatString, LocalizedFileExists and their
' helpers fill in placeholders and find language-suffixed file paths.
Imports System.IO
Imports System.Runtime.InteropServices


Public Class SWBLCTranslation
    Public Const LANG_EN_GB As String = "en-gb"
    Public Const LANG_DE_DE As String = "de-de"

    Private Const NoError As Integer = 0

    Private Const LOCALE_USER_DEFAULT As Integer = &H400

    Private Const LOCALE_SISO639LANGNAME As Integer = &H59  'ie en
    Private Const LOCALE_SISO3166CTRYNAME As Integer = &H5A 'ie US

    ''' <summary>
    ''' Index 0 is the main table, searched last as the fallback, and index 1 is the "_indiv" table,
    ''' searched first; both are replaced by Clear and by Init.
    ''' </summary>
    Private mStringTables(1) As Dictionary(Of String, String)
    ''' <summary>
    ''' Stored upper-cased, e.g. "EN-GB"; GetLocalizedFile and Lang read index 0.
    ''' </summary>
    Private mLangIDs(1) As String   'Lang used for the tables above!

    Private mDebugShowStringIDs As Boolean

    ''' <summary>
    ''' Set by ExtractString on each apostrophe line, so the last comment before an entry decides
    ''' whether that entry's %n params are converted; reset after each file load.
    ''' </summary>
    Private mLastCommentLine As String  'These should be removed from string table
    ''' <summary>
    ''' Folder where the indiv file loaded, or the main file's folder when no indiv file was loaded
    ''' there.
    ''' </summary>
    Private mPathToIndiv As String

    Private mTableName As String


    Public ReadOnly Property TableName As String
        Get
            Return (mTableName)
        End Get
    End Property


    Public Sub New()

    End Sub

    ''' <summary>
    ''' For backwards compatibility for programs that still use older code.
    ''' </summary>
    Public ReadOnly Property Lang()
        Get
            Return (mLangIDs(0))
        End Get
    End Property

    ''' <summary>
    ''' Returns True once a main table loads; any exception is swallowed and leaves the result
    ''' False.
    ''' </summary>
    Public Function Init(installRoot As String, app As String, cfg As SWBLCCfgReader) As Boolean
        Dim success As Boolean = False

        Try
            ' Clearing first means a failed Init leaves empty tables, not the previous language's
            ' strings.
            Clear()

            'First try to get the language from the config file in case
            'the app wants to be displayed in a different language than windows is set to
            Dim language As String = ""
            If Not cfg Is Nothing Then
                If cfg.GetSection("GLOBALS") Then
                    language = cfg.GetValue("LANGUAGE")
                    mDebugShowStringIDs = BRATELIOTranslation.IsYes(cfg.GetValue("LOCALIZATION_SHOW_STRINGIDS"))
                End If
            End If

            'If NOT cfg has been passed and language not found in there,
            'use the windows language.
            Dim lang As String
            If language <> "" Then
                lang = language
            Else
                lang = GetWindowsLanguageString()
            End If

            mTableName = app

            ' Four candidate locations, tried in index order, so the install root's own Translate
            ' folder wins over the folders above it.
            Dim localizedFile(3), indivFile(3) As String
            Dim idx As Integer

            ' Two passes: the first with the requested language, the second with
            ' GetFallbackLanguage's result, e.g. "fr-fr" becomes "en-gb" and "de-at" becomes
            ' "de-de".
            For idx = 0 To 1
                localizedFile(0) = installRoot & "\Translate\" & app & "_" & lang & ".txt"
                indivFile(0) = installRoot & "\Translate\" & app & "_" & lang & "_indiv.txt"

                localizedFile(1) = installRoot & "\..\Translate\" & app & "_" & lang & ".txt"
                indivFile(1) = installRoot & "\..\Translate\" & app & "_" & lang & "_indiv.txt"

                ' Walks five levels up from the install root into a sibling suite folder.
                localizedFile(2) = installRoot & "\..\..\..\..\..\IDV-Suite\Translate\" & app & "_" & lang & ".txt"
                indivFile(2) = installRoot & "\..\..\..\..\..\IDV-Suite\Translate\" & app & "_" & lang & "_indiv.txt"

                localizedFile(3) = installRoot & "\..\..\IDV-Suite-Plugins\Translate\" & app & "_" & lang & ".txt"
                indivFile(3) = installRoot & "\..\..\IDV-Suite-Plugins\Translate\" & app & "_" & lang & "_indiv.txt"

                Dim i As Integer
                For i = 0 To UBound(localizedFile)
                    ' The indiv file is tried only in the folder whose main file loaded; a missing
                    ' indiv file still counts as success.
                    If Init(0, localizedFile(i), lang) Then
                        'Only file "indiv" if exists, 
                        If Init(1, indivFile(i), lang) Then
                            mPathToIndiv = Path.GetDirectoryName(indivFile(i))
                        Else
                            mPathToIndiv = Path.GetDirectoryName(localizedFile(i))
                        End If

                        success = True
                        ' Exit Try skips the remaining folders and the fallback pass and goes
                        ' straight to the Return.
                        Exit Try    'success
                    End If
                Next

                'Do not try to load a fallback pack if the requested lang was already 
                'the fallback pack.
                lang = GetFallbackLanguage(lang)
            Next

        Catch ex As Exception

        End Try


        Return (success)
    End Function

    ''' <summary>
    ''' The language id is stored before loading, so it is set even when the file is missing; on
    ''' failure the table keeps its previous dictionary, which is empty after Clear.
    ''' </summary>
    Private Function Init(index As Integer, path As String, langId As String) As Boolean
        Dim success As Boolean = False

        If index <= UBound(mLangIDs) Then
            mLangIDs(index) = UCase(langId)

            Dim d = LoadStringTable(path)
            If Not d Is Nothing Then
                mStringTables(index) = d
                success = True
            End If
        End If

        Return (success)
    End Function

    Public Sub AddString(tableIdx As Integer, id As String, s As String)
        ' Lookups upper-case their key, so an id added here must already be upper-case to be
        ' found; a duplicate id makes Dictionary.Add throw.
        mStringTables(tableIdx).Add(id, s)
    End Sub

    Public Sub Clear()
        mStringTables(0) = New Dictionary(Of String, String)
        mStringTables(1) = New Dictionary(Of String, String)

        mTableName = ""
    End Sub

    ''' <summary>
    ''' Note: Searches the fallback table.
    '''     Should be used only during code development!!!
    ''' </summary>
    ''' <param name="text">Text that needs conversion into a string-id.</param>
    Public Function FindSafeStringID(text As String, Optional defaultValue As String = Nothing) As String
        ' Linear reverse lookup over the values of table 0 only; if several ids share the same
        ' text, the first one in enumeration order is returned.
        For Each kvp As KeyValuePair(Of String, String) In mStringTables(0)
            If kvp.Value = text Then
                Return (kvp.Key)
            End If
        Next

        If defaultValue Is Nothing Then   'If no default string was passed, we return the old text.
            Return (text)                 'so that further operations, e.g writing we have at least the last 
        Else                              'valid translation. W/o this, texts are written overwritten with 
            Return (defaultValue)         'the string id.
        End If
    End Function

    ''' <summary>
    ''' Check if a string exists either in the target or fallback language.
    ''' </summary>
    Public Function StringExists(id As String) As Boolean
        Try
            ' Ids are matched upper-cased, the same way ExtractString stores them.
            id = id.ToUpper()

            'Always return true if its an empty or null string.
            If String.IsNullOrEmpty(id) = True Then
                Return (True)
            End If

            ' Same order as GetString: the indiv table, then the main table.
            If mStringTables(1).ContainsKey(id) OrElse mStringTables(0).ContainsKey(id) Then
                Return (True)
            End If
        Catch ex As Exception
        End Try

        Return (False)
    End Function

    Public Function GetString(id As String) As String
        id = id.ToUpper()

        Try
            If id = "" Then
                Return ("")
            End If

            ' After Clear both tables exist, so this branch is taken only when the tables were
            ' never set.
            If mStringTables(1) Is Nothing Then
                Return (GetFallbackString(id))
            End If

            Dim s As String = ""
            If mStringTables(1).TryGetValue(id, s) Then
                Return (s)
            End If
        Catch ex As Exception
        End Try

        ' Also reached when table 1 lacks the id or the lookup throws.
        Return GetFallbackString(id)
    End Function

    Public Function GetSafeString(id As String, Optional defaultVal As String = "") As String
        ' Checking StringExists first keeps the missing marker out of the result, e.g. an unknown
        ' "abc" returns defaultVal instead of "ABC: ***MISSING***".
        If String.IsNullOrEmpty(id) = False AndAlso StringExists(id) = True Then
            Return (GetString(id))
        End If

        Return (defaultVal)
    End Function

    Public Function GetFallbackString(id As String) As String
        Dim s As String = ""

        id = id.ToUpper()

        If mStringTables(0) Is Nothing Then
            GoTo L1
        End If

        If mStringTables(0).TryGetValue(id, s) Then
            Return (s)
        End If

L1:
        ' The marker carries the upper-cased id, e.g. "ok_btn" gives "OK_BTN: ***MISSING***".
        Return (id & ": " & "***MISSING***")
    End Function


    Public Function FormatString(fmt As String,
                        Optional arg1 As String = vbNullChar, Optional arg2 As String = vbNullChar, Optional arg3 As String = vbNullChar,
                        Optional arg4 As String = vbNullChar, Optional arg5 As String = vbNullChar, Optional arg6 As String = vbNullChar,
                        Optional arg7 As String = vbNullChar, Optional arg8 As String = vbNullChar, Optional arg9 As String = vbNullChar) As String

        Try


            ' Nine slots match the placeholders {0} to {8}; the vbNullChar defaults mark arguments
            ' that were not passed.
            Dim args(8) As String
            If BRATELIOGlobals.IsTestUser() Then    'For testing purposes
                args(0) = arg1
                args(1) = arg2
                args(2) = arg3
                args(3) = arg4
                args(4) = arg5
                args(5) = arg6
                args(6) = arg7
                args(7) = arg8
                args(8) = arg9
                For i As Integer = 0 To 8
                    ' For test users, a placeholder with no argument shows a message box and
                    ' returns an empty string, so the gap is noticed; other users get empty text
                    ' for any missing argument.
                    If InStr(fmt, "{" & i, CompareMethod.Binary) > 0 Then
                        If args(i) = vbNullChar Then
                            MsgBox(fmt & vbCrLf & vbCrLf & "ERROR in FormatString: No arg for {" & i & "}", MsgBoxStyle.Critical)
                            Return ("")
                        End If
                    End If
                Next
            Else
                args(0) = IIf(arg1 = vbNullChar, "", arg1)
                args(1) = IIf(arg2 = vbNullChar, "", arg2)
                args(2) = IIf(arg3 = vbNullChar, "", arg3)
                args(3) = IIf(arg4 = vbNullChar, "", arg4)
                args(4) = IIf(arg5 = vbNullChar, "", arg5)
                args(5) = IIf(arg6 = vbNullChar, "", arg6)
                args(6) = IIf(arg7 = vbNullChar, "", arg7)
                args(7) = IIf(arg8 = vbNullChar, "", arg8)
                args(8) = IIf(arg9 = vbNullChar, "", arg9)
            End If

            ' Literal "\n" and "\t" sequences become CRLF and tab before formatting; a format
            ' exception, e.g. from "{9}", falls through to the "ERROR " result.
            Return (String.Format(Replace(Replace(fmt, "\n", vbCrLf), "\t", vbTab),
                                        CType(args, Object())))
        Catch ex As Exception

        End Try

        Return ("ERROR " & fmt)
    End Function

    Private Function GetStaticString(id As String) As String
        Return (Replace(Replace(GetString(id), "\n", vbCrLf), "\t", vbTab))
    End Function

    Public Function CreateTagList(tagString As String) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(tagString) = True Then
            Return (Nothing)
        End If

        Try
            Dim tagList = New Dictionary(Of String, String)

            Dim tags As String() = tagString.Split("|")     'Split on|sign
            For Each tag As String In tags
                If tag.StartsWith("NOSEC") = True Then
                    'Nosec tags has just a single entry!
                    tagList.Add(Trim(tag), "")
                Else
                    Dim ar As String() = tag.Split(":")
                    'This should only contain one "|,it could however already happen that other texts contain the seperator.
                    'So: Currently ignored.
                    If ar.Length = 2 Then
                        tagList.Add(Trim(ar(0)), Trim(ar(1)))
                    Else
                        'This should only contain one ":". However it could have happened that texts contains ":". So, it is currently
                        'ignored
                    End If
                End If
            Next

            Return (tagList)
        Catch ex As Exception
        End Try

        Return (Nothing)
    End Function

    Private Function HasComboboxTags(tl As Dictionary(Of String, String)) As Boolean
        If tl Is Nothing Then
            Return (False)
        End If

        If tl.ContainsKey("COMBO1") = True Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Private Sub WarnAboutMissingCodeForControl(c As Object)

    End Sub


    Public Function LoadStringTable(path As String) As Dictionary(Of String, String)
        Try
            ' Returns Nothing when the file is missing or reading fails, which Init treats as not
            ' loaded.
            If SWBLIOFuncs.FileExists(path) = True Then
                Dim d = New Dictionary(Of String, String)

                ' Files are read as UTF-16 (Encoding.Unicode), the same encoding WriteLinesToFile
                ' writes.
                Using sr As New StreamReader(path, System.Text.Encoding.Unicode)
                    While sr.EndOfStream = False
                        Dim line As String = sr.ReadLine()
                        ExtractString(line, d)
                    End While
                End Using

                ' Keeps a trailing comment at the end of one file from affecting the first entry
                ' of the next file loaded.
                mLastCommentLine = ""

                Return (d)
            End If
        Catch ex As Exception

        End Try

        Return (Nothing)
    End Function


    Public Function ExtractString(line As String, ByRef c As Dictionary(Of String, String)) As Boolean
        Try
            ExtractString = False
            ' Blank lines and comment lines return False; comment lines are also remembered in
            ' mLastCommentLine.
            If line = "" Then Exit Function

            'An Entry starts with an valid id, hence using letters AND numbers.
            'The text itself then follows.

            '"  is the language change tag, it should never appear here
            If Left(line, 1) = "'" Then
                mLastCommentLine = line
                Exit Function
            End If

            Dim convertParams As Boolean = True
            If Not String.IsNullOrEmpty(mLastCommentLine) AndAlso mLastCommentLine.IndexOf("DONTCONVERT") >= 0 Then
                convertParams = False
            End If


            Dim iStart, iEnd, iTextStart As Integer
            ' Quoted ids may contain spaces: for a line starting with a quoted "MY ID" followed by
            ' a space and Hello, iEnd is the closing quote, so the id is "MY ID" and the text
            ' starts two characters later, after the quote and the space. Unquoted "OK Okay" gives
            ' iEnd 3, id "OK" and text "Okay".
            If Left(line, 1) = Chr(34) Then
                iStart = 2
                iEnd = InStr(2, line, Chr(34))
                iTextStart = 2
            Else
                iStart = 1
                iEnd = InStr(line, " ")
                iTextStart = 1
            End If


            ' Lines with no space, or a quote that never closes, are skipped.
            If iStart <= 0 Or iEnd <= 0 Then
                Exit Function
            End If

            Dim id As String = Mid(line, iStart, iEnd - iStart).ToUpper()
            Dim s As String = Mid(line, iEnd + iTextStart)

            ' The first definition of an id wins; later duplicates are ignored but still return
            ' True.
            If Not c.ContainsKey(id) Then

                'Convert string params from VB6 (%1 - %10) to .NET format, {0} - {9}.
                'This is mostly only used for the power error text, which is on
                'datasource particular!
                If convertParams = True AndAlso s.IndexOf("%1") >= 0 Then
                    ' %10 goes first, so %1 does not take its first two characters.
                    For i As Integer = 10 To 1 Step -1
                        ' E.g. "%1 of %10" becomes "{0} of {9}".
                        s = s.Replace("%" & i, "{" & i - 1 & "}")
                    Next
                End If

                s = s.Replace("\n", vbNewLine)  'convert newline chars
                s = s.Replace("\t", vbTab)      'convert tab chars

                c.Add(id, s)

            End If

            Return (True)
        Catch ex As Exception
            ' An error shows its message in a box and the function returns False.
            MsgBox(ex.Message)
        End Try
    End Function


    Private Declare Function WNetGetUser Lib "mpr.dll" Alias "WNetGetUserA" (ByVal lpName As String, _
                                                                            <Out()> ByVal lpUserName As System.Text.StringBuilder, _
                                                                            <Out()> ByRef lpnLength As Integer) As Integer

    ''' <summary>
    ''' Asks mpr.dll's WNetGetUser for the current user name with a 255-character buffer; any
    ''' non-zero return gives the fixed fallback text.
    ''' </summary>
    Private Function GetTranslationUserName() As String
        Const UsernameMaxLock As Integer = 255

        Dim length As Integer = UsernameMaxLock
        ' The user name is returned in the name buffer
        Dim name As New System.Text.StringBuilder(UsernameMaxLock)
        ' Retrieve the user name
        Dim errCode As Integer = WNetGetUser(Nothing, name, length)

        If errCode = NoError Then
            Return (name.ToString())
        End If

        Return ("Unbekannt")
    End Function

    Public Function GetWindowsLanguageString() As String
        Try
            Dim langEnum As New System.Text.StringBuilder()
            ' Buffer size 9; the ISO 639 language code and then the ISO 3166 country code are
            ' joined with "-" and lower-cased, e.g. "en" and "US" give "en-us".
            GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SISO639LANGNAME, langEnum, 9)

            Dim s As String = langEnum.ToString() & "-"
            ' The language part is already saved in s, so reusing the builder for the country code
            ' loses nothing.
            GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SISO3166CTRYNAME, langEnum, 9)

            Return LCase(s & langEnum.ToString)
        Catch ex As Exception

        End Try

        Return LANG_EN_GB
    End Function


    Private Declare Function GetLocaleInfo Lib "kernel32.dll" Alias "GetLocaleInfo" _
        (ByVal locale As UInt32, ByVal LCType As UInt32, <Out()> ByVal lpLCData As System.Text.StringBuilder, _
        ByVal cchData As Integer) As Integer

    ''' <summary>
    ''' Any language whose first two letters are "de" maps to German; every other language maps to
    ''' British English.
    ''' </summary>
    Private Function GetFallbackLanguage(lang As String) As String
        If Left(lang, 2) = "de" Then
            Return (LANG_DE_DE)
        Else
            Return (LANG_EN_GB)
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive prefix search that returns the index of the first matching line, or -1 if
    ''' none matches.
    ''' </summary>
    Private Function FindLineStartingWith(text As String, lines As List(Of String)) As Integer
        Dim t As String = text.ToUpper()

        For i As Integer = 0 To lines.Count - 1
            If lines(i).ToUpper.StartsWith(t) = True Then
                Return (i)
            End If
        Next

        Return (-1)
    End Function

    Private Sub WriteLinesToFile(path As String, lines As List(Of String))
        If File.Exists(path) = True Then
            ' Resetting the attributes clears read-only, so the overwrite below does not fail on
            ' such a file.
            File.SetAttributes(path, FileAttributes.Normal) 'Make sure the file is writable
        End If

        'Write Unicode format to file
        Using sw As New StreamWriter(path, False, System.Text.Encoding.Unicode)
            For Each s As String In lines
                sw.WriteLine(s)
            Next
        End Using
    End Sub



    Public Function GetLocalizedFile(path As String) As String
        Dim lang As String = ""

        ' Uses the main table's language, e.g. "DE-DE", or the Windows language when Init has not
        ' set one.
        If UBound(mLangIDs) > 0 AndAlso mLangIDs(0) <> "" Then
            lang = mLangIDs(0)
        End If

        If lang = "" Then
            lang = GetWindowsLanguageString()
        End If

        Return (LocalizedFileExists(path, lang))
    End Function

    Public Function LocalizedFileExists(path As String, lang As String) As String
        ' Any runtime error jumps to L0, which falls back to the unchanged path.
        On Error GoTo L0

        Dim pathOrg As String = path

        ' Order: the requested language; then "de-de" for other German variants longer than two
        ' characters except "DE-DEB"; then "en-gb" unless the language is "de-de"; then the plain
        ' path. E.g. "x.pdf" with "de-at" tries x_de-at.pdf, x_de-de.pdf, x_en-gb.pdf and then
        ' x.pdf.
        If lang <> "" Then
            Dim newPath As String = InternalLocalizedFileExists(path, lang)
            If newPath <> "" Then
                Return (newPath)
            End If

            '2 Letter string
            If Len(lang) > 2 AndAlso UCase(lang) <> "DE-DEB" And
                InStr(UCase(lang), "DE") > 0 Then
                newPath = InternalLocalizedFileExists(path, LANG_DE_DE)
                If newPath <> "" Then
                    Return (newPath)
                End If
            End If

            If UCase(lang) <> "DE-DE" Then
                newPath = InternalLocalizedFileExists(path, LANG_EN_GB)
                If newPath <> "" Then
                    Return (newPath)
                End If
            End If
        End If
L0:

        ' Returns an empty string when even the unlocalized file does not exist.
        If Not SWBLIOFuncs.FileExists(pathOrg) Then
            pathOrg = ""
        End If

        Return (pathOrg)
    End Function

    ''' <summary>
    ''' Returns the language-suffixed variant of path when SWBLIOFuncs.FileExists finds it,
    ''' otherwise Nothing, which the callers' comparison with "" treats as empty; errors also leave
    ''' Nothing.
    ''' </summary>
    Private Function InternalLocalizedFileExists(path As String, lang As String) As String
        On Error GoTo L0
        Dim newPath As String = ""
        Dim dir As String = ""
        Dim fname As String = ""
        Dim sExt As String = ""
        Call SWBLIOFuncs.fileSplit(path, dir, fname, sExt)
        newPath = BRATELIOTranslation.FmtInternal("Libs", "%1%2_%3.%4", dir, fname, lang, sExt, vbNullChar, vbNullChar, vbNullChar, vbNullChar, vbNullChar)

        If newPath <> "" And SWBLIOFuncs.FileExists((newPath)) Then
            InternalLocalizedFileExists = newPath
        End If

L0:
    End Function

End Class
