' Translates Access-style SQL text into T-SQL and runs it inside one schema of the SQL Server
' database named in the connection string. The constructor tests the connection. When the schema
' is missing or a reload is requested, it empties the schema, recreates it and runs the table
' script; ExecuteCreateStatements then turns each select file into a view. Almost every command
' passes through ParseSelect, a long ordered chain of text replacements that prefixes object names
' with the schema, swaps Access functions, quotes and form references for T-SQL forms, and fills
' in global values. ExecuteCommandNonQuery opens a fresh connection for each call, while schema
' checks, readers and schema creation use the shared LConnection. Its result of -1 for
' missing-object errors is what drives the repeated view-building passes.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions


Imports WelneVio.Modules
Imports System.Data.OleDb
Imports ADODB

Namespace Daten
''' <summary>
''' SQL Server variant of LocalDb; every object it creates, reads or drops is qualified with the
''' schema held in lSchema.
''' </summary>
Public Class SQL
    Inherits LocalDb
    ''' <summary>
    ''' Schema name inserted by every rewrite in ParseSelect and ParseCreateStatements; set once in
    ''' the constructor.
    ''' </summary>
    Friend lSchema As String
    Public Shared m_Command As SqlClient.SqlCommand
    ''' <summary>
    ''' Lower-cased database name cut from the connection string; ExecuteTableCreateStatements puts
    ''' it into the table script as {0}.
    ''' </summary>
    Private dbName As String
    Public Shared start As DateTime
    ''' <summary>
    ''' Schema work runs only after a test open succeeds; on failure the application is flagged to
    ''' close and the schema is left as it is.
    ''' </summary>
    Sub New(ByVal Schema As String, ByVal conectionstring As String, Optional ByVal reload As Boolean = False)
        MyBase.New(Schema, conectionstring, reload)
        lSchema = Schema
        LConnectionString = conectionstring
        LConnection = New SqlClient.SqlConnection With {.ConnectionString = LConnectionString}
        ' Example: for "Server=S;Database=Kurs;Trusted_Connection=yes" the lowered tail is
        ' "database=kurs;trusted_connection=yes", and skipping the 9 characters of "database=" up
        ' to the first ";" gives "kurs". The string must contain "database=" with a ";" somewhere
        ' after the name, or Substring throws.
        Dim SelString As String = LConnectionString.ToLower.Substring(LConnectionString.ToLower.IndexOf("database="))
        dbName = SelString.Substring(9, SelString.IndexOf(";") - 9)

        ' The open and close only prove the server is reachable; later methods reopen LConnection
        ' as they need it.
        Try
            LConnection.Open()
            LConnection.Close()
        Catch ex As Exception
            MsgBox("Mit der Verbindung " & vbNewLine & LConnection.ConnectionString & Chr(13) & Chr(10) & "konnt keine Verbdindung hergestellt werden", vbCritical, "Verbindung")
            Globals.CloseApp = True
            Exit Sub

        End Try
        ' Or evaluates both sides, so SchemaExists runs even when reload is already True.
        If Not SchemaExists(Schema) Or reload Then
            ' Each pass ignores single drop failures, so repeating it lets objects that were still
            ' blocked by dependents on one pass be dropped on the next.
            dropViewsAndTables(Schema)
            dropViewsAndTables(Schema)
            dropViewsAndTables(Schema)
            ' SQL Server drops a schema only once it is empty, which is why the object passes come
            ' first.
            Dim sSchema As String = $"DROP SCHEMA IF EXISTS [{Schema}] "
            ExecuteCommandNonQuery(sSchema)
            CreateSchema(Schema)
            ExecuteTableCreateStatements()

        End If

    End Sub

    ''' <summary>
    ''' The decrypted script is passed through String.Format with dbName as {0}, so any literal
    ''' braces in it must be doubled. isCreate sends it through ParseCreateStatements instead of
    ''' ParseSelect.
    ''' </summary>
    Public Overrides Sub ExecuteTableCreateStatements()
        Dim mydr As StreamReader = New StreamReader(Path.Combine(Globals.m_CfgStatementPath, "CreateStatements.txt"), Encoding.UTF8)
        Dim statement As String = Helper.Decrypt(mydr.ReadToEnd)
        ExecuteCommandNonQuery(String.Format(statement, dbName), replaceChr34:=False, isCreate:=True, useIKSM_DB:=True)
        mydr.Close()
    End Sub


    ''' <summary>
    ''' Leaves LConnection open; errors are rethrown to the caller, so the method only ever returns
    ''' True.
    ''' </summary>
    Public Function CreateSchema(ByVal SchemaName As String) As Boolean
        If LConnection.State = ConnectionState.Closed Then LConnection.Open()
        Dim tcmd As SqlClient.SqlCommand = LConnection.CreateCommand
        tcmd.CommandText = $"CREATE Schema [{SchemaName}]"
        Try
            tcmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Rewrites one statement from Access dialect into T-SQL by a fixed sequence of replacements;
    ''' later steps match text produced by earlier ones, so reordering changes results. Any
    ''' exception is shown in a message box and yields an empty string.
    ''' </summary>
    Friend Overrides Function ParseSelect(ByVal sSelect As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal replaceChr34 As Boolean = True, Optional useDistinct As Boolean = False, Optional ByVal volltextsuche As String = "", Optional ByVal replaceOeT As Boolean = False) As String
        ' Schema prefixes go in while double quotes still mark string parts, before the general
        ' Chr(34) replacement further down.
        sSelect = InsertSchemaAfterFrom(sSelect, lSchema)
        ' Double-quoted list and label separators such as "a", "b" become single-quoted first, so
        ' they are converted even when replaceChr34 is False.
        sSelect = sSelect.Replace(""", """, "', '")
        sSelect = sSelect.Replace(""" (""", "' ('")
        sSelect = sSelect.Replace(""")""", "')'")
        sSelect = sSelect.Replace(""" - """, "' - '")
        sSelect = InsertSchemaAfterJoin(sSelect, lSchema)

        sSelect = Regex.Replace(sSelect, Regex.Escape("Insert into ["), "insert into [" & lSchema & "].[", RegexOptions.IgnoreCase)

        ' A bracketed name got its schema on the line before.
        sSelect = Regex.Replace(sSelect, Regex.Escape("Insert into ") & "(?!\[)", "insert into [" & lSchema & "].", RegexOptions.IgnoreCase)

        sSelect = Regex.Replace(sSelect, "Create View ", "Create View [" & lSchema & "].", RegexOptions.IgnoreCase)
        sSelect = Regex.Replace(sSelect, "drop View if exists ", "drop View if exists [" & lSchema & "].", RegexOptions.IgnoreCase)
        sSelect = Regex.Replace(sSelect, Regex.Escape("DROP TABLE IF EXISTS ["), "DROP TABLE IF EXISTS [" & lSchema & "].[", RegexOptions.IgnoreCase)
        ' A plain DROP TABLE [x] is widened to DROP TABLE IF EXISTS, so dropping a missing table
        ' does not fail; output of the step above no longer matches this pattern.
        sSelect = Regex.Replace(sSelect, Regex.Escape("DROP TABLE ["), "DROP TABLE IF EXISTS [" & lSchema & "].[", RegexOptions.IgnoreCase)
        sSelect = Regex.Replace(sSelect, Regex.Escape("CREATE TABLE ["), "Create Table [" & lSchema & "].[", RegexOptions.IgnoreCase)
        sSelect = Regex.Replace(sSelect, Regex.Escape("Update T"), "Update [" & lSchema & "].T", RegexOptions.IgnoreCase)

        sSelect = Regex.Replace(sSelect, """;", ";", RegexOptions.IgnoreCase)
        sSelect = sSelect.Replace("""" & " (", "(")
        sSelect = sSelect.Replace("""N""", "'N'")
        If replaceChr34 Then
            sSelect = Replace(sSelect, Chr(34), "'")
        End If

        ' Runs before ugrzogrz gets its dbo. prefix below, so that function stays in dbo while
        ' every other [dbo] reference moves to the schema.
        sSelect = Regex.Replace(sSelect, Regex.Escape("[dbo]"), $"[{lSchema}]", RegexOptions.IgnoreCase)

        ' Truncate targets get the schema only when the schema name appears nowhere in the text
        ' yet.
        If InStr(sSelect, lSchema) = 0 Then
            sSelect = Regex.Replace(sSelect, "truncate table ", "Truncate Table [" & lSchema & "].", RegexOptions.IgnoreCase)
        End If

        sSelect = Regex.Replace(sSelect, Regex.Escape("DELETE * FROM"), "TRUNCATE TABLE", RegexOptions.IgnoreCase)
        'Update VonBis
        sSelect = Replace(sSelect, "UPDATE [VonBis]", "UPDATE [" & lSchema & "].[VonBis]")
        'Delete Table
        sSelect = Replace(sSelect, "DELETE * FROM", "TRUNCATE TABLE")


        Try

            Dim vVon As String
            ' Empty bounds fall back to the global period, formatted as culture-dependent short
            ' date strings.
            If von = "" Then vVon = G_Von.ToShortDateString Else vVon = von
            Dim vBis As String
            If bis = "" Then vBis = G_Bis.ToShortDateString Else vBis = bis
            If useDistinct Then
                sSelect = RemoveOrderBy(sSelect)
                sSelect = AddDistinct(sSelect)
            End If

            sSelect = Regex.Replace(sSelect, Regex.Escape("[Forms]![Hauptmenü]![Profilart]"), Globals.G_Profilart, RegexOptions.IgnoreCase)
            ' The search text is embedded as a quoted literal: single quotes are doubled and
            ' double quotes are spliced in as CHAR(34), so the later Chr(34) replacement cannot
            ' touch them. The MatchEvaluator returns the literal verbatim, so $ signs in the text
            ' are not read as substitution tokens.
            Dim volltextsucheLiteral As String = ToSqlStringLiteral(volltextsuche)
            sSelect = Regex.Replace(sSelect, Regex.Escape("[forms]![KURSReports]![Volltextsuche]"), Function(m) volltextsucheLiteral, RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("[Forms]![Hauptmenü]![Useranzahl]"), $"'{Globals.G_Useranzahl.ToString()}'", RegexOptions.IgnoreCase)
            ' The placeholder becomes 1 only when neither G_Ber nor G_Rezert is set; otherwise it
            ' becomes 0.
            If Not G_Ber And Not G_Rezert Then
                sSelect = Regex.Replace(sSelect, Regex.Escape("G_Ber_G_Rezert"), "1", RegexOptions.IgnoreCase)
            Else
                sSelect = Regex.Replace(sSelect, Regex.Escape("G_Ber_G_Rezert"), "0", RegexOptions.IgnoreCase)
            End If



            If InStr(UCase(sSelect), "CREATE Or ALTER FUNCTION UGRZOGRZ") = 0 Or UCase(sSelect).Contains("ugrzogrz") Then
                ' Adding dbo. and then collapsing dbo.dbo. leaves the call prefixed exactly once,
                ' whether or not it already had a prefix.
                sSelect = Regex.Replace(sSelect, Regex.Escape("ugrzogrz("), "dbo.ugrzogrz(", RegexOptions.IgnoreCase)
                sSelect = Regex.Replace(sSelect, Regex.Escape("dbo.dbo.ugrzogrz"), "dbo.ugrzogrz", RegexOptions.IgnoreCase)
            End If

            sSelect = Regex.Replace(sSelect, Regex.Escape("chr("), "char(", RegexOptions.IgnoreCase)


            ' Access-style [table.column] references are split into [table].[column] for these
            ' tables.
            sSelect = Regex.Replace(sSelect, Regex.Escape("[a_KURS_FDef_relevant.BREC"), "[a_KURS_FDef_relevant].[BREC", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("[a_KURS_FDef_relevant_1.BREC"), "[a_KURS_FDef_relevant_1].[BREC", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("[a_KURS_FDef_relevant_2.BREC"), "[a_KURS_FDef_relevant_2].[BREC", RegexOptions.IgnoreCase)


            sSelect = Regex.Replace(sSelect, "CREATE Index Idx99 ON ", "CREATE Index Idx99 ON [" & lSchema & "].", RegexOptions.IgnoreCase)

            sSelect = Replace(sSelect, "DBCC CHECKIDENT ('", "DBCC CHECKIDENT ('[" & lSchema & "].")
            sSelect = Regex.Replace(sSelect, "CREATE Index Index1 ON ", "CREATE Index Index1 ON [" & lSchema & "].", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, "ALTER TABLE ", "ALTER TABLE [" & lSchema & "].", RegexOptions.IgnoreCase)

            ' Access form references such as [Forms]![X] become [Forms].[X];
            ' ExecuteCommandNonQuery skips any command that still contains "[Forms]." after this
            ' method.
            sSelect = Replace(sSelect, "]![", "].[")

            sSelect = Regex.Replace(sSelect, Regex.Escape(".Name,"), ".[Name],", RegexOptions.IgnoreCase)
            If replaceChr34 Then
                sSelect = Replace(sSelect, Chr(34), "'")
            End If
            sSelect = ReplaceIifCaseWhen(sSelect)

            sSelect = Regex.Replace(sSelect, Regex.Escape("endas"), "END AS", RegexOptions.IgnoreCase)


            ' Set by ExecuteCommandNonQuery for the statements built on OE_SCHL; it turns the
            ' qualified column into a bare oe_schl.
            If replaceOeT Then
                sSelect = Regex.Replace(sSelect, Regex.Escape("[oe_t].[oe_schl]"), "oe_schl", RegexOptions.IgnoreCase)
            End If

            sSelect = ReplaceFormsVonBis(sSelect, vVon, vBis)

            ' Access first() has no T-SQL counterpart, so max() is used in its place; now() maps
            ' to GetDate().
            sSelect = Regex.Replace(sSelect, Regex.Escape("first("), "max(", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("now()"), "GetDate()", RegexOptions.IgnoreCase)

            ' Every || and & in the text, including those inside literals, becomes the T-SQL
            ' concatenation operator +.
            sSelect = sSelect.Replace("||", "+").Replace("&", "+")
            ' A quoted lone * wildcard becomes the T-SQL % wildcard.
            sSelect = Regex.Replace(sSelect, Regex.Escape("'*'"), "'%'", RegexOptions.IgnoreCase)

            If sSelect.ToLower.Contains($"Create view a_KURS_VerantwortlicheAlleBerechtigung as ".ToLower) Then
                sSelect = Regex.Replace(sSelect, Regex.Escape("[Username]"), "[a_ma_UserOEPlanstelleAlle].[Username]", RegexOptions.IgnoreCase)
            End If

            sSelect = Regex.Replace(sSelect, Regex.Escape(")=true)"), "))", RegexOptions.IgnoreCase)

            sSelect = ReplaceTrimLTrimRTrim(sSelect)

            sSelect = ReplaceIsNull(sSelect)
            ' Access date literals of the form #m/d/yyyy# are matched (1–2, 1–2 and 2–4 digits),
            ' and each one is rebuilt by AccessDateToSqlLiteral.
            sSelect = Regex.Replace(sSelect, "#[0-9]{1,2}\/[0-9]{1,2}\/[0-9]{2,4}#", AddressOf AccessDateToSqlLiteral)


            ' An Access test of a bis value against 0 becomes an IS NULL test.
            sSelect = Regex.Replace(sSelect, Regex.Escape("bis)=0"), "bis) is null", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("[kurs_krs_brec_zuo_t_1.bre"), "[kurs_krs_brec_zuo_t_1].[bre", RegexOptions.IgnoreCase)
            ' Because + now means concatenation, date columns joined to text are converted to
            ' varchar first; otherwise SQL Server would try to convert the text to a date.
            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [T_Kurs_Objekte].[VON]"), "+ convert(varchar,[T_Kurs_Objekte].[VON])", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [T_Kurs_Objekte].[Bis]"), "+ Convert(varchar,[T_Kurs_Objekte].[Bis])", RegexOptions.IgnoreCase)

            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [T_Kurs_Objekte_1].[VON]"), "+ convert(varchar,[T_Kurs_Objekte_1].[VON])", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [T_Kurs_Objekte_1].[Bis]"), "+ Convert(varchar,[T_Kurs_Objekte_1].[Bis])", RegexOptions.IgnoreCase)

            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [PrivilegVon]"), "+ convert(varchar,[PrivilegVon])", RegexOptions.IgnoreCase)
            sSelect = Regex.Replace(sSelect, Regex.Escape("+ [PrivilegBis]"), "+ convert(varchar,[PrivilegBis])", RegexOptions.IgnoreCase)

            ' The trailing space and dot in the patterns leave longer names such as
            ' T_RezertZustaendigAnwendung untouched; statements that drop that table are skipped
            ' entirely.
            If Not sSelect.Contains($"DROP TABLE IF EXISTS [T_RezertZustaendigAnwendung]") Then
                sSelect = Regex.Replace(sSelect, Regex.Escape("T_RezertZustaendig "), "a_RezertZustaendig ", RegexOptions.IgnoreCase)
                sSelect = Regex.Replace(sSelect, Regex.Escape("T_RezertZustaendig."), "a_RezertZustaendig.", RegexOptions.IgnoreCase)

            End If


            ' Same [table.column] split as above, applied to the listed flag columns; the Contains
            ' check skips the replacements when the table is not referenced.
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


            ' ReplaceMid runs only when the text contains mid( in any letter case.
            If sSelect.ToLower.Contains("mid(") Then
                sSelect = ReplaceMid(sSelect)


            End If

            sSelect = ReplaceWildcardInLike(sSelect)
            sSelect = InsertTopIntoInsert(sSelect)

            Return sSelect
        Catch ex As Exception
            ' Err.Description carries the message of the caught exception; callers receive an
            ' empty string rather than an exception.
            MsgBox(Err.Description)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Example: a"b'c becomes 'a' + CHAR(34) + 'b''c', and Nothing becomes ''.
    ''' </summary>
    Private Shared Function ToSqlStringLiteral(ByVal value As String) As String
        Dim text As String = If(value, "")
        Return "'" & text.Replace("'", "''").Replace(Chr(34), "' + CHAR(34) + '") & "'"
    End Function
    ''' <summary>
    ''' Puts [schema]. before the object named after each from, working left to right. Each handled
    ''' from is renamed to a marker so that the next InStr finds the following one, and the markers
    ''' become FROM at the end. Example: "select a from T1" gives "select a FROM [s].T1".
    ''' </summary>
    Friend Function InsertSchemaAfterFrom(ByVal sselect As String, ByVal schema As String)
        If InStr(sselect.ToLower, "from ") = 0 Then
            Return sselect
        Else

            Dim iStart As Integer = InStr(sselect.ToLower(), "from ") + 4
            Dim i As Integer = iStart

            ' Skips one space and then any opening parentheses to reach the first character of the
            ' name.
            While i <> 0
                If Mid(sselect, i, 1) = " " Then
                    i += 1
                End If
                Do While Mid(sselect, i, 1) = "("
                    i += 1
                Loop
                ' i ends on the character before the name, so Left(sselect, i) keeps "from " and
                ' the schema goes right before the name or its opening bracket.
                If IsCharacter(Mid(sselect, i, 1)) Or Mid(sselect, i, 1) = "[" Then
                    i -= 1
                End If
                Regex.Replace(Left(sselect, iStart), "from ", "~dingdong~ ", RegexOptions.IgnoreCase)
                sselect = Regex.Replace(Left(sselect, i), "from ", "~dingdong~ ", RegexOptions.IgnoreCase) + $"[{schema}]." & Right(sselect, sselect.Length - i)
                ' The new position comes from a fresh search of the rebuilt string, which can only
                ' find a from that has not yet been turned into the marker.
                i = InStr(sselect.ToLower(), "from ") + 4
                If InStr(sselect.ToLower(), "from ") = 0 Then
                    Exit While
                End If

            End While
            Return sselect.Replace("~dingdong~", "FROM")
        End If


    End Function
    ''' <summary>
    ''' Same walk as InsertSchemaAfterFrom, but for join; a join followed by a subquery that starts
    ''' with SELECT gets no schema.
    ''' </summary>
    Friend Function InsertSchemaAfterJoin(ByVal sselect As String, ByVal Schema As String)
        If InStr(sselect.ToLower, "join ") = 0 Then
            Return sselect
        Else

            Dim iStart As Integer = InStr(sselect.ToLower(), "join ") + 4
            Dim i As Integer = iStart

            While i <> 0
                If Mid(sselect, i, 1) = " " Then
                    i += 1
                End If
                Do While Mid(sselect, i, 1) = "("
                    i += 1
                Loop
                If IsCharacter(Mid(sselect, i, 1)) Or Mid(sselect, i, 1) = "[" Then
                    i -= 1
                End If
                ' A subquery join is left as plain join text, and i moves forward into the word
                ' SELECT.
                If UCase(Mid(sselect, i + 1, 6)) = "SELECT" Then
                    i += 5
                Else

                    Regex.Replace(Left(sselect, iStart), "join ", "~dingdong~ ", RegexOptions.IgnoreCase)
                    sselect = Regex.Replace(Left(sselect, i), "join ", "~dingdong~ ", RegexOptions.IgnoreCase) + $"[{Schema}]." & Right(sselect, sselect.Length - i)
                End If
                ' Searching from i rather than from the start skips any join that was left
                ' unmarked above.
                i = InStr(i, sselect.ToLower(), "join ")
                If i = 0 Then Exit While
                i += 4
            End While
            Return sselect.Replace("~dingdong~", "JOIN")
        End If


    End Function


    ''' <summary>
    ''' A one-character string counts as a letter when its upper and lower forms differ: "a" gives
    ''' 65 against 97, so True; "1" or "[" give the same code, so False. An empty string makes Asc
    ''' throw.
    ''' </summary>
    Public Function IsCharacter(ByVal Zch As String) As Boolean
        Return Not Asc(UCase(Zch)) = Asc(LCase(Zch))
    End Function

    ''' <summary>
    ''' Returns -1 when SQL Server reports a missing object (and, in drop batches, also a
    ''' select-list grouping error). It returns 0 both on success and on other swallowed errors;
    ''' ExecuteCreateStatements retries only the -1 cases.
    ''' </summary>
    Friend Overrides Function ExecuteCommandNonQuery(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal replaceChr34 As Boolean = True, Optional isCreate As Boolean = False, Optional useIKSM_DB As Boolean = True) As Integer

        If Not isCreate Then
            ' Function definitions and schema drops are sent to the server without rewriting.
            If Not sCommand.ToLower.StartsWith($"/*Function*/".ToLower()) AndAlso Not sCommand.ToLower.StartsWith($"drop schema") Then
                ' These OE_SCHL statements are parsed with replaceOeT set and the others without
                ' it; neither path uses DISTINCT or a search text.
                If sCommand.ToLower.Contains($"a_MA_UserOEBasePlanstelleAlle.OE_SCHL, Left([OE_T].[OE_SCHL], 3)".ToLower) Or
sCommand.ToLower.Contains($"a_MA_UserOEBasePlanstelleAlle.OE_SCHL, Left([OE_T].[OE_SCHL],3) AS OE,".ToLower) _
Or sCommand.ToLower.Contains($"a_MA_UserOEBase.OE_SCHL, Left([OE_T].[OE_SCHL],3) AS OE".ToLower) Or
sCommand.ToLower.Contains($"a_MA_UserOEBase.OE_SCHL, Left([OE_T].[OE_SCHL], 3)".ToLower) Then
                    sCommand = ParseSelect(sCommand, von, bis, replaceChr34, False, "", True)
                Else
                    sCommand = ParseSelect(sCommand, von, bis, replaceChr34, False, "", False)
                End If

            End If


        Else
            ' Create scripts bypass ParseSelect: ParseCreateStatements adds the schema to quoted
            ' names, and [dbo] is moved to the schema.
            sCommand = ParseCreateStatements(sCommand)
            sCommand = sCommand.Replace("[dbo]", $"[{lSchema}]")

        End If
        ' A command that still refers to an Access form cannot run on SQL Server, so it is skipped
        ' and 0 is returned.
        If sCommand.ToLower.Contains("[Forms].".ToLower) Then
            Return 0
        End If

        Dim anzahl As Integer
        ' Each call uses its own connection, disposed at the end, so the shared LConnection is not
        ' affected.
        Using conn As New SqlClient.SqlConnection With {.ConnectionString = LConnectionString}

            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            Using dcmd As SqlClient.SqlCommand = conn.CreateCommand
                ' The running command is stored in g_currentCommand and reset to Nothing once it
                ' finishes.
                G_RE.m_HelpClass.g_currentCommand = dcmd
                ' Allows 900 seconds, that is 15 minutes, per statement.
                dcmd.CommandTimeout = 900
                ' Drop batches run one piece at a time, split on ";", so the statements in them
                ' must not contain ";" themselves. The first piece runs outside Try, so its error
                ' reaches the caller; for later pieces, the last one that fails sets the result.
                If Strings.Left(sCommand, 4).ToLower = "drop" Then


                    Dim arr() As String
                    arr = Split(sCommand, ";")
                    dcmd.CommandText = arr(0)
                    dcmd.ExecuteNonQuery()
                    For i As Integer = 1 To UBound(arr)
                        ' Empty pieces, such as the one after a trailing ";", are skipped.
                        If arr(i) <> "" Then
                            dcmd.CommandText = arr(i)
                            Try

                                dcmd.ExecuteNonQuery()
                            Catch ex As Exception
                                If ex.Message.Contains("Invalid object name") _
Or ex.Message.Contains("is invalid in the select list because") Or ex.Message.Contains("Ungültiger Objektname") Then
                                    anzahl = -1
                                Else
                                    anzahl = 0
                                End If
                            End Try
                        End If
                    Next
                Else
                    dcmd.CommandText = sCommand
                    Try
                        dcmd.ExecuteNonQuery()
                    Catch ex As Exception
                        If ex.Message.Contains("Invalid object name") Then
                            anzahl = -1
                        Else
                            ' For this error, the command is rerun once with GROUP BY removed and
                            ' HAVING turned into WHERE; a failure of that rerun reaches the
                            ' caller.
                            If ex.Message.Contains("Each GROUP BY expression must contain at least one column that is not an outer reference.") Then
                                sCommand = Regex.Replace(RemoveGroupBy(sCommand), "having", "where", RegexOptions.IgnoreCase)
                                dcmd.CommandText = sCommand
                                dcmd.ExecuteNonQuery()
                            End If
                            anzahl = 0
                        End If
                    End Try
                End If

                G_RE.m_HelpClass.g_currentCommand = Nothing

            End Using
            If conn.State = ConnectionState.Open Then conn.Close()
            Return anzahl
        End Using

    End Function
    ''' <summary>
    ''' True only when sys.schemas holds exactly one row with that name; any error counts as not
    ''' existing. Leaves LConnection open.
    ''' </summary>
    Public Function SchemaExists(ByVal sSchema As String) As Boolean
        Using tcmd As SqlClient.SqlCommand = LConnection.CreateCommand
            tcmd.CommandText = "SELECT * FROM sys.schemas WHERE name = @name"
            tcmd.Parameters.AddWithValue("@name", sSchema)
            Try
                If LConnection.State = ConnectionState.Closed Then
                    LConnection.Open()
                End If
                Dim dt As New DataTable
                dt.Load(tcmd.ExecuteReader)
                If dt.Rows.Count = 1 Then
                    Return True
                Else
                    Return False

                End If
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Builds one drop statement per object in the schema with QUOTENAME, for example drop view
    ''' [s].[v];. Views get drop view and every other object type gets drop table. Each statement
    ''' runs on its own and its failure is ignored, so a single call can leave objects behind.
    ''' </summary>
    Public Sub dropViewsAndTables(ByVal sSchema As String)
        Dim sSelect As String = "Select Case When obj.type = 'V' then 'drop view ' + QUOTENAME(sc.name) + '.' + QUOTENAME(obj.name) + ';' else 'drop table ' + QUOTENAME(sc.name) + '.' + QUOTENAME(obj.name) + ';' " _
                                     & "end  from sys.objects obj INNER JOIN sys.schemas sc ON sc.schema_id = obj.schema_id where sc.name = @schema;"

        Using tcmd As SqlClient.SqlCommand = LConnection.CreateCommand
            tcmd.CommandText = sSelect
            tcmd.Parameters.AddWithValue("@schema", sSchema)
            Try
                If LConnection.State = ConnectionState.Closed Then
                    LConnection.Open()
                End If
                Dim dt As New DataTable
                dt.Load(tcmd.ExecuteReader)
                For Each dr As DataRow In dt.Rows
                    Using newTcmd As SqlClient.SqlCommand = LConnection.CreateCommand

                        newTcmd.CommandText = dr(0).ToString
                        Try
                            newTcmd.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try
                    End Using
                Next
            Catch ex As Exception
                Exit Sub
            End Try

        End Using
    End Sub
    ''' <summary>
    ''' Opens the Access file first without a password and, if that fails, again with sPw; a second
    ''' failure reaches the caller. Each table returned by ListAccessTables is copied into the
    ''' schema, and a table that fails to copy is skipped without notice.
    ''' </summary>
    Public Overrides Sub ImportDatenAccessToDb(ByVal sPathAccess As String, Optional sPw As String = "")

        Dim MyConn As System.Data.OleDb.OleDbConnection
        Try
            MyConn = New System.Data.OleDb.OleDbConnection
            MyConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & sPathAccess & "';"
            MyConn.Open()
        Catch ex As System.Exception
            Dim MyConn2 As New OleDbConnection
            MyConn2.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & sPathAccess & "';Jet OLEDB:Database Password=" & sPw & ";"
            MyConn = MyConn2
            MyConn.Open()
        End Try

        Dim imp As New ImportDbUtils
        Dim start As DateTime = Now
        For Each sTableName As String In ListAccessTables(sPathAccess, sPw)
            Try
                imp.CopyOdbcDataToLocalDb(MyConn, LConnection, "SELECT * from [" & sTableName & "];", sTableName, True, False, False, True, True, 30, 0L, True, lSchema)

            Catch ex As Exception

            End Try

        Next
        If MyConn.State <> ConnectionState.Closed Then MyConn.Close()

    End Sub
    ''' <summary>
    ''' Closing and reopening LConnection ends any reader still open on it, since a connection
    ''' serves one open reader at a time unless MARS is enabled. The returned reader stays bound to
    ''' LConnection, so the next call here closes it. Returns Nothing on error, with a message
    ''' unless erroroutput is False or a cancel is pending.
    ''' </summary>
    Friend Overrides Function ExecuteQueryReader(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional useDistinct As Boolean = False, Optional ByVal erroroutput As Boolean = True, Optional ByVal useIKSM_Db As Boolean = True) As SqlClient.SqlDataReader

        If LConnection.State = ConnectionState.Open Then LConnection.Close()

        If LConnection.State = ConnectionState.Closed Then LConnection.Open()
        Using tcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand With {.Connection = LConnection}

            G_RE.m_HelpClass.g_currentCommand = tcmd
            ' 99999 seconds is roughly 27.8 hours, so queries effectively never time out.
            tcmd.CommandTimeout = 99999
            ' Reader queries are always parsed with Chr(34) replacement switched on.
            sCommand = ParseSelect(sCommand, von, bis, True, useDistinct)

            If LConnection.State = ConnectionState.Closed Then LConnection.Open()
            tcmd.CommandText = sCommand

            Try
                G_RE.g_CurrentCommand = tcmd
                Dim adr = tcmd.ExecuteReader
                G_RE.g_CurrentCommand = Nothing
                Return adr
            Catch ex As Exception
                If erroroutput And G_RE.m_HelpClass.m_CancelAction = False Then
                    MsgBox("FEHLER: " & ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
                End If
                Return Nothing

            End Try
        End Using

    End Function

    ''' <summary>
    ''' The bulk copy opens its own connection from the connection string, and KeepIdentity writes
    ''' the source identity values instead of generating new ones. Every DataTable column is mapped
    ''' to the destination column of the same name, so each one must exist there.
    ''' </summary>
    Friend Overrides Sub InsertDataTableToSQlTable(ByRef dt As DataTable, ByVal destinationTableName As String)
        If LConnection.State = ConnectionState.Closed Then LConnection.Open()

        Using s As New SqlClient.SqlBulkCopy(LConnection.ConnectionString, SqlClient.SqlBulkCopyOptions.KeepIdentity)
            For Each col As DataColumn In dt.Columns
                s.ColumnMappings.Add(col.ColumnName, col.ColumnName)
            Next
            s.BulkCopyTimeout = 900

            ' destinationTableName is appended exactly as given: pass "[T_X]" to get "[s].[T_X]".
            s.DestinationTableName = $"[{lSchema}].{destinationTableName}"

            s.WriteToServer(dt)
        End Using
    End Sub
    ''' <summary>
    ''' On the first pass (lstNewCommand is Nothing), every decrypted file in the statement folder
    ''' whose text starts with select becomes a view, and the statements that return -1 are
    ''' collected. Later passes rerun only the collected statements, so the list shrinks on every
    ''' round and the recursion ends.
    ''' </summary>
    Public Overrides Sub ExecuteCreateStatements(Optional lstNewCommand As List(Of String) = Nothing, Optional ByVal count As Integer = 0)
        Dim lstFails As New List(Of String)
        ' The ugrzogrz definition is created before any view, so views that ParseSelect rewrites
        ' to call dbo.ugrzogrz can find it.
        ExecuteCommandNonQuery(My.Resources.ugrzogrz)
        Dim createOneMore As Boolean = False
        If IsNothing(lstNewCommand) Then
            For Each MyFile As String In Directory.GetFiles(Globals.m_CfgStatementPath)
                Dim sr As StreamReader = New StreamReader(MyFile, Encoding.UTF8)
                Dim statement As String = Helper.Decrypt(sr.ReadToEnd)


                If Left(statement.ToLower, 6) = "select" Then
                    ' Example: Query_X.txt gives the view X; only the first Query_ is removed.
                    Dim viewname As String = Replace(Path.GetFileName(MyFile), "Query_", "", 1)
                    viewname = Replace(viewname, ".txt", "")
                    G_RE.UpdateSplashScreen($"Erstelle view {viewname}", False)
                    statement = $"Create View [{viewname}] as " & statement
                    ' Because the text starts with the drop, ExecuteCommandNonQuery splits it on
                    ' ";" and runs the drop before the create; ParseSelect adds the schema to both
                    ' view names.
                    statement = $"Drop View if exists [{viewname}];" & statement

                    ' SQL Server rejects ORDER BY in a view body without TOP, so it is removed.
                    statement = RemoveOrderBy(statement)

                    If statement.ToLower.Contains($"Create View [AR_KURS_141".ToLower) Then
                        statement = RemoveGroupBy(statement)
                    End If
                    Dim dnowincmd As DateTime = Now
                    If ExecuteCommandNonQuery(statement) = -1 Then
                        lstFails.Add(statement)
                    Else
                        createOneMore = True
                    End If
                    Dim di As DateTime = Now
                    ' When a debugger is attached, a view that takes more than 4 seconds halts
                    ' execution for inspection.
                    If DateDiff(DateInterval.Second, dnowincmd, di) > 4 AndAlso Debugger.IsAttached Then
                        Stop
                    End If

                End If
                sr.Close()
            Next

        Else
            Dim prevCount As Integer = lstNewCommand.Count
            ' The statements that fail in this pass become the list for the next pass.
            lstFails.AddRange((From f As String In lstNewCommand Where ExecuteCommandNonQuery(f) = -1))
            ' prevCount > lstFails.Count means at least one view was built in this pass.
            If prevCount > lstFails.Count Then
                createOneMore = True
            End If
        End If
        ' Passes repeat while at least one failed view could be built in the pass before.
        If lstFails.Count > 0 And createOneMore Then ExecuteCreateStatements(lstFails, count + 1)
    End Sub
    ''' <summary>
    ''' Double spaces are collapsed in one pass, so four spaces leave two. Each IF EXISTS "name" and
    ''' CREATE TABLE "name" then becomes [schema].[name] followed by a space.
    ''' </summary>
    Public Function ParseCreateStatements(ByVal sselect As String) As String
        sselect = sselect.Replace("  ", " ")

        Dim lng As Long
        ' Example: in IF EXISTS "T1" x the quote is at lng+10 and the name starts at lng+11; the
        ' closing quote is the 3rd character from there, so the text becomes IF EXISTS [s].[T1]
        ' x.
        Do
            lng = InStr(UCase(sselect), "IF EXISTS " + Chr(34))
            If lng > 0 Then
                Dim iClosing As Long = GetClosingchr34(Mid(sselect, lng + 11))
                If iClosing > 0 Then
                    sselect = Left(sselect, lng + 9) + $"[{lSchema}].[" + Mid(sselect, lng + 11, iClosing - 1) + "] " + Right(sselect, Len(sselect) - (lng + iClosing + 10))
                End If
            End If
        Loop Until lng = 0


        ' Same rewrite for CREATE TABLE, whose opening quote is at lng+13 and whose name starts at
        ' lng+14.
        Do
            lng = InStr(UCase(sselect), "CREATE TABLE " + Chr(34))
            If lng > 0 Then
                Dim iClosing As Long = GetClosingchr34(Mid(sselect, lng + 14))
                If iClosing > 0 Then
                    sselect = Left(sselect, lng + 12) + $"[{lSchema}].[" + Mid(sselect, lng + 14, iClosing - 1) + "] " + Right(sselect, Len(sselect) - (lng + iClosing + 13))
                End If
            End If
        Loop Until lng = 0



        Return sselect
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the first double quote in s, or 0 when there is none; for
    ''' T1"rest it returns 3.
    ''' </summary>
    Public Function GetClosingchr34(ByVal s As String) As Integer

        Dim iCount As Long
        For iCount = 1 To Len(s)
            If Mid(s, iCount, 1) = Chr(34) Then
                Return iCount
            End If
        Next
        Return 0
    End Function


End Class
End Namespace
