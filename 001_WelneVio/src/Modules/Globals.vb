' Holds process-wide state for the application: constants, many mutable fields shared across the
' program, and two lookup dictionaries. It also has small helpers for logging, gzip expansion, MD5
' file hashing, character substitution and parameter lookup. DictReports and DictFilters start
' empty and are filled from semicolon-separated text files in the application base directory by
' FillReportDict and FillFilterDict, and each of these may run only once. AddLog writes only while
' G_LogOn is set or output is forced. G_cParameters and logCls are not created in this module, so
' they need instances before GetGlobalParameter runs or DecompressFile reaches its error path.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports CyveDex
Imports WelneVio.Daten

Namespace Modules
Public Module Globals
    Public Const GProgrammName As String = "MIDETRA-Miner"
    Public Const GProgrammNameShort As String = "IKSM"

    Public Const G_ProgrammVersion As String = "4.0 Alpha 1"

    Friend Const GProgrammInternalVersion As Long = 2

    Friend Const GShowTemplateCreation As Boolean = False

    Friend Const GObjektversionImFussAnzeigen As Boolean = False

    Friend Const GUserInterim As Boolean = False

    Friend Const GSimulateCustomer As Boolean = True

    Public Const G_ProgrammDate As Date = #8/1/2022#

    ''' <summary>
    ''' Four distinct Long codes, 1 to 4, one for each database name; any code that compares against
    ''' them depends on the values staying unique.
    ''' </summary>
    Friend Const GSqlAnywhere As Long = 1
    Friend Const GSqlServer As Long = 2
    Friend Const GMySql As Long = 3
    Friend Const GAccess As Long = 4
    Friend G_Aufloesung As Long
    Friend G_AufloesungX As Long
    Friend G_AufloesungY As Long

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so member calls such as Length work on it
    ''' even before it is assigned.
    ''' </summary>
    Public m_CfgStatementPath As String = ""

    Friend G_InternalCounter As Long

    Friend G_Res As String
    Friend CDoResize As Boolean
    Friend CDoResize2 As Boolean
    Friend CDoResize3 As Boolean
    Friend CDoResize4 As Boolean
    Friend CDoResize5 As Boolean
    Friend FormStartHeight As Long
    Friend FormStartWidth As Long
    Friend FormCurrentHeight As Long
    Friend FormCurrentWidth As Long

    Friend G_Cfg As String

    Friend G_InternetVersion As String
    Friend G_InternetAvailable As Boolean
    Friend G_InternetInternalVersion As Long
    Friend G_UpdateAvailable As Boolean
    Friend G_UpdateText As String
    Friend G_UpdateString As String

    Friend G_MdbGroesse As Long
    Friend G_MdbGroesseLastReport As Long
    Friend G_FormularOk As Boolean

    ''' <summary>
    ''' Not created in this module; GetGlobalParameter looks values up in it by string key, so it
    ''' needs a filled instance before that call.
    ''' </summary>
    Friend G_cParameters As Collection

    Friend G_SollPrivilegZeile As Long
    Friend G_SollPrivilegSpalte As Long
    Friend G_SollProfilSpalte As Long
    Friend G_SollProfilZeile As Long
    Friend G_SollTabellenname As String
    Friend G_SollTyp As String
    Friend G_CurrentReportName As String
    Friend G_ImportTabellenname As String
    Friend G_ImportBerechtigung As String
    Friend G_ImportErläuterung As String
    Friend G_ImportHandbuch As String
    Friend G_ImportBemerkung As String
    Friend G_ImportFilter1 As String
    Friend G_ImportFilter2 As String
    Friend G_ImportFilter3 As String

    Friend G_SollTabellenname2 As String
    Friend G_SollOeStelleUserZeile As Long
    Friend G_SollOeStelleUserSpalte As Long

    Friend G_SollProfilBerechtigungSpalte As Long
    Friend G_SollProfilBerechtigungZeile As Long

    Friend G_AdminPasswort As String
    Friend G_TechnischerUser As String
    Friend G_TechnischerUserPasswort As String
    Friend G_Idvdns As String
    Friend G_SchnellereReports As Boolean
    Friend G_MenüsSkalieren As Boolean
    Friend G_Standarduhrzeit As String
    Friend G_ErlaubteUserFürDownload As String

    Friend G_AdUser As String
    Friend G_Adpw As String
    Friend G_ErlaubteUserFürAdDownload As String

    Friend G_Lizenzen As Collection

    Friend G_SollMatrixImportierenDatum As Date

    Friend G_Demoende As String

    Friend G_WartunG_Bis As Date

    Friend G_CustomerKeyHeader As String

    Friend G_ExternalLogo As Boolean
    Friend G_Datenimport As Boolean

    Friend G_Downloadtool As Boolean

    Friend G_ReportsYOffset As Long

    Friend MdrKrs As Boolean

    Friend G_RepCtrlsHeight As Collection
    Friend G_RepCtrlsTop As Collection

    Friend G_RepDetailbereichHöhe As Long

    Friend G_NeededMatch As Double
    Friend G_NeededMatchTyp As String
    Friend G_Abbruch As Boolean

    Friend G_ReportTimeStart As Date
    Friend G_ReportTimeEnd As Date

    Friend G_Hinweistext As String
    Friend G_BitteWartenSichtbar As Boolean
    Friend G_ResizeCount As Long

    Friend G_DownloadVon As Date
    Friend G_DownloadBis As Date
    Friend G_DownloadStichtag As Date
    Friend G_DoDownload As Boolean

    Friend G_KpfParameterRahmen As Long
    Friend G_KpfParameter As Boolean

    Friend G_KpfParameterDatum As Date
    Friend G_KpfParameterKpfTyp As Long

    Friend G_UhrzeitAusschlussVon As Date
    Friend G_UhrzeitAusschlussBis As Date
    Friend G_UhrzeitAusschluss As Boolean

    Friend G_UserListe As Boolean
    Friend G_UserListeFile As String

    Public G_R4PlusFilter As Boolean
    Friend G_r4PlusFilterText As String
    Friend G_r4PlusFilterAnwenden As Boolean
    Friend G_r4PlusDokuAnzeigen As Boolean
    Friend G_r4PlusProfileAnzeigen As Boolean
    Friend G_r4PlusUrsprungFührendAnzeigen As Boolean
    Friend G_r4PlusCrunch As Boolean
    Friend G_r4PlusFeindefErlaeuterung As Boolean
    Friend G_DokufelderFilterShort As Boolean

    Friend G_Berechtigungserläuterung As Collection

    Friend R4PlusSArt As Boolean
    Friend R4PlusSAttribute As Boolean
    Friend R4PlusSBemerkungen As Boolean
    Friend R4PlusSBezeichnung As Boolean
    Friend R4PlusSFeindefinitionVorhanden As Boolean
    Friend R4PlusSFilter As Boolean
    Friend R4PlusSHandbuch As Boolean
    Friend R4PlusSInstitutsindividuell As Boolean
    Friend R4PlusSKategorie As Boolean
    Friend R4PlusSPflichtFeindefinition As Boolean
    Friend R4PlusSBeschreibungDesRechts As Boolean
    Friend R4PlusSRelease As Boolean
    Friend R4PlusSZuständigkeit As Boolean
    Friend R4PlusSiErläuterung As Boolean
    Friend R4PlusSiHandbuch As Boolean
    Friend R4PlusSiFilter As Boolean

    Friend G_SollIstSelText As String
    Friend G_SollIstSel As Boolean
    Friend G_PostfilterFiltertext As String

    ''' <summary>
    ''' Evaluated once when the module is first accessed, so it holds the startup folder of the
    ''' running executable for the rest of the process.
    ''' </summary>
    Friend G_RootPath As String = Application.StartupPath

    ''' <summary>
    ''' A single report engine instance, created when the module initializes and shared by every
    ''' caller in the process.
    ''' </summary>
    Friend G_RE As New CWelneVioReportEngine

    Friend G_HashData As String = ""

    Friend G_HashExt As String = ""
    Friend G_HashIndiv As String = ""
    Friend G_HashCreate As String = ""

    ''' <summary>
    ''' Captured once when the module initializes, whereas GetUserName below reads the environment
    ''' again on every call.
    ''' </summary>
    Friend GUserName As String = System.Environment.UserName

    Friend GUseSql As Boolean

    Friend GConnString As String
    Friend GuserLocalDb As String
    Friend GDatatablePath As String

    Public GBasisData As LocalDb

    Friend G_ChkDate As String

    Friend G_CurrentDatapool As LocalDb

    Friend G_LogOn As Boolean

    Friend NewHash As String

    Friend G_Von As Date
    Friend G_Bis As Date
    Friend G_TempVon As Date
    Friend G_TempBis As Date
    Friend G_Ber As Boolean
    Friend G_Rezert As Boolean
    Friend G_Useranzahl As Integer

    Friend logCls As Logger

    Friend G_Profilart As String = "-1"

#Region "ReportDefines"
    ''' <summary>
    ''' Distinct Long identifiers used as fixed keys. The numbering has gaps, since 1, 4, 21 and 43
    ''' are not used here, so a new entry must be checked against the whole list rather than taking
    ''' the last value plus one.
    ''' </summary>
    Friend Const C_KursReportsReportListenTyp As Long = 2
    Friend Const C_KursReportsReportId As Long = 3
    Friend Const C_KursReportsFilterId As Long = 5
    Friend Const C_KursReportsBaseline As Long = 6
    Friend Const C_KursReportsTyp As Long = 7
    Friend Const C_KursReportsReportname As Long = 8
    Friend Const C_KursReportsFunktion As Long = 9
    Friend Const C_KursReportsAutoId As Long = 10
    Friend Const C_KursReportsImpDateSel As Long = 11
    Friend Const C_KursReportsSollMatrixImpDateSel As Long = 12
    Friend Const C_KursReportsOeSel As Long = 13
    Friend Const C_KursReportsPrivilegSel As Long = 14
    Friend Const C_KursReportsChkDateSel As Long = 15
    Friend Const C_KursReportsUserSel As Long = 16
    Friend Const C_KursReportsVonBisSel As Long = 17
    Friend Const C_KursReportsProfilSel As Long = 18
    Friend Const C_KursReportsMaxUserAnzahl As Long = 19
    Friend Const C_KursReportsAtLeastOneMustBeSelected As Long = 20
    Friend Const C_KursReportsPrivilegiendoku As Long = 22
    Friend Const C_KursReportsPortalMenüImportDatum As Long = 23
    Friend Const C_KursReportsUseranzahl As Long = 24
    Friend Const C_KursReportsChkDateDownloadSel As Long = 25
    Friend Const C_KursReportsOeOderUser As Long = 26
    Friend Const C_KursReportsChkDateExakt As Long = 27
    Friend Const C_KursReportsOe37 As Long = 28
    Friend Const C_KursReportsMaxPrivilegAnzahl As Long = 29
    Friend Const C_KursReportsProfilTypSel As Long = 30
    Friend Const C_KursReportsUservergleich As Long = 31
    Friend Const C_KursReportsUserSel2 As Long = 32
    Friend Const C_KursReportsNoDataExport As Long = 33
    Friend Const C_KursReportsOeRolle As Long = 34
    Friend Const C_KursReportsCreateOEs As Long = 35
    Friend Const C_KursReportsCreateUser As Long = 36
    Friend Const C_KursReportsNoUpdate As Long = 37
    Friend Const C_KursReportsRacfKennzeichen As Long = 38
    Friend Const C_KursReportsNumVal As Long = 39
    Friend Const C_KursReportsNumValDefault As Long = 40
    Friend Const C_KursReportsNumValText As Long = 41
    Friend Const C_KursReportsNumValFilterText As Long = 42
    Friend Const C_KursReportsRacfTab As Long = 44
    Friend Const C_KursReportsRacfUserSel As Long = 45
    Friend Const C_KursReportsAuswertungsbereiche As Long = 46
    Friend Const C_KursReportsAuswertungsbereiche2 As Long = 47
    Friend Const C_KursReportsKannLängerDauern As Long = 48
    Friend Const C_KursReportsOza As Long = 49
    Friend Const C_KursReportsVolltextsuche As Long = 50
    Friend Const C_KursReportsVolltextsucheFelder As Long = 51
    Friend Const C_KursReportsKannLängerDauernHinweis As Long = 52
    Friend Const C_KursReportsNichtBeiImport As Long = 53
    Friend Const C_KursReportsMitarbeitertyp As Long = 54
    Friend Const C_KursReportsOzaCombobox As Long = 55
    Friend Const C_KursReportsStellentyp As Long = 56
    Friend Const C_KursReportsGeloescht As Long = 57
    Friend Const C_KursReportsSeitenumbruch As Long = 58
    Friend Const C_KursReportsAdUser As Long = 59
    Friend Const C_KursReportsAdGroup As Long = 60
    Friend Const C_KursReportsAdParam As Long = 61
    Friend Const C_KursReportsAdDomain As Long = 62
    Friend Const C_KursReportsVorgabeBerechtigungRel As Long = 63
    Friend Const C_KursReportsVorgabeBerechtigung As Long = 64
    Friend Const C_KursReportsVorgabeUgrz1 As Long = 65
    Friend Const C_KursReportsVorgabeOgrz1 As Long = 66
    Friend Const C_KursReportsVorgabeUgrz2 As Long = 67
    Friend Const C_KursReportsVorgabeOgrz2 As Long = 68
    Friend Const C_KursReportsVorgabeUgrz3 As Long = 69
    Friend Const C_KursReportsVorgabeOgrz3 As Long = 70
    Friend Const C_KursReportsNurAd As Long = 71
    Friend Const C_KursReportsNurWinNt As Long = 72
    Friend Const C_KursReportsAdPoolAnzeigen As Long = 73
    Friend Const C_KursReportsPdfProOe As Long = 74
    Friend Const C_KursReportsR4PlusFilter As Long = 75
    Friend Const C_KursReportsPrefetchEigenschaft As Long = 76
    Friend Const C_KursReportsR4PlusFilterOhneDoku As Long = 77
    Friend Const C_KursReportsProfilart As Long = 78
    Friend Const C_KursReportsPostfilter As Long = 79
#End Region

    Friend R4PLUS_S_Art As Boolean
    Friend R4PLUS_S_Attribute As Boolean
    Friend R4PLUS_S_Bemerkungen As Boolean
    Friend R4PLUS_S_Bezeichnung As Boolean
    Friend R4PLUS_S_FeindefinitionVorhanden As Boolean
    Friend R4PLUS_S_Filter As Boolean
    Friend R4PLUS_S_Handbuch As Boolean
    Friend R4PLUS_S_Institutsindividuell As Boolean
    Friend R4PLUS_S_Kategorie As Boolean
    Friend R4PLUS_S_PflichtFeindefinition As Boolean
    Friend R4PLUS_S_BeschreibungDesRechts As Boolean
    Friend R4PLUS_S_Release As Boolean
    Friend R4PLUS_S_Zuständigkeit As Boolean
    Friend R4PLUS_S_I_Handbuch As Boolean
    Friend R4PLUS_S_I_Erläuterung As Boolean
    Friend R4PLUS_S_I_Filter As Boolean
    Friend G_InklusiveUser As Boolean
    Friend G_StellenReport As Boolean
    Friend G_Profilvergleich As Boolean

    Friend CloseApp As Boolean = False
    Friend restartApp As Boolean = False

    ''' <summary>
    ''' Maps a report id to its filter group id. FillReportDict fills it and nothing here clears it,
    ''' so it stays empty until that call, and a second call fails on the first duplicate key.
    ''' </summary>
    Friend DictReports As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a filter group id to its text as loaded by FillFilterDict; it follows the same
    ''' fill-once rule as DictReports.
    ''' </summary>
    Friend DictFilters As New Dictionary(Of Integer, String)


    ''' <summary>
    ''' Reads ReportsWIthFilterGroup.txt from the application base directory as UTF-8 and adds each
    ''' line after the first to DictReports.
    ''' </summary>
    Public Sub FillReportDict()
        Dim sLine As String
        ' i counts the lines read so far, starting at 1, so the i <> 1 test skips the first line
        ' as a header.
        Dim i As Integer = 1

        Using sr = New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportsWIthFilterGroup.txt"), System.Text.Encoding.UTF8)
            Do
                ' ReadLine returns Nothing at end of file. The body still runs once more with
                ' Nothing, which the IsNothing test guards, and then the Loop Until condition
                ' exits.
                sLine = sr.ReadLine()
                If i <> 1 And Not IsNothing(sLine) Then
                    ' Only the first two fields are used and any extra fields are ignored. For
                    ' example, '12;7' adds key 12 with value 7, while an empty line, a line with
                    ' no ';' or a non-integer field throws and ends the load.
                    Dim SplittedLine() As String = sLine.Split(";"c)

                    Dim ReportId As Integer = Integer.Parse(SplittedLine(0))
                    Dim FilterId As Integer = Integer.Parse(SplittedLine(1))

                    ' Add throws ArgumentException on a repeated report id, so each id may appear
                    ' only once in the file.
                    DictReports.Add(ReportId, FilterId)
                End If
                i += 1

            Loop Until sLine Is Nothing

        End Using
    End Sub

    ''' <summary>
    ''' Uses the same header-skipping loop as FillReportDict, but reads FilterGroups.txt and stores
    ''' the second field as text.
    ''' </summary>
    Public Sub FillFilterDict()
        Dim sLine As String
        Dim i As Integer = 1

        Using sr = New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FilterGroups.txt"), System.Text.Encoding.UTF8)
            Do
                sLine = sr.ReadLine()
                If i <> 1 And Not IsNothing(sLine) Then
                    Dim SplittedLine() As String = sLine.Split(";"c)

                    Dim Id As Integer = Integer.Parse(SplittedLine(0))

                    ' Only the second field is kept, so for '3;A;B' the value stored under key 3
                    ' is 'A'. A missing ';' throws IndexOutOfRangeException, and a repeated id
                    ' throws on Add.
                    DictFilters.Add(Id, SplittedLine(1))
                End If
                i += 1

            Loop Until sLine Is Nothing

        End Using
    End Sub

    ''' <summary>
    ''' Appends one timestamped line to a per-user log file in the startup folder, but only when
    ''' logging is switched on through G_LogOn or the caller forces it.
    ''' </summary>
    Public Sub AddLog(ByVal s As String, Optional forceOutput As Boolean = False)
        Try
            ' Failures such as a locked or unwritable file are caught and discarded below, so a
            ' call never throws and the entry is simply lost.
            If G_LogOn Or forceOutput Then
                ' FreeFile hands out an unused legacy file number. Append mode creates the file if
                ' it is missing and writes at its end, and closing it right away leaves the file
                ' free between calls.
                Dim m_Log As Integer = FreeFile()
                FileOpen(m_Log, System.IO.Path.Combine(Application.StartupPath, "MIDETRA-Miner-Log-" & GetUserName() & ".txt"), OpenMode.Append)
                ' Each entry is a day.month.year stamp with a 24-hour time, then ' - ', then the
                ' message.
                PrintLine(m_Log, Format(Now, "dd.MM.yyyy HH:mm:ss") & " - " & s)
                FileClose(m_Log)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Expands a gzip file into destinationFile by first reading the whole output into memory, in a
    ''' buffer sized from the gzip trailer.
    ''' </summary>
    Friend Sub DecompressFile(sourceFile As String, destinationFile As String)
        ' A missing source raises FileNotFoundException before any stream is opened, so in that
        ' case the Finally block has nothing to close.
        If Not CyveDex.SWBLIOFuncs.FileExists(sourceFile) Then
            Throw New FileNotFoundException
        End If
        Dim sourceStream As FileStream = Nothing
        Dim destinationStream As FileStream = Nothing
        Dim compressionStream As GZipStream = Nothing
        Try
            sourceStream = New FileStream(sourceFile, FileMode.Open)
            ' leaveOpen is True, so closing the GZipStream does not close sourceStream; this is
            ' why the Finally block closes both.
            compressionStream = New GZipStream(sourceStream, CompressionMode.Decompress, True)
            'get original file length
            Dim lengthOfDecompressedFileAsByte(4) As Byte
            'length of original uncompressed file is saved in the last four bytes 
            Dim LastfourBytesoffset As Integer = (CInt(sourceStream.Length) - 4)
            'go to this byte location
            sourceStream.Position = LastfourBytesoffset
            ' The gzip trailer ends with the uncompressed size modulo 2^32, stored as four
            ' little-endian bytes. The array has five slots because VB declares an upper bound of
            ' 4, and only the first four are filled.
            sourceStream.Read(lengthOfDecompressedFileAsByte, 0, 4)
            ' The position must go back to 0 here, because the decompressor reads from
            ' sourceStream's current position, which the trailer read left at the end.
            sourceStream.Position = 0
            'copy decompressed file into byte array
            Dim lengthOfDecompressedFileAsInt As Integer = BitConverter.ToInt32(lengthOfDecompressedFileAsByte, 0) + 100
            Dim decompressedFileAsByte(lengthOfDecompressedFileAsInt) As Byte
            Dim NumOfByteInDecompressedFile As Integer = 0
            Dim offset As Integer = 0
            Do
                ' Reads at most 100 bytes per call at the running offset. Read may return fewer
                ' bytes, and a return of 0 marks the end of the decompressed data.
                Dim readCount As Integer = compressionStream.Read(decompressedFileAsByte, offset, 100)
                If readCount = 0 Then
                    Exit Do
                End If
                offset += readCount
                ' This always equals offset and is the count that gets written out below.
                NumOfByteInDecompressedFile += readCount
            Loop
            'write decompressed file from decompressedFileAsByte
            destinationStream = New FileStream(destinationFile, FileMode.Create)
            ' Writes only the bytes actually produced, not the padded buffer length;
            ' FileMode.Create overwrites any existing destination.
            destinationStream.Write(decompressedFileAsByte, 0, NumOfByteInDecompressedFile)
            'release streams
            destinationStream.Flush()
        Catch ex As ApplicationException
            ' Only ApplicationException is handled here, by logging through logCls and showing a
            ' dialog. IO and gzip format exceptions reach the caller after the Finally block has
            ' closed the streams.
            logCls.WriteLogEntry(0, ex.Message, ex)
            MessageBox.Show(ex.Message,
                            "An Error occured during compression",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)

        Finally
            ' Each stream is closed only if its constructor was reached, so a failure partway
            ' through still releases whatever was opened.
            If sourceStream IsNot Nothing Then
                sourceStream.Close()
            End If
            If compressionStream IsNot Nothing Then
                compressionStream.Close()
            End If
            If destinationStream IsNot Nothing Then
                destinationStream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps each character of trs by fixed rules: '@' becomes a line feed and '^' becomes a space.
    ''' Digits, lowercase letters and uppercase letters are each mirrored within their own range,
    ''' and every other character is copied unchanged.
    ''' </summary>
    Friend Function DoThat(trs As String) As String
        Dim i As Integer
        Dim r As String = ""
        Try
            For i = 1 To Len(trs) Step 1
                ' Asc works through the current code page, so umlauts and other non-ASCII
                ' characters fall through to the Else branch and stay as they are.
                If Asc(Mid$(trs, i, 1)) = 64 Then 'klammeraffe wird mit neue zeile überschrieben
                    r = r & vbLf
                ElseIf Asc(Mid$(trs, i, 1)) = 94 Then 'hütchen wird mit leerzeichen ersetzt
                    r = r & " "
                ElseIf Asc(Mid$(trs, i, 1)) >= 48 And Asc(Mid$(trs, i, 1)) <= 57 Then
                    ' 105 minus the code mirrors the range 48..57, so '0' becomes '9', and '3'
                    ' (51) becomes '6' (54).
                    r = r & Chr(105 - Asc(Mid$(trs, i, 1)))
                ElseIf Asc(Mid$(trs, i, 1)) >= 97 And Asc(Mid$(trs, i, 1)) <= 122 Then
                    ' 219 minus the code mirrors the range 97..122, so 'a' (97) becomes 'z' (122),
                    ' and 'c' (99) becomes 'x' (120).
                    r = r & Chr(219 - Asc(Mid$(trs, i, 1)))
                ElseIf Asc(Mid$(trs, i, 1)) >= 65 And Asc(Mid$(trs, i, 1)) <= 90 Then
                    ' 155 minus the code mirrors the range 65..90, so 'A' (65) becomes 'Z' (90).
                    ' Applying the function twice restores letters and digits but not '@' or '^'.
                    r = r & Chr(155 - Asc(Mid$(trs, i, 1)))
                Else
                    r = r & Mid$(trs, i, 1)
                End If

            Next
        Catch
        End Try
        ' An empty input returns an empty string. Any error inside the loop is swallowed, and the
        ' text built up to that point is returned.
        Return r
    End Function

    ''' <summary>
    ''' Reads the name fresh on each call; AddLog uses it to build the log file name.
    ''' </summary>
    Friend Function GetUserName() As String
        Return System.Environment.UserName
    End Function

    ''' <summary>
    ''' Returns the file's MD5 digest as 32 uppercase hex characters with no separators, or an empty
    ''' string if the file cannot be opened or read.
    ''' </summary>
    Friend Function Md5FileHash(sFile As String) As String
        Dim md5 As New MD5CryptoServiceProvider
        Dim r As String = ""

        Try
            ' Opens the file read-only with FileShare.Read, so other readers can use it while it
            ' is hashed; ComputeHash reads the stream to its end in one pass.
            Dim fs As New FileStream(sFile, FileMode.Open, FileAccess.Read,
                    FileShare.Read, 8192)
            md5.ComputeHash(fs)
            fs.Close()

            ' BitConverter.ToString produces pairs such as 'A1-0F-...', and removing the dashes
            ' gives 'A10F...'.
            r = Replace(BitConverter.ToString(md5.Hash), "-", "")
        Catch
        End Try
        Return r

    End Function

    ''' <summary>
    ''' Returns "" when the key is not in G_cParameters, so callers cannot tell a missing parameter
    ''' from an empty one.
    ''' </summary>
    Public Function GetGlobalParameter(s As String) As String
        Dim tmp As String
        If Helper.CollectionValueExists(G_cParameters, s) Then
            ' Collection.Item with a String argument looks the value up by key, and the stored
            ' Object is converted to String when assigned.
            tmp = G_cParameters.Item(s)
        Else
            tmp = ""
        End If
        Return tmp
    End Function

End Module
End Namespace
