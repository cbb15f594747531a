' Stand-in for ADODB (Microsoft ActiveX Data Objects) over Access/Jet files: an .mdb file here is a
' SQLite database file (see JetFile.vb). Only what the program calls: open, table schema, recordset.
Namespace Global.ADODB
    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adTinyInt = 16
        adUnsignedTinyInt = 17
        adBigInt = 20
        adGUID = 72
        adBinary = 128
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

    Public Enum SchemaEnum
        adSchemaTables = 20
    End Enum

    Public Class Field
        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
    End Class

    Public Class Fields
        Private ReadOnly m_Row As DataRow
        Friend Sub New(row As DataRow)
            m_Row = row
        End Sub
        Default Public ReadOnly Property Item(name As String) As Field
            Get
                Return New Field(m_Row(name))
            End Get
        End Property
    End Class

    ''' <summary>Forward-only rows of a result.</summary>
    Public Class Recordset
        Private ReadOnly m_Rows As DataTable
        Private m_Pos As Integer
        Friend Sub New(rows As DataTable)
            m_Rows = rows
        End Sub
        Public ReadOnly Property EOF As Boolean
            Get
                Return m_Pos >= m_Rows.Rows.Count
            End Get
        End Property
        Public ReadOnly Property Fields As Fields
            Get
                If EOF Then Throw New InvalidOperationException("Kein aktueller Datensatz.")
                Return New Fields(m_Rows.Rows(m_Pos))
            End Get
        End Property
        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Kein aktueller Datensatz.")
            m_Pos += 1
        End Sub
    End Class

    Public Class ConnectionClass
        Private m_Con As Mono.Data.Sqlite.SqliteConnection

        Public Sub Open(Optional connectionString As String = "", Optional userId As String = "", Optional password As String = "", Optional options As Integer = -1)
            ' User ID, password and options are ignored here, while ADO's Connection.Open passes
            ' the user and password on to the provider.
            m_Con = JetFile.Open(connectionString)
        End Sub

        ''' <summary>adSchemaTables: TABLE_NAME and TABLE_TYPE ("TABLE", "VIEW", "SYSTEM TABLE").</summary>
        Public Function OpenSchema(schema As SchemaEnum) As Recordset
            ' Any schema other than adSchemaTables throws NotSupportedException here, while ADO's
            ' OpenSchema serves many more.
            If schema <> SchemaEnum.adSchemaTables Then Throw New NotSupportedException(schema.ToString())
            ' Only TABLE_NAME and TABLE_TYPE are filled, while ADO's adSchemaTables rowset also
            ' has catalog, schema and description columns.
            Dim t As New DataTable
            t.Columns.Add("TABLE_NAME")
            t.Columns.Add("TABLE_TYPE")
            Using cmd = m_Con.CreateCommand()
                cmd.CommandText = "SELECT name, type FROM sqlite_master WHERE type IN ('table','view') ORDER BY name"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim name = r.GetString(0)
                        t.Rows.Add(name, If(name.StartsWith("sqlite_") OrElse name.StartsWith("MSys"), "SYSTEM TABLE", UCase(r.GetString(1))))
                    End While
                End Using
            End Using
            Return New Recordset(t)
        End Function

        Public Sub Close()
            If m_Con IsNot Nothing Then m_Con.Close()
        End Sub
    End Class
End Namespace
