''' <summary>
''' Holds process-wide settings that the dialog and logging modules read directly: program names and
''' version, paths, database connection values and the scheduler flag. BRATELIOInit should run
''' before those helpers, because titles and the log file name are built from the names it sets. It
''' can also replace the default logger. A processor performance counter feeds G_CPU.
''' </summary>
Public Module BRATELIOGlobals
  '
  Public G_QuickLogFilename As String = ""

  '
  ' Programmname, Version
  Public G_ProgramNameLong As String
  Public G_ProgramNameShort As String
  Public G_ProgramVersion As String
  Public G_ProgramInternalVersion As Long = 0
  '
  ' Allgemeine Pfade
  Public G_LogPfad As String
  Public G_Temppfad As String
  Public G_Keypfad As String
  Public G_Passwortpfad As String
  Public G_LogEnabled As Boolean
  '
  ' CSV Delimiter
  Public G_CSVSeparator As String = ";"
  '
  ' Datenbank Globals
  Public G_DBType As Integer = 0 ' 1 = Anywhere, 2 = MSSQL, 3 MySql
  Public G_DBConnectionString As String
  Public G_DBCursorlocation As Integer = 3 ' ADODB.CursorLocationEnum.adUseClient
  Public G_DBUser As String
  Public G_DBUserPasswort As String
  Public G_CPU As Double = 1
  Public G_StartedByScheduler As Boolean = False
  Public Const GC_DBType_Unknown As Integer = 0
  Public Const GC_DBType_SQL_Anywhere As Integer = 1
  Public Const GC_DBType_SQL_Server As Integer = 2
  Public Const GC_DBType_MySQL As Integer = 3
  Public Const GC_DBType_Access As Integer = 4
  Public Const GC_DBType_Oracle As Integer = 5

  ''' <summary>
  ''' Declared without As, so the counter is typed Object and NextValue is called late-bound. It is
  ''' created when the module first initializes.
  ''' </summary>
  Private L_CpuCounter = New System.Diagnostics.PerformanceCounter("Processor", "% Processor Time", "_Total")

  Public Sub BRATELIOInit(prgNameLong As String,
                      prgNameShort As String,
                      prgVersion As String,
                      prgInternalVersion As Integer,
                      Optional ByRef debugobject As SWBLCDebug = Nothing)

    G_ProgramNameLong = prgNameLong
    G_ProgramNameShort = prgNameShort
    G_ProgramVersion = prgVersion
    G_ProgramInternalVersion = prgInternalVersion

    ' Passing Nothing keeps the existing logger in G_Debug.
    If debugobject IsNot Nothing Then
      G_Debug = debugobject
    End If

    ' The first NextValue on a rate counter returns 0, so this call primes the counter and later
    ' readings become meaningful.
    GetCurrentCpuUsage()
  End Sub




  Public Function IsTestUser() As Boolean
    Dim b = False

    Dim sUser As String
    sUser = LCase(BRATELIOEnvironment.GetUserName)

    Select Case sUser

      ' The user name is lowercased first, so this match ignores case.
      Case "alex", "amaier", "bert", "bschulz", "chris", "cvogel", "ekoch"
        b = True
    End Select

    Return b
  End Function
  '------------------------------------------------------------------------------------------------------
  ' Diverse Globals
  '------------------------------------------------------------------------------------------------------

  Public Function GetCurrentCpuUsage() As Double
    ' The reading is also stored in G_CPU, so other code can use the last value without querying
    ' the counter.
    G_CPU = L_CpuCounter.NextValue()
    Return G_CPU
  End Function
  '------------------------------------------------------------------------------------------------------

End Module
