' Copies a source query's result into a SQL Server table that is rebuilt each time from the
' query's schema. The source reader's schema table drives everything: each source column yields a
' destination column definition, an insert parameter and possibly an index key. After the table is
' dropped and recreated, rows are read from the source with an OleDb adapter and written through a
' SqlDataAdapter whose INSERT comes from a SqlCommandBuilder. The shared type mapper is called
' once per column while the CREATE TABLE text is built.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ADODB
Imports WelneVio.Modules

Namespace Daten
Public Class ImportDbUtils
    ''' <summary>
    ''' Maps an ADO provider type to the SQL Server type used for column DDL and parameters. Date
    ''' and timestamp both become DateTime2, which the caller later narrows to datetime2(0).
    ''' adNumeric goes to Float and adSmallInt to Int. An unlisted ADO type is returned as its
    ''' numeric value cast to SqlDbType.
    ''' </summary>
    Private Shared Function ConvertOdbcTypeToDbType(oAdodbType As DataTypeEnum) As SqlDbType
        Select Case oAdodbType
            Case DataTypeEnum.adBigInt
                Return SqlDbType.BigInt
            Case DataTypeEnum.adBinary
                Return SqlDbType.Binary
            Case DataTypeEnum.adBoolean
                Return SqlDbType.Bit
            Case DataTypeEnum.adChar
                Return SqlDbType.Char
            Case DataTypeEnum.adDate
                Return SqlDbType.DateTime2
            Case DataTypeEnum.adDBTimeStamp
                Return SqlDbType.DateTime2
            Case DataTypeEnum.adDecimal
                Return SqlDbType.Decimal
            Case DataTypeEnum.adDouble
                Return SqlDbType.Float
            Case DataTypeEnum.adInteger
                Return SqlDbType.Int
            Case DataTypeEnum.adNumeric
                Return SqlDbType.Float
            Case DataTypeEnum.adSmallInt
                Return SqlDbType.Int
            Case DataTypeEnum.adTinyInt
                Return SqlDbType.TinyInt
            Case DataTypeEnum.adVarBinary
                Return SqlDbType.Binary
            Case DataTypeEnum.adVarChar
                Return SqlDbType.VarChar
            Case DataTypeEnum.adLongVarWChar
                Return SqlDbType.NVarChar
            Case DataTypeEnum.adVarWChar
                Return SqlDbType.NVarChar
            Case DataTypeEnum.adWChar
                Return SqlDbType.NChar
            Case DataTypeEnum.adSingle
                Return SqlDbType.Real
            Case DataTypeEnum.adCurrency
                Return SqlDbType.Money
            Case DataTypeEnum.adUnsignedTinyInt
                Return SqlDbType.TinyInt
            Case DataTypeEnum.adGUID
                Return SqlDbType.UniqueIdentifier
            Case DataTypeEnum.adLongVarBinary
                Return SqlDbType.Image
            Case Else
                Return oAdodbType
        End Select
    End Function

    ''' <summary>
    ''' Returns False only when the outer Try catches an error. Failures inside the inner copy block
    ''' are logged and the connections closed, but the result stays True. Connections are closed and
    ''' disposed at the end only when their flag is set.
    ''' </summary>
    Public Function CopyOdbcDataToLocalDb(source As IDbConnection, destination As SqlConnection, sourceSql As String, destinationTableName As String, Optional logInsertErrors As Boolean = True, Optional closeDestinationConnectionOnEnd As Boolean = True, Optional closeSourceConnectionOnEnd As Boolean = True, Optional abortOnInsertError As Boolean = True, Optional useCharForDbTypeString As Boolean = True, Optional iCommandTimeout As Integer = 30, Optional numberOfRowsForInsertTransaction As Long = 0, Optional firstAsPrimary As Boolean = False, Optional sschema As String = "") As Boolean
        Dim sourceCommand As IDbCommand = source.CreateCommand
        Dim insertTransaction As SqlTransaction = Nothing
        Dim transactionRowCounter As Long = 0
        Dim returnSuccesful As Boolean = True

        sourceCommand.CommandText = sourceSql
        sourceCommand.CommandTimeout = iCommandTimeout
        Try
            If destination.State = ConnectionState.Closed Then destination.Open()
            If source.State = ConnectionState.Closed Then source.Open()

            ' GetSchemaTable gives one row per result column with ColumnName, ProviderType,
            ' ColumnSize, NumericPrecision, NumericScale, AllowDBNull and IsKey. The loop below
            ' reads all of these; the source rows themselves are not read here.
            Dim dataInfoTable = sourceCommand.ExecuteReader().GetSchemaTable()

            Dim oInsCommand = destination.CreateCommand
            Dim oInsErrorCommand = destination.CreateCommand
            Dim fields As String = String.Empty
            Dim parameters As String = String.Empty
            Dim destinationTableSql As String
            Dim destinationCreateTableSql As String
            Dim destinationTableIndex1Sql As String
            Dim iRow As Integer = 1

            ' An empty schema gives bare bracketed names. Otherwise every DROP, CREATE and INDEX
            ' statement is qualified as [schema].[table].
            If sschema = "" Then
                destinationTableSql = String.Format("DROP TABLE IF EXISTS [{0}];", destinationTableName)
                destinationCreateTableSql = "CREATE TABLE [" & destinationTableName & "] ("
                destinationTableIndex1Sql = String.Format("CREATE INDEX Index1 ON [{0}] (", destinationTableName)
            Else
                destinationTableSql = String.Format("DROP TABLE IF EXISTS  [{0}].[{1}];", sschema, destinationTableName)
                destinationCreateTableSql = String.Format("CREATE TABLE [{0}].[{1}] (", sschema, destinationTableName)
                destinationTableIndex1Sql = String.Format("CREATE INDEX Index1 ON [{0}].[{1}] (", sschema, destinationTableName)
            End If

            For Each iDataInfoRow As DataRow In dataInfoTable.Rows
                Dim OdbcDataType As SqlDbType

                ' A column named personal_nr, matched case-insensitively, is always typed VarChar
                ' whatever its provider type.
                If iDataInfoRow("ColumnName").tolower = "personal_nr" Then
                    OdbcDataType = SqlDbType.VarChar
                Else
                    OdbcDataType = ConvertOdbcTypeToDbType(CType(iDataInfoRow("ProviderType"), DataTypeEnum))
                End If

                If fields.Length > 0 Then fields &= ", "
                If parameters.Length > 0 Then parameters &= ", "
                ' Two parallel lists are kept. "@[A], @[B]" later loses its @ signs to become the
                ' column list, and "@A, @B" is the VALUES list. For columns A and B the insert
                ' reads ( [A], [B] ) values ( @A, @B ).
                parameters &= "@[" & iDataInfoRow("ColumnName").ToString() & "]"
                fields &= "@" & iDataInfoRow("ColumnName").ToString()

                Dim insParameters As SqlParameter = oInsCommand.CreateParameter()
                insParameters.ParameterName = "@" & iDataInfoRow("ColumnName").ToString()
                insParameters.SourceColumn = iDataInfoRow("ColumnName").ToString()
                insParameters.SqlDbType = OdbcDataType

                oInsCommand.Parameters.Add(insParameters)

                ' insert destination table
                transactionRowCounter += 1

                If transactionRowCounter > 1 Then
                    destinationCreateTableSql &= ", "

                End If

                ' With typed columns, the SqlDbType name is the SQL type. The case-insensitive
                ' regex also matches inside NVarChar, so VarChar becomes VarChar(255), NVarChar
                ' becomes NVarChar(255), and adLongVarWChar columns get VarChar(max) or
                ' NVarChar(max). When the flag is off, every column is created as TEXT.
                If useCharForDbTypeString And OdbcDataType <> SqlDbType.SmallInt And OdbcDataType <> SqlDbType.Variant Then
                    If Not (iDataInfoRow("ProviderType") = DataTypeEnum.adLongVarWChar) Then

                        destinationCreateTableSql &= "[" & iDataInfoRow("ColumnName") & "] " & Regex.Replace(OdbcDataType.ToString(), "VarChar", "VarChar(255)", RegexOptions.IgnoreCase)
                    Else
                        destinationCreateTableSql &= "[" & iDataInfoRow("ColumnName") & "] " & Regex.Replace(OdbcDataType.ToString(), "VarChar", "VarChar(max)", RegexOptions.IgnoreCase)
                    End If
                    ' Fixed-length and decimal columns take the source's length, precision and scale.
                    If OdbcDataType = SqlDbType.Char Or OdbcDataType = SqlDbType.NChar Or OdbcDataType = SqlDbType.Binary Then destinationCreateTableSql &= "(" & iDataInfoRow("ColumnSize") & ")"
                    ' Decimal columns take precision and scale from the schema row. For example,
                    ' precision 18 and scale 2 give Decimal(18, 2).
                    If OdbcDataType = SqlDbType.Decimal Then destinationCreateTableSql &= "(" & iDataInfoRow("NumericPrecision") & ", " & iDataInfoRow("NumericScale") & ")"
                Else
                    destinationCreateTableSql &= "[" & iDataInfoRow("ColumnName") & "] " + "TEXT"
                End If
                ' Nullability and primary key come straight from the source schema row. Several
                ' IsKey columns would each get their own PRIMARY KEY clause.
                If Not CType(iDataInfoRow("AllowDBNull"), Boolean) Then
                    destinationCreateTableSql &= " NOT NULL"
                End If
                If CType(iDataInfoRow("IsKey"), Boolean) Then
                    destinationCreateTableSql &= " PRIMARY KEY"
                End If

                ' maximal 3 Felder indexieren
                If iRow < 4 Then
                    If iRow = 1 Then
                        destinationTableIndex1Sql += IIf(iDataInfoRow("ColumnName") = "User" Or iDataInfoRow("ColumnName") = "Name", $"[{iDataInfoRow("ColumnName")}]", iDataInfoRow("ColumnName"))
                    Else
                        destinationTableIndex1Sql += ", " & IIf(iDataInfoRow("ColumnName") = "User" Or iDataInfoRow("ColumnName") = "Name", $"[{iDataInfoRow("ColumnName")}]", iDataInfoRow("ColumnName"))
                    End If
                End If
                iRow += 1

            Next

            destinationCreateTableSql &= ");"
            destinationTableIndex1Sql &= ");"

            Dim tablecommand = destination.CreateCommand
            Try
                ' Aufräumen
                tablecommand.CommandText = destinationTableSql
                tablecommand.ExecuteNonQuery()

                ' The regex runs over the whole CREATE statement, so every DateTime2 column
                ' becomes datetime2(0), which keeps whole seconds.
                tablecommand.CommandText = Regex.Replace(destinationCreateTableSql, "DateTime2", "datetime2(0)", RegexOptions.IgnoreCase)
                tablecommand.ExecuteNonQuery()
                tablecommand.CommandText = destinationTableIndex1Sql
                tablecommand.ExecuteNonQuery()
            Catch ex As Exception
                ' An index failure caused by an unindexable column type, such as TEXT or
                ' max-length columns, is silently ignored. Any other DDL error is logged. In both
                ' cases the import carries on.
                If ex.Message.Contains("is of a type that is invalid for use as a key column in an index.") Then

                Else
                    logCls.WriteLogEntry(0, String.Format("Fehler beim erstellen der Tabelle {0};{1}", destinationTableName, ex.Message), ex)
                End If

            End Try

            ' oInsCommand is prepared with this transaction and parameter set, but the rows below
            ' are written by the adapter's generated command, not by oInsCommand.
            insertTransaction = destination.BeginTransaction()
            oInsCommand.Transaction = insertTransaction
            If sschema = "" Then
                oInsCommand.CommandText = String.Format("insert into [{0}] ( {1} ) values ( {2} );", destinationTableName, parameters.Replace("@", String.Empty), fields)
                oInsCommand.CommandTimeout = iCommandTimeout
            Else
                With oInsCommand
                    .CommandText = String.Format("insert into [{3}].[{0}] ( {1} ) values ( {2} );", destinationTableName, parameters.Replace("@", String.Empty), fields, sschema)
                    .CommandTimeout = iCommandTimeout
                End With
            End If
            ' Error rows target a table named IMPORTERRORS_ followed by the upper-cased
            ' destination table name.
            oInsErrorCommand.CommandText = "INSERT INTO [IMPORTERRORS_" & destinationTableName.ToUpper & "] (ERROR_DATETIME, ERROR_ROW, ERROR_MSG) VALUES ('now'), @ErrorRow, @ErrorMsg);"

            With oInsErrorCommand
                .Parameters.Add(New SqlParameter("@ErrorRow", SqlDbType.NVarChar))
                .Parameters.Add(New SqlParameter("@ErrorMsg", SqlDbType.NVarChar))
                .CommandTimeout = iCommandTimeout
            End With
            Try
                Dim qsTable As New DataTable
                If source.State = ConnectionState.Closed Then source.Open()
                ' The data is fetched again through a new OleDb adapter built from the source
                ' connection string. It selects every column of a table named like the
                ' destination, not sourceSql, so the source must expose that table name.
                Dim oAdapter As OleDbDataAdapter = _
                    New OleDbDataAdapter("SELECT * FROM [" & destinationTableName & "]", source.ConnectionString)
                oAdapter.Fill(qsTable)
                source.Close()

                If destination.State = ConnectionState.Closed Then destination.Open()
                Dim sqladapter As SqlDataAdapter

                If sschema = "" Then
                    ' This SELECT only supplies the new table's schema to the command builder; no
                    ' destination rows are read.
                    sqladapter = New SqlDataAdapter("SELECT * FROM [" & destinationTableName & "]", destination)
                Else
                    sqladapter = New SqlDataAdapter("SELECT * FROM [" & sschema & "].[" & destinationTableName & "]", destination)
                End If

                Dim sqlbuilder As SqlCommandBuilder = New SqlCommandBuilder(sqladapter)

                ' The first transaction is committed with no rows written, which frees the
                ' connection before a fresh transaction is opened for the bulk write.
                If Not insertTransaction Is Nothing Then insertTransaction.Commit()

                For Each row As DataRow In qsTable.Rows
                    ' Fill leaves rows Unchanged, and Update would send nothing for them. Marking
                    ' each row Added makes Update issue one INSERT per row.
                    row.SetAdded()
                    For Each item In row.ItemArray
                    Next
                Next
                Dim sqlInsert As SqlCommand = sqlbuilder.GetInsertCommand()
                insertTransaction = destination.BeginTransaction()
                ' SqlClient refuses to run a command on a connection with a pending transaction
                ' unless the command is enlisted in it. The builder's insert command is therefore
                ' bound before Update runs.
                sqlInsert.Transaction = insertTransaction
                G_RE.UpdateSplashScreen("Importiere " & destinationTableName, False)
                sqladapter.Update(qsTable)

                insertTransaction.Commit()
            Catch ex As Exception
                ' Both connections are closed here, so the end-of-method Close calls act on
                ' already-closed connections.
                If source.State = ConnectionState.Open Then source.Close()
                If destination.State = ConnectionState.Open Then destination.Close()
                logCls.WriteLogEntry(0, $";import Table {destinationTableName} failed with error " & ex.Message, ex)
                ' Only this one HResult skips the message box; every other failure is also shown
                ' to the user.
                If ex.HResult = -2147217900 Then 'Syntaxfehler beim Konvertieren
                Else
                    MessageBox.Show("Import failed with error: " & Environment.NewLine & Environment.NewLine)
                End If
            End Try
        Catch ex As Exception
            logCls.WriteLogEntry(0, $";import Table {destinationTableName} failed with error " & ex.Message, ex)
            MsgBox(ex.Message)
            returnSuccesful = False
        End Try
        ' Dispose follows Close, so a caller that passes True must not reuse the connection
        ' object.
        If closeDestinationConnectionOnEnd Then
            destination.Close()
            destination.Dispose()
        End If

        If closeSourceConnectionOnEnd Then
            source.Close()
            source.Dispose()
        End If

        Return returnSuccesful
    End Function

End Class
End Namespace
