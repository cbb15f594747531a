' Part of the SQL Server stand-in: one client connection — login, batches, RPC (sp_executesql),
' transactions, attention and bulk load.
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Friend Class TdsSession
    Implements ISessionContext

    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_INXACT As Integer = &H4, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Folder As String
    Private m_Stream As NetworkStream
    Private m_Out As TdsWriter
    Private m_Db As Database
    Private m_Con As SqliteConnection
    Private m_Tx As SqliteTransaction
    Private m_TxId As Long
    Private m_Cancelled As Boolean
    Private m_Executor As Executor

    Public Sub New(client As TcpClient, folder As String)
        m_Client = client
        m_Folder = folder
    End Sub

    Public ReadOnly Property TranCount As Integer Implements ISessionContext.TranCount
        Get
            ' This is only ever 0 or 1 because a nested BEGIN TRANSACTION is not counted, unlike
            ' SQL Server, where @@TRANCOUNT rises with each nested begin.
            Return If(m_Tx Is Nothing, 0, 1)
        End Get
    End Property

    Public Function FindFunction(name As String) As FunctionDef Implements ISessionContext.FindFunction
        Return m_Executor.FindFunction(name)
    End Function

    Public Sub Run()
        Try
            m_Client.NoDelay = True
            m_Stream = m_Client.GetStream()
            m_Out = New TdsWriter(m_Stream)
            Do
                Dim type As Byte, status As Byte
                Dim data = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                If (status And &H18) <> 0 Then ResetConnection()
                m_Cancelled = False
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(New TdsReader(data))
                    Case &H1 : Batch(New TdsReader(data))
                    Case &H3 : Rpc(New TdsReader(data))
                    Case &HE : TransactionManager(New TdsReader(data))
                    Case &H7 : m_Executor.BulkLoad(New TdsReader(data), m_Out)
                    Case &H6
                        m_Out.WriteDone(&HFD, DONE_ATTN, 0)
                        m_Out.EndMessage()
                    Case Else
                        Throw New IOException("unexpected message type " & type)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session ended: " & ex.ToString())
        Finally
            Try
                If m_Tx IsNot Nothing Then m_Tx.Rollback()
            Catch
            End Try
            If m_Con IsNot Nothing Then m_Con.Dispose()
            m_Client.Close()
        End Try
    End Sub

    ''' <summary>One whole message (all its packets); Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim first = True
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim len = (CInt(header(2)) << 8) Or header(3)
            Dim body = ReadExactly(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Exit Do
            If (header(1) And 2) <> 0 Then
                ' the client abandoned this request
                type = &H6
                Exit Do
            End If
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadExactly(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = m_Stream.Read(b, got, n - got)
            If r = 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>True when the client has sent an attention (cancel) meanwhile.</summary>
    Friend Function AttentionPending() As Boolean
        If m_Cancelled Then Return True
        If m_Client.Available >= 8 Then
            Dim peek(7) As Byte
            m_Client.Client.Receive(peek, 0, 8, SocketFlags.Peek)
            If peek(0) = &H6 Then
                ReadExactly(8 + ((CInt(peek(2)) << 8) Or peek(3)) - 8)
                m_Cancelled = True
            End If
        End If
        Return m_Cancelled
    End Function

    Private Sub ResetConnection()
        If m_Tx IsNot Nothing Then
            m_Tx.Rollback()
            m_Tx = Nothing
        End If
        If m_Executor IsNot Nothing Then m_Executor.Reset()
    End Sub

    ' ---------------------------------------------------------------- login

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = NOT_SUP (no TLS), INSTOPT, THREADID, MARS = off
        Dim data As New MemoryStream
        Dim table As New MemoryStream
        Dim entries = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim tokens = {CByte(0), CByte(1), CByte(2), CByte(3), CByte(4)}
        Dim offset = tokens.Length * 5 + 1
        For k = 0 To tokens.Length - 1
            table.WriteByte(tokens(k))
            table.WriteByte(CByte(offset >> 8))
            table.WriteByte(CByte(offset And &HFF))
            table.WriteByte(CByte(entries(k).Length >> 8))
            table.WriteByte(CByte(entries(k).Length And &HFF))
            data.Write(entries(k), 0, entries(k).Length)
            offset += entries(k).Length
        Next
        table.WriteByte(&HFF)
        m_Out.WriteBytes(table.ToArray())
        m_Out.WriteBytes(data.ToArray())
        m_Out.EndMessage()
    End Sub

    Private Sub Login(r As TdsReader)
        Dim start = r.Pos
        r.Pos = start + 8
        Dim packetSize = r.ReadInt()
        r.Pos = start + 40
        Dim userOff = r.ReadUShort(), userLen = r.ReadUShort()
        r.Pos = start + 68
        Dim dbOff = r.ReadUShort(), dbLen = r.ReadUShort()
        r.Pos = start + userOff
        Dim user = r.ReadUcs2(userLen)
        r.Pos = start + dbOff
        Dim dbName = r.ReadUcs2(dbLen)
        If dbName = "" Then dbName = "master"
        m_Db = Database.GetDatabase(dbName, m_Folder)
        m_Con = m_Db.Open()
        m_Executor = New Executor(Me, m_Db, m_Con)
        m_Out.PacketSize = If(packetSize >= 512 AndAlso packetSize <= 32767, packetSize, 4096)

        m_Out.WriteEnvChange(1, dbName, "master")
        m_Out.WriteEnvChangeBytes(7, SqlType.DefaultCollation, New Byte() {})
        m_Out.WriteEnvChange(2, "us_english", "")
        m_Out.WriteMessage(False, 5701, 0, "Changed database context to '" & dbName & "'.")
        m_Out.WriteToken(&HAD, Sub(w)
                                   w.WriteByte(1)
                                   w.WriteBytes(New Byte() {&H74, 0, 0, 4})
                                   w.WriteBVarChar("Microsoft SQL Server")
                                   w.WriteBytes(New Byte() {15, 0, 7, &HD0})
                               End Sub)
        m_Out.WriteEnvChange(4, m_Out.PacketSize.ToString(), "4096")
        m_Out.WriteDone(&HFD, 0, 0)
        m_Out.EndMessage()
        Console.WriteLine("login " & user & " to " & dbName)
    End Sub

    ' ---------------------------------------------------------------- requests

    Private Sub Batch(r As TdsReader)
        r.SkipAllHeaders()
        Dim sql = r.ReadUcs2(r.Remaining \ 2)
        m_Executor.Run(sql, Nothing, m_Out, False)
        m_Out.WriteDone(&HFD, If(m_Tx IsNot Nothing, DONE_INXACT, 0) Or If(m_Cancelled, DONE_ATTN, 0), 0)
        m_Out.EndMessage()
    End Sub

    Private Sub Rpc(r As TdsReader)
        r.SkipAllHeaders()
        Dim nameLen = r.ReadUShort()
        Dim procName As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUShort()
            procName = If(id = 10, "sp_executesql", "proc#" & id)
        Else
            procName = r.ReadUcs2(nameLen)
        End If
        r.ReadUShort()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.Remaining > 0
            Dim pname = r.ReadBVarChar()
            ' The parameter status flags are discarded, so output parameters never get their
            ' values sent back, unlike SQL Server, which returns them in RETURNVALUE tokens.
            r.ReadByte()
            Dim t = SqlType.Read(r, False)
            values.Add(New KeyValuePair(Of String, Object)(pname, t.ReadValue(r)))
        End While
        ' Only sp_executesql runs here; any other procedure gets error 2812, which SQL Server
        ' gives only for a procedure that does not exist.
        If Not procName.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            m_Out.WriteMessage(True, 2812, 16, "Could not find stored procedure '" & procName & "'.")
            m_Out.WriteDone(&HFE, DONE_ERROR, 0)
            m_Out.EndMessage()
            Return
        End If
        Dim stmt = CStr(values(0).Value)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For k = 2 To values.Count - 1
            params(values(k).Key) = values(k).Value
        Next
        m_Executor.Run(stmt, params, m_Out, True)
        m_Out.WriteByte(&H79)
        m_Out.WriteInt(0)
        m_Out.WriteDone(&HFE, If(m_Tx IsNot Nothing, DONE_INXACT, 0) Or If(m_Cancelled, DONE_ATTN, 0), 0)
        m_Out.EndMessage()
    End Sub

    Private Sub TransactionManager(r As TdsReader)
        r.SkipAllHeaders()
        Dim request = r.ReadUShort()
        Select Case request
            Case 5
                ' The isolation level sent with the begin request is not read, and every
                ' transaction opens as Serializable, whereas SQL Server uses the level the client
                ' asked for.
                BeginTransaction()
                m_Out.WriteEnvChangeBytes(8, BitConverter.GetBytes(m_TxId), New Byte() {})
            Case 7, 8
                Dim old = BitConverter.GetBytes(m_TxId)
                ' A commit or rollback with no open transaction still succeeds here, whereas SQL
                ' Server reports an error.
                If m_Tx IsNot Nothing Then
                    If request = 7 Then m_Tx.Commit() Else m_Tx.Rollback()
                    m_Tx = Nothing
                End If
                m_Out.WriteEnvChangeBytes(If(request = 7, CByte(9), CByte(10)), New Byte() {}, old)
            Case Else
                m_Out.WriteMessage(True, 50000, 16, "Transaction request " & request & " is not supported.")
        End Select
        m_Out.WriteDone(&HFD, 0, 0)
        m_Out.EndMessage()
    End Sub

    Friend Sub BeginTransaction()
        If m_Tx Is Nothing Then
            m_Tx = m_Con.BeginTransaction(IsolationLevel.Serializable)
            m_TxId += 1
        End If
    End Sub

    Friend Sub EndTransaction(commit As Boolean)
        ' The same error 3902 is raised for a rollback, whereas SQL Server reports 3903 for a
        ' ROLLBACK with no matching BEGIN.
        If m_Tx Is Nothing Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If commit Then m_Tx.Commit() Else m_Tx.Rollback()
        m_Tx = Nothing
    End Sub

    Friend ReadOnly Property Transaction As SqliteTransaction
        Get
            Return m_Tx
        End Get
    End Property
End Class
