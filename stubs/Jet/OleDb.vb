' Stand-in for System.Data.OleDb with the Jet provider: an .mdb file here is a SQLite database file
' (see Global.ADODB.JetFile.vb). Compiled into MIDETRA-Miner, where these types take the place of the framework's.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection
        Private m_ConnectionString As String = ""
        Friend Inner As SqliteConnection

        Public Sub New()
        End Sub
        Public Sub New(connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return CStr(New DbConnectionStringBuilder With {.ConnectionString = m_ConnectionString}("Data Source"))
            End Get
        End Property
        ''' <summary>
        ''' A fixed version string is returned here, while OleDbConnection reports the version that
        ''' the provider gives.
        ''' </summary>
        Public Overrides ReadOnly Property ServerVersion As String = "04.00.0000"

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Overrides Sub Open()
            If Inner Is Nothing Then Inner = Global.ADODB.JetFile.Open(m_ConnectionString)
        End Sub

        Public Overrides Sub Close()
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level is ignored. On a closed connection Inner is Nothing, so this
            ' fails with NullReferenceException, while OleDbConnection throws
            ' InvalidOperationException.
            Return Inner.BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class OleDbCommand
        Inherits DbCommand
        Private m_Connection As OleDbConnection

        Public Sub New()
        End Sub
        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            m_Connection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        ''' <summary>
        ''' CommandTimeout, CommandType and the transaction are stored but never used, so every
        ''' command runs as plain text. No check is made that the transaction matches the
        ''' connection's pending one, as OleDbCommand makes.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbTransaction As DbTransaction
        ''' <summary>
        ''' Parameters are not supported here: this property and CreateDbParameter both throw
        ''' NotSupportedException, so a command can carry no parameters, unlike OleDbCommand.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return m_Connection
            End Get
            Set(value As DbConnection)
                m_Connection = CType(value, OleDbConnection)
            End Set
        End Property

        Private Function Inner() As SqliteCommand
            If m_Connection Is Nothing OrElse m_Connection.Inner Is Nothing Then Throw New InvalidOperationException("Die Verbindung ist nicht geöffnet.")
            Return New SqliteCommand(CommandText, m_Connection.Inner)
        End Function

        ''' <summary>
        ''' Cancel and Prepare do nothing here.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Using c = Inner()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using c = Inner()
                Return c.ExecuteScalar()
            End Using
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return New OleDbDataReader(Inner().ExecuteReader(behavior))
        End Function
    End Class

    ''' <summary>
    ''' Rows typed as Jet types them (Integer as Int32, Currency as Decimal, …); the schema table
    ''' gives each column's ADO type as ProviderType and AllowDBNull/IsKey as Booleans.
    ''' </summary>
    Public Class OleDbDataReader
        Inherits DbDataReader
        Private ReadOnly m_Inner As SqliteDataReader
        Private ReadOnly m_Types As New List(Of Integer)

        Friend Sub New(inner As SqliteDataReader)
            m_Inner = inner
            For i = 0 To inner.FieldCount - 1
                m_Types.Add(Global.ADODB.JetFile.AdoType(inner.GetDataTypeName(i)))
            Next
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Dim t = m_Inner.GetSchemaTable()
            If Not t.Columns.Contains("ProviderType") Then t.Columns.Add("ProviderType", GetType(Integer))
            t.Columns("ProviderType").ReadOnly = False
            For Each name In {"AllowDBNull", "IsKey", "DataType"}
                t.Columns(name).ReadOnly = False
            Next
            For i = 0 To t.Rows.Count - 1
                Dim r = t.Rows(i)
                r("ProviderType") = m_Types(i)
                r("DataType") = GetFieldType(i)
                r("AllowDBNull") = TypeOf r("AllowDBNull") Is DBNull OrElse CBool(r("AllowDBNull"))
                r("IsKey") = Not TypeOf r("IsKey") Is DBNull AndAlso CBool(r("IsKey"))
            Next
            Return t
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Select Case CType(m_Types(ordinal), Global.ADODB.DataTypeEnum)
                Case Global.ADODB.DataTypeEnum.adInteger : Return GetType(Integer)
                Case Global.ADODB.DataTypeEnum.adSmallInt : Return GetType(Short)
                Case Global.ADODB.DataTypeEnum.adUnsignedTinyInt : Return GetType(Byte)
                Case Global.ADODB.DataTypeEnum.adBigInt : Return GetType(Long)
                Case Global.ADODB.DataTypeEnum.adDouble : Return GetType(Double)
                Case Global.ADODB.DataTypeEnum.adSingle : Return GetType(Single)
                Case Global.ADODB.DataTypeEnum.adCurrency, Global.ADODB.DataTypeEnum.adNumeric : Return GetType(Decimal)
                Case Global.ADODB.DataTypeEnum.adDate : Return GetType(DateTime)
                Case Global.ADODB.DataTypeEnum.adBoolean : Return GetType(Boolean)
                Case Global.ADODB.DataTypeEnum.adGUID : Return GetType(Guid)
                Case Global.ADODB.DataTypeEnum.adVarBinary, Global.ADODB.DataTypeEnum.adLongVarBinary : Return GetType(Byte())
                Case Else : Return GetType(String)
            End Select
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim v = m_Inner.GetValue(ordinal)
            If TypeOf v Is DBNull Then Return v
            Dim t = GetFieldType(ordinal)
            If t Is GetType(Guid) Then Return If(TypeOf v Is Guid, v, New Guid(v.ToString()))
            If t Is GetType(Byte()) OrElse t Is v.GetType() Then Return v
            If t Is GetType(DateTime) AndAlso TypeOf v Is String Then Return DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
            Return Convert.ChangeType(v, t, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return m_Inner.FieldCount
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return m_Inner.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_Inner.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return m_Inner.RecordsAffected
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides Function Read() As Boolean
            Return m_Inner.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return m_Inner.NextResult()
        End Function
        Public Overrides Sub Close()
            m_Inner.Close()
        End Sub
        Public Overrides Function GetName(ordinal As Integer) As String
            Return m_Inner.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return m_Inner.GetOrdinal(name)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return m_Inner.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return m_Inner.IsDBNull(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
        ''' <summary>
        ''' The typed getters convert with the VB conversion functions, so GetInt32 on a Double
        ''' value rounds it, while OleDbDataReader throws InvalidCastException when the stored type
        ''' differs.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return CBool(GetValue(ordinal))
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return CByte(GetValue(ordinal))
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return m_Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return CChar(GetValue(ordinal))
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return m_Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return CDate(GetValue(ordinal))
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return CDec(GetValue(ordinal))
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return CDbl(GetValue(ordinal))
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return CSng(GetValue(ordinal))
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return CType(GetValue(ordinal), Guid)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return CShort(GetValue(ordinal))
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return CInt(GetValue(ordinal))
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return CLng(GetValue(ordinal))
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return CStr(GetValue(ordinal))
        End Function
    End Class

    ''' <summary>Fills a DataTable with the rows of a SELECT, over its own connection.</summary>
    Public Class OleDbDataAdapter
        Private ReadOnly m_Select As String
        Private ReadOnly m_ConnectionString As String

        Public Sub New(selectCommandText As String, selectConnectionString As String)
            m_Select = selectCommandText
            m_ConnectionString = selectConnectionString
        End Sub

        ''' <summary>
        ''' Only this constructor and Fill(DataTable) exist, and the adapter always opens its own
        ''' connection. The result is the growth in row count, so rows that DataTable.Load merges
        ''' into existing rows by primary key are not counted, while OleDbDataAdapter.Fill counts
        ''' rows added or refreshed.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Using con As New OleDbConnection(m_ConnectionString)
                con.Open()
                Using cmd As New OleDbCommand(m_Select, con)
                    Using r = cmd.ExecuteReader()
                        Dim before = dataTable.Rows.Count
                        dataTable.Load(r)
                        Return dataTable.Rows.Count - before
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
