' A stand-in for SQL Server that speaks enough TDS for System.Data.SqlClient and runs statements on MariaDB.
' This file: the TDS wire format - packets, a reader for what the client sends (including the typed values
' of RPC parameters) and a writer for the tokens the server answers with.

''' <summary>Packet framing and the constants of the TDS protocol that the stand-in uses.</summary>
Friend Module Tds
    Public Const PacketSqlBatch As Byte = 1
    Public Const PacketRpc As Byte = 3
    Public Const PacketReply As Byte = 4
    Public Const PacketAttention As Byte = 6
    Public Const PacketLogin7 As Byte = &H10
    Public Const PacketPrelogin As Byte = &H12

    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF

    Public Const DoneFinal As Integer = 0
    Public Const DoneMore As Integer = 1
    Public Const DoneError As Integer = 2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttn As Integer = &H20

    Public Const CurCmdSelect As Integer = &HC1

    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case/kana/width insensitive, sort id 52.</summary>
    Public ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>Reads one whole message (its packets up to end-of-message); Nothing when the client has gone.</summary>
    Public Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(s, header, 8) Then Return Nothing
            type = header(0)
            ' Status bit 0x01 is end-of-message; 0x08/0x10 (reset connection) are ignored.
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim part(length - 9) As Byte
            If Not ReadFully(s, part, length - 8) Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(s As Stream, buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = s.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a message split into packets of at most packetSize bytes.</summary>
    Public Sub WriteMessage(s As Stream, type As Byte, payload As Byte(), packetSize As Integer)
        Dim room = packetSize - 8
        Dim offset = 0
        Dim id = 1
        Do
            Dim n = Math.Min(room, payload.Length - offset)
            Dim last = offset + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = type
            packet(1) = If(last, 1, 0)
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(id And &HFF)
            Buffer.BlockCopy(payload, offset, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    ''' <summary>The .NET encoding for single-byte text under a 5-byte TDS collation.</summary>
    Public Function EncodingOf(collation As Byte()) As Encoding
        Try
            Dim sortId = collation(4)
            If sortId <> 0 Then Return Encoding.GetEncoding(1252) ' the SQL_* sort orders used here are Latin1
            Dim lcid = collation(0) Or (CInt(collation(1)) << 8) Or (CInt(collation(2) And &HF) << 16)
            Return Encoding.GetEncoding(New CultureInfo(lcid And &HFFFF).TextInfo.ANSICodePage)
        Catch ex As Exception
            Return Encoding.GetEncoding(1252)
        End Try
    End Function
End Module

''' <summary>Reads little-endian TDS fields from a client message.</summary>
Friend Class TdsReader
    Private ReadOnly d As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), Optional position As Integer = 0)
        d = data
        Pos = position
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= d.Length
        End Get
    End Property

    Public ReadOnly Property Peek As Byte
        Get
            Return d(Pos)
        End Get
    End Property

    Public Function U8() As Byte
        Pos += 1
        Return d(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(d, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(d, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(d, Pos - 8)
    End Function

    Public Function Bytes(count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Buffer.BlockCopy(d, Pos, b, 0, count)
        Pos += count
        Return b
    End Function

    Public Function Ucs(chars As Integer) As String
        Pos += chars * 2
        Return Encoding.Unicode.GetString(d, Pos - chars * 2, chars * 2)
    End Function

    Public Function BVarChar() As String
        Return Ucs(U8())
    End Function

    ''' <summary>Skips ALL_HEADERS (transaction descriptor etc.), which SQL batches and RPCs start with.</summary>
    Public Sub SkipAllHeaders()
        If d.Length - Pos >= 4 Then
            Dim total = BitConverter.ToInt32(d, Pos)
            If total >= 4 AndAlso total <= d.Length - Pos Then Pos += total
        End If
    End Sub

    ''' <summary>A partially length-prefixed value (PLP): its bytes, or Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        Dim total = I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(d, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reads a TYPE_INFO followed by a value, as an RPC parameter carries them, and returns the value as a
    ''' .NET object (DBNull.Value for NULL): the types that the library's parameters are sent as.
    ''' </summary>
    Public Function TypedValue() As Object
        Dim type = U8()
        Select Case type
            Case &H26, &H6D, &H6F ' INTN FLTN DATETIMN
                U8() ' maximum length
                Dim n = U8()
                If n = 0 Then Return DBNull.Value
                Return Scalar(type, Bytes(n))
            Case &HA7, &HE7 ' BIGVARCHAR NVARCHAR
                Dim maxLength = U16()
                Dim collation = Bytes(5)
                Dim enc = If(type = &HE7, Encoding.Unicode, EncodingOf(collation))
                Dim raw = If(maxLength = &HFFFF, Plp(), ShortLenBytes())
                If raw Is Nothing Then Return DBNull.Value
                Return enc.GetString(raw)
            Case &HF1 ' XML, sent without a schema collection
                U8()
                Dim raw = Plp()
                If raw Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(raw).TrimStart(ChrW(&HFEFF))
            Case Else
                Throw New NotSupportedException(String.Format("The stand-in cannot read parameters of TDS type 0x{0:X2}.", type))
        End Select
    End Function

    Private Function ShortLenBytes() As Byte()
        Dim n = U16()
        If n = &HFFFF Then Return Nothing
        Return Bytes(n)
    End Function

    ''' <summary>Integer, float and datetime values from their bytes.</summary>
    Private Shared Function Scalar(type As Byte, b As Byte()) As Object
        Select Case type
            Case &H26
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H6D
                If b.Length = 4 Then Return CDbl(BitConverter.ToSingle(b, 0))
                Return BitConverter.ToDouble(b, 0)
            Case Else ' DATETIMN
                If b.Length = 4 Then
                    Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                End If
                Dim ticks300 = BitConverter.ToUInt32(b, 4)
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(ticks300 * 10 / 3.0))
        End Select
    End Function
End Class

''' <summary>Builds a stream of server tokens.</summary>
Friend Class TokenWriter
    Private ReadOnly ms As New MemoryStream()

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v)
        U8(v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Raw(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub USVarChar(s As String)
        U16(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ''' <summary>DONE, DONEPROC or DONEINPROC (the row count is 8 bytes from TDS 7.2 on).</summary>
    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        U8(token)
        U16(status)
        U16(curCmd)
        I64(count)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim body As New TokenWriter()
        body.U8(type)
        body.BVarChar(newValue)
        body.BVarChar(oldValue)
        WriteToken(&HE3, body)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TokenWriter()
        body.U8(type)
        body.U8(newValue.Length)
        body.Raw(newValue)
        body.U8(oldValue.Length)
        body.Raw(oldValue)
        WriteToken(&HE3, body)
    End Sub

    ''' <summary>LOGINACK for TDS 7.4, reporting the server as version 16.0.1000.</summary>
    Public Sub LoginAck()
        Dim body As New TokenWriter()
        body.U8(1) ' interface: SQL_TSQL
        body.Raw({&H74, 0, 0, 4}) ' TDS version 7.4, high byte first
        body.BVarChar("Microsoft SQL Server")
        body.Raw({16, 0, 3, &HE8})
        WriteToken(&HAD, body)
    End Sub

    ''' <summary>An ERROR token (or INFO with token &amp;HAB); class 11 and above makes SqlClient throw.</summary>
    Public Sub ErrorToken(number As Integer, state As Integer, severity As Integer, message As String,
                          server As String, proc As String, line As Integer, Optional token As Byte = &HAA)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim body As New TokenWriter()
        body.I32(number)
        body.U8(state)
        body.U8(severity)
        body.USVarChar(message)
        body.BVarChar(Left(server, 128))
        body.BVarChar(Left(proc, 128))
        body.I32(line)
        WriteToken(token, body)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79)
        I32(value)
    End Sub

    Private Sub WriteToken(token As Byte, body As TokenWriter)
        Dim b = body.ToArray()
        U8(token)
        U16(b.Length)
        Raw(b)
    End Sub
End Class

''' <summary>How one result column goes out: its TYPE_INFO in COLMETADATA and its values in ROW tokens.</summary>
Friend Class TdsColumn
    Public Enum Kind
        Int
        Bit
        Float
        DecimalN
        NVarChar
        NVarCharMax
        DateTime
        VarBinary
        VarBinaryMax
    End Enum

    Public Name As String
    Public Type As Kind
    Public Size As Integer   ' INTN width in bytes, or (N)VARCHAR/VARBINARY maximum length in bytes
    Public Scale As Integer  ' DECIMALN scale

    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)
    Private Shared ReadOnly MinDateTime As New Date(1753, 1, 1)

    Public Sub WriteMetadata(w As TokenWriter)
        w.I32(0)  ' user type
        w.U16(1)  ' flags: nullable
        Select Case Type
            Case Kind.Int : w.U8(&H26) : w.U8(Size)
            Case Kind.Bit : w.U8(&H68) : w.U8(1)
            Case Kind.Float : w.U8(&H6D) : w.U8(8)
            Case Kind.DecimalN : w.U8(&H6A) : w.U8(17) : w.U8(38) : w.U8(Scale)
            Case Kind.DateTime : w.U8(&H6F) : w.U8(8)
            Case Kind.NVarChar, Kind.NVarCharMax
                w.U8(&HE7)
                w.U16(If(Type = Kind.NVarCharMax, &HFFFF, Size))
                w.Raw(DefaultCollation)
            Case Kind.VarBinary, Kind.VarBinaryMax
                w.U8(&HA5)
                w.U16(If(Type = Kind.VarBinaryMax, &HFFFF, Size))
        End Select
        w.BVarChar(Left(Name, 128))
    End Sub

    Public Sub WriteValue(w As TokenWriter, value As Object)
        If TypeOf value Is DateTimeOffset Then value = CType(value, DateTimeOffset).DateTime
        If Type = Kind.DateTime AndAlso Not IsDBNull(value) AndAlso CDate(value) < MinDateTime Then value = DBNull.Value
        If value Is Nothing OrElse IsDBNull(value) Then
            Select Case Type
                Case Kind.NVarChar, Kind.VarBinary : w.U16(&HFFFF)
                Case Kind.NVarCharMax, Kind.VarBinaryMax : w.I64(-1)
                Case Else : w.U8(0)
            End Select
            Return
        End If
        Select Case Type
            Case Kind.Int
                Dim v = If(TypeOf value Is ULong, CLng(CULng(value) And &H7FFFFFFFFFFFFFFFUL), CLng(value))
                w.U8(Size)
                w.Raw(BitConverter.GetBytes(v).Take(Size).ToArray())
            Case Kind.Bit
                w.U8(1)
                w.U8(If(CBool(value), 1, 0))
            Case Kind.Float
                w.U8(8)
                w.Raw(BitConverter.GetBytes(CDbl(value)))
            Case Kind.DecimalN
                ' Rounded to the column's scale, the value's own 96-bit mantissa is scaled up to it.
                Dim v = Math.Round(CDec(value), Scale)
                Dim bits = Decimal.GetBits(v)
                Dim mantissa As New BigInteger(BitConverter.GetBytes(bits(0)).Concat(BitConverter.GetBytes(bits(1))) _
                    .Concat(BitConverter.GetBytes(bits(2))).Concat({CByte(0)}).ToArray())
                mantissa *= BigInteger.Pow(10, Scale - ((bits(3) >> 16) And &HFF))
                Dim b(15) As Byte
                Dim m = mantissa.ToByteArray()
                Array.Copy(m, b, Math.Min(m.Length, 16))
                w.U8(17)
                w.U8(If(v < 0, 0, 1))
                w.Raw(b)
            Case Kind.DateTime
                Dim d = CDate(value)
                Dim days = (d.Date - Epoch).Days
                Dim ticks300 = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If ticks300 >= 25920000 Then days += 1 : ticks300 = 0
                w.U8(8)
                w.I32(days)
                w.I32(CInt(ticks300))
            Case Kind.NVarChar
                Dim b = Encoding.Unicode.GetBytes(TextOf(value))
                w.U16(b.Length)
                w.Raw(b)
            Case Kind.NVarCharMax
                WritePlp(w, Encoding.Unicode.GetBytes(TextOf(value)))
            Case Kind.VarBinary
                Dim b = CType(value, Byte())
                w.U16(b.Length)
                w.Raw(b)
            Case Kind.VarBinaryMax
                WritePlp(w, CType(value, Byte()))
        End Select
    End Sub

    Private Shared Sub WritePlp(w As TokenWriter, b As Byte())
        w.I64(b.Length)
        If b.Length > 0 Then
            w.I32(b.Length)
            w.Raw(b)
        End If
        w.I32(0)
    End Sub

    ''' <summary>The text a value goes out as in an NVARCHAR column; TIME values as [-]HH:mm:ss.</summary>
    Public Shared Function TextOf(value As Object) As String
        If TypeOf value Is TimeSpan Then
            Dim t = CType(value, TimeSpan)
            Dim sign = If(t < TimeSpan.Zero, "-", "")
            t = t.Duration()
            Return String.Format("{0}{1:00}:{2:00}:{3:00}", sign, Math.Floor(t.TotalHours), t.Minutes, t.Seconds)
        End If
        If TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return value.ToString()
    End Function
End Class
