' Main ribbon window of the application. On load it requires the SQL statement folder, picks a SQL
' Server or local database backend, refreshes the data and shows the name of the imported pool.
' The import button unpacks a chosen .gz pool into a per-user .mdb, imports it either in this
' process or through a 32-bit build of the program, runs a fixed series of decrypted SQL scripts,
' and then deletes the .mdb. Escape and window activation set flags on the shared G_RE.m_HelpClass
' object.
Imports WelneVio.Daten
Imports WelneVio.Modules
Imports System.IO.File
Imports CyveDex.BRATELIODialogs
Imports CyveDex.BRATELIOMisc
Imports CyveDex.BRATELIOExcel
Imports CyveDex.SWBLIOFuncs
Imports CyveDex.SWBLSQLAcc
Imports CyveDex.BRATELIOWordIface
Imports CyveDex.BRATELIOString
Imports System.IO
Imports DevExpress.XtraEditors
Imports System.Security.Cryptography
Imports System.Text

Namespace Forms
Public Class RibbonMainForm1
    ''' <summary>
    ''' Holds the single instance; it stays Nothing until the first constructor call stores it.
    ''' </summary>
    Private Shared _currentForm As RibbonMainForm1
    ''' <summary>
    ''' Once an instance exists, every later call returns that same instance, because the
    ''' constructor saves itself in _currentForm.
    ''' </summary>
    Public Shared Function GetMainForm() As RibbonMainForm1
        If Not IsNothing(_currentForm) Then
            Return _currentForm
        Else
            Return New RibbonMainForm1()
        End If
    End Function

    ''' <summary>
    ''' The constructor is private, so instances come only from GetMainForm. KeyPreview lets the
    ''' form see key presses before the focused control, so Escape reaches the KeyDown handler.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
        _currentForm = Me
        KeyPreview = True
    End Sub


    Private Sub BtnOpenKURS_Datapool_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenKURS_Datapool.ItemClick
        Dim KursDaten As String
        Dim decryptText As String
        OpenFileDialog1.Filter = "KURS-Daten|*.gz"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Title = "KURS-Daten"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            KursDaten = OpenFileDialog1.FileName
            G_RE.ShowSplashScreen("KURS-Datenpool", "Der gewählte Datenpool wird importiert", False)
            ' The user name in the file name keeps pools of different Windows users apart in the
            ' shared startup folder.
            Dim TargetDb As String = Application.StartupPath & "\KURS_Datenpool-" & Environment.UserName & ".mdb"
            DecompressFile(KursDaten, TargetDb)
            ' This branch runs when the process is 64-bit and Office is not, so the import is
            ' handed to a 32-bit executable. The import scripts below run only after that process
            ' has ended.
            If Helper.IsOffice64Bit = False And IntPtr.Size = 8 Then
                Dim myProc As Process = Nothing
                ' The 32-bit build is looked for first as MIDETRA-Miner32.exe beside this executable,
                ' then in the matching x86 folder when this one runs from an x64 folder.
                If FileExists(Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe")) Then
                    ' Both arguments are wrapped in double quotes: first the .mdb path, then the
                    ' result of DoThat.
                    myProc = Process.Start(Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe"), """" & TargetDb & """" & " " & """" & DoThat("<ACCESS_DB_PASSWORD>") & """")
                ElseIf InStr(Application.ExecutablePath, "x64") > 0 And FileExists(Application.ExecutablePath.Replace("x64", "x86")) Then
                    myProc = Process.Start(Application.ExecutablePath.Replace("x64", "x86"), """" & TargetDb & """" & " " & """" & DoThat("<ACCESS_DB_PASSWORD>") & """")
                Else
                    MsgBox("ERROR, Keine 32 Bit App vorhanden!")
                End If

                ' Escape sets this flag in KeyDown. It is checked only once, before waiting, and
                ' Close releases only the handle to the 32-bit process. The flag is reset for the
                ' next import, the wait window closed and the unpacked pool deleted.
                If G_RE.m_HelpClass.m_CancelAction Then
                    If Not IsNothing(myProc) Then myProc.Close()
                    G_RE.m_HelpClass.m_CancelAction = False
                    G_RE.CloseSplashScreen()
                    MyKill(TargetDb)
                    Exit Sub
                End If
                
                ' Polls HasExited until the 32-bit process ends, so the object scripts below do
                ' not run before its import is finished.
                If Not IsNothing(myProc) Then
                    Do Until myProc.HasExited
                    Loop
                End If

            Else
                ' The path is built exactly as TargetDb was, so the in-process import reads the
                ' file unpacked above.
                GBasisData.ImportDatenAccessToDb(Application.StartupPath & "\KURS_Datenpool-" & Environment.UserName & ".mdb", DoThat("<ACCESS_DB_PASSWORD>"))
            End If
            G_RE.UpdateSplashScreen("Bitte warten, Kursobjekte werden erzeugt", False)
            ' Every script file comes from m_CfgStatementPath, which Load set, and is decrypted
            ' with Helper.Decrypt before it runs.
            decryptText = Helper.Decrypt(New StreamReader(IO.Path.Combine(m_CfgStatementPath, "Query_a_KURS_Objekte_Erzeugen_Person.txt"), System.Text.Encoding.UTF8).ReadToEnd)
            GBasisData.ExecuteCommandNonQuery(decryptText, "", "", True, False, True)
            ' This caption is the value BtnReports_ItemClick tests, so after an import, report
            ' selection becomes available.
            KURS_Datenpool.Caption = GBasisData.DatenpoolGetName("S_KURS_Imports")
            GBasisData.SetVonAndBis("S_KURS_Imports")
            GBasisData.ExecuteCreateStatements(Nothing, 0)

            G_RE.UpdateSplashScreen("Bitte warten, korrigiere IIB-Fehler", False)
            Threading.Thread.Sleep(25)
            CreateOSPElementDoku()
            Helper.GetLetzterOSPKursImport()
            G_RE.UpdateSplashScreen("Bitte warten, erzeuge Process-Plus-Doku", False)
            Threading.Thread.Sleep(25)
            ' Each target table is emptied right before its script runs, so its rows come only
            ' from this import.
            GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_ProcessPlus", "", "", True, False, True)
            decryptText = Helper.Decrypt(New StreamReader(IO.Path.Combine(m_CfgStatementPath, "Query_a_ProcessPlusErzeugen.txt"), System.Text.Encoding.UTF8).ReadToEnd)
            GBasisData.ExecuteCommandNonQuery(decryptText, "", "", True, False, True)
            G_RE.UpdateSplashScreen("Bitte warten, erzeuge Berechtigungsdoku", False)
            Threading.Thread.Sleep(25)
            GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE [dbo].T_Berechtigungen", "", "", True, False, True)
            G_RE.UpdateSplashScreen("Bitte warten, erzeuge Berechtigungsdoku", False)
            Dim sr As New StreamReader(IO.Path.Combine(m_CfgStatementPath, "Query_a_BerechtigungenErzeugen.txt"), System.Text.Encoding.UTF8)
            G_RE.UpdateSplashScreen("Bitte warten, erzeuge Berechtigungsdoku", False)
            decryptText = Helper.Decrypt(sr.ReadToEnd)
            GBasisData.ExecuteCommandNonQuery(decryptText, "", "", True, False, True)
            G_RE.UpdateSplashScreen("Bitte warten, erzeuge Berechtigungsdoku", False)
            GBasisData.ExecuteCommandNonQuery("TRUNCATE TABLE S_MA_TYP", "", "", True, False, True)
            decryptText = Helper.Decrypt(New StreamReader(IO.Path.Combine(m_CfgStatementPath, "Query_a_SVZ_MAT.txt"), System.Text.Encoding.UTF8).ReadToEnd)
            GBasisData.ExecuteCommandNonQuery(decryptText, "", "", True, False, True)
            ' The unpacked pool is removed only after all scripts have run.
            MyKill(Application.StartupPath & "\KURS_Datenpool-" & Environment.UserName & ".mdb")
            G_RE.CloseSplashScreen()
        End If
    End Sub

    Private Sub BtnReports_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnReports.ItemClick
        Try
            ' A caption of "-/-" is taken to mean that no pool has been imported.
            If KURS_Datenpool.Caption <> "-/-" Then
                ' Other forms are closed before this window becomes an MDI container, and the
                ' report selection then opens maximized inside it.
                CloseOtherForms()
                Me.IsMdiContainer = True
                G_RE.OpenSelectReport(Me, False, FormWindowState.Maximized)
            Else
                MessageBox.Show("Es wurde kein KURS Datenpool importiert")
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub RibbonMainForm1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        bbiRACF.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        RibbonPageGroup3.Visible = False

        ' Without the statement folder no import script can be read, so End stops the application
        ' at once.
        If PathExists(G_RootPath & "\SQL_Statements") Then
            m_CfgStatementPath = G_RootPath & "\SQL_Statements"
        Else
            ErrMsgBox("Der Pfad '" & G_RootPath & "\SQL_Statements' existiert nicht, die Anwendung wird beendet!", Nothing, True)
            End
        End If
        staticCopyright.Caption = Chr(169) & "2007 - " & Year(Now) & " Valdatec"
        ' The file name comes from the BasisData setting, with ~USER~ replaced by GUserName,
        ' inside GuserLocalDb.
        Dim m_sLocalDB As String = Path.Combine(GuserLocalDb, My.Settings.BasisData.Replace("~USER~", GUserName))


        G_RE.ShowSplashScreen("Vorbereitung", "Daten werden auf Aktualität geprüft", False)
        If GUseSql Then
            GBasisData = New SQL("IKSM-" & GUserName, GConnString, False)
        Else
            Dim CreateNewDatabase As Boolean
            ' A missing local file means a new database is created. The DeleteOldDatabase entry is
            ' written to the current user's VB program settings, and the pool caption is cleared.
            If Not FileExists(m_sLocalDB) Then
                CreateNewDatabase = True
                SaveSetting("Valdatec", "IKSM", "DeleteOldDatabase", "true")

                KURS_Datenpool.Caption = ""
            Else
                CreateNewDatabase = False
            End If

            GBasisData = New LocalDb(m_sLocalDB, CreateNewDatabase, "IKSM-" & GUserName)
        End If
        ' These flags are checked right after the backend is built. Exit Sub keeps the rest of
        ' Load from running on a closing form.
        If CloseApp Then
            Application.Exit()
            Me.Close()
            Exit Sub
        End If
        If restartApp Then
            Application.Restart()
            Me.Close()
            Exit Sub
        End If

        If IsNothing(GBasisData) Then
            MsgBox("Die Datenbank konnte nicht angelegt oder gefunden werden." & vbNewLine & _
                   "Bitte wenden Sie sich an Ihren Admninistrator", vbCritical, "Datenbank")
            Application.Exit()
            Me.Close()
            Exit Sub
        End If

        ' Reports use the same backend object as the data functions.
        GBasisDataReport = GBasisData

        ' The order is: read the configuration, compare the create-script hashes, then refresh the
        ' data from Access.
        InitializeApplication.GetAllConfig()
        InitializeApplication.CompareHashOfCreate()

        If Not InitializeApplication.RefreshDataFromAccess() Then Me.Close()
        G_RE.CloseSplashScreen()
        Me.BringToFront()

        ' Errors while reading the pool name are ignored, and the caption keeps its earlier value.
        Try
            KURS_Datenpool.Caption = GBasisData.DatenpoolGetName("S_KURS_Imports")
            GBasisData.SetVonAndBis("S_KURS_Imports")
        Catch ex As Exception

        End Try

        Me.Text = "MIDETRA-Miner V4.0 Alpha 1 (Build: " & 2L & ")"

    End Sub
    Public Sub CloseOtherForms()
        ' The loop counts down because closing a form removes it from OpenForms, which would shift
        ' the indices of a forward loop. Forms whose Name contains "RibbonMainForm1" stay open.
        For intLauf = Application.OpenForms.Count - 1 To 0 Step -1
            If Application.OpenForms(intLauf).Name.Contains("RibbonMainForm1") = False Then Application.OpenForms(intLauf).Close()
        Next
    End Sub

    Private Sub RibbonMainForm1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' The import reads this flag only once, just before it waits for the 32-bit process.
            G_RE.m_HelpClass.m_CancelAction = True
        End If
    End Sub

    Private Sub RibbonMainForm1_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        ' toFront is False while this window is inactive and True again when it is activated.
        G_RE.m_HelpClass.toFront = False
    End Sub

    Private Sub RibbonMainForm1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        G_RE.m_HelpClass.toFront = True
    End Sub
End Class
End Namespace
