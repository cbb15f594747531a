' Starts the application by initialising the shared libraries and translation, working out the
' root folder and reading Config.cfg from it into the global settings (G_RootPath, GUseSql,
' GConnString, GuserLocalDb, logCls) that the rest of the program uses. When Config.cfg is absent
' it can write a template, and then it returns without starting anything. With command-line
' arguments it opens the configured database, either the SQL server or a LocalDB file, and runs an
' import. Without arguments it shows the main ribbon form. Each of these paths first checks the
' database settings and returns after an error message if they are empty.
Imports CyveDex
Imports WelneVio.Modules

Module Programm

    ''' <summary>
    ''' Applikation Starten - Main Funktion; Programmeinstiegspunkt
    ''' </summary>
    <STAThread>
    Sub Main()
        BRATELIOGlobals.BRATELIOInit("MIDETRA-Miner", "IKSM", "", 1, Nothing)
        ' Translation files are looked up relative to the folder of the running assembly, not the
        ' working directory.
        Dim p As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        BRATELIOTranslation.InitTranslation(p, "Libs", Nothing, "Libs")
        Dim Config As New SWBLCCfgReader(System.Text.Encoding.UTF8)
        ' A MIDETRA-Miner.pdb beside the executable is taken as the sign of a build-output folder,
        ' so the root is five folders higher, where Config.cfg and the other data files are
        ' expected; otherwise the root is the startup folder itself.
        If SWBLIOFuncs.FileExists(Application.StartupPath & "\MIDETRA-Miner.pdb") Then
            G_RootPath = Application.StartupPath & "\..\..\..\..\.."
        Else
            G_RootPath = Application.StartupPath
        End If

        If SWBLIOFuncs.FileExists(System.IO.Path.Combine(G_RootPath, "Config.cfg")) = False Then
            If BRATELIODialogs.QuestionMsgBox("Die Konfigurationsdatei unter " & G_RootPath & " konnte nicht gefunden werden. Soll eine CFG erzeugt werden?", MsgBoxStyle.YesNo, "", MsgBoxResult.Yes) = MsgBoxResult.Yes Then
                ' The template holds server and path placeholders that must be edited. In both
                ' outcomes below, Main then reaches its end without starting the application, and
                ' declining the question ends it with no message.
                Dim newCfg As New SWBLCCfgReader(CType(Nothing, System.Text.Encoding))
                newCfg.SetEntry("Database", "UseSQL", "True")
                newCfg.SetEntry("Database", "SQLConnectionString", "Server=SERVERNAME\SQLEXPRESS;Database=MIDETRA-Miner;Trusted_Connection=True;")
                newCfg.SetEntry("Database", "LocalDBPath", "C:\Temp\MIDETRA-Miner\")
                newCfg.SetEntry("LOG", "LogPath", "C:\Temp\MIDETRA-Miner\")
                newCfg.WriteCFG(System.IO.Path.Combine(G_RootPath, "Config.cfg"))
                ' Existence is checked again so the user learns whether the write succeeded, which
                ' fails for example without write rights in the root folder.
                If SWBLIOFuncs.FileExists(System.IO.Path.Combine(G_RootPath, "Config.cfg")) = False Then
                    BRATELIODialogs.InfoBox("Die Datei '" & G_RootPath & "\Config.cfg' konnte nicht erzeugt werden, Sie haben vermutlich keine Schreibrechte. Der MIDETRA-Miner wird nun geschlossen.", "", True, False)
                Else
                    BRATELIODialogs.InfoBox("Die Datei '" & G_RootPath & "\Config.cfg' wurde erzeugt. Der MIDETRA-Miner wird nun geschlossen. Bitte editieren Sie die Werte in der CFG, damit der MIDETRA-Miner Zugriff auf ein Datenbanksystem hat.", "", True, False)
                End If
            End If
        Else

            'Config laden
            Config.GetCFG(System.IO.Path.Combine(G_RootPath, "Config.cfg"), False)
            GDatatablePath = System.IO.Path.Combine(G_RootPath, "MIDETRA-Miner-Type.mdb")

            G_RE.Init(G_RootPath, "ReportMenü.txt")

            ' UseSQL must hold text that CBool accepts, such as True or False; it decides between
            ' the SQL server and the LocalDB file in both branches below.
            GUseSql = CBool(Config.GetValue("UseSQL"))
            GConnString = Config.GetValue("SQLConnectionString")
            GuserLocalDb = Config.GetValue("LocalDBPath")

            logCls = New Logger(Config.GetValue("LogPath"))

            'Wenn commandline als Daten übergeben werden, dann Import starten
            Dim Args() As String = Environment.GetCommandLineArgs()
            ' Any argument starts the import instead of the main window. Args(0) is the program
            ' path, so Args(1) and Args(2), when given, are handed to ImportDatenAccessToDb.
            If Args.Count > 1 Then
                Dim db As Daten.LocalDb
                ' The tables of a new database are created from the statement files, as at the start.
                m_CfgStatementPath = G_RootPath & "\SQL_Statements"
                If GUseSql = True Then
                    If GConnString = "" Then
                        BRATELIODialogs.ErrMsgBox("Bitte erfassen Sie in der Konfigurationsdatei einen Connectionstring", Nothing, True)
                        Return
                    End If
                    db = New Daten.SQL("IKSM-" & Environment.UserName, GConnString, False)
                Else
                    If GuserLocalDb = "" Then
                        BRATELIODialogs.ErrMsgBox("Bitte erfassen Sie in der Konfigurationsdatei einen Pfad für LocalDB", Nothing, True)
                        Return
                    End If
                    If SWBLIOFuncs.PathExists(GuserLocalDb) = False Then
                        BRATELIODialogs.ErrMsgBox("Der Pfad '" & GuserLocalDb & "' für die Speicherung einer LocalDB-Datenbank existiert nicht. Bitte erfassen Sie in der Konfigurationsdatei einen gültigen Pfad für LocalDB", Nothing, True)
                        Return
                    End If

                    ' The file name comes from the BasisData setting with its placeholder ~USER~
                    ' replaced by GUserName, so each user can get a separate database file under
                    ' LocalDBPath.
                    Dim sPath As String = System.IO.Path.Combine(GuserLocalDb, My.Settings.BasisData.Replace("~USER~", GUserName))


                    db = New Daten.LocalDb(sPath, False, "IKSM-" & Environment.UserName)
                End If
                db.ImportDatenAccessToDb(Args(1), If(Args.Count > 2, Args(2), ""))
            Else
                ' The interactive start only checks that the settings are non-empty; unlike the
                ' import branch it does not check that the LocalDB folder exists.
                If GUseSql = True Then
                    If GConnString = "" Then
                        BRATELIODialogs.ErrMsgBox("Bitte erfassen Sie in der Konfigurationsdatei einen Connectionstring", Nothing, True)
                        Return
                    End If
                Else
                    If GuserLocalDb = "" Then
                        BRATELIODialogs.ErrMsgBox("Bitte erfassen Sie in der Konfigurationsdatei einen Pfad für LocalDB", Nothing, True)
                        Return
                    End If
                End If

                Dim f As Forms.RibbonMainForm1 = Forms.RibbonMainForm1.GetMainForm

                ' Exceptions that escape the form's message loop are shown with their stack trace,
                ' and Main then returns.
                Try
                    Application.Run(f)
                Catch ex As Exception
                    MsgBox("FEHLER: " & ex.Message & vbCrLf & ex.StackTrace)
                End Try
            End If
        End If

    End Sub




End Module
