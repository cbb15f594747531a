' Part of the SQL Server stand-in: reading and writing TDS messages.
Imports System.Net.Sockets

''' <summary>Reads the payload of one message.</summary>
Friend Class TdsReader
    Private ReadOnly m_Data As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte())
        m_Data = data
    End Sub
    Public ReadOnly Property Remaining As Integer
        Get
            Return m_Data.Length - Pos
        End Get
    End Property
    Public Function ReadByte() As Byte
        Pos += 1
        Return m_Data(Pos - 1)
    End Function
    Public Function ReadUShort() As Integer
        Pos += 2
        Return m_Data(Pos - 2) Or (CInt(m_Data(Pos - 1)) << 8)
    End Function
    Public Function ReadInt() As Integer
        Pos += 4
        Return BitConverter.ToInt32(m_Data, Pos - 4)
    End Function
    Public Function ReadLong() As Long
        Pos += 8
        Return BitConverter.ToInt64(m_Data, Pos - 8)
    End Function
    Public Function ReadBytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(m_Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function ReadUcs2(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(m_Data, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function
    Public Function ReadBVarChar() As String
        Return ReadUcs2(ReadByte())
    End Function
    Public Function ReadUsVarChar() As String
        Return ReadUcs2(ReadUShort())
    End Function
    ''' <summary>A partially length-prefixed value; Nothing for NULL.</summary>
    Public Function ReadPlp() As Byte()
        Dim total = ReadLong()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk = ReadInt()
            If chunk = 0 Then Exit Do
            ms.Write(m_Data, Pos, chunk)
            Pos += chunk
        Loop
        Return ms.ToArray()
    End Function
    Public Sub SkipAllHeaders()
        If Remaining >= 4 Then
            Dim total = BitConverter.ToInt32(m_Data, Pos)
            If total >= 4 AndAlso total <= Remaining Then Pos += total
        End If
    End Sub
End Class

''' <summary>Writes a response; full packets are sent as the buffer fills.</summary>
Friend Class TdsWriter
    Private ReadOnly m_Stream As Stream
    Private m_Buf As New MemoryStream
    Public PacketSize As Integer = 4096
    Private m_PacketId As Byte = 1

    Public Sub New(stream As Stream)
        m_Stream = stream
    End Sub

    Public Sub WriteByte(b As Byte)
        m_Buf.WriteByte(b)
        SendFull()
    End Sub
    Public Sub WriteUShort(v As Integer)
        m_Buf.WriteByte(CByte(v And &HFF))
        m_Buf.WriteByte(CByte((v >> 8) And &HFF))
        SendFull()
    End Sub
    Public Sub WriteInt(v As Integer)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub WriteLong(v As Long)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub WriteBytes(b As Byte())
        WriteBytes(b, 0, b.Length)
    End Sub
    Public Sub WriteBytes(b As Byte(), offset As Integer, count As Integer)
        m_Buf.Write(b, offset, count)
        SendFull()
    End Sub
    Public Sub WriteBVarChar(s As String)
        s = If(s, "")
        WriteByte(CByte(s.Length))
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub WriteUsVarChar(s As String)
        s = If(s, "")
        WriteUShort(s.Length)
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose 2-byte length precedes its body.</summary>
    Public Sub WriteToken(tokenType As Byte, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter(Nothing) With {.PacketSize = Integer.MaxValue}
        body(inner)
        Dim data = inner.m_Buf.ToArray()
        WriteByte(tokenType)
        WriteUShort(data.Length)
        WriteBytes(data)
    End Sub

    Private Sub SendFull()
        While m_Stream IsNot Nothing AndAlso m_Buf.Length >= PacketSize - 8
            Dim all = m_Buf.ToArray()
            SendPacket(all, 0, PacketSize - 8, False)
            m_Buf = New MemoryStream
            m_Buf.Write(all, PacketSize - 8, all.Length - (PacketSize - 8))
        End While
    End Sub

    ''' <summary>Sends what is left as the message's last packet.</summary>
    Public Sub EndMessage()
        Dim all = m_Buf.ToArray()
        SendPacket(all, 0, all.Length, True)
        m_Buf = New MemoryStream
        m_PacketId = 1
    End Sub

    Private Sub SendPacket(data As Byte(), offset As Integer, count As Integer, last As Boolean)
        Dim header(7) As Byte
        header(0) = 4
        header(1) = If(last, CByte(1), CByte(0))
        header(2) = CByte(((count + 8) >> 8) And &HFF)
        header(3) = CByte((count + 8) And &HFF)
        ' Bytes 4 and 5 (the SPID) and the window byte stay zero here, whereas SQL Server puts the
        ' connection's session id in the header of every packet it sends.
        header(6) = m_PacketId
        m_PacketId = CByte((m_PacketId + 1) And &HFF)
        m_Stream.Write(header, 0, 8)
        m_Stream.Write(data, offset, count)
        If last Then m_Stream.Flush()
    End Sub

    ' ---------------------------------------------------------------- tokens

    Public Sub WriteDone(tokenType As Byte, status As Integer, rows As Long)
        WriteByte(tokenType)
        WriteUShort(status)
        ' The current-command field is always &HC1 (SELECT) here, whatever statement ran, whereas
        ' SQL Server reports the command that produced the DONE token.
        WriteUShort(&HC1)
        WriteLong(rows)
    End Sub

    Public Sub WriteMessage(isError As Boolean, number As Integer, severity As Byte, text As String)
        WriteToken(If(isError, CByte(&HAA), CByte(&HAB)),
                   Sub(w)
                       w.WriteInt(number)
                       ' State is always 1, the server name is fixed, the procedure name is empty
                       ' and the line number is always 1, whereas SQL Server fills these in from
                       ' where the message arose.
                       w.WriteByte(1)
                       w.WriteByte(severity)
                       w.WriteUsVarChar(text)
                       w.WriteBVarChar("SQLSTANDIN")
                       w.WriteBVarChar("")
                       w.WriteInt(1)
                   End Sub)
    End Sub

    Public Sub WriteEnvChange(type As Byte, newValue As String, oldValue As String)
        WriteToken(&HE3, Sub(w)
                             w.WriteByte(type)
                             w.WriteBVarChar(newValue)
                             w.WriteBVarChar(oldValue)
                         End Sub)
    End Sub

    Public Sub WriteEnvChangeBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        WriteToken(&HE3, Sub(w)
                             w.WriteByte(type)
                             w.WriteByte(CByte(newValue.Length))
                             w.WriteBytes(newValue)
                             w.WriteByte(CByte(oldValue.Length))
                             w.WriteBytes(oldValue)
                         End Sub)
    End Sub
End Class
