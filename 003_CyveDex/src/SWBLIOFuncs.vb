''' <summary>
''' Path, file and URL helpers shared across the program. fileSplit is the core splitter, and the
''' GetFile* functions each keep some of its path, name and extension outputs. Names beginning with
''' HTTP: or HTTPS: are routed to URLExists, which sends a HEAD request, so FileExists, MyFileLen
''' and MyFileDateTime accept URLs as well as local paths. Debug logging keeps its target in
''' G_QuickLogFilename: SetDebugLogFile must run before DebugLog writes anything, and each line is
''' appended through AddTextToFile. Many helpers swallow errors and return a default value instead
''' of throwing.
''' </summary>
Public Module SWBLIOFuncs


  'Pfad-Funktionen

#Region "Pfad-Funktionen"

  ' ---------------------------------------------------------------------------------------
  ' Function     : FindExecutable
  ' Beschreibung : Findet eine Anwendung, die für den angegebenen Dateityp verknüpft wurde
  ' ---------------------------------------------------------------------------------------
  Public Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Int32

  Public Function FileExists(Dateiname As String) As Boolean
    Dim fileSize As Long
    Dim fileModDateTime As DateTime

    FileExists = False
    If Dateiname = "" Then
      Exit Function
    End If

    ' Errors are routed to L0, whose Resume Next continues at the statement after the failing one
    ' instead of aborting.
    On Error GoTo L0
    ' URLs are checked with an HTTP HEAD request; the size and date that URLExists also fills in
    ' are discarded here.
    If UCase(Left(Dateiname, 5)) = "HTTP:" Or UCase(Left(Dateiname, 6)) = "HTTPS:" Then
      FileExists = URLExists(Dateiname, fileSize, fileModDateTime)
      Return FileExists
    End If


    Dim fi As New IO.FileInfo(Dateiname)
    ' A path that is not found is tried once more after GetDriveAndPathFromUNC rewrites a UNC
    ' prefix onto a drive letter, and that second answer is final.
    If Not fi.Exists Then
      Dim rfi As New IO.FileInfo(GetDriveAndPathFromUNC(Dateiname))
      FileExists = rfi.Exists
      Exit Function
    End If

    FileExists = True
    Exit Function
L0:
    Resume Next
  End Function

  ''' <summary>
  ''' Sends a synchronous HEAD request with caching disabled, so only headers travel. On status 200
  ''' it fills sz from Content-Length and modDate from Last-Modified.
  ''' </summary>
  Public Function URLExists(url As String, ByRef sz As Long, ByRef modDate As DateTime) As Boolean
    ' On any error, control jumps to L0 and keeps the values set so far. An error after URLExists
    ' was set to True, such as a missing header, therefore still returns True.
    On Error GoTo L0
    sz = 0
    modDate = #1900-01-01#
    URLExists = False

    Dim xmlhttp As Object = CreateObject("MSXML2.XMLHTTP")

    With xmlhttp
      .Open("HEAD", url, False)

      .SetRequestHeader("Cache-Control", "no-store, no-cache")
      .SetRequestHeader("Pragma", "no-cache")
      .Send()
    End With

    ' Ready state 4 means the request has completed; status 200 that the address was found.
    If xmlhttp.readyState = 4 AndAlso xmlhttp.status = 200 Then
      URLExists = True

      sz = CType(xmlhttp.getResponseHeader("Content-Length"), Long)

      ' Mid from position 6 drops a five-character weekday prefix such as "Wed, ". The Left call
      ' then drops the last four characters, such as " GMT", leaving day, month, year and time for
      ' CDate.
      Dim s As String = Mid(CType(xmlhttp.getResponseHeader("Last-Modified"), String), 6, 1000)
      s = Left(s, Len(s) - 4)

      modDate = CDate(s) 'Manchmal schickt der Server nur myLastModified.date
    Else
      xmlhttp.abort()
    End If

    xmlhttp = Nothing

    Exit Function

L0:
    xmlhttp = Nothing
  End Function

  ''' <summary>
  ''' Tries every drive letter from A to Z and asks SWBLUNC.GetUNCPath for its UNC form. When that
  ''' form prefixes the path case-insensitively, the drive letter is substituted, and the shortest
  ''' result wins. Example: if P: yields \\srv\data, then \\srv\data\x.txt becomes P:\x.txt.
  ''' </summary>
  Public Function GetDriveAndPathFromUNC(strFullPath As String) As String
    ' Abkürzung bestimmter Windows-Dateipfadangaben
    ' (nur Server-Dateien; Groß-/Kleinschreibung ist unerheblich)
    If Mid(strFullPath, 2, 1) = ":" Then Return strFullPath
    Dim s1 As String = ""
    Dim count As Integer
    Dim s2 As String = strFullPath
    For count = Asc("A") To Asc("Z") 'Laufwerk abfragen (A: bis Z:)
      s1 = SWBLUNC.GetUNCPath(Chr(count) + ":")
      If s1.StartsWith("\\") Then
        If UCase(s1) = UCase(Left(strFullPath, Len(s1))) AndAlso
           (Len(Chr(count) + ":" + Mid(strFullPath, Len(s1) + 1, Len(strFullPath) - Len(s1))) < Len(s2)) Then
          s2 = Chr(count) + ":" + Mid(strFullPath, Len(s1) + 1, Len(strFullPath) - Len(s1))
        End If
      End If
    Next
    Return s2
  End Function

  'Extrahiert den Verzeichnispfad aus einer Datei
  'D:\Daten\Projekt\Status\Programmstatus
  Public Function GetFilePath(fn As String) As String
    Dim ext As String = ""
    Dim f As String = ""
    Dim path As String = ""
    SWBLIOFuncs.fileSplit(fn, path, f, ext)
    ' The trailing separator is dropped from fileSplit's path, and Math.Max keeps the length at
    ' zero for an empty path. Example: D:\Daten\Prog.sav gives D:\Daten.
    GetFilePath = Left(path, Math.Max(Len(path) - 1, 0))
  End Function

  'Extrahiert Dateiname und Verzeichnispfad aus einer Datei
  'D:\Daten\Projekt\Status\Programmstatus
  Public Function GetFileNameAndPath(fn As String) As String
    Dim ext As String = ""
    Dim f As String = ""
    Dim path As String = ""
    SWBLIOFuncs.fileSplit(fn, path, f, ext)
    ' Path and bare name are joined without the extension, so D:\Daten\Prog.sav gives
    ' D:\Daten\Prog.
    GetFileNameAndPath = path + f
  End Function
  'Extrahiert nur den nackten Dateinamen
  ' Programmstatus
  Public Function GetFileName(fn As String) As String
    Dim ext As String = ""
    Dim f As String = ""
    Dim path As String = ""
    SWBLIOFuncs.fileSplit(fn, path, f, ext)
    GetFileName = f
  End Function
  'Extrahiert Dateinamen mit Erweiterung
  ' Programmstatus.sav
  Public Function GetFileNameAndExtension(fn As String) As String
    Dim ext As String = ""
    Dim f As String = ""
    Dim path As String = ""
    SWBLIOFuncs.fileSplit(fn, path, f, ext)
    ' The dot is always inserted, so D:\Daten\Prog, which has no extension, gives "Prog." with a
    ' trailing dot. BRATELIOZipFile uses this result as its entry name.
    GetFileNameAndExtension = f + "." + ext
  End Function
  'Extrahiert Dateierweiterung
  'sav
  Public Function GetFileExtension(fn As String)
    Dim ext As String = ""
    Dim f As String = ""
    Dim path As String = ""
    SWBLIOFuncs.fileSplit(fn, path, f, ext)
    GetFileExtension = ext
  End Function

  'Splittet einen Dateinamen in Pfad, Dateiname (ohne Ext) und Erweiterung
  Public Sub fileSplit(ByVal s As String, ByRef path As String, ByRef File As String, ByRef ext As String)
    Dim n As Integer
    n = Len(s)
    ' Scans backwards from the end. A dot met before any slash or backslash marks the extension
    ' and is cut off s, while a separator met first means there is none. If neither appears, ext
    ' keeps whatever the caller passed in.
    Do While n >= 1
      If Mid(s, n, 1) = "\" Or Mid(s, n, 1) = "/" Then
        ext = ""
        Exit Do
      ElseIf Mid(s, n, 1) = "." Then
        ext = Right(s, Len(s) - n)
        s = Left(s, n - 1)
        Exit Do
      End If
      n = n - 1
    Loop

    ' The rest of s is split after its last backslash, or after its last forward slash when it has
    ' no backslash; InStr finding one guarantees the backward loops stop. Example:
    ' D:\Daten\Prog.sav ends as path D:\Daten\, File Prog, ext sav. With no separator, n stays at
    ' the length, so the whole name goes to path and File is empty.
    n = Len(s)
    If InStr(s, "\", CompareMethod.Binary) Then
      Do While Mid(s, n, 1) <> "\"
        n = n - 1
      Loop
    ElseIf InStr(s, "/", CompareMethod.Binary) Then
      Do While Mid(s, n, 1) <> "/"
        n = n - 1
      Loop
    End If
    path = Left(s, n)
    File = Right(s, Len(s) - n)
  End Sub
#End Region

  'Debug

#Region "Debug"

  ''' <summary>
  ''' Sets the global log target and deletes any existing file there, so each log starts empty.
  ''' </summary>
  Public Sub SetDebugLogFile(filename As String)
    G_QuickLogFilename = filename
    MyKill(filename)
  End Sub

  Public Sub DebugLog(txt As String)
    ' An empty G_QuickLogFilename means logging is off, and the text is dropped.
    If G_QuickLogFilename <> "" Then
      AddTextToFile(txt, G_QuickLogFilename)
    End If
  End Sub

#End Region

  'Datei Funktionen

#Region "Datei Funktionen"

  ''' <summary>
  ''' Appends strData as one line, creating the file if needed. An empty FullPath counts as success
  ''' without writing anything.
  ''' </summary>
  Public Function AddTextToFile(strData As String, FullPath As String, Optional ErrInfo As String = "") As Boolean
    Dim intFilenum As Long
    If FullPath = "" Then
      Return True
    End If
    intFilenum = FreeFile()
    Dim retries As Long

Retry:
    Try
      Using objWriter As IO.StreamWriter = IO.File.AppendText(FullPath)
        objWriter.WriteLine(strData)
        objWriter.Close()
      End Using
      Return True
    Catch ex As Exception
      ' On an exception it waits 100 ms and tries once more; a second failure returns False.
      Threading.Thread.Sleep(100)
      retries = retries + 1
      If retries < 2 Then
        GoTo Retry
      End If
      Return False
    End Try


  End Function

  'Macht aus einem Relativen Pfad einen absoluten.
  'Beispiel
  'RelPath   AbsPath
  ''.'        C:\Programm
  ''..'       C:\
  ''..\BIN'   C:\BIN
  'setting = "USERTEMP" -> [OS TEMP Verzeichnis des Users]
  'setting = "" -> stdpath
  'setting = "C:\" -> C:\
  'setting = "\\netbox\" -> \\netbox\
  Public Function GetRelativePath(stdpath As String, cfgpath As String) As String
    ' cfgpath chooses the target. Empty keeps stdpath, and USERTEMP becomes the user temp folder
    ' without its trailing backslash. A UNC or drive path is used as is; anything else is appended
    ' to the application base directory, so Logs becomes BaseDirectory & Logs.
    If cfgpath = "" Then GetRelativePath = stdpath
    If cfgpath = "USERTEMP" Then
      cfgpath = System.IO.Path.GetTempPath()
      If Right(cfgpath, 1) = "\" Then
        cfgpath = Left(cfgpath, Len(cfgpath) - 1)
      End If
    End If
    If Left(cfgpath, 2) = "\\" Or Left(cfgpath, 2) = "//" Or Mid(cfgpath, 2, 1) = ":" Then
      GetRelativePath = cfgpath
    ElseIf cfgpath <> "" Then
      GetRelativePath = System.AppDomain.CurrentDomain.BaseDirectory() & cfgpath
    End If

    ' Whatever path was chosen is created, including its parents, through MkFullDir if it does not
    ' exist yet.
    If Not CyveDex.PathExists(GetRelativePath) Then
      CyveDex.MkFullDir(GetRelativePath)
    End If
  End Function
  Public Function PathExists(Dateiname As String) As Boolean
    ' The trailing backslash is removed before Directory.Exists checks the folder, so C:\Temp\ and
    ' C:\Temp give the same answer.
    If Right(Dateiname, 1) = "\" Then
      Dateiname = Left(Dateiname, Len(Dateiname) - 1)
    End If
    Return IO.Directory.Exists(Dateiname)

    On Error GoTo L1
    Dim ret As Boolean = (Dir(Dateiname, vbDirectory) <> "")
    If Not ret Then
      ret = Dir(Dateiname & "\", vbDirectory) <> ""
    End If
    Return ret
L1:
    PathExists = False
    Resume Next
  End Function

  Public Sub MkFullDir(p As String)
    ' Errors, including folders that already exist, are ignored, so each ancestor and then p
    ' itself are attempted in turn.
    On Error Resume Next
    Dim c As Integer
    ' The search starts at position 4 to step past a drive prefix such as C:\. Example: for C:\a\b
    ' it first finds the backslash at 5 and creates C:\a, then finds none and creates C:\a\b.
    c = 4
    Do
      c = InStr(c, p, "\")
      If c > 0 Then
        MkDir(Left(p, c - 1))
      Else
        MkDir(p)
        Exit Do
      End If
      c = c + 1
    Loop While c > 0
  End Sub


  Public Sub MyKill(fname As String)
    ' Errors such as a missing file are ignored, so callers may delete without checking first.
    On Error Resume Next
    Kill(fname)
  End Sub

  Public Sub DelTree(fpath As String)
    Try
      ' Deletes the folder and all its content recursively; any failure is swallowed.
      IO.Directory.Delete(fpath, True)
    Catch
    End Try
  End Sub

#End Region

#Region "Environment"


#End Region

#Region "Shortname"

  Private Declare Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer

  ''' <summary>
  ''' URLs are returned unchanged. For a local name, GetShortPathNameA returns the length it wrote,
  ''' or the size it needs when the buffer is too small. In that second case the call is repeated
  ''' with a buffer of that size.
  ''' </summary>
  Public Function ShortFileName(long_name As String) As String
    If UCase(Left(long_name, 5)) = "HTTP:" Or
       UCase(Left(long_name, 6)) = "HTTPS:" Then Return long_name
    Dim res As Integer
    Dim short_name_builder As New System.Text.StringBuilder(1024)
    res = GetShortPathName(long_name, short_name_builder, short_name_builder.Capacity)
    If res > short_name_builder.Length Then
      short_name_builder = New System.Text.StringBuilder(res + 1)
      res = GetShortPathName(long_name, short_name_builder, short_name_builder.Capacity)
    End If
    Dim short_name As String = ""
    If res > 0 Then short_name = Left(short_name_builder.ToString(), res)
    ' A failed lookup, which returns 0 or leaves the text blank, falls back to the long name.
    If Trim(short_name) = "" Then short_name = long_name
    Return short_name
  End Function

#End Region

#Region "DateiOper"
  ''' <summary>
  ''' Starts the application associated with fname, passing both as quoted short paths. A missing
  ''' file or a missing association is reported in a message box with text from SWBLFMT1.
  ''' </summary>
  Public Sub OpenFileWithApp(fname As String)
    If FileExists(fname) Then
      Dim sa As String = AnwendungFuerDatei(fname)
      If "" <> sa Then
        Shell("""" & CyveDex.ShortFileName(sa) & """ """ & CyveDex.ShortFileName(fname) & """", AppWinStyle.NormalFocus)
      Else
        MsgBox(SWBLFMT1("HELPERS_17", fname, "Libs"))
      End If
    Else
      MsgBox(SWBLFMT1("HELPERS_18", fname, "Libs"), MsgBoxStyle.Critical)
    End If
  End Sub

  Public Function AnwendungFuerDatei(a_Datei As String) As String
    ' ---------------------------------------------------------------------------------------
    ' Procedure : AnwendungFuerDatei
    ' Beschreibung : Ermitteln einer Anwendung für einen Datentyp unter Windows XP
    ' ---------------------------------------------------------------------------------------
    Dim f As New String(" "c, 256)
    ' FindExecutable writes a zero-terminated result into the 256-character buffer, and only the
    ' text before the first Chr(0) is kept.
    FindExecutable(a_Datei, vbNullString, f)
    If "" <> Trim(f) Then
      f = Trim(Left(f, InStr(f, Chr(0)) - 1))
    End If
    Return Trim(f)

  End Function

  ''' <summary>
  ''' For URLs, the size comes from the Content-Length of a HEAD request, and for local files from
  ''' FileLen. Any error or an unreachable URL returns 0.
  ''' </summary>
  Public Function MyFileLen(fname As String) As Long
    On Error GoTo L0
    MyFileLen = 0
    Dim f1 As Long
    Dim d2 As DateTime
    If UCase(Left(fname, 5)) = "HTTP:" Or UCase(Left(fname, 6)) = "HTTPS:" Then
      If URLExists(fname, f1, d2) Then
        Return f1
      End If
    Else
      MyFileLen = FileLen(fname)
    End If
L0:
  End Function

  ''' <summary>
  ''' Works like MyFileLen but returns Last-Modified for URLs or FileDateTime locally. On error or
  ''' an unreachable URL it keeps the default set on its first line.
  ''' </summary>
  Public Function MyFileDateTime(fname As String) As DateTime
    Dim f1 As Long
    Dim d2 As DateTime
    MyFileDateTime = #1900-01-01#
    On Error GoTo L0
    If UCase(Left(fname, 5)) = "HTTP:" Or UCase(Left(fname, 6)) = "HTTPS:" Then
      If URLExists(fname, f1, d2) Then
        Return d2
      End If
    Else
      MyFileDateTime = FileDateTime(fname)
    End If
L0:
  End Function
  Public Function GetLastSaveTimeFile(fname As String) As DateTime
    On Error Resume Next
    ' Errors are ignored and leave the default DateTime value.
    GetLastSaveTimeFile = IO.File.GetLastWriteTime(fname)
  End Function

  ''' <summary>
  ''' Replaces colon, question mark and asterisk with underscores in the file-name part only, so a
  ''' drive colon in the path survives. Example: C:\x\a:b?.txt gives C:\x\a_b_.txt.
  ''' </summary>
  Public Function GetValidFilename(f As String) As String
    If f = "" Then Return f
    Dim path As String = ""
    Dim s As String = ""
    Dim n As Integer

    ' The split uses the last backslash, or the last forward slash when no backslash lies past
    ' position 1.
    n = InStrRev(f, "\")
    If n > 1 Then
      path = Left(f, n)
    Else
      n = InStrRev(f, "/")
      If n > 1 Then path = Left(f, n)
    End If
    If n > 0 Then
      s = Mid(f, n + 1)
    Else
      s = f
    End If
    Return path & s.Replace(":", "_").Replace("?", "_").Replace("*", "_")
  End Function

#End Region

End Module
