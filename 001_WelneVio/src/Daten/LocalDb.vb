' Manages a per-user SQL Server LocalDB database and rewrites Access-style SQL so it runs there.
' The constructor tests the connection and may drop and recreate the database at its .mdf path,
' depending on a registry flag. It then runs the decrypted table script, and
' ExecuteCreateStatements later turns decrypted select files into views. Statements go through
' ExecuteCommandNonQuery or ExecuteQueryReader, which both call ShrinkLogFile and ParseSelect;
' ParseSelect chains the string rewriters further down, several of which find an argument list
' with GetClosingBrac. The date range in G_Von and G_Bis is written into statements as literals,
' so each view keeps the range that was current when it was created.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports WelneVio.Modules
Imports CyveDex
Imports ADODB

Namespace Daten
    ''' <summary>
    ''' Wraps one LocalDB database: creation and deletion, statement execution, bulk insert and
    ''' Access import, plus the Access-to-T-SQL text conversion that every statement passes through.
    ''' </summary>
    Public Class LocalDb
        ''' <summary>
        ''' Shared connection used by CreateDatabase, ExecuteQueryReader, ShrinkLogFile,
        ''' InsertDataTableToSQlTable and the Access import; ExecuteQueryReader closes and reopens
        ''' it on each call.
        ''' </summary>
        Friend LConnection As SqlConnection
        ''' <summary>
        ''' Source for the connections that ExecuteCommandNonQuery and GetSchemaDataTable create per
        ''' call, so changing it redirects those calls without touching LConnection.
        ''' </summary>
        Friend LConnectionString As String

        ''' <summary>
        ''' Path of the transaction log file next to the .mdf; ShrinkLogFile checks this file's
        ''' size.
        ''' </summary>
        Private sLogFile As String
        ''' <summary>
        ''' Database name substituted for {0} in the table create script by
        ''' ExecuteTableCreateStatements.
        ''' </summary>
        Private dbName As String

        ''' <summary>
        ''' Does no setup, so the connection fields and file paths stay Nothing after this overload.
        ''' </summary>
        Public Sub New(
                       ByVal Schema As String,
                       ByVal connection As String,
                       Optional reload As Boolean = False)
        End Sub

        Public Sub New(ByVal sFileName As String, ByVal deleteOldDatabse As Boolean, dbname As String)
            dbName = dbname
            If deleteOldDatabse = False Then
                LConnectionString = String.Format("Data Source=(localdb)\MSSQLLocalDB;Initial Catalog={0};Integrated Security=True;Connect Timeout=900", dbname)
            Else
                LConnectionString = "Data Source=(localdb)\MSSQLLocalDB;Initial Catalog=master;Integrated Security=True;Connect Timeout=900"
            End If
            ' Derives the log file path from the data file, e.g. C:\Data\db.mdf gives
            ' C:\Data\db_log.ldf.
            sLogFile = sFileName.Replace(".mdf", "_log.ldf")
            LConnection = New SqlConnection With {.ConnectionString = LConnectionString}
            ' Overwrites the parameter with the stored setting; a missing setting reads as False.
            deleteOldDatabse = CBool(GetSetting("Valdatec", "IKSM", "DeleteOldDatabase", "False"))

            Try
                ' Opens and closes once only to test the login before any statement runs;
                ' CheckForOldDB runs only when this test succeeds.
                LConnection.Open()
                LConnection.Close()
                CheckForOldDB(dbname, sFileName)
            Catch ex As Exception
                ' Only a login failure while no rebuild is pending prompts the user. Any other
                ' exception falls through to the rebuild step, which still runs if the flag is
                ' set.
                If ex.Message.ToLower.Contains("login failed".ToLower) And deleteOldDatabse = False Then
                    If MsgBox("Sie haben keine ausreichenden Rechte mehr, um auf Ihren Daten zuzugreifen. Möchten Sie einen eine neue, leere Datenbank anlegen (Ja) oder das Programm verlassen (Nein)", MsgBoxStyle.YesNo, "Datenbankzugriff") = MsgBoxResult.Yes Then
                        ' Stores the flag so the next start performs the rebuild. The database and
                        ' its files are dropped now, and restartApp tells the rest of the program
                        ' to start again.
                        SaveSetting("Valdatec", "IKSM", "DeleteOldDatabase", "true")
                        LConnectionString = "Data Source=(localdb)\MSSQLLocalDB;Initial Catalog=master;Integrated Security=True;Connect Timeout=900"
                        deleteOldDatabase(dbname, sFileName)
                        restartApp = True
                        Exit Sub
                    Else
                        ' Declining resets the flag and sets CloseApp so the caller can end the
                        ' program instead of continuing without data access.
                        SaveSetting("Valdatec", "IKSM", "DeleteOldDatabase", "False")
                        CloseApp = True
                        Exit Sub
                    End If
                End If
            End Try
            Try
                ' Rebuild sequence: drop the old database and its files, create an empty one,
                ' clear the flag so this happens only once, then load the tables.
                If deleteOldDatabse Then
                    deleteOldDatabase(dbname, sFileName)
                    CreateDatabase(dbname, sFileName)
                    SaveSetting("Valdatec", "IKSM", "DeleteOldDatabase", "false")
                    ' From here statements target the new database instead of master, with a
                    ' 190-second connect timeout.
                    LConnectionString = String.Format("Data Source=(localdb)\MSSQLLocalDB;Initial Catalog={0};Integrated Security=True;Connect Timeout=190", dbname)
                    ' SqlConnection refuses a new ConnectionString while it is open, and
                    ' CreateDatabase leaves it open, so it is closed first.
                    LConnection.Close()
                    LConnection.ConnectionString = LConnectionString
                    ExecuteTableCreateStatements()
                    ExecuteCommandNonQuery($"ALTER DATABASE [IKSM-{Environment.UserName}] SET RECOVERY SIMPLE")
                End If
            Catch ex As Exception
                ' A failed rebuild is only logged, and the flag may stay set, so the rebuild is
                ' tried again on the next start.
                logCls.WriteLogEntry(0, "DB konnte nicht angelegt werden. - " + ex.Message, ex)
            End Try
        End Sub


        ''' <summary>
        ''' Loads the full table create script, decrypts it and runs it as one statement. Any
        ''' literal braces in the script must be doubled because String.Format fills {0} with
        ''' dbName.
        ''' </summary>
        Public Overridable Sub ExecuteTableCreateStatements()
            Dim myfile As New StreamReader(Path.Combine(m_CfgStatementPath, "CreateStatements.txt"), System.Text.Encoding.UTF8)

            Dim scmd = Decrypt(myfile.ReadToEnd)
            ' replaceChr34 False keeps double quotes in the script instead of turning them into
            ' single quotes.
            ExecuteCommandNonQuery(String.Format(scmd, dbName), replaceChr34:=False)
            myfile.Close()

        End Sub
        ''' <summary>
        ''' Drops a database and then deletes its files at the given .mdf path and the matching
        ''' _log.ldf path. The file deletions sit in Finally, so they run even when a SQL step
        ''' throws.
        ''' </summary>
        Private Sub deleteOldDatabase(ByVal dbname As String, ByVal sfilename As String)
            Dim sCmD As String
            Try
                sCmD = "USE [MASTER]"
                ExecuteCommandNonQuery(String.Format(sCmD, dbname),, replaceChr34:=True, useIKSM_DB:=False)

                ' Returns the database to MULTI_USER so it can be reached in order to end its
                ' sessions and drop it.
                sCmD = "alter database [{0}] set MULTI_USER ;"
                ExecuteCommandNonQuery(String.Format(sCmD, dbname),, replaceChr34:=True, useIKSM_DB:=False)


                ' Builds a single string of "Kill <spid>;" statements for every session attached
                ' to the database except this one, then executes it. DROP DATABASE fails while
                ' other sessions are connected. The script starts with DECLARE, so
                ' ExecuteCommandNonQuery adds no USE step.
                ExecuteCommandNonQuery(String.Format("DECLARE @DatabaseName nvarchar(50)
                                                                SET @DatabaseName = N'{0}'
                                                                DECLARE @SQL varchar(max)
                                                                SELECT @SQL = COALESCE(@SQL,'') + 'Kill ' + Convert(varchar, SPId) + ';'
                                                                FROM MASTER..SysProcesses
                                                                WHERE DBId = DB_ID(@DatabaseName) AND SPId <> @@SPId
                                                                EXEC(@SQL)", dbname), replaceChr34:=True, useIKSM_DB:=False)

                sCmD = "DROP DATABASE IF EXISTS [{0}]"
                ExecuteCommandNonQuery(String.Format(sCmD, dbname), replaceChr34:=True, useIKSM_DB:=False)
            Catch ex As Exception
                ' Errors are logged at level 3 and not rethrown, so callers continue even if the
                ' drop failed.
                logCls.WriteLogEntry(3, ex.Message, ex)
            Finally
                If SWBLIOFuncs.FileExists(sfilename) Then
                    File.Delete(sfilename)
                End If
                Dim sLog As String = sfilename.Replace(".mdf", "_log.ldf")
                If SWBLIOFuncs.FileExists(sLog) Then
                    File.Delete(sLog)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Looks for an existing database of the same logical name whose data file is at a
        ''' different path than the current .mdf. If one is found, it is dropped together with its
        ''' files at the old path.
        ''' </summary>
        Private Sub CheckForOldDB(ByVal sDbName As String, ByVal currentFileName As String)
            Dim m_Tab As New DataTable
            Try

                With m_Tab
                    Dim reader As SqlDataReader
                    Dim sCmD As String

                    ' Joins data and log entries of the same database_id, so only databases with
                    ' both file types are found. The name is matched with brackets because
                    ' CreateDatabase gives the data file the logical name [dbname], brackets
                    ' included.
                    sCmD = "SELECT  mdf.physical_name as data_file" &
                         " FROM(Select * FROM sys.master_files WHERE type_desc = 'ROWS' ) mdf Join(SELECT * FROM sys.master_files WHERE type_desc = 'LOG' ) ldf On mdf.database_id = ldf.database_id " &
                         $"where mdf.[name] = '[{sDbName}]' "

                    ' useIKSM_DB False keeps the query on the connection's own catalog;
                    ' ExecuteQueryReader returns Nothing on error, hence the check below.
                    reader = ExecuteQueryReader(sCmD, useIKSM_DB:=False)
                    If reader IsNot Nothing Then
                        .Load(reader)
                        ' Only the first matching row counts; equal paths mean the database
                        ' already belongs to the current file and is kept.
                        If .Rows.Count > 0 AndAlso currentFileName <> .Rows(0)("data_file") Then
                            deleteOldDatabase(sDbName, CStr(.Rows(0)("data_file")))
                        End If
                    End If
                End With

            Catch ex As Exception
                logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
            End Try

        End Sub
        ''' <summary>
        ''' Creates the database with its data file at dbFileName and the logical file name in
        ''' brackets, the form CheckForOldDB searches for. LConnection stays open afterwards. Errors
        ''' are logged and rethrown, so the constructor's outer Catch handles them.
        ''' </summary>
        Public Function CreateDatabase(ByVal dbName As String, ByVal dbFileName As String) As Boolean
            If LConnection.State = ConnectionState.Closed Then LConnection.Open()
            Dim sqlQuery As SqlCommand
            sqlQuery = LConnection.CreateCommand

            sqlQuery.CommandText = String.Format("CREATE Database [{0}] On (Name= N'[{0}]', FileName='{1}')", dbName, dbFileName)
            Try
                sqlQuery.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Runs one statement, or a semicolon list beginning with DROP, on a fresh connection.
        ''' Returns -1 when SQL Server reports a missing object ("Invalid object name"); otherwise
        ''' the result is 0 on success and on most errors, never a row count.
        ''' ExecuteCreateStatements relies on this -1 to queue views for a later retry.
        ''' </summary>
        Friend Overridable Function ExecuteCommandNonQuery(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "",
        Optional replaceChr34 As Boolean = True, Optional isCreate As Boolean = False, Optional useIKSM_DB As Boolean = True) As Integer
            If sCommand.ToLower.StartsWith("/*Function*/".ToLower) = False Then
                ' These two column patterns turn on the replaceOeT rewrite, which replaces
                ' [oe_t].[oe_schl] with the bare oe_schl.
                If sCommand.ToLower.Contains("a_MA_UserOEBasePlanstelleAlle.OE_SCHL, Left([OE_T].[OE_SCHL],3)".ToLower()) Or sCommand.ToLower.Contains("a_MA_UserOEBase.OE_SCHL, Left([OE_T].[OE_SCHL],3)".ToLower()) Then
                    sCommand = ParseSelect(sCommand, von, bis, replaceChr34, replaceOeT:=True)
                Else
                    sCommand = ParseSelect(sCommand, von, bis, replaceChr34)
                End If

            End If
            ShrinkLogFile()

            ' This local connection shadows the field, so each call runs on its own connection
            ' built from the current LConnectionString and the field stays untouched.
            Using LConnection As New SqlConnection With {.ConnectionString = LConnectionString}
                If LConnection.State = ConnectionState.Closed Then LConnection.Open()
                Using sqlQuery As SqlCommand = LConnection.CreateCommand
                    ' Publishes the running command through a shared reference before it executes.
                    G_RE.m_HelpClass.g_currentCommand = sqlQuery
                    ' Switches to the per-user database named after the Windows user unless told
                    ' not to or the text starts with DECLARE. A failing USE is ignored, and the
                    ' statement then runs in the connection's own catalog.
                    If useIKSM_DB AndAlso sCommand.ToLower.StartsWith("declare") = False Then
                        Try
                            sqlQuery.CommandText = "use [IKSM-" & Environment.UserName & "]"

                            sqlQuery.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try
                    End If
                    sqlQuery.CommandTimeout = 900
                    ' A statement starting with DROP is split at every semicolon. The first piece
                    ' runs outside any Try, so its errors reach the caller. Later pieces each have
                    ' their own handler, and a failed piece does not stop the next one.
                    If Left(sCommand, 4).ToLower = "drop" Then
                        Dim sSplit() = Split(sCommand, ";")
                        sqlQuery.CommandText = sSplit(0)
                        ShrinkLogFile()
                        sqlQuery.ExecuteNonQuery()
                        For i As Integer = 1 To UBound(sSplit)
                            If sSplit(i) <> "" Then
                                sqlQuery.CommandText = sSplit(i)
                                Try
                                    ShrinkLogFile()
                                    sqlQuery.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' A missing object, or a select-list grouping error, sets the
                                    ' result to -1. A later successful piece does not reset it, so
                                    ' one such failure anywhere makes the whole call return -1.
                                    If ex.Message.Contains("Invalid object name") Or ex.Message.Contains("is invalid in the select list because") Then
                                        ExecuteCommandNonQuery = -1
                                    Else
                                        ' Unresolved multi-part identifier errors are not logged;
                                        ' every other failure is logged, and each of these sets
                                        ' the result to 0.
                                        If ex.Message.Contains("The multi-part identifier") = False Then
                                            logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)

                                        End If
                                        ExecuteCommandNonQuery = 0
                                    End If
                                End Try
                            End If

                        Next
                    Else
                        ' Single statement: success falls through to the Function's default result
                        ' of 0.
                        sqlQuery.CommandText = sCommand
                        Try
                            ShrinkLogFile()
                            sqlQuery.ExecuteNonQuery()
                            ShrinkLogFile()
                        Catch ex As Exception
                            If ex.Message.Contains("Invalid object name") Then
                                Return -1
                            Else
                                logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                                ' This error occurs when a GROUP BY lists only outer references.
                                ' The statement is retried once with GROUP BY removed and HAVING
                                ' turned into WHERE (see RemoveGroupBy). The retry has no handler,
                                ' so a second failure propagates.
                                If ex.Message.Contains("Each GROUP BY expression must contain at least one column that is not an outer reference.") Then
                                    'Groupbys löschen
                                    sCommand = Text.RegularExpressions.Regex.Replace(RemoveGroupBy(sCommand), "having", "where", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    sqlQuery.CommandText = sCommand
                                    sqlQuery.ExecuteNonQuery()
                                End If
                                Return 0
                            End If
                        End Try
                    End If
                End Using
            End Using
        End Function
        ''' <summary>
        ''' Copies every user table of an Access file into the local database through LConnection.
        ''' It tries without a password first, then with sPw. The cancel flag is checked before each
        ''' table, and a failing table is logged and skipped.
        ''' </summary>
        Public Overridable Sub ImportDatenAccessToDb(ByVal sPathAccess As String, Optional ByVal sPw As String = "")

            G_RE.ShowSplashScreen("Import Daten", "", False)
            Dim AccessConnection As OleDbConnection
            ' The first Open has no password; only if it throws is a second connection built with
            ' the password, and a failure there propagates.
            Try
                AccessConnection = New OleDbConnection With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & sPathAccess & "';"}

                AccessConnection.Open()
            Catch ex As Exception
                Dim vAccessConnection As New OleDbConnection
                vAccessConnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & sPathAccess & "';Jet OLEDB:Database Password=" & sPw & ";"
                AccessConnection = vAccessConnection
                AccessConnection.Open()
            End Try

            Dim m_ImportDbUtils As New ImportDbUtils
            Dim dteStart = Now

            Dim ltables As List(Of String)
            ' The table names come from ADO (ListAccessTables) rather than from the OleDb
            ' connection; that list is empty if ADO could not open the file, and then nothing is
            ' copied.
            ltables = ListAccessTables(sPathAccess, sPw)
            For Each CurrentTable As String In ltables
                If G_RE.m_HelpClass.m_CancelAction Then Exit For
                Try
                    G_RE.UpdateSplashScreen(String.Format("Importiere {0}", CurrentTable), False)
                    ' Each table is read completely with SELECT * and handed to
                    ' CopyOdbcDataToLocalDb under its Access name; the meaning of the positional
                    ' flags lies in that method.
                    m_ImportDbUtils.CopyOdbcDataToLocalDb(AccessConnection, LConnection, "SELECT * from [" & CurrentTable & "];", CurrentTable, True, False, False, True, True, 30, 0L, True, "")
                Catch ex As Exception
                    logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                    ' Only for this one table is the error also shown to the user; for all other
                    ' tables it is logged only.
                    If CurrentTable = "EX_KURS_Privilegienerläuterung" Then
                        MsgBox(ex.Message)
                    End If
                End Try
            Next

            G_RE.CloseSplashScreen()
            If AccessConnection.State <> ConnectionState.Closed Then AccessConnection.Close()
        End Sub


        ''' <summary>
        ''' Lists the names of the Access file's ordinary tables through an ADO schema query. The
        ''' password decides which of the two connection strings is used.
        ''' </summary>
        Public Overridable Function ListAccessTables(ByVal strDbPath As String, Optional ByVal sPw As String = "") As List(Of String)
            Dim cnt1 As New ADODB.ConnectionClass
            Dim tbl1 As ADODB.Recordset
            Dim sTmp As String
            Dim lTables As New List(Of String)

            ' Anzeigen der Tabellen der MDB.
            ' Sie benötigen einen Verweis auf die Microsoft ADO-Objektbibliothek.
            On Error Resume Next

            ' Because of On Error Resume Next nothing here raises: the caller gets whatever names
            ' were collected, none when the file could not be opened.
            If sPw = "" Then
                cnt1.Open("Provider = Microsoft.Jet.OLEDB.4.0; Data Source =  " & strDbPath & ";",,, -1)
            Else
                cnt1.Open("Provider = Microsoft.Jet.OLEDB.4.0; Data Source =  " & strDbPath & " ;Jet OLEDB:Database Password=" & sPw & ";",,, -1)
            End If

            ' The adSchemaTables rowset holds one row per object; TABLE_TYPE separates user tables
            ' from entries such as VIEW or SYSTEM TABLE.
            tbl1 = cnt1.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
            Do While tbl1 IsNot Nothing AndAlso Not tbl1.EOF
                sTmp = UCase(tbl1.Fields("TABLE_TYPE").Value)
                ' Only rows whose type is exactly TABLE after upper-casing are kept, so system
                ' tables and queries are not imported.
                If sTmp = "TABLE" Then
                    lTables.Add(tbl1.Fields("TABLE_NAME").Value)
                End If
                tbl1.MoveNext()
            Loop
            Return lTables
        End Function
        ''' <summary>
        ''' Returns an open SqlDataReader on the shared LConnection, or Nothing after an error.
        ''' Every call closes and reopens LConnection, which also ends any reader an earlier call
        ''' returned, so callers must finish reading before the next call.
        ''' </summary>
        Friend Overridable Function ExecuteQueryReader(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal useDistinct As Boolean = False, Optional erroroutput As Boolean = True, Optional useIKSM_DB As Boolean = True) As SqlDataReader
            ShrinkLogFile()

            ' Closing first ensures a clean connection with no reader still attached.
            If LConnection.State = ConnectionState.Open Then LConnection.Close()
            LConnection.Open()
            Dim LDBCommand2 As New SqlCommand() With {.Connection = LConnection}
            Using LDBCommand As SqlCommand = LDBCommand2
                G_RE.m_HelpClass.g_currentCommand = LDBCommand
                ' Moves the connection to the per-user database. A failure is ignored, and the
                ' query then runs in the connection's catalog.
                If useIKSM_DB Then
                    Try
                        If LConnection.State = ConnectionState.Closed Then LConnection.Open()
                        LDBCommand.CommandText = "use [IKSM-" & Environment.UserName & "]"
                        LDBCommand.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                End If
                LDBCommand.CommandTimeout = 99999
                ' With useDistinct, ParseSelect drops everything from ORDER BY onward and adds
                ' DISTINCT, e.g. "select a from t order by a" becomes "select distinct a from t ".
                sCommand = ParseSelect(sCommand, von, bis, useDistinct:=useDistinct)
                LDBCommand.CommandText = sCommand
                If LConnection.State = ConnectionState.Closed Then LConnection.Open()
                Try

                    Dim resTable = LDBCommand.ExecuteReader()
                    Return resTable
                Catch ex As Exception
                    ' The dialog shows the message and the already converted SQL text. Logging
                    ' happens either way, and the function then returns Nothing.
                    If erroroutput Then
                        BRATELIODialogs.InfoBox("FEHLER: " & ex.Message + vbNewLine + vbNewLine + "In SQL: " + vbNewLine + vbNewLine + "" & sCommand, "", False, False)
                    End If
                    logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                End Try
            End Using

        End Function
        ''' <summary>
        ''' Returns an empty DataTable with the columns, types and keys of the query's result, read
        ''' from the source. The rows themselves are not returned.
        ''' </summary>
        Friend Overridable Function GetSchemaDataTable(ByVal sCommand As String) As DataTable
            Using dt As New DataTable
                Using LConnection As New SqlConnection
                    LConnection.ConnectionString = LConnectionString
                    If LConnection.State = ConnectionState.Closed Then LConnection.Open()
                    Dim LDBCommand2 As New SqlCommand() With {.Connection = LConnection}
                    Using LDBCommand As SqlCommand = LDBCommand2
                        LDBCommand.CommandText = ParseSelect(sCommand)
                        Using ds As New DataSet
                            Using da As New SqlDataAdapter(LDBCommand)
                                ' Fill runs the full query before FillSchema reads the column
                                ' layout into a separate table, so the cost of a large result is
                                ' paid here too.
                                da.Fill(ds)
                                Dim dt_struct As New Data.DataTable
                                da.FillSchema(dt_struct, SchemaType.Source)
                                If LConnection.State = ConnectionState.Open Then LConnection.Close()
                                ' dt_struct is not under a Using, so the returned table is not
                                ' disposed when the blocks close.
                                Return dt_struct
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Function
        ''' <summary>
        ''' Bulk-loads all rows of dt into destinationTableName. Each column maps to a destination
        ''' column of the same name, so every source column name must exist in the target.
        ''' KeepIdentity inserts the source's identity values instead of letting the server generate
        ''' them.
        ''' </summary>
        Friend Overridable Sub InsertDataTableToSQlTable(ByRef dt As DataTable, ByVal destinationTableName As String)
            If LConnection.State = ConnectionState.Closed Then LConnection.Open()
            ShrinkLogFile()
            ' SqlBulkCopy given a connection string opens its own connection, so LConnection
            ' itself does not carry the copy.
            Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(LConnection.ConnectionString, SqlBulkCopyOptions.KeepIdentity)
                For Each col As DataColumn In dt.Columns
                    bulkCopy.ColumnMappings.Add(col.ColumnName, col.ColumnName)
                Next
                bulkCopy.BulkCopyTimeout = 900
                bulkCopy.DestinationTableName = destinationTableName
                bulkCopy.WriteToServer(dt)
            End Using
        End Sub
        ''' <summary>
        ''' Runs before nearly every statement. It does nothing unless the log file exists and is
        ''' larger than 500,000,000 bytes. Errors are logged and not thrown, so a failed shrink
        ''' never stops the statement that follows.
        ''' </summary>
        Public Overridable Sub ShrinkLogFile()
            If SWBLIOFuncs.FileExists(sLogFile) Then
                If My.Computer.FileSystem.GetFileInfo(sLogFile).Length > 500000000 Then
                    Try

                        If LConnection.State = ConnectionState.Closed Then LConnection.Open()
                        Dim scmd As New SqlCommand() With {.Connection = LConnection}
                        Using cmd As SqlCommand = scmd
                            cmd.CommandTimeout = 99999
                            ' SIMPLE recovery lets the log space be reused once a checkpoint
                            ' happens, so the shrink below can free it.
                            cmd.CommandText = $"ALTER DATABASE [IKSM-{Environment.UserName}] SET RECOVERY SIMPLE"
                            cmd.ExecuteNonQuery()
                            ' DBCC SHRINKFILE targets 1 MB for the named log file; tempdev is
                            ' tempdb's default data file name.
                            cmd.CommandText = $"DBCC SHRINKFILE([IDV_BasisData_{Environment.UserName}_log], 1)"
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "dbcc shrinkfile(tempdev, 1)"
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                    End Try

                End If

            End If
        End Sub

        ''' <summary>
        ''' Without a list it builds a view from every decrypted file that starts with "select".
        ''' Views that fail because another object does not exist yet are collected and retried
        ''' recursively. The recursion continues as long as each pass creates at least one view; a
        ''' pass with no success leaves the rest uncreated.
        ''' </summary>
        Public Overridable Sub ExecuteCreateStatements(Optional ByVal lstNewCommand As List(Of String) = Nothing, Optional count As Integer = 0)
            Dim lConfig As New List(Of String)
            ' Runs this resource script at the start of every call, recursive retries included.
            ExecuteCommandNonQuery(My.Resources.ugrzogrz)

            Dim addCommands As Boolean = False

            If IsNothing(lstNewCommand) = True Then
                ' Files are read in the order Directory.GetFiles returns them, so a view may come
                ' before the views it depends on; the retry passes handle this.
                Dim filesDir() As String = Directory.GetFiles(m_CfgStatementPath)
                Dim s As String
                For Each file As String In filesDir
                    Dim myfile As New StreamReader(file, System.Text.Encoding.UTF8)

                    s = Decrypt(myfile.ReadToEnd)

                    ' With a debugger attached, execution breaks when it reaches this one file.
                    If file.ToLower.Contains("a_ProcessPlusFilter".ToLower) AndAlso Debugger.IsAttached Then
                        Stop
                    End If
                    If Left(s.ToLower, 6) = "select" Then
                        ' The view name comes from the file name without the Query_ prefix and
                        ' .txt extension, e.g. ...\Query_a_Test.txt gives a_Test.
                        Dim sname As String = Replace(Mid(file, InStrRev(file, "\") + 1), "Query_", "")
                        sname = Replace(sname, ".txt", "")
                        G_RE.UpdateSplashScreen(String.Format("Erstelle view {0}", sname), False)
                        s = "Create View [" & sname & "] as " & s

                        ' The leading DROP makes ExecuteCommandNonQuery split the text at
                        ' semicolons and run the drop and the create separately.
                        s = "Drop View if exists [" & sname & "];" & s
                        ' Cuts from the first "order by" to the end, since SQL Server rejects
                        ' ORDER BY in a view without TOP.
                        s = RemoveOrderBy(s)

                        If s.ToLower.Contains("Create View [AR_KURS_141".ToLower) Then
                            s = RemoveGroupBy(s)
                        End If

                        logCls.currentObjekt = sname
                        ' -1 means a referenced object is missing, so the statement is kept for
                        ' the next pass; any other result counts as progress.
                        If ExecuteCommandNonQuery(s) = -1 Then
                            lConfig.Add(s)
                        Else
                            addCommands = True
                        End If
                        logCls.currentObjekt = ""
                    End If
                    myfile.Close()
                Next
            Else
                Dim countstart = lstNewCommand.Count

                ' AddRange enumerates the Where at once, so each command runs exactly once here,
                ' and only those returning -1 are kept.
                lConfig.AddRange(lstNewCommand.Where(Function(s) ExecuteCommandNonQuery(s) = -1))
                ' Fewer failures than inputs means at least one view was created in this pass, so
                ' another pass may resolve more.
                If countstart > lConfig.Count Then
                    addCommands = True
                End If
            End If
            If lConfig.Count > 0 And addCommands = True Then
                ExecuteCreateStatements(lConfig, count + 1)
            End If
        End Sub
        ''' <summary>
        ''' Builds a one-line description from the first row of tabname: import time, user, then one
        ''' date if from and to are equal, otherwise the range, then the file name. Returns "-/-"
        ''' when there is no reader or no row.
        ''' </summary>
        Public Overridable Function DatenpoolGetName(tabname As String) As String
            Using reader As SqlDataReader = ExecuteQueryReader($"SELECT * FROM {tabname}", erroroutput:=False)
                If IsNothing(reader) Then
                    Return "-/-"
                End If
                If reader.IsClosed Then
                    Return "-/-"
                End If
                If Not reader.HasRows Then
                    Return "-/-"
                End If

                ' Returns inside the loop, so only the first row is used.
                While reader.Read()

                    Return "Download vom: " & reader.GetValue(reader.GetOrdinal("Import")).ToString &
                        "   User:  " & reader.GetValue(reader.GetOrdinal("User")).ToString &
                        IIf(reader.GetValue(reader.GetOrdinal("importDatumVon")).ToString = reader.GetValue(reader.GetOrdinal("importDatumBis")).ToString, "   Stichtag:" & reader.GetValue(reader.GetOrdinal("importDatumVon")).ToString, "   Zeitraum: " & reader.GetValue(reader.GetOrdinal("importDatumVon")).ToString & " - " & reader.GetValue(reader.GetOrdinal("importDatumBis")).ToString) &
                       "     Datei:  " & reader.GetValue(reader.GetOrdinal("Dateiname")).ToString

                End While
            End Using
            Return "-/-"

        End Function
        ''' <summary>
        ''' Reads the import date range from tabname into G_Von and G_Bis. When no reader or row is
        ''' available it returns without changing anything.
        ''' </summary>
        Public Overridable Sub SetVonAndBis(tabname As String)
            Using reader As SqlDataReader = ExecuteQueryReader($"SELECT * FROM {tabname}", erroroutput:=False)
                If IsNothing(reader) Then
                    Exit Sub
                End If
                If reader.IsClosed Then
                    Exit Sub
                End If
                If Not reader.HasRows Then
                    Exit Sub
                End If

                ' Every row overwrites the globals, so the last row's dates win.
                While reader.Read()
                    G_Von = CDate(reader.GetValue(reader.GetOrdinal("importDatumVon")))
                    G_Bis = CDate(reader.GetValue(reader.GetOrdinal("importDatumBis")))


                End While
            End Using
            ' Passes the dates through ToString and back through CDate, so both steps use the
            ' current culture's date format.
            SetVonAndBisDatabaseVariables(G_Von.ToString, G_Bis.ToString)
        End Sub
        'convertiert access sql datei auf ms sql kompatible syntax 
        Friend Overridable Function ParseSelect(ByVal sSelect As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional replaceChr34 As Boolean = True, Optional ByVal useDistinct As Boolean = False, Optional volltextsuche As String = "", Optional replaceOeT As Boolean = False) As String
            ' Rewrites Access SQL into T-SQL with ordered text replacements. Form references and
            ' placeholders become literals, and Access functions become T-SQL equivalents. Empty
            ' von/bis fall back to G_Von/G_Bis. On any exception it logs, shows the message and
            ' returns "", so the caller receives no statement.
            Try

                Dim sVon As String, sBis As String
                ' The Date overload yields only yyyy-MM-dd. A passed string goes to the String
                ' overload, which appends 00:00:00 for von and 23:59:00 for bis.
                If von = "" Then
                    sVon = ConvertToEnglishDate(G_Von, False)
                Else
                    sVon = ConvertToEnglishDate(von, False)
                End If
                If bis = "" Then
                    sBis = ConvertToEnglishDate(G_Bis, True)
                Else
                    sBis = ConvertToEnglishDate(bis, True)
                End If
                If useDistinct Then
                    sSelect = RemoveOrderBy(sSelect)
                    sSelect = AddDistinct(sSelect)
                End If
                ' The Access form DELETE * FROM, with a literal asterisk and in any case, becomes
                ' TRUNCATE TABLE; a DELETE FROM, with or without WHERE, stays a delete.
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("DELETE * FROM"), "TRUNCATE TABLE", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Replace(sSelect, "DELETE * FROM", "TRUNCATE TABLE")
                ' The profile value is inserted without quotes, while the full text search and
                ' user count below are wrapped in single quotes.
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[Forms]![Hauptmenü]![Profilart]"), G_Profilart, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[forms]![KURSReports]![Volltextsuche]"), String.Format("'{0}'", volltextsuche), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[Forms]![Hauptmenü]![Useranzahl]"), "'" & G_Useranzahl.ToString & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' The G_Ber_G_Rezert placeholder becomes 1 only when both flags are False,
                ' otherwise 0.
                If Not G_Ber And Not G_Rezert Then
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("G_Ber_G_Rezert"), "1", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Else
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("G_Ber_G_Rezert"), "0", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
                ' Applied unless the text contains the CREATE OR ALTER FUNCTION header for this
                ' function. T-SQL scalar functions must be called with their schema.
                If InStr(UCase(sSelect), "CREATE OR ALTER FUNCTION UGRZOGRZ") = 0 Or UCase(sSelect).Contains("ugrzogrz") Then

                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("ugrzogrz("), "dbo.ugrzogrz(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' Collapses the double prefix that the previous step creates on calls already
                    ' written as dbo.ugrzogrz(.
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("dbo.dbo.ugrzogrz"), "dbo.ugrzogrz", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If

                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("chr("), "char(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Repairs Access identifiers that put the table and column inside one bracket
                ' pair, e.g. [a_KURS_FDef_relevant.BREC_X] becomes
                ' [a_KURS_FDef_relevant].[BREC_X].
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[a_KURS_FDef_relevant.BREC"), "[a_KURS_FDef_relevant].[BREC", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[a_KURS_FDef_relevant_1.BREC"), "[a_KURS_FDef_relevant_1].[BREC", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[a_KURS_FDef_relevant_2.BREC"), "[a_KURS_FDef_relevant_2].[BREC", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Access uses ! between bracketed names; this must run before ReplaceFormsVonBis,
                ' which looks for [forms].[hauptmenü].[von] with dots.
                sSelect = Replace(sSelect, "]![", "].[")
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape(".Name,"), ".[Name],", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' When active, this runs before ReplaceIifCaseWhen, so IIf arguments already carry
                ' single-quoted strings.
                If replaceChr34 Then sSelect = Replace(sSelect, Chr(34), "'")
                sSelect = ReplaceIifCaseWhen(sSelect)
                ' A converted IIf ends in END. If Access text had "as" directly after the closing
                ' parenthesis, it now reads ENDas, which this separates.
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("endas"), "END AS", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If replaceOeT Then sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[oe_t].[oe_schl]"), "oe_schl", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = ReplaceFormsVonBis(sSelect, sVon, sBis)
                ' First() has no T-SQL aggregate equivalent and is mapped to max().
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("first("), "max(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("now()"), "GetDate()", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' Access concatenation with & or || becomes +, including any & inside string
                ' literals.
                sSelect = sSelect.Replace("||", "+")
                sSelect = sSelect.Replace("&", "+")
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("'*'"), "'%'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If sSelect.ToLower.Contains("Create view a_KURS_VerantwortlicheAlleBerechtigung as ".ToLower) Then
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[Username]"), "[a_ma_UserOEPlanstelleAlle].[Username]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If

                ' Drops an explicit "=true" comparison, e.g. (IsNull(x)=true) becomes (IsNull(x)).
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape(")=true)"), "))", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = ReplaceTrimLTrimRTrim(sSelect)
                sSelect = ReplaceIsNull(sSelect)

                ' Access date literals such as #3/7/2021# become '2021-03-07 00:00:00'; the first
                ' number is read as the month.
                sSelect = System.Text.RegularExpressions.Regex.Replace(sSelect, "#[0-9]{1,2}\/[0-9]{1,2}\/[0-9]{2,4}#", AddressOf AccessDateToSqlLiteral)
                ' Access tested an empty bis date against 0; in T-SQL the test becomes IS NULL.
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("bis)=0"), "bis) is null", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("[kurs_krs_brec_zuo_t_1.bre"), "[kurs_krs_brec_zuo_t_1].[bre", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Date columns are converted to varchar before + so the expression concatenates
                ' text instead of converting the string side to a date.
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [T_Kurs_Objekte].[VON]"), "+ convert(varchar,[T_Kurs_Objekte].[VON])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [T_Kurs_Objekte].[Bis]"), "+ Convert(varchar,[T_Kurs_Objekte].[Bis])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [T_Kurs_Objekte_1].[VON]"), "+ convert(varchar,[T_Kurs_Objekte_1].[VON])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [T_Kurs_Objekte_1].[Bis]"), "+ Convert(varchar,[T_Kurs_Objekte_1].[Bis])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [PrivileGVon]"), "+ convert(varchar,[PrivileGVon])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("+ [PrivileGBis]"), "+ convert(varchar,[PrivileGBis])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' The table rename is skipped in the script that drops
                ' T_RezertZustaendigAnwendung. The trailing space or dot in the pattern keeps that
                ' longer name from matching.
                If Not sSelect.Contains("DROP TABLE IF EXISTS [T_RezertZustaendigAnwendung]") Then
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("T_RezertZustaendig "), "a_RezertZustaendig ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    sSelect = Text.RegularExpressions.Regex.Replace(sSelect, Text.RegularExpressions.Regex.Escape("T_RezertZustaendig."), "a_RezertZustaendig.", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
                ' These replacements are case-sensitive, while the guard above ignores case.
                If sSelect.ToLower.Contains("[KURS_KRS_BREC_Zuo_T.".ToLower) Then
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_LOES_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_LOES_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_AEND_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_AEND_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_ENFG_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_ENFG_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_DRCK_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_DRCK_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_EXPO_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_EXPO_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_GRPK_KPTZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_GRPK_KPTZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_4APZ_KZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_4APZ_KZ]")
                    sSelect = Replace(sSelect, "[KURS_KRS_BREC_Zuo_T.BREC_UEST_KZ]", "[KURS_KRS_BREC_Zuo_T].[BREC_UEST_KZ]")
                End If

                ' ReplaceMid runs only when "mid(" appears in some casing.
                If sSelect.ToLower.Contains("mid(") Then
                    sSelect = ReplaceMid(sSelect)
                End If
                sSelect = ReplaceWildcardInLike(sSelect)
                ' Must come last so it sees the fully converted text.
                sSelect = InsertTopIntoInsert(sSelect)

                Return sSelect
            Catch ex As Exception
                logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                MsgBox(ex.Message)
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Both branches produce the same text with no time part, e.g. 7 March 2021 gives
        ''' 2021-03-07 whether or not endofday is set.
        ''' </summary>
        Public Overridable Function ConvertToEnglishDate(ByVal value As Date, endofday As Boolean) As String
            Dim sYear As String
            Dim sMon As String
            Dim sDay As String

            sYear = Year(value).ToString
            sMon = Right("0" & Month(value), 2)
            sDay = Right("0" & Microsoft.VisualBasic.DateAndTime.Day(value), 2)
            If endofday Then
                Return sYear & "-" & sMon & "-" & sDay
            Else
                Return sYear & "-" & sMon & "-" & sDay
            End If
        End Function
        ''' <summary>
        ''' Turns a date string into yyyy-MM-dd plus a start-of-day or end-of-day time.
        ''' Slash-separated text is read as month/day/year: "12/31/2020" with endofday True gives
        ''' "2020-12-31 23:59:00". An empty string is returned as it is.
        ''' </summary>
        Public Overridable Function ConvertToEnglishDate(ByVal value As String, endofday As Boolean) As String
            Dim sYear As String
            Dim sMon As String
            Dim sDay As String
            If value = "" Then Return value
            Dim sArray As String()
            sArray = value.Split("/")
            ' Without a slash, Year, Month and Day convert the whole string using the current
            ' culture.
            If sArray.Count = 1 Then
                sYear = Year(value).ToString
                sMon = Right("0" & Month(value), 2)
                sDay = Right("0" & Microsoft.VisualBasic.DateAndTime.Day(value), 2)
            Else
                ' Exactly these positions are read: part 0 is the month, part 1 the day and part 2
                ' the year, taken as written.
                sYear = sArray(2)
                sMon = Right("0" & sArray(0), 2)
                sDay = Right("0" & sArray(1), 2)
            End If
            If endofday Then
                ConvertToEnglishDate = sYear & "-" & sMon & "-" & sDay & " 23:59:00"
            Else
                ConvertToEnglishDate = sYear & "-" & sMon & "-" & sDay & " 00:00:00"
            End If

        End Function

        ''' <summary>
        ''' Replaces the main-form von/bis references, in bracketed or plain dotted form, and the
        ''' ~VON~/~BIS~ tokens with quoted date strings. ParseSelect has already turned "]![" into
        ''' "].[" before calling this.
        ''' </summary>
        Public Overridable Function ReplaceFormsVonBis(ByVal _mSelect As String, ByVal _mVon As String, ByVal _mbis As String) As String
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, Text.RegularExpressions.Regex.Escape("[forms].[hauptmenü].[von]"), "'" & _mVon & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, Text.RegularExpressions.Regex.Escape("[forms].[hauptmenü].[bis]"), "'" & _mbis & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, Text.RegularExpressions.Regex.Escape("forms.hauptmenü.von"), "'" & _mVon & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, Text.RegularExpressions.Regex.Escape("forms.hauptmenü.bis"), "'" & _mbis & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, "~BIS~", "'" & _mbis & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            _mSelect = Text.RegularExpressions.Regex.Replace(_mSelect, "~VON~", "'" & _mVon & "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return _mSelect
        End Function


        ''' <summary>
        ''' Cuts from the first "order by" in any case to the end, e.g. "select a from t order by a"
        ''' becomes "select a from t ". An ORDER BY inside a subquery also cuts everything after it.
        ''' </summary>
        Friend Overridable Function RemoveOrderBy(ByVal sSelect As String) As String
            Dim sNoOrderBy As String

            If InStr(LCase(sSelect), "order by") > 0 Then
                sNoOrderBy = Left$(sSelect, InStr(LCase(sSelect), "order by") - 1)
            Else
                sNoOrderBy = sSelect
            End If
            Return sNoOrderBy
        End Function
        ''' <summary>
        ''' Keeps the previous range in G_TempVon/G_TempBis, then sets the new one. Views hold the
        ''' dates as literals, so reloadCreateStatements rebuilds them all to take the new range.
        ''' </summary>
        Friend Overridable Sub SetVonAndBisDatabaseVariables(ByVal von As String, ByVal bis As String, Optional ByVal reloadCreateStatements As Boolean = False)

            G_TempBis = G_Bis
            G_TempVon = G_Von
            G_Bis = CDate(bis)
            G_Von = CDate(von)
            If reloadCreateStatements Then
                ExecuteCreateStatements()
            End If

        End Sub

        ''' <summary>
        ''' Keeps the text before the first "group by" and appends everything from the first
        ''' "having" to the end. Example: "select a from t group by a having count(*)&gt;1" gives
        ''' "select a from t  having count(*)&gt;1"; ExecuteCommandNonQuery then turns having into
        ''' where.
        ''' </summary>
        Friend Overridable Function RemoveGroupBy(ByVal sSelect As String) As String
            Dim sNoGroupBy As String
            Dim sOldHaving As String = ""

            If InStr(LCase(sSelect), "having") <> 0 Then
                sOldHaving = Microsoft.VisualBasic.Right(sSelect, Len(sSelect) - (InStr(LCase(sSelect), "having")) + 1)
            End If

            If InStr(LCase(sSelect), "group by") > 0 Then
                sNoGroupBy = Left$(sSelect, InStr(LCase(sSelect), "group by") - 1)
            Else
                sNoGroupBy = sSelect
            End If

            sNoGroupBy = sNoGroupBy & " " & sOldHaving
            Return sNoGroupBy
        End Function
        ''' <summary>
        ''' Inserts DISTINCT after every "select " in any case, subqueries included. Nothing changes
        ''' if "select distinct" already appears anywhere in the text.
        ''' </summary>
        Public Overridable Function AddDistinct(ByVal sSelect As String) As String

            If LCase(sSelect).Contains("select distinct") = False Then
                sSelect = Text.RegularExpressions.Regex.Replace(sSelect, "select ", "select distinct ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If

            Return sSelect
        End Function
        ''' <summary>
        ''' LTRIM( and RTRIM( are first masked as LXXX( and RXXX(, because the search for "TRIM("
        ''' would also find them. Plain TRIM is converted, and then the masks are restored.
        ''' </summary>
        Public Overridable Function ReplaceTrimLTrimRTrim(ByVal s As String) As String
            Dim I As Long

            Do
                I = InStr(UCase(s), "LTRIM(")
                If I > 0 Then
                    ' Replace matches case exactly, so each pass masks every occurrence with this
                    ' spelling, and the loop repeats for other spellings.
                    s = Replace(s, Mid$(s, CInt(I), 6), "LXXX(")
                End If
            Loop Until I <= 0

            Do
                I = InStr(UCase(s), "RTRIM(")
                If I > 0 Then
                    s = Replace(s, Mid$(s, CInt(I), 6), "RXXX(")
                End If
            Loop Until I <= 0

            s = ReplaceTrimLTrimRTrimSub(s)

            s = Replace(s, "LXXX(", "LTRIM(")
            s = Replace(s, "RXXX(", "RTRIM(")

            ReplaceTrimLTrimRTrim = s
        End Function
        ''' <summary>
        ''' Rewrites each TRIM(x) as LXXX(RXXX(x)), recursing into the argument first.
        ''' ReplaceTrimLTrimRTrim turns the masks back into LTRIM(RTRIM(x)).
        ''' </summary>
        Public Overridable Function ReplaceTrimLTrimRTrimSub(ByVal s As String) As String
            Dim i As Long
            Do
                i = InStr(UCase(s), "TRIM(")
                If i > 0 Then
                    Dim cl As Long
                    ' cl is the position of the matching ")" counted from the first character
                    ' after "TRIM(", so the argument has cl-1 characters.
                    cl = GetClosingBrac(Mid$(s, CInt(i + 5)))
                    If cl > 0 Then
                        Dim tmp As String
                        tmp = ReplaceTrimLTrimRTrimSub(Mid$(s, CInt(i + 5), CInt(cl - 1)))
                        tmp = "LXXX(RXXX(" & tmp & "))"
                        s = IIf(i > 1, Left$(s, CInt(i - 1)), "") & tmp & Mid$(s, CInt(i + 5 + cl))
                    End If
                End If
            Loop Until i <= 0
            ReplaceTrimLTrimRTrimSub = s
        End Function
        ''' <summary>
        ''' Converts each IIf(cond, a, b) into CASE WHEN cond THEN a ELSE b END, working from the
        ''' inside out. Example: IIf(a=1,'x','y') gives cl 12, argument "a=1,'x','y'", result CASE
        ''' WHEN a=1 THEN 'x' ELSE 'y' END. With only two arguments the ELSE becomes ''.
        ''' </summary>
        Public Overridable Function ReplaceIifCaseWhen(ByVal s As String) As String
            Dim i As Long
            Do
                i = InStr(UCase(s), "IIF(")
                If i > 0 Then
                    Dim cl As Long
                    cl = GetClosingBrac(Mid$(s, CInt(i + 4)))
                    If cl > 0 Then
                        Dim tmp As String
                        tmp = ReplaceIifCaseWhen(Mid$(s, CInt(i + 4), CInt(cl - 1)))
                        ' A plain comma split is tried first. Only if it yields more than three
                        ' parts are the splits that ignore commas in strings or in parentheses
                        ' used.
                        Dim A As String() = Split(tmp, ",")
                        If UBound(A) > 2 Then
                            A = SplitIgnoreStrings(tmp, ",")
                        End If
                        If UBound(A) > 2 Then
                            A = SplitIgnoreBracs(tmp, ",")
                        End If
                        If UBound(A) - LBound(A) <> 2 Then
                            If UBound(A) - LBound(A) = 1 Then
                                tmp = "CASE WHEN " & Replace(A(LBound(A)), Chr(34), "'") & " THEN " & Replace(A(LBound(A) + 1), Chr(34), "'") & " ELSE '' END"
                            Else
                                Stop
                            End If
                        Else
                            tmp = "CASE WHEN " & Replace(A(LBound(A)), Chr(34), "'") & " THEN " & Replace(A(LBound(A) + 1), Chr(34), "'") & " ELSE " & Replace(A(LBound(A) + 2), Chr(34), "'") & " END"
                        End If
                        ' Rejoins the text before IIf, the CASE expression, and the rest after the
                        ' closing parenthesis, at i+4+cl.
                        s = (If(i > 1, Left$(s, CInt(i - 1)), "")) + tmp + Mid$(s, CInt(i + 4 + cl))
                    End If
                End If
            Loop Until i <= 0
            ReplaceIifCaseWhen = s

        End Function
        ''' <summary>
        ''' Inside each LIKE '...' literal, Access wildcards * become %. Example: "x LIKE 'a*'" has
        ''' iStart 3 and iEnd 3, becomes "x LIKE 'a%'", and the search resumes at position 7.
        ''' </summary>
        Public Overridable Function ReplaceWildcardInLike(ByVal s As String) As String
            Dim strlen As Long
            strlen = s.Length
            Dim iStart As Long
            Dim i As Long
            i = 1
            Do
                If strlen < i Then
                    Return s
                End If
                iStart = InStr(Mid$(UCase(s), CInt(i)), "LIKE '")
                If iStart > 0 Then
                    Dim iEnd As Long
                    Dim iPos As Long = i + iStart - 1

                    ' iEnd is the position of the closing quote, counted from just after LIKE ',
                    ' so the literal including LIKE ' spans iEnd+6 characters from iPos.
                    iEnd = InStr(Mid$(Mid$(UCase(s), CInt(i)), CInt(iStart + 6)), "'")
                    ' The next search starts inside the literal just handled, past its LIKE '
                    ' prefix, so the same match is not found again.
                    i = i + (iEnd + iStart)
                    Dim tmp As String
                    tmp = ""
                    If iEnd > 0 Then
                        tmp = Replace(Mid$(s, CInt(iPos), CInt(iEnd + 6)), "*", "%")
                    End If
                    Try
                        s = IIf(iPos > 1, Left$(s, CInt(iPos - 1)), "") + tmp + Mid$(s, CInt(iPos + 6 + iEnd))
                    Catch ex As Exception
                        logCls.WriteLogEntry(LogLevel.Error, ex.Message, ex)
                    End Try
                Else
                    Exit Do
                End If
            Loop
            Return s


        End Function

        ''' <summary>
        ''' Turns the Access function IsNull(x) into the predicate "x is null ", working from the
        ''' inside out; e.g. IsNull([A]) becomes "[A] is null ".
        ''' </summary>
        Public Overridable Function ReplaceIsNull(ByVal s As String) As String
            Dim i As Long
            Do
                i = InStr(UCase(s), "ISNULL(")
                If i > 0 Then
                    Dim cl As Long
                    cl = GetClosingBrac(Mid$(s, CInt(i + 7)))
                    If cl > 0 Then
                        Dim tmp As String
                        tmp = ReplaceIsNull(Mid$(s, CInt(i + 7), CInt(cl - 1))) & " is null "
                        s = (If(i > 1, Left$(s, CInt(i - 1)), "")) + tmp + Mid$(s, CInt(i + cl + 7))
                    End If
                End If
            Loop Until i <= 0
            ReplaceIsNull = s

        End Function

        ''' <summary>
        ''' Converts Access Mid into SUBSTRING. Two arguments gain a Len() of the first as length,
        ''' e.g. Mid(s,2) becomes SUBSTRING(s,2, Len(s)). Three arguments are wrapped as they are.
        ''' The count comes from a plain comma split, so commas inside nested calls change it.
        ''' </summary>
        Public Overridable Function ReplaceMid(ByVal s As String) As String
            Dim i As Long
            Do
                i = InStr(UCase(s), "MID(")
                If i > 0 Then
                    Dim cl As Long
                    cl = GetClosingBrac(Mid$(s, CInt(i + 4)))
                    If cl > 0 Then
                        Dim tmp As String
                        tmp = ReplaceMid(Mid$(s, CInt(i + 4), CInt(cl - 1)))
                        If tmp.Split(",").Count = 2 Then
                            tmp = "SUBSTRING(" & tmp.Split(",")(0) & "," & tmp.Split(",")(1) & ", Len(" & tmp.Split(",")(0) & "))"
                        ElseIf tmp.Split(",").Count = 3 Then
                            tmp = "SUBSTRING(" & tmp & ")"
                        Else
                            Stop
                        End If
                        s = (If(i > 1, Left$(s, CInt(i - 1)), "")) + tmp + Mid$(s, CInt(i + cl + 4))
                    End If
                End If
            Loop Until i <= 0
            ReplaceMid = s
        End Function

        ''' <summary>
        ''' Returns the 1-based position of the ")" that closes an already opened parenthesis. Text
        ''' between double quotes is skipped. Example: "a(b)c)x" returns 6. Without such a ")", the
        ''' result is Len(s)+1.
        ''' </summary>
        Public Overridable Function GetClosingBrac(ByVal s As String) As Long
            Dim I As Long
            'If immer am Anfang einer sub, wird Start immer hochgezält
            'allso soll es mit 1 starten
            Dim c As Long
            I = 1
            c = 0
            While I <= Len(s)
                ' Jumps over a double-quoted string so parentheses inside it are not counted;
                ' single-quoted text is still scanned.
                If Mid$(s, CInt(I), 1) = Chr(34) Then
                    I = I + 1
                    While I <= Len(s)
                        If Mid$(s, CInt(I), 1) = Chr(34) Then Exit While
                        I = I + 1
                    End While
                ElseIf Mid$(s, CInt(I), 1) = ")" Then
                    c = c - 1
                    ' A count below zero means this ")" belongs to the caller's opening
                    ' parenthesis.
                    If c < 0 Then Return I
                ElseIf Mid$(s, CInt(I), 1) = "(" Then
                    c = c + 1
                End If
                I = I + 1
            End While
            Return I
        End Function

        ''' <summary>
        ''' Regex callback from ParseSelect: strips the # marks and passes the month/day/year text
        ''' to the String ConvertToEnglishDate, then wraps the result in single quotes.
        ''' </summary>
        Public Overridable Function AccessDateToSqlLiteral(ByVal match As System.Text.RegularExpressions.Match) As String
            Return "'" & ConvertToEnglishDate(match.ToString.Replace("#", ""), False) & "'"
        End Function
        ''' <summary>
        ''' Applies only to statements that start with insert. Example: "insert into t select
        ''' distinct a from u" becomes "insert into t select distinct top 100000000000 a from u".
        ''' </summary>
        Public Overridable Function InsertTopIntoInsert(ByVal ssql As String) As String
            If Left(ssql.ToLower, 6) = "insert" Then
                If Not ssql.ToLower.Contains("select top ") Then
                    ' Replaces every "select", nested ones too, after a DISTINCT that follows it;
                    ' nothing changes if a "select top " is already present.
                    Return Text.RegularExpressions.Regex.Replace(ssql, "select( distinct)?", "select$1 top 100000000000", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                End If
            End If
            Return ssql
        End Function

    End Class
End Namespace
