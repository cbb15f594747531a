' Keeps the local database in step with the Access files beside the program and stores small
' config values in a CONFIG table. Each CompareHashOf* function hashes one source file and
' compares it with a hash loaded by GetAllConfig. On a change it imports the data, either in this
' process through GBasisData or through a 32-bit copy of the executable. It then stores the new
' hash with WriteConfig, so the import reruns only when the file changes. RefreshDataFromAccess
' runs the three data checks, and all of these functions share the module-level NewHash and
' G_Hash* variables.
Imports System.Data.OleDb
Imports System.IO
Imports DevExpress.XtraBars
Imports WelneVio.Forms
Imports CyveDex

Namespace Modules
Module InitializeApplication

    ''' <summary>
    ''' prüft die Aktualität der Daten aus Access
    ''' </summary>
    ''' <returns>ergebnis</returns>
    Friend Function CompareHashOfData() As Boolean

        ' Any runtime error jumps to ErrorLabel and the function returns whatever result it holds
        ' at that point. The result only becomes True at the very end, so an error returns False.
        On Error GoTo ErrorLabel

        ' False is also the result when the file is missing, because the code then reaches the
        ' Exit Function after the If block.
        CompareHashOfData = False

        ' Datenbank überprüfen

        Dim strDBPathType As String
        'wir vergleichen immer gegen die MIDETRA-Miner-Data
        strDBPathType = Replace(GDatatablePath, "Type", "Data", 1, -1, CompareMethod.Binary)

        If CyveDex.SWBLIOFuncs.FileExists(strDBPathType) Then

            ' NewHash is shared by all CompareHashOf* functions, and each call overwrites it. Its
            ' value is only meaningful until the next check runs.
            NewHash = Md5FileHash(strDBPathType)

            If NewHash <> G_HashData Then
                ' IntPtr.Size = 8 means this process is 64-bit. With a 64-bit process and a
                ' non-64-bit Office, the import runs in a separate executable; otherwise
                ' GBasisData imports directly. VB's And evaluates both operands.
                If Not Helper.IsOffice64Bit() And IntPtr.Size = 8 Then
                    'Besonder MSGRAPH Buisnes Modul---> bei BASIS von MIcrosoft abhängig
                    Dim pId As System.Diagnostics.Process = Nothing

                    ' The x86 path that mirrors the x64 folder is tried first, then
                    ' MIDETRA-Miner32.exe beside this exe. If neither exists, or its import fails,
                    ' the old hash stays and the check fails, as after a failed import here.
                    If CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86")) Then
                        ' The file path and the result of DoThat are each wrapped in double
                        ' quotes, so a path with spaces stays one argument to the child process.
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    ElseIf CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe")) Then
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    End If

                    If pId IsNot Nothing Then
                        ' The loop blocks this thread until the child exits and calls
                        ' ShowSplashScreen on every pass.
                        Do While Not pId.HasExited
                            G_RE.ShowSplashScreen("Prüfung", "Daten werden auf Aktualität geprüft", False)
                        Loop
                    End If
                    ' Only exit code 0 counts as success. On any other outcome the function
                    ' returns before storing the hash, so the next start tries the import again.
                    If pId Is Nothing OrElse pId.ExitCode <> 0 Then Exit Function

                Else
                    GBasisData.ImportDatenAccessToDb(strDBPathType, DoThat("hWiu65x!5uZu)6$_8"))
                End If

                ' The hash is taken over only after a successful import. Storing it earlier would
                ' suppress the retry after a failed import.
                G_HashData = NewHash


                ' The caption "-/-" on the main form's KURS_Datenpool item is reset whenever new
                ' data has been imported.
                RibbonMainForm1.GetMainForm().KURS_Datenpool.Caption = "-/-"

                ' The hash is persisted so that GetAllConfig can reload it on the next start.
                ' GetAllConfig has to run before these checks, or an unchanged file is imported
                ' again.
                WriteConfig("G_HashData", NewHash)

                CompareHashOfData = True

            Else
                ' An unchanged hash means no import, and the check still succeeds.
                CompareHashOfData = True
            End If

            Exit Function

        End If

        Exit Function


' Errors here end silently with False. CompareHashOfExt shows the error text instead.
ErrorLabel:

        Exit Function


    End Function

    ''' <summary>
    ''' prüft die Aktualität der Daten aus Access
    ''' </summary>
    ''' <returns>ergebnis</returns>
    Friend Function CompareHashOfExt() As Boolean

        On Error GoTo ErrorLabel

        ' The Ext check follows the same steps as CompareHashOfData, using G_HashExt and config
        ' key "G_HashExt".
        CompareHashOfExt = False


        Dim strDBPathType As String
        'wir vergleichen immer gegen die MIDETRA-Miner-Ext
        strDBPathType = Replace(GDatatablePath, "Type", "Ext", 1, -1, CompareMethod.Binary)

        If CyveDex.SWBLIOFuncs.FileExists(strDBPathType) Then

            NewHash = Md5FileHash(strDBPathType)

            ' A hash that differs from the stored one, or no stored hash at all, triggers an
            ' import.
            If NewHash <> G_HashExt Then

                If Not Helper.IsOffice64Bit() And IntPtr.Size = 8 Then
                    'Besonder MSGRAPH Buisnes Modul---> bei BASIS von MIcrosoft abhängig
                    Dim pId As System.Diagnostics.Process = Nothing

                    If CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86")) Then
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    ElseIf CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe")) Then
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    End If

                    If pId IsNot Nothing Then
                        Do While Not pId.HasExited
                            G_RE.ShowSplashScreen("Prüfung", "Daten werden auf Aktualität geprüft", False)
                        Loop
                    End If
                    If pId Is Nothing OrElse pId.ExitCode <> 0 Then Exit Function

                Else
                    GBasisData.ImportDatenAccessToDb(strDBPathType, DoThat("hWiu65x!5uZu)6$_8"))
                End If


                G_HashExt = NewHash

                RibbonMainForm1.GetMainForm().KURS_Datenpool.Caption = "-/-"

                WriteConfig("G_HashExt", NewHash)

                CompareHashOfExt = True

            Else
                CompareHashOfExt = True
            End If

            Exit Function

        End If

        Exit Function


ErrorLabel:

        ' Unlike the other checks, this one shows the error description to the user before
        ' returning False.
        MsgBox(Err.Description)
        Exit Function


    End Function
    ''' <summary>
    ''' prüft die Aktualität der Daten aus Access
    ''' </summary>
    ''' <returns>ergebnis</returns>
    Friend Function CompareHashOfIndiv() As Boolean

        On Error GoTo ErrorLabel

        ' The Indiv check follows the same pattern with G_HashIndiv. Both the changed and the
        ' unchanged path converge on the single True at the end.
        CompareHashOfIndiv = False

        Dim strDBPathType As String
        'wir vergleichen immer gegen die MIDETRA-Miner-Individ
        strDBPathType = Replace(GDatatablePath, "Type", "Indiv", 1, -1, CompareMethod.Binary)

        If CyveDex.SWBLIOFuncs.FileExists(strDBPathType) Then

            NewHash = Md5FileHash(strDBPathType)

            If NewHash <> G_HashIndiv Then

                If Not Helper.IsOffice64Bit() And IntPtr.Size = 8 Then
                    'Besonder MSGRAPH Buisnes Modul---> bei BASIS von MIcrosoft abhängig
                    Dim pId As System.Diagnostics.Process = Nothing

                    If CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86")) Then
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("x64", "x86"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    ElseIf CyveDex.SWBLIOFuncs.FileExists(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe")) Then
                        pId = System.Diagnostics.Process.Start(System.Windows.Forms.Application.ExecutablePath.Replace("MIDETRA-Miner.exe", "MIDETRA-Miner32.exe"), """" & strDBPathType & """" & " " & """" & DoThat("hWiu65x!5uZu)6$_8") & """")
                    End If

                    If pId IsNot Nothing Then
                        Do While Not pId.HasExited
                            G_RE.ShowSplashScreen("Prüfung", "Daten werden auf Aktualität geprüft", False)
                        Loop
                    End If
                    If pId Is Nothing OrElse pId.ExitCode <> 0 Then Exit Function

                Else
                    GBasisData.ImportDatenAccessToDb(strDBPathType, DoThat("hWiu65x!5uZu)6$_8"))
                End If

                G_HashIndiv = NewHash

                RibbonMainForm1.GetMainForm().KURS_Datenpool.Caption = "-/-"

                WriteConfig("G_HashIndiv", NewHash)


            End If

            ' True is reached after a successful import and also when nothing changed. An import
            ' failure leaves through the Exit Function inside the If instead.
            CompareHashOfIndiv = True


            Exit Function

        End If

        Exit Function


' The error path has no body, so an error returns False without a message.
ErrorLabel:


    End Function
    ''' <summary>
    ''' prüft die Aktualität der Create-Statements
    ''' </summary>
    ''' <returns>ergebnis</returns>
    Friend Function CompareHashOfCreate() As Boolean

        On Error GoTo ErrorLabel

        CompareHashOfCreate = False

        Dim strDBPathType As String
        ' The create statements are read from the statement folder rather than from the Access
        ' path used by the other checks.
        strDBPathType = Path.Combine(m_CfgStatementPath, "CreateStatements.txt")

        If CyveDex.SWBLIOFuncs.FileExists(strDBPathType) Then

            NewHash = Md5FileHash(strDBPathType)

            If NewHash <> G_HashCreate Then
                ' A changed statement file makes GBasisData run the table create statements again
                ' before the new hash is stored.
                GBasisData.ExecuteTableCreateStatements()

                G_HashCreate = NewHash

                RibbonMainForm1.GetMainForm().KURS_Datenpool.Caption = "-/-"

                WriteConfig("G_HashCreate", NewHash)
            End If

            CompareHashOfCreate = True


            Exit Function

        End If

        Exit Function


' An error during the create statements returns False, and the old hash stays, so they rerun next
' time.
ErrorLabel:


    End Function
    ''' <summary>
    ''' sucht nach Configeinträge in der Datenbank und lädt sie
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub GetAllConfig()
        Dim dt As DataTable = New DataTable

        Try

            ' The final True argument is passed through to ExecuteQueryReader unchanged. Disposing
            ' the reader closes it once the rows are copied into dt.
            Using rs As IDataReader = GBasisData.ExecuteQueryReader("SELECT * FROM CONFIG", "", "", False, False, True)
                ' No reader means no config, so the G_Hash* variables keep their current values.
                If IsNothing(rs) Then Exit Sub


                dt.Load(rs)

                Dim value As String
                Dim configentry As String
                Dim id As String

                For Each row As DataRow In dt.Rows
                    id = row("ID")
                    configentry = row("ConfigEntry")
                    value = row("value")

                    ' Only the four hash entries are recognised, and any other ConfigEntry row is
                    ' ignored. With duplicate rows the last one read wins.
                    Select Case configentry

                        Case "G_HashData"
                            G_HashData = value
                        Case "G_HashExt"
                            G_HashExt = value
                        Case "G_HashIndiv"
                            G_HashIndiv = value
                        Case "G_HashCreate"
                            G_HashCreate = value
                    End Select

                Next
            End Using

            Exit Sub

        Catch ex As Exception

            ' Any exception is only logged, and hashes already assigned from earlier rows stay
            ' set.
            AddLog("Config konnte nicht gespeichert werden", False)

            Exit Sub
        End Try


    End Sub
    'Liest einen Datensatz aus und gibt ein Array von Strings zurück.
    Public Function ReadSingleRow(ByVal [record] As IDataRecord) As String()
        ' The array has FieldCount slots, indexed 0 to FieldCount - 1. A record with no fields
        ' gives an empty array.
        Dim result([record].FieldCount - 1) As String
        'FieldCountist die Anzahl der Felder im IDataRecord
        For i As Integer = 0 To [record].FieldCount - 1
            ' Each field is converted to String by VB's implicit conversion from Object.
            result(i) = [record](i)
        Next i

        Return result
    End Function
    ''' <summary>
    ''' holt die Daten aus Access
    ''' </summary>
    ''' <returns>ergebnis</returns>
    ''' <remarks>A result.</remarks>
    Public Function RefreshDataFromAccess() As Boolean

        RefreshDataFromAccess = False
        On Error GoTo ErrorLabel


        ' VB's And does not short-circuit, so all three checks run, and each file is imported,
        ' even if an earlier check fails. The result is True only when all three return True.
        If CompareHashOfData() And CompareHashOfExt() And CompareHashOfIndiv() Then

            RefreshDataFromAccess = True

            Exit Function
        End If


        ' The splash screen is closed first so that the error box is not hidden behind it.
        G_RE.CloseSplashScreen()

        CyveDex.BRATELIODialogs.ErrMsgBox(
            "Die Dateien " _
            & Environment.NewLine _
            & "MIDETRA-Miner-Data.mdb" _
            & Environment.NewLine _
            & "MIDETRA-Miner-Indiv.mdb" _
            & Environment.NewLine _
            & "MIDETRA-Miner-Ext.mdb" _
            & Environment.NewLine _
            & "existieren nicht." _
            & Environment.NewLine _
            & "Anwendung kann nicht gestartet werden",
            "Fehlende Dateien", True)

' A runtime error lands here and returns False without a message.
ErrorLabel:

    End Function
    ''' <summary>
    ''' speichert oder ändert Config eintrag in der Datenbank
    ''' </summary>
    ''' <param name="sConfigEntry"></param>
    ''' <param name="sConfigValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function WriteConfig(ByVal sConfigEntry As String, ByVal sConfigValue As String) As Boolean
        On Error GoTo ErrorLabel

        Dim command As IDbCommand = GBasisData.LConnection.CreateCommand()
        Dim rs As IDataReader
        Dim iCount As Integer = 0
        ' In SQL mode the table lies in the user's schema, where GetAllConfig reads it.
        Dim configTable As String = If(TypeOf GBasisData Is Daten.SQL, "[" & CType(GBasisData, Daten.SQL).lSchema & "].CONFIG", "CONFIG")

        WriteConfig = False

        On Error GoTo ErrorLabel

        ''prüfen ob Eintrag existiert
        command.CommandText = "Select * FROM " & configTable & " Where [ConfigENtry] = '" & Replace(sConfigEntry, "'", "''") & "'"
        rs = command.ExecuteReader()
        ' The matching rows are only counted, which decides between INSERT and UPDATE.
        While rs.Read()
            iCount = iCount + 1
        End While
        rs.Close()

        ' Zero matches inserts a new entry and exactly one updates it. Two or more go to the error
        ' path, which logs the failure and returns False without writing.
        If iCount = 0 Then
            'Einfügen
            command.CommandText = "INSERT INTO " & configTable & " ([ConfigEntry], [value]) values ('" & Replace(sConfigEntry, "'", "''") & "' , '" & Replace(sConfigValue, "'", "''") & "')"
        ElseIf iCount = 1 Then
            'Update
            command.CommandText = "UPDATE " & configTable & " Set [value] = '" & Replace(sConfigValue, "'", "''") & "' Where [ConfigENtry] = '" & Replace(sConfigEntry, "'", "''") & "'"
        Else
            GoTo ErrorLabel
        End If
        command.ExecuteNonQuery()

        WriteConfig = True

ExitLabel:
        ' Both the success and the error path pass through here, so the reader reference is
        ' cleared either way.
        rs = Nothing
        Exit Function

ErrorLabel:
        AddLog("Config konnte nicht gespeichert werden", False)

        GoTo ExitLabel

    End Function

End Module
End Namespace
