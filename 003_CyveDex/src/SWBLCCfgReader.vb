Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public Class SWBLCCfgReader
    '-----------------------------------------------------------------------------------------------
    'Reads CFG Text
    '-----------------------------------------------------------------------------------------------
    Public Shared Function IsYesOrTrue(ByVal s As String) As Boolean
        If UCase(s) = "JA" Or UCase(s) = "YES" Or UCase(s) = "TRUE" Or UCase(s) = "WAHR" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Not the negation of IsYesOrTrue: a value such as "1" or "" makes both functions return
    ''' False, so callers can tell an unrecognised value from an explicit no.
    ''' </summary>
    Public Shared Function IsNoOrFalse(ByVal s As String) As Boolean
        If UCase(s) = "NEIN" Or UCase(s) = "NO" Or UCase(s) = "FALSE" Or UCase(s) = "FALSCH" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Every kept line in load order, section headers included, as a 1-based Collection; a BEGIN or
    ''' BEGINML block is one item, and a BEGINML item holds embedded line breaks.
    ''' </summary>
    Public m_Lines As New Collection
    ''' <summary>
    ''' Same lines as m_Lines during loading; GetSection replaces it with one section's lines, and
    ''' GetValue(s) and the GetSection* accessors without a section name read from it.
    ''' </summary>
    Public m_Sec As New Collection
    ''' <summary>
    ''' Kept text joined with CrLf; comment lines and skipped CASE branches are not in it.
    ''' </summary>
    Public m_Text As String = ""
    Public m_Filename As String = ""
    Public m_Encoding As Encoding
    ''' <summary>
    ''' Substitution and CASE variables; keys are upper-case because AddVar stores them that way and
    ''' InterpretLine looks them up with UCase.
    ''' </summary>
    Public m_Vars As New Dictionary(Of String, String)
    ''' <summary>
    ''' File names already read, keyed by the name itself; the private GetCFG overload returns False
    ''' for a name already in the parent's list, and GetCFG checks it before switching to a "_subst"
    ''' file.
    ''' </summary>
    Public m_LoadedFiles As New Collection
    ''' <summary>
    ''' Empty means SaveCFG writes plain lines; otherwise it is passed to AES_ECB when writing and
    ''' when reading a "[C]" file.
    ''' </summary>
    Public m_EncryptionKey As String = ""
    Public Sub SetEncryptionKey(encKey As String)
        m_EncryptionKey = encKey
    End Sub

    ''' <summary>
    ''' Without an encoding the reader uses UTF-8; the choice applies to GetCFG and WriteCFG, while
    ''' InsertCFG and SaveCFG pick their own.
    ''' </summary>
    Sub New(Optional encoding As Encoding = Nothing)
        If encoding Is Nothing Then
            m_Encoding = System.Text.Encoding.UTF8
        Else
            m_Encoding = encoding
        End If
    End Sub


    Sub AddVar(ByVal name As String, ByVal value As String)
        If m_Vars.ContainsKey(UCase(name)) Then
            m_Vars(UCase(name)) = value
        Else
            m_Vars.Add(UCase(name), value)
        End If
    End Sub
    ''' <summary>
    ''' Edits m_Text only: finds the section header case-insensitively, then walks line starts with
    ''' FindNextLineStart until the entry, the next header or the text end decides where par=v goes.
    ''' </summary>
    Sub SetEntry(sec As String, par As String, v As String)
        Dim pos As Integer, opos As Integer
        pos = InStr(UCase(m_Text), "[" & UCase(sec) + "]")
        If pos > 0 Then
            Do
                opos = FindNextLineStart(m_Text, pos)
                ' Past the end of the text: the entry is appended on a new line, so a section that
                ' ends the text grows at its bottom.
                If opos >= Len(m_Text) Then
                    m_Text = InsertText(m_Text, vbCrLf & par & "=" & v, opos + 1)
                    Exit Sub
                ElseIf Mid(m_Text, opos, 1) = "[" Then
                    m_Text = InsertText(m_Text, par & "=" & v & vbCrLf, opos)
                    Exit Sub
                ElseIf UCase(Mid(m_Text, opos, Len(par))) = UCase(par) AndAlso InStr("= " & vbTab, Mid(m_Text, opos + Len(par), 1)) > 0 Then
                    m_Text = RemoveTextUntilEndOfLine(m_Text, opos)
                    m_Text = InsertText(m_Text, par + "=" & v, opos)
                    Exit Sub
                End If
                pos = opos
            Loop Until opos < 0
        Else
            ' Missing section: header and entry are appended after two line breaks; since m_Text
            ' starts as an empty string this check is for Nothing only, e.g. SetEntry("B","y","2")
            ' on "k=1" gives "k=1" CrLf CrLf "[B]" CrLf "y=2".
            If m_Text IsNot Nothing Then
                m_Text = InsertText(m_Text, vbCrLf + vbCrLf, -1)
            End If
            m_Text = InsertText(m_Text, "[" + sec + "]" & vbCrLf, -1)
            m_Text = InsertText(m_Text, par & "=" & v, -1)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same line walk and key rule as SetEntry on m_Text, stopping at the next header or
    ''' the end of the text; a key present in m_Lines alone is not seen.
    ''' </summary>
    Function ParameterExists(ByVal sec As String, par As String) As Boolean
        Dim pos As Integer, opos As Integer
        pos = InStr(UCase(m_Text), "[" & UCase(sec) + "]")
        If pos > 0 Then
            Do
                opos = FindNextLineStart(m_Text, pos)
                If Mid(m_Text, opos, 1) = "[" Then Exit Do
                If UCase(Mid(m_Text, opos, Len(par))) = UCase(par) AndAlso InStr("= " & vbTab, Mid(m_Text, opos + Len(par), 1)) > 0 Then Return True

                pos = opos
            Loop Until opos < 0 Or opos >= Len(m_Text)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Removes the first matching key line of the section from m_Text; the text up to the line
    ''' break goes but the CrLf stays, leaving an empty line, and nothing happens when the section
    ''' or key is missing.
    ''' </summary>
    Sub RemoveEntry(ByVal sec As String, par As String)
        Dim pos As Integer, opos As Integer
        pos = InStr(UCase(m_Text), "[" & UCase(sec) + "]")
        If pos > 0 Then
            Do
                opos = FindNextLineStart(m_Text, pos)
                If Mid(m_Text, opos, 1) = "[" Then Exit Do
                If UCase(Mid(m_Text, opos, Len(par))) = UCase(par) AndAlso InStr("= " & vbTab, Mid(m_Text, opos + Len(par), 1)) > 0 Then
                    m_Text = RemoveTextUntilEndOfLine(m_Text, opos)
                    Exit Sub
                End If
                pos = opos
            Loop Until opos < 0 Or opos >= Len(m_Text)
        End If
    End Sub
    ''' <summary>
    ''' Writes m_Text, not m_Lines, so values set with SetSectionValue are not written here; the
    ''' file is overwritten in m_Encoding and any error returns False.
    ''' </summary>
    Function WriteCFG(Optional ByVal fname As String = "") As Boolean
        On Error GoTo L0
        If fname = "" Then fname = Me.m_Filename
        Dim sw As New StreamWriter(fname, False, m_Encoding)
        sw.Write(m_Text)
        sw.Close()
        Return True
L0:
        Return False
    End Function
    ''' <summary>
    ''' Handles one line and, for block constructs, reads the following lines directly from sr, so
    ''' the caller's loop resumes after the block. lineCount counts every line consumed, including
    ''' those read here, and beginLine keeps the start of the current block for error messages.
    ''' Lines read inside a block are stored as read, without substitution or further directives.
    ''' </summary>
    Private Sub InterpretLine(ByRef sr As StreamReader, ByVal fname As String, s As String, ByRef lineCount As Long, ByRef beginLine As Long)
        Dim pos As Long, t As String, Sv As String
        lineCount = lineCount + 1
        ' Substitution is skipped for empty lines and lines starting with "--", "REM " or "'", so
        ' a comment can mention @NAME unchanged.
        If s <> "" AndAlso Left(Trim(s), 2) <> "--" AndAlso UCase(Left(Trim(s), 4)) <> "REM " AndAlso Left(Trim(s), 1) <> "'" Then
            'Substitutionen 
            Dim v1 As KeyValuePair(Of String, String)
            For Each v1 In m_Vars
                s = Replace(s, "@" + v1.Key, v1.Value)
            Next
        End If

        pos = 1
        t = UCase(GetNextToken(s, pos))

        ' CASE var = value ... CASE END keeps one branch by comparing the variable, upper-cased,
        ' to the value. E.g. with LANG=EN and branches DE, EN and ELSE, the DE branch is skipped
        ' up to the next CASE line, the jump back to NextLoop tests EN, its lines are kept and
        ' everything from CASE ELSE to CASE END is dropped.
        If t = "CASE" Then
            ' Raises error 513 when AddVar was never called, before the variable name is checked.
            If m_Vars.Count = 0 Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_2", fname, lineCount, "Libs"))
            End If
            beginLine = lineCount
            t = UCase(GetNextToken(s, pos))
NextLoop:
            'Case-Abschnitte auslassen
            If t = "ELSE" Then  'CASE ELSE
                Dim found As Boolean
                found = False
                While Not sr.EndOfStream
                    s = sr.ReadLine()
                    lineCount = lineCount + 1
                    pos = 1
                    t = UCase(GetNextToken(s, pos))
                    If t = "CASE" Then
                        t = UCase(GetNextToken(s, pos))
                        If t = "END" Then
                            found = True
                            Exit While
                        Else
                            Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_3", fname, lineCount, "Libs"))
                        End If
                    End If
                    m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
                    m_Lines.Add(s)
                    m_Sec.Add(s)
                End While
                If Not found Then
                    Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_4", fname, lineCount, "Libs"))
                End If
                Exit Sub
            End If
            ' An unknown variable name or a missing "=" after it raises error 513 naming the
            ' variable.
            If Not m_Vars.ContainsKey(UCase(t)) Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_6", t, fname, lineCount, "Libs"))
            End If
            Sv = UCase(GetNextToken(s, pos))
            If UCase(Sv) <> "=" Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_5", t, fname, lineCount, "Libs"))
            End If
            Sv = UCase(GetNextToken(s, pos))

            ' True branch: lines are kept until the next CASE line; found then stays True so the
            ' remaining branches are read and dropped until CASE END closes the block.
            If UCase(m_Vars(t)) = Sv Then  ' condition is true
                Dim found As Boolean, closed As Boolean
                found = False
                closed = False
                While Not sr.EndOfStream
                    s = sr.ReadLine()
                    lineCount = lineCount + 1
                    pos = 1
                    t = UCase(GetNextToken(s, pos))
                    If t = "CASE" Then
                        t = UCase(GetNextToken(s, pos))
                        If t = "END" Then
                            closed = True
                            Exit While
                        End If
                        found = True
                    End If
                    If Not found Then
                        m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
                        m_Lines.Add(s)
                        m_Sec.Add(s)
                    End If
                End While
                If Not closed Then
                    Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_4", fname, lineCount, "Libs"))
                End If
            Else    'condition is false and we search for the next case
                ' False branch: lines are skipped until the next CASE header, whose variable token
                ' is already in t when control goes back to NextLoop; beginLine then points at
                ' that header.
                Dim closed As Boolean
                closed = False
                While Not sr.EndOfStream
                    s = sr.ReadLine()
                    lineCount = lineCount + 1
                    pos = 1
                    t = UCase(GetNextToken(s, pos))
                    If t = "CASE" Then
                        t = UCase(GetNextToken(s, pos))
                        If t = "END" Then
                            closed = True
                            Exit While
                        End If
                        beginLine = lineCount
                        GoTo NextLoop
                    End If
                End While
                ' Reaching the end of the input before CASE END raises error 513 with the current
                ' line count.
                If Not closed Then
                    Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_4", fname, lineCount, "Libs"))
                End If
            End If
        ElseIf t = "MERGECFG" Then
            Dim f As String
            ' The rest of the line after MERGECFG is the file; a name starting with "." is taken
            ' relative to the folder of the file being read, and a missing file raises error 513.
            f = Trim(Mid(s, pos))
            If Left(f, 1) = "." Then f = GetFilePath(fname) & "\" & f
            If Not FileExists(f) Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT1("CfgReader_7", f, "Libs"))
            End If
            ' Loaded with dontInitialize, so its lines are appended to the current m_Lines, m_Sec
            ' and m_Text in place of this directive.
            GetCFG(f, True)
        ElseIf t = "MERGESECTION" Then
            Dim sn As String, sec As String
            ' Copies the lines of a section already read, without its header, and interprets them
            ' again at this point, so they land under whichever header came last; an unknown or
            ' empty section adds nothing.
            sn = Trim(Mid(s, pos))
            sec = GetSectionText(sn)
            If sec <> "" Then
                GetCFGString(sec, True, fname)
            End If
        ElseIf t = "--<-" Then
            ' A line starting with the token "--<-" still runs MERGESECTION; any other such line
            ' is kept as it is.
            t = UCase(GetNextToken(s, pos))
            If t = "MERGESECTION" Then
                Dim sn As String, sec As String
                sn = Trim(Mid(s, pos))
                sec = GetSectionText(sn)
                If sec <> "" Then
                    GetCFGString(sec, True, fname)
                End If
            Else
                m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
                m_Lines.Add(s)
                m_Sec.Add(s)
            End If
        ElseIf t = "REM" Or t = "'" Then    'Kommentar

        ElseIf t = "REMBEGIN" Then  'Kommentarsektion (mehrzeilig)
            ' Everything up to the line whose first token is REMEND is dropped; reaching the end
            ' first raises error 513 naming REMEND and the start line.
            Dim found As Boolean
            found = False
            beginLine = lineCount
            Do Until sr.EndOfStream
                Dim rl As String
                rl = sr.ReadLine()
                lineCount = lineCount + 1
                If UCase(GetNextToken(rl)) = "REMEND" Then
                    found = True
                    Exit Do
                End If
            Loop
            If Not found Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_8", "REMEND", fname, beginLine, "Libs"))
            End If
        ElseIf t = "" Then
            ' A line without a first token is kept, so blank lines stay in m_Lines and m_Sec.
            m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
            m_Lines.Add(s)
            m_Sec.Add(s)

        ElseIf t = "BEGINML" Then    'mehrzeiliger Text
            ' BEGINML ... ENDML joins the enclosed lines with CrLf into a single item, e.g. lines
            ' "a" and "b" become one entry "a" CrLf "b"; a missing ENDML raises error 513.
            beginLine = lineCount
            Dim al As String, sal As String, f As Boolean
            al = ""
            sal = ""
            f = False
            Do Until sr.EndOfStream
                al = sr.ReadLine()
                lineCount = lineCount + 1
                If UCase(GetNextToken(al)) = "ENDML" Then
                    f = True
                    Exit Do
                End If
                sal = sal + IIf(sal <> "", vbCrLf, "") + al
            Loop
            If Not f Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_8", "ENDML", fname, beginLine, "Libs"))
            End If
            m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & sal
            m_Lines.Add(sal)
            m_Sec.Add(sal)

        ElseIf t = "BEGIN" Then    'mehrzeiliger Text
            ' BEGIN ... END joins the enclosed lines with single spaces, e.g. "a" and "b" become
            ' "a b", so one long value can be spread over several lines.
            beginLine = lineCount
            Dim al As String, sal As String, f As Boolean
            al = ""
            sal = ""
            f = False
            Do Until sr.EndOfStream
                al = sr.ReadLine()
                lineCount = lineCount + 1
                If UCase(GetNextToken(al)) = "END" Then
                    f = True
                    Exit Do
                End If
                sal = sal + IIf(sal <> "", " ", "") + al
            Loop
            If Not f Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_8", "END", fname, beginLine, "Libs"))
            End If
            m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & sal
            m_Lines.Add(sal)
            m_Sec.Add(sal)
        ElseIf UCase(GetNextToken(s, pos)) = "=" Then
            Sv = UCase(GetNextToken(s, pos))
            If Sv = "BEGINML" Then  'mehrzeiliger Text
                ' key = BEGINML stores the upper-cased key, "=" and the lines joined with CrLf;
                ' e.g. "Text = BEGINML", "Hello", "World", "ENDML" gives "TEXT=" CrLf "Hello" CrLf
                ' "World", since sal is never empty and the first line also gets a break.
                beginLine = lineCount
                Dim al As String, sal As String, f As Boolean
                al = ""
                sal = t & "="
                f = False
                Do Until sr.EndOfStream
                    al = sr.ReadLine()
                    lineCount = lineCount + 1
                    If UCase(GetNextToken(al)) = "ENDML" Then
                        f = True
                        Exit Do
                    End If
                    sal = sal + IIf(sal <> "", vbCrLf, "") + al
                Loop
                If Not f Then
                    Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_8", "ENDML", fname, beginLine, "Libs"))
                End If
                m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & sal
                m_Lines.Add(sal)
                m_Sec.Add(sal)
            ElseIf Sv = "BEGIN" Then  'mehrzeiliger Text
                ' key = BEGIN joins with spaces after the upper-cased key, e.g. "Text = BEGIN",
                ' "Hello", "World", "END" gives "TEXT= Hello World".
                beginLine = lineCount
                Dim al As String, sal As String, f As Boolean
                al = ""
                sal = t & "="
                f = False
                Do Until sr.EndOfStream
                    al = sr.ReadLine()
                    lineCount = lineCount + 1
                    If UCase(GetNextToken(al)) = "END" Then
                        f = True
                        Exit Do
                    End If
                    sal = sal + IIf(sal <> "", " ", "") + al
                Loop
                If Not f Then
                    Err.Raise(513, , BRATELIOTranslation.SWBLFMT3("CfgReader_8", "END", fname, beginLine, "Libs"))
                End If
                m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & sal
                m_Lines.Add(sal)
                m_Sec.Add(sal)
            Else
                m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
                m_Lines.Add(s)
                m_Sec.Add(s)
            End If
        Else
            ' Headers and all other lines are kept after substitution.
            m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & s
            m_Lines.Add(s)
            m_Sec.Add(s)
        End If
    End Sub
    ''' <summary>
    ''' Resets all three views unless dontInitialize is set; fname becomes m_Filename only on a
    ''' reset but is always used for error messages and relative MERGECFG paths. The text goes
    ''' through a StreamReader over its UTF-8 bytes so that InterpretLine can pull further lines of
    ''' a block from the same reader. Returns True; errors raised by InterpretLine leave this method
    ''' instead.
    ''' </summary>
    Function GetCFGString(txt As String, Optional dontInitialize As Boolean = False, Optional fname As String = "") As Object
        Dim lineCount As Long = 0, beginLine As Long = 0
        If Not dontInitialize Then
            If fname <> "" Then
                m_Filename = fname
            End If
            m_Lines = New Collection
            m_Sec = New Collection
            m_Text = ""
        End If

        ' Empty text returns at once, after any reset, so loading an empty string clears the
        ' reader.
        If Len(txt) = 0 Then
            Return True
        End If

        Dim s As String
        Dim b() As Byte = New UTF8Encoding().GetBytes(txt)
        Dim stream As New MemoryStream()
        stream.Write(b, 0, b.Length) ' Write data to stream
        stream.Position = 0 ' Move read pointer to start of stream

        Dim reader As New StreamReader(stream)

        Do Until reader.EndOfStream()
            s = reader.ReadLine()
            InterpretLine(reader, fname, s, lineCount, beginLine)
        Loop
        reader.Close()
        Return True
    End Function
    ''' <summary>
    ''' Loads the "_indiv" overlay into a fresh reader: the file is recorded in the parent's
    ''' m_LoadedFiles and refused with False if already listed there, then read with a full reset of
    ''' this reader.
    ''' </summary>
    Private Function GetCFG(ByVal fName As String, ByRef parentcfg As SWBLCCfgReader) As Boolean
        fName = Replace(fName, "\.\", "\")
        If CollectionStringExists(parentcfg.m_LoadedFiles, fName) Then
            Return False
        Else
            parentcfg.m_LoadedFiles.Add(fName, fName)
            Return GetCFG(fName)
        End If
    End Function

    ''' <summary>
    ''' "\.\" is collapsed to "\" so one file reached by both spellings is recorded once. A sibling
    ''' built from GetFileNameAndPath, "_subst." and GetFileExtension is read instead of the named
    ''' file when it exists and is not yet in m_LoadedFiles. Returns False when the chosen file does
    ''' not exist.
    ''' </summary>
    Function GetCFG(ByVal fName As String, Optional dontInitialize As Boolean = False) As Boolean
        fName = Replace(fName, "\.\", "\")
        ' A new load starts with no files loaded, as it starts with no lines.
        If Not dontInitialize Then m_LoadedFiles = New Collection
        If Not CollectionStringExists(m_LoadedFiles, GetFileNameAndPath(fName) & "_subst." & GetFileExtension(fName)) AndAlso FileExists(GetFileNameAndPath(fName) & "_subst." & GetFileExtension(fName)) Then
            fName = GetFileNameAndPath(fName) & "_subst." & GetFileExtension(fName)
        End If
        If Not CollectionStringExists(m_LoadedFiles, fName) Then m_LoadedFiles.Add(fName, fName)
        Dim s As String

        s = ""
        If Not FileExists(fName) Then
            Return False
        Else
            Dim sr As StreamReader
            sr = New StreamReader(fName, m_Encoding, True)
            Do While Not sr.EndOfStream
                s = s + sr.ReadLine()
                ' The check looks at the text gathered so far, so it applies when the file starts
                ' with "[C]", the single-line form SaveCFG writes with a key; the rest of that
                ' line is decoded with m_EncryptionKey and replaces the gathered text.
                If Left(s, 3) = "[C]" Then
                    s = AES_ECB(Mid(s, 4), m_EncryptionKey, False)
                Else
                    s += vbCrLf
                End If
            Loop
            sr.Close()
            ' Passes fName so relative MERGECFG paths and error messages refer to the file
            ' actually read, possibly the "_subst" one.
            GetCFGString(s, dontInitialize, fName)

            ' A "_indiv" sibling is loaded into a separate reader and merged over this one; that
            ' reader has no variables, so @ references in it stay as written and a CASE block
            ' there raises error 513.
            Dim s3 As String = GetFileNameAndPath(fName) & "_indiv." & GetFileExtension(fName)
            If FileExists(s3) Then
                Dim reader2 As New SWBLCCfgReader()

                If reader2.GetCFG(s3, Me) Then
                    reader2.MergeCfgInto(Me)
                End If
            End If

            Return True
        End If

    End Function

    ''' <summary>
    ''' Overlays this reader's sections onto destcfg. A section whose first non-blank line is key =
    ''' value is merged key by key with SetSectionValue, leaving other keys of the destination
    ''' section in place; any other section replaces the destination section wholesale through
    ''' SetSectionText. Lines before the first header are ignored, and in a key section a non-blank
    ''' line whose second token is not "=" raises error 513.
    ''' </summary>
    Sub MergeCfgInto(ByRef destcfg As SWBLCCfgReader)
        Dim i As Integer

        If Me.m_Lines Is Nothing Then Exit Sub

        Dim s_sec As String = ""
        Dim startingSec As Boolean = False
        Dim foundParam As Boolean = False
        Dim sec_text As String = ""

        For i = 1 To m_Lines.Count
            If Left(m_Lines(i), 1) = "[" Then
                ' The finished text section is written when the next header starts, and once more
                ' after the loop for the last section; a section with no lines is not copied.
                If s_sec <> "" And sec_text <> "" And Not foundParam Then
                    destcfg.SetSectionText(s_sec, sec_text)
                End If
                ' Header detection needs "[" as the first character; the name is the trimmed line
                ' without its first and last character, e.g. "[Paths]" gives "Paths".
                s_sec = Mid(Trim(m_Lines(i)), 2, Len(Trim(m_Lines(i))) - 2)
                sec_text = ""
                startingSec = True
                foundParam = False
            Else
                Dim p As Integer = 1
                sec_text = sec_text + IIf(sec_text <> "", vbCrLf, "") + m_Lines(i)

                If Trim(m_Lines(i)) <> "" Then
                    Dim t As String
                    ' Only the first non-blank line of a section decides its kind; blank lines
                    ' before it leave startingSec set.
                    If startingSec Then
                        t = GetNextToken(m_Lines(i), p)
                        If t <> "" Then
                            t = GetNextToken(m_Lines(i), p)
                            If t = "=" Then
                                foundParam = True
                            End If
                        End If
                    End If
                    startingSec = False
                    If foundParam Then
                        p = 1
                        t = GetNextToken(m_Lines(i), p)
                        If t <> "" Then
                            If GetNextToken(m_Lines(i), p) = "=" Then
                                destcfg.SetSectionValue(s_sec, t, Mid(m_Lines(i), p))
                            Else
                                Err.Raise(513, , BRATELIOTranslation.SWBLFMT2("CfgReader_1", m_Filename, m_Lines(i), "Libs"))
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If s_sec <> "" And sec_text <> "" And Not foundParam Then
            destcfg.SetSectionText(s_sec, sec_text)
        End If
        ' Records the merged file in the destination's list of loaded files.
        If Not CollectionObjectExists(m_LoadedFiles, m_Filename) Then
            destcfg.m_LoadedFiles.Add(m_Filename, m_Filename)
        End If
    End Sub

    ''' <summary>
    ''' Moves the section to the end of m_Lines with the new text: DeleteSection drops the old copy
    ''' from m_Lines, while m_Text only gets the new header and lines appended. The loop relies on
    ''' GetNextLine shortening txt on each call and ends when txt is empty.
    ''' </summary>
    Sub SetSectionText(sec As String, txt As String)
        DeleteSection(sec)
        m_Lines.Add("[" & sec & "]")
        m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & "[" & sec & "]"
        Do While True
            If Len(txt) = 0 Then
                Exit Do
            End If
            Dim sv As String = GetNextLine(txt)
            m_Text = m_Text & IIf(m_Text <> "", vbCrLf, "") & sv
            m_Lines.Add(sv)
        Loop
    End Sub
    ''' <summary>
    ''' Removes the first section whose header matches case-insensitively, from the header up to the
    ''' line before the next header or the end; e.g. [A], x=1, [B] stops at i=3 and removes items 2
    ''' and 1, leaving [B]. Only m_Lines changes.
    ''' </summary>
    Sub DeleteSection(sec As String)
        Dim i As Integer

        If Me.m_Lines Is Nothing Then Exit Sub

        'Bereich suchen
        Dim l1 As Integer = 0

        For i = 1 To m_Lines.Count
            If m_Lines(i).ToString.ToUpper = "[" & sec.ToUpper & "]" Then
                l1 = i
                i = i + 1
                While i <= m_Lines.Count
                    If Left(m_Lines(i), 1) = "[" Then
                        Exit While
                    End If
                    i = i + 1
                End While
                Exit For
            ElseIf i > m_Lines.Count Then
                Exit For
            End If
        Next

        If l1 > 0 Then
            ' Removes backwards so the indexes still to be removed do not shift.
            For i = i - 1 To l1 Step -1
                m_Lines.Remove(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Appends a file as is, read as ISO-8859-1 unless a byte order mark says otherwise, without
    ''' substitution or directives, optionally under a new header. makeucase upper-cases only the
    ''' m_Text copy; m_Lines and m_Sec get the original line and skip blank ones. Any error jumps to
    ''' L0 and returns False.
    ''' </summary>
    Function InsertCFG(fName As String, Optional sec As String = "", Optional makeucase As Boolean = False) As Boolean
        On Error GoTo L0
        Dim sr As StreamReader, s As String
        sr = New StreamReader(fName, Encoding.GetEncoding("ISO-8859-1"), True)
        If Not sr.EndOfStream And m_Text <> "" Then
            m_Text = m_Text + vbCrLf
        End If
        If sec <> "" Then
            ' With an empty m_Text the header still follows a CrLf, so the text starts with a
            ' blank line.
            m_Text = m_Text + vbCrLf + "[" + sec + "]"
            m_Lines.Add("[" + sec + "]")
            m_Sec.Add("[" + sec + "]")
        End If
        Do Until sr.EndOfStream
            s = sr.ReadLine()
            m_Text = m_Text + IIf(m_Text <> "", vbCrLf, "") + IIf(makeucase, UCase(s), s)
            ' The integer length counts as True when it is not zero, so only lines with visible
            ' characters go into the collections.
            If s.Trim.Length Then
                m_Lines.Add(s)
                m_Sec.Add(s)
            End If
        Loop
        sr.Close()
        Return True
L0:
    End Function

    ''' <summary>
    ''' Loads m_Sec with the section's lines, header excluded and blank lines included; a missing
    ''' section leaves m_Sec empty and returns False.
    ''' </summary>
    Function GetSection(ByVal sec As String) As Boolean
        m_Sec = New Collection
        GetSection = GetSectionValues(sec, m_Sec)
    End Function

    ''' <summary>
    ''' Searches m_Sec for the first line whose first token matches s case-insensitively and whose
    ''' second token is "=", and returns the trimmed rest. Before any GetSection call m_Sec holds
    ''' every loaded line, so the first match in the whole file wins. Returns "" when nothing
    ''' matches.
    ''' </summary>
    Function GetValue(ByVal s As String) As String
        Dim i As Integer
        Dim pos As Integer
        Dim t As String, Sv2 As String
        If m_Sec Is Nothing Then
            Return ""
        End If
        GetValue = ""
        For i = 1 To m_Sec.Count
            If Trim(m_Sec(i)) <> "" Then
                pos = 1
                t = GetNextToken(m_Sec(i), pos)
                If UCase(t) = UCase(s) Then
                    Sv2 = GetNextToken(m_Sec(i), pos)
                    If Sv2 = "=" Then
                        GetValue = Trim(Mid(m_Sec(i), pos))
                        Exit Function
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Scans m_Lines for the header case-insensitively and returns the trimmed value of the first
    ''' matching key in that section, with the same token rules as GetValue(s); returns "" when the
    ''' section or key is missing.
    ''' </summary>
    Function GetValue(ByVal sec As String, ByVal s As String) As String
        Dim i As Integer
        Dim pos As Integer
        Dim t As String, Sv2 As String
        If m_Lines Is Nothing Then
            Return CStr(False)
        Else
            GetValue = ""

            For i = 1 To m_Lines.Count

                If m_Lines(i).ToString.ToUpper = "[" & sec.ToUpper & "]" Then
                    i = i + 1
                    While (i <= m_Lines.Count)

                        If (Trim(m_Lines(i)) <> "") Then
                            If (Left(m_Lines(i), 1) = "[") Then
                                Exit While
                            End If

                            pos = 1
                            t = GetNextToken(m_Lines(i), pos)
                            If (UCase(t) = UCase(s)) Then
                                Sv2 = GetNextToken(m_Lines(i), pos)
                                If (Sv2 = "=") Then
                                    GetValue = Trim(Mid(m_Lines(i), pos))
                                    Exit Function
                                End If
                            End If
                        End If
                        i = i + 1
                    End While
                ElseIf i > m_Lines.Count Then
                    Exit For
                End If
            Next
        End If

    End Function
    ''' <summary>
    ''' The header must equal the name in brackets exactly apart from case, so "[ A ]" is not found
    ''' by SectionExists("A").
    ''' </summary>
    Function SectionExists(sec As String) As Boolean
        Dim i As Integer
        If m_Lines Is Nothing Then
            Return False
        Else
            For i = 1 To m_Lines.Count

                If m_Lines(i).ToString.ToUpper = "[" & sec.ToUpper & "]" Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function
    ''' <summary>
    ''' True when m_Sec has at least one line with non-space characters.
    ''' </summary>
    Function HasSectionValues() As Boolean
        If m_sec Is Nothing Then
            Return False
        Else
            For Each o In m_sec
                If Trim(o) <> "" Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts blank lines too, so it can be above zero while HasSectionValues is False.
    ''' </summary>
    Function GetSectionCount() As Long
        If m_sec Is Nothing Then
            Return 0
        Else
            Return m_sec.Count
        End If
    End Function

    ''' <summary>
    ''' 1-based, as Collection is; only indexes above the count return "".
    ''' </summary>
    Function GetSectionLine(i As Long) As String
        If m_sec Is Nothing Then
            Return ""
        Else
            If i > m_sec.Count Then
                Return ""
            Else
                Return m_sec(i)
            End If
        End If
    End Function


    ''' <summary>
    ''' Joins m_Sec with the given separator, added only once the result is non-empty, so with ";"
    ''' the lines "a", "", "b" give "a;;b" but a leading blank line vanishes.
    ''' </summary>
    Function GetCurrentSectionText(Optional endOfLineReplacement As String = vbCrLf) As String
        If m_sec Is Nothing Then
            Return ""
        End If
        If m_sec.Count = 0 Then
            Return ""
        End If
        Dim i As Long
        GetCurrentSectionText = ""
        For i = 1 To m_sec.Count
            GetCurrentSectionText = GetCurrentSectionText & IIf(GetCurrentSectionText <> "", endOfLineReplacement, "") & m_sec(i)
        Next
    End Function
    ''' <summary>
    ''' Same join over a named section read through GetSectionValues, leaving m_Sec alone; a missing
    ''' section gives "".
    ''' </summary>
    Function GetSectionText(sec As String, Optional endOfLineReplacement As String = vbCrLf) As String
        Dim i As Long
        Dim c As Collection = New Collection()
        GetSectionText = ""
        If GetSectionValues(sec, c) Then
            For i = 1 To c.Count
                GetSectionText = GetSectionText & IIf(GetSectionText <> "", endOfLineReplacement, "") & c(i)
            Next
        End If
    End Function
    ''' <summary>
    ''' c is replaced by a new Collection before the search, so the caller always gets a fresh one
    ''' holding the section's lines up to the next header, blank lines kept.
    ''' </summary>
    Function GetSectionValues(sec As String, ByRef c As Collection) As Boolean

        c = New Collection
        If m_Lines Is Nothing Then
            Return False
        Else
            Dim i As Integer, found As Boolean
            found = False
            For i = 1 To m_Lines.Count
                If m_Lines(i).ToString.ToUpper = "[" & sec.ToUpper & "]" Then
                    found = True
                    i = i + 1
                    While i <= m_Lines.Count
                        If Left(m_Lines(i), 1) = "[" Then
                            Exit While
                        End If

                        c.Add(m_Lines(i))
                        i = i + 1
                    End While
                ElseIf i > m_Lines.Count Then
                    Exit For
                End If
            Next i
            Return found
        End If
    End Function
    ''' <summary>
    ''' Returns the raw text before the first "=" of each line in the section, untrimmed, e.g. "name
    ''' = x" gives "name "; lines without "=" or starting with it are skipped.
    ''' </summary>
    Function GetSectionKeys(sec As String) As List(Of String)
        Dim l As New List(Of String)
        If m_Lines IsNot Nothing Then
            Dim i As Integer
            For i = 1 To m_Lines.Count
                If m_Lines(i).ToString.ToUpper = "[" & sec.ToUpper & "]" Then
                    i = i + 1
                    While i <= m_Lines.Count
                        If Left(m_Lines(i), 1) = "[" Then
                            Exit While
                        End If

                        Dim ieq As Integer = m_Lines(i).ToString.IndexOf("=")
                        If ieq > 0 Then
                            l.Add(m_Lines(i).ToString.Substring(0, ieq))
                        End If
                        i = i + 1
                    End While
                ElseIf i > m_Lines.Count Then
                    Exit For
                End If
            Next
        End If
        Return l
    End Function

    ''' <summary>
    ''' Lists the names of every header line in m_Lines in order, trimmed inside the brackets,
    ''' repeats included.
    ''' </summary>
    Function GetSections() As List(Of String)
        Dim l As New List(Of String)
        For Each ln In m_Lines
            Dim s As String = ln
            If s.StartsWith("[") And s.EndsWith("]") Then
                Dim s2 As String = s.Substring(1, s.Length - 2)
                l.Add(s2.Trim())
            End If
        Next
        Return l
    End Function

    ''' <summary>
    ''' Unlike GetValue, header and key must match case-sensitively and the key is cut at the first
    ''' "=", so "Path = C:\x" yields key "Path" and value "C:\x"; the search stops at the next
    ''' header, and On Error Resume Next lets a failing statement pass without raising.
    ''' </summary>
    Function GetSectionValue(sec As String, ByVal s As String) As String
        On Error Resume Next
        Dim i As Long

        GetSectionValue = ""
        For i = 1 To m_Lines.Count
            If m_Lines(i) = "[" & sec & "]" Then
                i = i + 1
                While i <= m_Lines.Count
                    If Left(m_Lines(i), 1) <> "[" Then
                        If InStr(m_Lines(i), "=") > 0 AndAlso Trim(Left(m_Lines(i), InStr(m_Lines(i), "=") - 1)) = s Then
                            GetSectionValue = Trim(Mid(m_Lines(i), InStr(m_Lines(i), "=") + 1))
                            Exit Function
                        Else
                            i = i + 1
                        End If
                    Else
                        Exit Function
                    End If
                End While
            End If
        Next i
    End Function
    ''' <summary>
    ''' Works on m_Lines only, with case-sensitive header and key match. An existing key line is
    ''' replaced in place by inserting the new line before it and removing the old one; otherwise
    ''' the line goes before the next header, e.g. [A], x=1, [B] with (A, y, 2) gives [A], x=1, y=2,
    ''' [B]. A last section gets it appended, and a missing section gets header and line at the end.
    ''' </summary>
    Sub SetSectionValue(sec As String, ByVal s As String, ByVal v As String)
        Dim i As Integer
        Dim f As Boolean
        For i = 1 To m_Lines.Count
            If m_Lines(i) = "[" & sec & "]" Then
                f = True
                i = i + 1
                While i <= m_Lines.Count
                    If Left(m_Lines(i), 1) <> "[" Then
                        If InStr(m_Lines(i), "=") > 0 AndAlso Trim(Left(m_Lines(i), InStr(m_Lines(i), "=") - 1)) = s Then
                            m_Lines.Add(s + "=" + v, , i)
                            m_Lines.Remove(i + 1)

                            Exit Sub
                        Else
                            i = i + 1
                        End If
                    Else
                        If i > m_Lines.Count Then
                            m_Lines.Add(s + "=" + v)
                        Else
                            m_Lines.Add(s + "=" + v, , i)
                        End If
                        Exit Sub
                    End If
                End While
                If i > m_Lines.Count Then
                    m_Lines.Add(s + "=" + v)
                End If
            End If
        Next i
        ' f records whether the header was seen, so a new section is added only when none exists.
        If Not f Then
            m_Lines.Add("[" & sec & "]")
            m_Lines.Add(s + "=" + v)
        End If
    End Sub
    ''' <summary>
    ''' Writes m_Lines, not m_Text, with StreamWriter's default UTF-8. Blank lines are dropped and
    ''' one empty line is put before every header after the first item, e.g. [A], x=1, "", [B] is
    ''' written as [A], x=1, an empty line, [B]. With a key the same lines become one string written
    ''' as a single "[C]" line, the form GetCFG decodes. Any exception returns False.
    ''' </summary>
    Function SaveCFG(fname As String) As Boolean
        Try
            Using Filewriter As StreamWriter = New StreamWriter(fname)
                If m_Lines.Count > 0 Then
                    Dim i As Long
                    If m_EncryptionKey <> "" Then
                        Dim s As String = ""
                        For i = 1 To m_Lines.Count
                            If i > 1 And Left(m_Lines(i), 1) = "[" Then
                                s = s + vbCrLf
                            End If
                            If Len(Trim(m_Lines(i))) > 0 Then
                                s = s + CStr(m_Lines(i)) + vbCrLf
                            End If
                        Next i
                        s = AES_ECB(s, m_EncryptionKey, True)
                        Filewriter.WriteLine("[C]" & s)
                    Else
                        For i = 1 To m_Lines.Count
                            If i > 1 And Left(m_Lines(i), 1) = "[" Then
                                Filewriter.WriteLine("")
                            End If
                            If Len(Trim(m_Lines(i))) > 0 Then
                                Filewriter.WriteLine(m_Lines(i))
                            End If
                        Next i
                    End If
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pos is the 1-based character position the new text is put before, e.g. InsertText("abcd",
    ''' "X", 3) gives "abXcd"; -1 appends at the end.
    ''' </summary>
    Function InsertText(ByVal txt As String, ByVal inserttxt As String, Optional pos As Integer = -1) As String
        Dim s As String = ""
        If pos = -1 Then
            s = txt
        Else
            If pos > 1 Then s = Left(txt, pos - 1)
        End If
        s = s + inserttxt
        If pos < Len(txt) And pos <> -1 Then s = s + Mid(txt, pos)
        Return s
    End Function

    ''' <summary>
    ''' Cuts from pos up to, not including, the next CrLf, so the line break stays; without a later
    ''' CrLf the rest of the text goes, e.g. pos 6 in "a=1" CrLf "b=2" leaves "a=1" CrLf.
    ''' </summary>
    Function RemoveTextUntilEndOfLine(ByVal txt As String, ByVal pos As Integer) As String
        Dim s As String, p2 As Integer

        s = ""
        p2 = InStr(pos, txt, vbCrLf)
        If p2 <= 0 Then p2 = Len(txt)
        If pos > 1 Then s = Left(txt, pos - 1)
        If p2 < Len(txt) Then s = s + Mid(txt, p2)
        Return s
    End Function

End Class
