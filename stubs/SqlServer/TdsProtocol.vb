' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' The TDS wire format: packets, a byte reader and writer, TYPE_INFO with its values, and the
' conversions of SQL Server's datetime. Written from the [MS-TDS] specification.

''' <summary>Reads and writes whole TDS messages (one or more packets) on a connection.</summary>
Public Class TdsPacketStream
    Private ReadOnly _stream As Stream
    Private _packetId As Byte

    ''' <summary>The negotiated packet size; responses are cut into packets of at most this.</summary>
    Public PacketSize As Integer = 4096

    ''' <summary>Raised with each response message before it is sent (for tracing).</summary>
    Public Event Sending(messageType As Byte, payload As Byte())

    Public Sub New(stream As Stream)
        _stream = stream
    End Sub

    ''' <summary>
    ''' Reads one message; returns Nothing when the client closed the connection. resetConnection
    ''' tells that the client reuses a pooled connection (status RESETCONNECTION).
    ''' </summary>
    Public Function ReadMessage(ByRef messageType As Byte, ByRef resetConnection As Boolean) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header, 8) Then Return Nothing
            If body.Length = 0 Then resetConnection = (header(1) And &H18) <> 0
            messageType = header(0)
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            If length < 8 Then Throw New InvalidDataException("bad TDS packet length " & length)
            Dim data(length - 9) As Byte
            If Not ReadFully(data, length - 8) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Exit Do ' EOM
        Loop
        Return body.ToArray()
    End Function

    Private Function ReadFully(buffer As Byte(), count As Integer) As Boolean
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = _stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a message, split into packets of PacketSize.</summary>
    Public Sub WriteMessage(messageType As Byte, payload As Byte())
        RaiseEvent Sending(messageType, payload)
        Dim maxData As Integer = PacketSize - 8
        Dim offset As Integer = 0
        Do
            Dim n As Integer = Math.Min(maxData, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = messageType
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(4) = 0 : packet(5) = 51 ' SPID
            _packetId = CByte((_packetId + 1) And &HFF)
            packet(6) = _packetId
            packet(7) = 0
            Buffer.BlockCopy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub
End Class

''' <summary>Little-endian reader over the payload of one message.</summary>
Public Class TdsReader
    Private ReadOnly _data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), Optional position As Integer = 0)
        _data = data
        Me.Position = position
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= _data.Length
        End Get
    End Property

    Public Function PeekByte() As Byte
        Return _data(Position)
    End Function

    Public Function ReadByte() As Byte
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        If count < 0 OrElse Position + count > _data.Length Then Throw New InvalidDataException("TDS message too short")
        Dim result(count - 1) As Byte
        Buffer.BlockCopy(_data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function ReadUInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function

    Public Function ReadInt32() As Integer
        Position += 4
        Return BitConverter.ToInt32(_data, Position - 4)
    End Function

    Public Function ReadUInt32() As UInteger
        Position += 4
        Return BitConverter.ToUInt32(_data, Position - 4)
    End Function

    Public Function ReadInt64() As Long
        Position += 8
        Return BitConverter.ToInt64(_data, Position - 8)
    End Function

    Public Function ReadUnicode(chars As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(chars * 2))
    End Function

    ''' <summary>B_VARCHAR: a byte with the length in characters, then UTF-16.</summary>
    Public Function ReadBVarChar() As String
        Return ReadUnicode(ReadByte())
    End Function
End Class

''' <summary>Little-endian writer that builds the payload of a response message.</summary>
Public Class TdsWriter
    Private ReadOnly _buffer As New MemoryStream()

    Public Function ToArray() As Byte()
        Return _buffer.ToArray()
    End Function

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(_buffer.Length)
        End Get
    End Property

    Public Sub WriteByte(value As Integer)
        _buffer.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub WriteBytes(value As Byte())
        _buffer.Write(value, 0, value.Length)
    End Sub

    Public Sub WriteUInt16(value As Integer)
        WriteByte(value) : WriteByte(value >> 8)
    End Sub

    Public Sub WriteInt32(value As Integer)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteInt64(value As Long)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteBVarChar(value As String)
        value = If(value, "")
        WriteByte(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub WriteUsVarChar(value As String)
        value = If(value, "")
        WriteUInt16(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub
End Class

''' <summary>TDS data type codes used here.</summary>
Public Module TdsType
    Public Const INT1 As Byte = &H30, BIT As Byte = &H32, INT2 As Byte = &H34, INT4 As Byte = &H38
    Public Const DATETIM4 As Byte = &H3A, FLT4 As Byte = &H3B, MONEY As Byte = &H3C, DATETIM8 As Byte = &H3D
    Public Const FLT8 As Byte = &H3E, MONEY4 As Byte = &H7A, INT8 As Byte = &H7F
    Public Const GUIDN As Byte = &H24, INTN As Byte = &H26, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
    Public Const BITN As Byte = &H68, FLTN As Byte = &H6D, MONEYN As Byte = &H6E, DATETIMN As Byte = &H6F
    Public Const DATEN As Byte = &H28, TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A
    Public Const BIGVARBINARY As Byte = &HA5, BIGVARCHAR As Byte = &HA7, BIGBINARY As Byte = &HAD, BIGCHAR As Byte = &HAF
    Public Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF
    Public Const IMAGE As Byte = &H22, TEXT As Byte = &H23, NTEXT As Byte = &H63

    ''' <summary>Code page 1252 for varchar/text, matching the collation the login announces.</summary>
    Public ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case/accent/kana/width flags, sort id 52 (code page 1252).</summary>
    Public ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly SqlEpoch As New DateTime(1900, 1, 1)
    Private Const TicksPerDay300 As Long = 300L * 86400L

    ''' <summary>Splits a DateTime into SQL Server datetime's days since 1900 and 1/300 seconds.</summary>
    Public Sub ToSqlDateTime(value As DateTime, ByRef days As Integer, ByRef time300 As Integer)
        days = (value.Date - SqlEpoch).Days
        Dim t As Long = CLng(Math.Round(value.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
        If t >= TicksPerDay300 Then days += 1 : t -= TicksPerDay300
        time300 = CInt(t)
    End Sub

    Public Function FromSqlDateTime(days As Integer, time300 As Long) As DateTime
        Return SqlEpoch.AddDays(days).AddTicks(CLng(Math.Round(time300 * TimeSpan.TicksPerSecond / 300.0)))
    End Function

    ''' <summary>Rounds to the precision of SQL Server's datetime (1/300 s), as the server stores it.</summary>
    Public Function RoundToSqlDateTime(value As DateTime) As DateTime
        Dim days, t As Integer
        ToSqlDateTime(value, days, t)
        Return FromSqlDateTime(days, t)
    End Function
End Module

''' <summary>
''' A TYPE_INFO: the type code with its length, precision/scale and collation. Reads and writes
''' values of that type as RPC parameters, RETURNVALUE tokens and ROW columns.
''' </summary>
Public Class TdsTypeInfo
    Public Type As Byte
    ''' <summary>Declared maximum length in bytes; -1 for the (max) types sent as PLP.</summary>
    Public MaxLength As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte()

    Public Sub New(type As Byte, Optional maxLength As Integer = 0)
        Me.Type = type
        Me.MaxLength = maxLength
        If IsCharType() Then Collation = DefaultCollation
    End Sub

    Private Function IsCharType() As Boolean
        Select Case Type
            Case BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR, TEXT, NTEXT : Return True
        End Select
        Return False
    End Function

    Private Function IsLongType() As Boolean
        Return Type = TEXT OrElse Type = NTEXT OrElse Type = IMAGE
    End Function

    Public Shared Function Read(r As TdsReader) As TdsTypeInfo
        Dim info As New TdsTypeInfo(r.ReadByte())
        Select Case info.Type
            Case INT1 : info.MaxLength = 1
            Case BIT : info.MaxLength = 1
            Case INT2 : info.MaxLength = 2
            Case INT4, DATETIM4, FLT4, MONEY4 : info.MaxLength = 4
            Case INT8, DATETIM8, FLT8, MONEY : info.MaxLength = 8
            Case GUIDN, INTN, BITN, FLTN, MONEYN, DATETIMN
                info.MaxLength = r.ReadByte()
            Case DECIMALN, NUMERICN
                info.MaxLength = r.ReadByte()
                info.Precision = r.ReadByte()
                info.Scale = r.ReadByte()
            Case DATEN
                info.MaxLength = 3
            Case TIMEN, DATETIME2N
                info.Scale = r.ReadByte()
            Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                info.MaxLength = r.ReadUInt16()
                If info.MaxLength = &HFFFF Then info.MaxLength = -1
                If info.IsCharType() Then info.Collation = r.ReadBytes(5)
            Case TEXT, NTEXT, IMAGE
                info.MaxLength = r.ReadInt32()
                If info.IsCharType() Then info.Collation = r.ReadBytes(5)
            Case Else
                Throw New NotSupportedException(String.Format("TDS type 0x{0:X2} is not supported by the stand-in", info.Type))
        End Select
        Return info
    End Function

    ''' <summary>Writes the TYPE_INFO; in COLMETADATA the text/image types carry a table name.</summary>
    Public Sub Write(w As TdsWriter, Optional tableName As String = Nothing)
        w.WriteByte(Type)
        Select Case Type
            Case INT1, BIT, INT2, INT4, DATETIM4, FLT4, MONEY4, INT8, DATETIM8, FLT8, MONEY, DATEN
            Case GUIDN, INTN, BITN, FLTN, MONEYN, DATETIMN
                w.WriteByte(MaxLength)
            Case DECIMALN, NUMERICN
                w.WriteByte(MaxLength) : w.WriteByte(Precision) : w.WriteByte(Scale)
            Case TIMEN, DATETIME2N
                w.WriteByte(Scale)
            Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                w.WriteUInt16(If(MaxLength < 0, &HFFFF, MaxLength))
                If IsCharType() Then w.WriteBytes(Collation)
            Case TEXT, NTEXT, IMAGE
                w.WriteInt32(MaxLength)
                If IsCharType() Then w.WriteBytes(Collation)
                If tableName IsNot Nothing Then
                    w.WriteByte(1) ' one part
                    w.WriteUsVarChar(tableName)
                End If
        End Select
    End Sub

    ''' <summary>Reads a parameter value (RPC); DBNull for NULL.</summary>
    Public Function ReadValue(r As TdsReader) As Object
        Select Case Type
            Case INT1 : Return CInt(r.ReadByte())
            Case BIT : Return r.ReadByte() <> 0
            Case INT2 : Return CShort(r.ReadUInt16() And &HFFFF)
            Case INT4 : Return r.ReadInt32()
            Case INT8 : Return r.ReadInt64()
            Case FLT4 : Return CDbl(BitConverter.ToSingle(r.ReadBytes(4), 0))
            Case FLT8 : Return BitConverter.ToDouble(r.ReadBytes(8), 0)
            Case DATETIM8, DATETIM4, MONEY, MONEY4 : Return ReadFixed(r, Type, MaxLength)
            Case INTN, BITN, FLTN, DATETIMN, MONEYN
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Select Case Type
                    Case INTN
                        Select Case n
                            Case 1 : Return CInt(r.ReadByte())
                            Case 2 : Return CShort(r.ReadUInt16() And &HFFFF)
                            Case 4 : Return r.ReadInt32()
                            Case Else : Return r.ReadInt64()
                        End Select
                    Case BITN : Return r.ReadByte() <> 0
                    Case FLTN : Return If(n = 4, CDbl(BitConverter.ToSingle(r.ReadBytes(4), 0)), BitConverter.ToDouble(r.ReadBytes(8), 0))
                    Case DATETIMN : Return ReadFixed(r, If(n = 4, DATETIM4, DATETIM8), n)
                    Case Else : Return ReadFixed(r, If(n = 4, MONEY4, MONEY), n)
                End Select
            Case GUIDN
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Return New Guid(r.ReadBytes(16))
            Case DECIMALN, NUMERICN
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim bytes As Byte() = r.ReadBytes(n - 1)
                Dim magnitude As Decimal = 0
                For i As Integer = bytes.Length - 1 To 0 Step -1
                    magnitude = magnitude * 256D + bytes(i)
                Next
                Dim value As Decimal = magnitude / CDec(Math.Pow(10, Scale))
                Return If(positive, value, -value)
            Case DATEN
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Return New DateTime(1, 1, 1).AddDays(ReadUInt24(r))
            Case TIMEN, DATETIME2N
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim timeBytes As Byte() = r.ReadBytes(If(Type = TIMEN, n, n - 3))
                Dim units As Long = 0
                For i As Integer = timeBytes.Length - 1 To 0 Step -1
                    units = units * 256 + timeBytes(i)
                Next
                Dim time As TimeSpan = TimeSpan.FromTicks(CLng(units * Math.Pow(10, 7 - Scale)))
                If Type = TIMEN Then Return time
                Return New DateTime(1, 1, 1).AddDays(ReadUInt24(r)).Add(time)
            Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                Dim bytes As Byte()
                If MaxLength < 0 Then
                    bytes = ReadPlp(r)
                Else
                    Dim n As Integer = r.ReadUInt16()
                    bytes = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                Return BytesToValue(bytes)
            Case TEXT, NTEXT, IMAGE
                Dim n As Integer = r.ReadInt32()
                If n = -1 Then Return DBNull.Value
                Return BytesToValue(r.ReadBytes(n))
        End Select
        Throw New NotSupportedException("TDS type " & Type)
    End Function

    Private Function BytesToValue(bytes As Byte()) As Object
        Select Case Type
            Case BIGVARCHAR, BIGCHAR, TEXT : Return Ansi.GetString(bytes)
            Case NVARCHAR, NCHAR, NTEXT : Return Encoding.Unicode.GetString(bytes)
            Case Else : Return bytes
        End Select
    End Function

    Private Shared Function ReadFixed(r As TdsReader, type As Byte, n As Integer) As Object
        Select Case type
            Case DATETIM8 : Return FromSqlDateTime(r.ReadInt32(), r.ReadUInt32())
            Case DATETIM4
                Dim days As Integer = r.ReadUInt16()
                Dim minutes As Integer = r.ReadUInt16()
                Return New DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes)
            Case MONEY4 : Return r.ReadInt32() / 10000D
            Case Else
                Dim high As Long = r.ReadInt32()
                Dim low As Long = r.ReadUInt32()
                Return ((high << 32) Or low) / 10000D
        End Select
    End Function

    Private Shared Function ReadUInt24(r As TdsReader) As Integer
        Return r.ReadByte() Or (CInt(r.ReadByte()) << 8) Or (CInt(r.ReadByte()) << 16)
    End Function

    ''' <summary>PLP: 8-byte total length (all ones = NULL), then chunks until a zero length.</summary>
    Private Shared Function ReadPlp(r As TdsReader) As Byte()
        Dim total As Long = r.ReadInt64()
        If total = -1 Then Return Nothing
        Dim result As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Exit Do
            Dim bytes As Byte() = r.ReadBytes(chunk)
            result.Write(bytes, 0, bytes.Length)
        Loop
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Writes a value of this type; inRow adds the text pointer that text/image values carry in
    ''' ROW tokens. The value is converted to the type (e.g. a Long for an INTN 4).
    ''' </summary>
    Public Sub WriteValue(w As TdsWriter, value As Object, inRow As Boolean)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Type
            Case INT1, INT2, INT4, INT8, BIT, FLT4, FLT8, DATETIM4, DATETIM8
                ' Fixed-length types (SqlClient expects them for NOT NULL columns): no length byte.
                WriteFixed(w, Type, value)
            Case INTN, BITN, FLTN, DATETIMN, GUIDN
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(MaxLength)
                Select Case Type
                    Case INTN : WriteFixed(w, If(MaxLength = 1, INT1, If(MaxLength = 2, INT2, If(MaxLength = 4, INT4, INT8))), value)
                    Case BITN : WriteFixed(w, BIT, value)
                    Case FLTN : WriteFixed(w, If(MaxLength = 4, FLT4, FLT8), value)
                    Case DATETIMN : WriteFixed(w, If(MaxLength = 4, DATETIM4, DATETIM8), value)
                    Case GUIDN
                        w.WriteBytes(If(TypeOf value Is Guid, DirectCast(value, Guid), New Guid(value.ToString())).ToByteArray())
                End Select
            Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                Dim bytes As Byte() = If(isNull, Nothing, ValueToBytes(value))
                If MaxLength < 0 Then
                    If bytes Is Nothing Then w.WriteInt64(-1) : Return
                    w.WriteInt64(bytes.Length)
                    If bytes.Length > 0 Then w.WriteInt32(bytes.Length) : w.WriteBytes(bytes)
                    w.WriteInt32(0)
                Else
                    If bytes Is Nothing Then w.WriteUInt16(&HFFFF) : Return
                    w.WriteUInt16(bytes.Length)
                    w.WriteBytes(bytes)
                End If
            Case TEXT, NTEXT, IMAGE
                Dim bytes As Byte() = If(isNull, Nothing, ValueToBytes(value))
                If inRow Then
                    If bytes Is Nothing Then w.WriteByte(0) : Return
                    w.WriteByte(16) : w.WriteBytes(New Byte(15) {}) ' text pointer
                    w.WriteBytes(New Byte(7) {}) ' timestamp
                ElseIf bytes Is Nothing Then
                    w.WriteInt32(-1) : Return
                End If
                w.WriteInt32(bytes.Length)
                w.WriteBytes(bytes)
            Case Else
                ' TdsSession.OutputType maps the other types of output parameters to these.
                Throw New NotSupportedException(String.Format("cannot send a value of TDS type 0x{0:X2}", Type))
        End Select
    End Sub

    Private Shared Sub WriteFixed(w As TdsWriter, type As Byte, value As Object)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case type
            Case INT1 : w.WriteByte(Convert.ToByte(value, inv))
            Case INT2 : w.WriteUInt16(Convert.ToInt16(value, inv))
            Case INT4 : w.WriteInt32(Convert.ToInt32(value, inv))
            Case INT8 : w.WriteInt64(Convert.ToInt64(value, inv))
            Case BIT
                Dim isTrue As Boolean = If(TypeOf value Is String, Convert.ToDouble(value, inv) <> 0, Convert.ToBoolean(value, inv))
                w.WriteByte(If(isTrue, 1, 0))
            Case FLT4 : w.WriteBytes(BitConverter.GetBytes(Convert.ToSingle(value, inv)))
            Case FLT8 : w.WriteBytes(BitConverter.GetBytes(Convert.ToDouble(value, inv)))
            Case DATETIM4, DATETIM8
                Dim days, t As Integer
                Dim d As DateTime = If(TypeOf value Is String, SqlEngine.ParseDateTime(DirectCast(value, String)), Convert.ToDateTime(value, inv))
                ToSqlDateTime(d, days, t)
                If type = DATETIM4 Then
                    w.WriteUInt16(days) : w.WriteUInt16(t \ (300 * 60))
                Else
                    w.WriteInt32(days) : w.WriteInt32(t)
                End If
        End Select
    End Sub

    Private Function ValueToBytes(value As Object) As Byte()
        If TypeOf value Is Byte() Then Return DirectCast(value, Byte())
        Dim text As String = If(TypeOf value Is DateTime,
            DirectCast(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
            Convert.ToString(value, CultureInfo.InvariantCulture))
        Select Case Type
            Case NVARCHAR, NCHAR, NTEXT : Return Encoding.Unicode.GetBytes(text)
            Case Else : Return Ansi.GetBytes(text)
        End Select
    End Function
End Class
