' Stand-in for Access/Jet (OLE DB provider Microsoft.Jet.OLEDB.4.0): an .mdb file here is a SQLite
' database file, opened with Mono.Data.Sqlite. Compiled into MIDETRA-Miner with OleDb.vb and ADODB.vb.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.ADODB
Friend Module JetFile
    ''' <summary>Opens the database named by a Jet connection string's Data Source.</summary>
    Function Open(connectionString As String) As SqliteConnection
        Dim b As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
        Dim path As String = CStr(b("Data Source")).Trim().Trim("'"c)
        If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\", "/")
        If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("Die Datei '" & path & "' wurde nicht gefunden.", path)
        Dim header(15) As Byte
        Using fs = IO.File.OpenRead(path)
            fs.Read(header, 0, 16)
        End Using
        ' Only a file that starts with the SQLite header text is opened; a file in Jet's own
        ' format, which the Jet provider reads, is refused here with InvalidOperationException.
        If Text.Encoding.ASCII.GetString(header, 0, 15) <> "SQLite format 3" Then Throw New InvalidOperationException("Unerkanntes Datenbankformat '" & path & "'.")
        Dim con As New SqliteConnection("Data Source=" & path & ";Version=3;")
        con.Open()
        Return con
    End Function

    ''' <summary>The ADO type (DataTypeEnum value) of a column's declared type.</summary>
    Function AdoType(declaredType As String) As Integer
        Dim t = UCase(If(declaredType, "")).Trim()
        If t.Contains("(") Then t = t.Substring(0, t.IndexOf("(")).Trim()
        Select Case t
            Case "MEMO", "LONGTEXT", "NTEXT", "LONGCHAR" : Return Global.ADODB.DataTypeEnum.adLongVarWChar
            Case "TEXT", "VARCHAR", "NVARCHAR", "STRING", "CHAR", "NCHAR" : Return Global.ADODB.DataTypeEnum.adVarWChar
            Case "INTEGER", "INT", "LONG", "COUNTER", "AUTOINCREMENT" : Return Global.ADODB.DataTypeEnum.adInteger
            Case "SMALLINT", "SHORT" : Return Global.ADODB.DataTypeEnum.adSmallInt
            Case "TINYINT", "BYTE" : Return Global.ADODB.DataTypeEnum.adUnsignedTinyInt
            Case "BIGINT" : Return Global.ADODB.DataTypeEnum.adBigInt
            Case "DOUBLE", "FLOAT" : Return Global.ADODB.DataTypeEnum.adDouble
            Case "REAL", "SINGLE" : Return Global.ADODB.DataTypeEnum.adSingle
            Case "CURRENCY", "MONEY" : Return Global.ADODB.DataTypeEnum.adCurrency
            Case "DECIMAL", "NUMERIC" : Return Global.ADODB.DataTypeEnum.adNumeric
            Case "DATETIME", "DATE", "TIME", "TIMESTAMP" : Return Global.ADODB.DataTypeEnum.adDate
            Case "BIT", "YESNO", "BOOLEAN", "LOGICAL" : Return Global.ADODB.DataTypeEnum.adBoolean
            Case "GUID", "UNIQUEIDENTIFIER" : Return Global.ADODB.DataTypeEnum.adGUID
            Case "BINARY", "VARBINARY" : Return Global.ADODB.DataTypeEnum.adVarBinary
            Case "LONGBINARY", "BLOB", "IMAGE", "OLEOBJECT" : Return Global.ADODB.DataTypeEnum.adLongVarBinary
            Case Else : Return Global.ADODB.DataTypeEnum.adVarWChar
        End Select
    End Function
End Module
End Namespace
