' Part of the SQL Server stand-in: SQL Server data types on the wire (TDS 7.4 TYPE_INFO and values).
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>A column or parameter type as TDS describes it.</summary>
Friend Class SqlType
    Public Code As Byte           ' TDS type code
    Public Length As Integer      ' max length in bytes (-1: max, sent as PLP)
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = Nothing
    Public NotNull As Boolean     ' a NOT NULL column: sent in the fixed-length form where the type has one

    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
    Public Const MONEYN As Byte = &H6E, DATETIMN As Byte = &H6F, DATEN As Byte = &H28, DATETIME2N As Byte = &H2A, GUIDTYPE As Byte = &H24
    Public Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, BIGVARCHR As Byte = &HA7, BIGCHAR As Byte = &HAF
    Public Const BIGVARBIN As Byte = &HA5, BIGBINARY As Byte = &HAD, TEXTTYPE As Byte = &H23, NTEXTTYPE As Byte = &H63, IMAGETYPE As Byte = &H22

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return Length = -1 AndAlso (Code = NVARCHAR OrElse Code = BIGVARCHR OrElse Code = BIGVARBIN)
        End Get
    End Property

    ''' <summary>The fixed-length type code SQL Server sends for a NOT NULL column; 0 for a nullable column or a type without one.</summary>
    Private ReadOnly Property FixedCode As Byte
        Get
            If Not NotNull Then Return 0
            Select Case Code
                Case INTN : Return If(Length = 1, &H30, If(Length = 2, &H34, If(Length = 4, &H38, &H7F)))
                Case BITN : Return &H32
                Case FLTN : Return If(Length = 4, &H3B, &H3E)
                Case MONEYN : Return If(Length = 4, &H7A, &H3C)
                Case DATETIMN : Return &H3D
            End Select
            Return 0
        End Get
    End Property

    Public ReadOnly Property IsText As Boolean
        Get
            Return Code = NVARCHAR OrElse Code = NCHAR OrElse Code = BIGVARCHR OrElse Code = BIGCHAR OrElse Code = TEXTTYPE OrElse Code = NTEXTTYPE
        End Get
    End Property

    ''' <summary>The SQL Server type of a declared column type such as "nvarchar(255)" or "datetime2(0)".</summary>
    Public Shared Function FromDeclared(decl As String) As SqlType
        Dim d = If(decl, "").Trim().ToLowerInvariant()
        Dim m = Regex.Match(d, "^(\w+)\s*(\(\s*(max|\d+)\s*(,\s*(\d+)\s*)?\))?")
        Dim name = m.Groups(1).Value
        Dim a1 = m.Groups(3).Value
        Dim a2 = m.Groups(5).Value
        Dim n = If(a1 = "max", -1, If(a1 = "", 0, CInt(Math.Min(CLng(a1), Integer.MaxValue))))
        ' Sizes over 8000 silently become max here, whereas SQL Server rejects varchar and
        ' varbinary lengths above 8000 and nvarchar lengths above 4000. So nvarchar(5000) gives a
        ' 10000-byte non-max type here instead of an error.
        If n > 8000 Then n = -1
        Select Case name
            Case "int", "integer" : Return New SqlType With {.Code = INTN, .Length = 4}
            Case "bigint" : Return New SqlType With {.Code = INTN, .Length = 8}
            Case "smallint" : Return New SqlType With {.Code = INTN, .Length = 2}
            Case "tinyint" : Return New SqlType With {.Code = INTN, .Length = 1}
            Case "bit" : Return New SqlType With {.Code = BITN, .Length = 1}
            Case "float", "double" : Return New SqlType With {.Code = FLTN, .Length = 8}
            Case "real" : Return New SqlType With {.Code = FLTN, .Length = 4}
            Case "decimal", "numeric"
                Dim p = If(n > 0, n, 18)
                Return New SqlType With {.Code = DECIMALN, .Precision = CByte(p), .Scale = CByte(If(a2 = "", 0, CInt(a2))), .Length = DecimalLength(p)}
            Case "money" : Return New SqlType With {.Code = MONEYN, .Length = 8}
            Case "smallmoney" : Return New SqlType With {.Code = MONEYN, .Length = 4}
            ' smalldatetime gets the 8-byte datetime form here. SQL Server sends it as DATETIMN
            ' with length 4 and minute precision.
            Case "datetime", "smalldatetime" : Return New SqlType With {.Code = DATETIMN, .Length = 8}
            Case "datetime2" : Return New SqlType With {.Code = DATETIME2N, .Scale = CByte(If(a1 = "", 7, n))}
            Case "date" : Return New SqlType With {.Code = DATEN, .Length = 3}
            Case "uniqueidentifier" : Return New SqlType With {.Code = GUIDTYPE, .Length = 16}
            Case "nvarchar" : Return New SqlType With {.Code = NVARCHAR, .Length = If(n = -1, -1, Math.Max(1, n) * 2), .Collation = DefaultCollation}
            Case "nchar" : Return New SqlType With {.Code = NCHAR, .Length = Math.Max(1, n) * 2, .Collation = DefaultCollation}
            ' ntext here, like text and image below, is declared as the matching max type, so
            ' metadata and TypeName report nvarchar(max), varchar(max) or varbinary(max). SQL
            ' Server keeps the legacy text, ntext and image types with their own type codes.
            Case "ntext" : Return New SqlType With {.Code = NVARCHAR, .Length = -1, .Collation = DefaultCollation}
            Case "varchar" : Return New SqlType With {.Code = BIGVARCHR, .Length = If(n = -1, -1, Math.Max(1, n)), .Collation = DefaultCollation}
            Case "char" : Return New SqlType With {.Code = BIGCHAR, .Length = Math.Max(1, n), .Collation = DefaultCollation}
            Case "text" : Return New SqlType With {.Code = BIGVARCHR, .Length = -1, .Collation = DefaultCollation}
            Case "varbinary" : Return New SqlType With {.Code = BIGVARBIN, .Length = If(n = -1, -1, Math.Max(1, n))}
            Case "binary" : Return New SqlType With {.Code = BIGBINARY, .Length = Math.Max(1, n)}
            Case "image", "blob" : Return New SqlType With {.Code = BIGVARBIN, .Length = -1}
            Case Else : Return Nothing
        End Select
    End Function

    Public Shared Function NVarCharOf(chars As Integer) As SqlType
        Return New SqlType With {.Code = NVARCHAR, .Length = If(chars > 4000, -1, Math.Max(1, chars) * 2), .Collation = DefaultCollation}
    End Function

    Private Shared Function DecimalLength(p As Integer) As Integer
        Return If(p <= 9, 5, If(p <= 19, 9, If(p <= 28, 13, 17)))
    End Function

    ''' <summary>Type name as written in T-SQL (for declarations of bulk-loaded columns).</summary>
    Public Function TypeName() As String
        Select Case Code
            Case INTN : Return If(Length = 8, "bigint", If(Length = 2, "smallint", If(Length = 1, "tinyint", "int")))
            Case BITN : Return "bit"
            Case FLTN : Return If(Length = 4, "real", "float")
            Case DECIMALN, NUMERICN : Return "decimal(" & Precision & "," & Scale & ")"
            Case MONEYN : Return If(Length = 4, "smallmoney", "money")
            Case DATETIMN : Return "datetime"
            Case DATETIME2N : Return "datetime2(" & Scale & ")"
            Case DATEN : Return "date"
            Case GUIDTYPE : Return "uniqueidentifier"
            Case NVARCHAR : Return If(Length = -1, "nvarchar(max)", "nvarchar(" & Length \ 2 & ")")
            Case NCHAR : Return "nchar(" & Length \ 2 & ")"
            Case BIGVARCHR : Return If(Length = -1, "varchar(max)", "varchar(" & Length & ")")
            Case BIGCHAR : Return "char(" & Length & ")"
            Case BIGVARBIN : Return If(Length = -1, "varbinary(max)", "varbinary(" & Length & ")")
            Case BIGBINARY : Return "binary(" & Length & ")"
            Case NTEXTTYPE : Return "ntext"
            Case TEXTTYPE : Return "text"
            Case IMAGETYPE : Return "image"
            Case Else : Return "sql_variant"
        End Select
    End Function

    ' ---------------------------------------------------------------- writing

    Public Sub WriteTypeInfo(w As TdsWriter)
        If FixedCode <> 0 Then
            w.WriteByte(FixedCode)
            Return
        End If
        w.WriteByte(Code)
        Select Case Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE
                w.WriteByte(CByte(Length))
            Case DECIMALN, NUMERICN
                w.WriteByte(CByte(Length))
                w.WriteByte(Precision)
                w.WriteByte(Scale)
            Case DATEN
            Case DATETIME2N
                w.WriteByte(Scale)
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY
                w.WriteUShort(If(Length = -1, &HFFFF, Length))
                If IsText Then w.WriteBytes(If(Collation, DefaultCollation))
        End Select
    End Sub

    ''' <summary>A value's length byte, which the fixed-length forms leave out.</summary>
    Private Sub WriteLength(w As TdsWriter, n As Integer)
        If FixedCode = 0 Then w.WriteByte(CByte(n))
    End Sub

    ''' <summary>Writes a value (as SQLite returns it) in this type's wire form.</summary>
    Public Sub WriteValue(w As TdsWriter, v As Object)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        Select Case Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE, DECIMALN, NUMERICN, DATEN, DATETIME2N
                If isNull Then
                    w.WriteByte(0)
                    Return
                End If
        End Select
        Select Case Code
            Case INTN
                Dim l = Convert.ToInt64(NumberOf(v))
                WriteLength(w, Length)
                Select Case Length
                    Case 1 : w.WriteByte(CByte(l And &HFF))
                    Case 2 : w.WriteUShort(CInt(l And &HFFFF))
                    Case 4 : w.WriteInt(CInt(l))
                    Case Else : w.WriteLong(l)
                End Select
            Case BITN
                WriteLength(w, 1)
                w.WriteByte(If(Convert.ToDouble(NumberOf(v)) <> 0, CByte(1), CByte(0)))
            Case FLTN
                Dim d = Convert.ToDouble(NumberOf(v), CultureInfo.InvariantCulture)
                If Length = 4 Then
                    WriteLength(w, 4)
                    w.WriteBytes(BitConverter.GetBytes(CSng(d)))
                Else
                    WriteLength(w, 8)
                    w.WriteBytes(BitConverter.GetBytes(d))
                End If
            Case MONEYN
                Dim m = CLng(Math.Round(Convert.ToDecimal(NumberOf(v), CultureInfo.InvariantCulture) * 10000D))
                If Length = 4 Then
                    WriteLength(w, 4)
                    w.WriteInt(CInt(m))
                Else
                    WriteLength(w, 8)
                    w.WriteInt(CInt(m >> 32))
                    w.WriteInt(CInt(m And &HFFFFFFFFL))
                End If
            Case DECIMALN, NUMERICN
                Dim dec = Math.Round(Convert.ToDecimal(NumberOf(v), CultureInfo.InvariantCulture), Scale)
                Dim scaled = Decimal.Truncate(Math.Abs(dec) * CDec(Math.Pow(10, Scale)))
                Dim bits = Decimal.GetBits(scaled)
                w.WriteByte(CByte(Length))
                w.WriteByte(If(dec < 0, CByte(0), CByte(1)))
                Dim mag(15) As Byte
                Buffer.BlockCopy(BitConverter.GetBytes(bits(0)), 0, mag, 0, 4)
                Buffer.BlockCopy(BitConverter.GetBytes(bits(1)), 0, mag, 4, 4)
                Buffer.BlockCopy(BitConverter.GetBytes(bits(2)), 0, mag, 8, 4)
                w.WriteBytes(mag, 0, Length - 1)
            Case DATETIMN
                Dim d = DateOf(v)
                Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                Dim ticks = CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                WriteLength(w, 8)
                w.WriteInt(days)
                w.WriteInt(ticks)
            Case DATEN
                Dim d = DateOf(v)
                w.WriteByte(3)
                WriteDays(w, d)
            Case DATETIME2N
                Dim d = DateOf(v)
                Dim tlen = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                w.WriteByte(CByte(tlen + 3))
                Dim units = CLng(d.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - Scale)))
                Dim tb = BitConverter.GetBytes(units)
                w.WriteBytes(tb, 0, tlen)
                WriteDays(w, d)
            Case GUIDTYPE
                w.WriteByte(16)
                w.WriteBytes(If(TypeOf v Is Byte(), CType(v, Byte()), New Guid(AsText(v)).ToByteArray()))
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY
                Dim data As Byte() = Nothing
                If Not isNull Then
                    If Code = BIGVARBIN OrElse Code = BIGBINARY Then
                        data = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(AsText(v)))
                    Else
                        Dim s = TextOf(v)
                        If Code = NCHAR Then s = s.PadRight(Length \ 2)
                        If Code = BIGCHAR Then s = s.PadRight(Length)
                        data = If(Code = NVARCHAR OrElse Code = NCHAR, Encoding.Unicode.GetBytes(s), Cp1252.GetBytes(s))
                    End If
                End If
                If IsPlp Then
                    If data Is Nothing Then
                        w.WriteLong(-1)
                    Else
                        w.WriteLong(data.Length)
                        If data.Length > 0 Then
                            w.WriteInt(data.Length)
                            w.WriteBytes(data)
                        End If
                        w.WriteInt(0)
                    End If
                ElseIf data Is Nothing Then
                    w.WriteUShort(&HFFFF)
                Else
                    If data.Length > Length Then ReDim Preserve data(Length - 1)
                    w.WriteUShort(data.Length)
                    w.WriteBytes(data)
                End If
        End Select
    End Sub

    Public Shared ReadOnly Cp1252 As Encoding = Encoding.GetEncoding(1252)

    Private Shared Sub WriteDays(w As TdsWriter, d As Date)
        Dim days = CInt((d.Date - New Date(1, 1, 1)).TotalDays)
        w.WriteByte(CByte(days And &HFF))
        w.WriteByte(CByte((days >> 8) And &HFF))
        w.WriteByte(CByte((days >> 16) And &HFF))
    End Sub

    Private Shared Function NumberOf(v As Object) As Object
        If TypeOf v Is String Then Return ToNumber(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        Return v
    End Function

    Private Shared Function TextOf(v As Object) As String
        Return AsText(v)
    End Function

    Private Shared Function DateOf(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        Dim d = Translator.ParseDate(AsText(v))
        If d.HasValue Then Return d.Value
        Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    ' ---------------------------------------------------------------- reading (RPC parameters, bulk rows)

    ''' <summary>Reads a TYPE_INFO; tableName: whether text/ntext/image carry a table name (COLMETADATA).</summary>
    Public Shared Function Read(r As TdsReader, tableName As Boolean) As SqlType
        Dim t As New SqlType With {.Code = r.ReadByte()}
        Select Case t.Code
            Case &H30 : t.Code = INTN : t.Length = -100 - 1   ' fixed types, marked by negative lengths
            Case &H34 : t.Code = INTN : t.Length = -100 - 2
            Case &H38 : t.Code = INTN : t.Length = -100 - 4
            Case &H7F : t.Code = INTN : t.Length = -100 - 8
            Case &H32 : t.Code = BITN : t.Length = -100 - 1
            Case &H3B : t.Code = FLTN : t.Length = -100 - 4
            Case &H3E : t.Code = FLTN : t.Length = -100 - 8
            Case &H3C : t.Code = MONEYN : t.Length = -100 - 8
            Case &H7A : t.Code = MONEYN : t.Length = -100 - 4
            Case &H3D : t.Code = DATETIMN : t.Length = -100 - 8
            Case &H3A : t.Code = DATETIMN : t.Length = -100 - 4
            Case &H1F : t.Length = -100
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE
                t.Length = r.ReadByte()
            Case DECIMALN, NUMERICN
                t.Length = r.ReadByte()
                t.Precision = r.ReadByte()
                t.Scale = r.ReadByte()
            Case DATEN
            Case DATETIME2N, &H29, &H2B
                t.Scale = r.ReadByte()
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY
                Dim l = r.ReadUShort()
                t.Length = If(l = &HFFFF, -1, l)
                If t.IsText Then t.Collation = r.ReadBytes(5)
            Case TEXTTYPE, NTEXTTYPE, IMAGETYPE
                t.Length = r.ReadInt()
                If t.Code <> IMAGETYPE Then t.Collation = r.ReadBytes(5)
                If tableName Then
                    Dim parts = r.ReadByte()
                    For p = 1 To parts
                        r.ReadUsVarChar()
                    Next
                End If
            Case Else
                ' SQL Server accepts further types here, such as xml and sql_variant. In this stub
                ' they fail with error 50000.
                Throw New SqlError(50000, "Data type 0x" & t.Code.ToString("X2") & " is not supported by this server.")
        End Select
        Return t
    End Function

    ''' <summary>Reads a value; returns what is bound to SQLite (Long, Double, String, Byte(), DBNull).</summary>
    Public Function ReadValue(r As TdsReader) As Object
        If Length <= -100 Then
            ' fixed-length type
            Dim fl = -100 - Length
            If fl = 0 Then Return DBNull.Value
            Return DecodeFixed(r.ReadBytes(fl), fl)
        End If
        Select Case Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE, DECIMALN, NUMERICN, DATEN, DATETIME2N, &H29, &H2B
                Dim l = r.ReadByte()
                If l = 0 Then Return DBNull.Value
                Return DecodeFixed(r.ReadBytes(l), l)
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY
                Dim data As Byte()
                If Length = -1 Then
                    data = r.ReadPlp()
                Else
                    Dim l = r.ReadUShort()
                    data = If(l = &HFFFF, Nothing, r.ReadBytes(l))
                End If
                If data Is Nothing Then Return DBNull.Value
                If Code = BIGVARBIN OrElse Code = BIGBINARY Then Return data
                Return If(Code = NVARCHAR OrElse Code = NCHAR, Encoding.Unicode.GetString(data), Cp1252.GetString(data))
            Case TEXTTYPE, NTEXTTYPE, IMAGETYPE
                Dim ptr = r.ReadByte()
                If ptr = 0 Then Return DBNull.Value
                r.ReadBytes(ptr + 8)
                Dim data = r.ReadBytes(r.ReadInt())
                If Code = IMAGETYPE Then Return data
                Return If(Code = NTEXTTYPE, Encoding.Unicode.GetString(data), Cp1252.GetString(data))
        End Select
        Return DBNull.Value
    End Function

    Private Function DecodeFixed(b As Byte(), l As Integer) As Object
        Select Case Code
            Case INTN
                Select Case l
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case BITN : Return If(b(0) <> 0, 1L, 0L)
            Case FLTN : Return If(l = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case MONEYN
                If l = 4 Then Return BitConverter.ToInt32(b, 0) / 10000.0
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or CLng(BitConverter.ToUInt32(b, 4))) / 10000.0
            Case DECIMALN, NUMERICN
                Dim mag(15) As Byte
                Array.Copy(b, 1, mag, 0, l - 1)
                Dim d = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), b(0) = 0, Scale)
                If Scale = 0 AndAlso d >= Long.MinValue AndAlso d <= Long.MaxValue Then Return CLng(d)
                ' A decimal with a nonzero scale comes back as a Double here, so digits beyond
                ' Double's precision are lost. SQL Server's decimal stays exact.
                Return CDbl(d)
            Case DATETIMN
                If l = 4 Then Return Translator.FormatDate(New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)))
                Return Translator.FormatDate(New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(b, 4) / 0.3)))
            Case DATEN
                Return Translator.FormatDate(New Date(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)))
            Case DATETIME2N, &H2B
                ' For datetimeoffset (0x2B), the two trailing offset bytes are skipped, so only
                ' the stored date and time are kept, without the offset that SQL Server would
                ' carry.
                Dim tlen = l - 3 - If(Code = &H2B, 2, 0)
                Dim tb(7) As Byte
                Array.Copy(b, 0, tb, 0, tlen)
                Dim units = BitConverter.ToInt64(tb, 0)
                Dim days = b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16)
                Return Translator.FormatDate(New Date(1, 1, 1).AddDays(days).AddTicks(units * CLng(Math.Pow(10, 7 - Scale))))
            Case GUIDTYPE
                Return New Guid(b).ToString().ToUpperInvariant()
        End Select
        ' A time (0x29) value falls through to here and decodes to DBNull, while SQL Server would
        ' give the time of day.
        Return DBNull.Value
    End Function
End Class
