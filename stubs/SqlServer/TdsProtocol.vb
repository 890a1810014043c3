' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' The TDS wire format: packets, a byte writer, TYPE_INFO with its values, and the conversions of
' SQL Server's datetime. Written from the [MS-TDS] specification.

''' <summary>Reads and writes whole TDS messages (one or more packets) on a connection.</summary>
Public Class TdsPacketStream
    Private ReadOnly _stream As Stream
    Private _packetId As Byte

    ''' <summary>The negotiated packet size; responses are cut into packets of at most this.</summary>
    Public PacketSize As Integer = 4096

    Public Sub New(stream As Stream)
        _stream = stream
    End Sub

    ''' <summary>Reads one message; returns Nothing when the client closed the connection.</summary>
    Public Function ReadMessage(ByRef messageType As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            messageType = header(0)
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3) ' with the header
            Dim data(length - 9) As Byte
            If Not ReadFully(data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) <> 0 ' EOM
        Return body.ToArray()
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = _stream.Read(buffer, done, buffer.Length - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a message, split into packets of PacketSize.</summary>
    Public Sub WriteMessage(messageType As Byte, payload As Byte())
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

''' <summary>Little-endian writer that builds the payload of a response message.</summary>
Public Class TdsWriter
    Private ReadOnly _buffer As New MemoryStream()

    Public Function ToArray() As Byte()
        Return _buffer.ToArray()
    End Function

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
        WriteByte(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub WriteUsVarChar(value As String)
        WriteUInt16(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>A token whose body has its length in front (ENVCHANGE, LOGINACK, ERROR, ...).</summary>
    Public Sub WriteToken(token As Byte, body As TdsWriter)
        WriteByte(token)
        WriteUInt16(CInt(body._buffer.Length))
        WriteBytes(body.ToArray())
    End Sub
End Class

''' <summary>
''' The TDS data types used here: those SqlClient sends parameters as and the schema's column
''' types (int, bit, datetime, varchar, image) go out as; NOT NULL int, bit and datetime columns
''' need the fixed-length types (SqlClient reads their values without a length).
''' </summary>
Public Module TdsType
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, DATETIMN As Byte = &H6F, IMAGE As Byte = &H22
    Public Const INT4 As Byte = &H38, BIT As Byte = &H32, DATETIM8 As Byte = &H3D
    Public Const BIGVARCHAR As Byte = &HA7, NVARCHAR As Byte = &HE7

    ''' <summary>Code page 1252 for varchar, matching the collation the login announces.</summary>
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
''' A TYPE_INFO: the type code with its length. Reads and writes values of that type as RPC
''' parameters, RETURNVALUE tokens and ROW columns.
''' </summary>
Public Class TdsTypeInfo
    Public Type As Byte
    ''' <summary>Declared maximum length in bytes; -1 for varchar(max), sent as PLP.</summary>
    Public MaxLength As Integer

    Public Sub New(type As Byte, maxLength As Integer)
        Me.Type = type
        Me.MaxLength = maxLength
    End Sub

    Public Shared Function Read(r As BinaryReader) As TdsTypeInfo
        Dim info As New TdsTypeInfo(r.ReadByte(), 0)
        Select Case info.Type
            Case INTN, BITN, DATETIMN
                info.MaxLength = r.ReadByte()
            Case BIGVARCHAR, NVARCHAR
                info.MaxLength = r.ReadUInt16()
                If info.MaxLength = &HFFFF Then info.MaxLength = -1
                r.ReadBytes(5) ' collation
            Case IMAGE
                info.MaxLength = r.ReadInt32()
            Case Else
                Throw New NotSupportedException(String.Format("TDS type 0x{0:X2} is not supported by the stand-in", info.Type))
        End Select
        Return info
    End Function

    ''' <summary>Writes the TYPE_INFO; in COLMETADATA image carries a table name.</summary>
    Public Sub Write(w As TdsWriter, Optional tableName As String = Nothing)
        w.WriteByte(Type)
        Select Case Type
            Case INTN, BITN, DATETIMN
                w.WriteByte(MaxLength)
            Case BIGVARCHAR
                w.WriteUInt16(If(MaxLength < 0, &HFFFF, MaxLength))
                w.WriteBytes(DefaultCollation)
            Case IMAGE
                w.WriteInt32(MaxLength)
                If tableName IsNot Nothing Then
                    w.WriteByte(1) ' one part
                    w.WriteUsVarChar(tableName)
                End If
        End Select
    End Sub

    ''' <summary>Reads a parameter value (RPC); DBNull for NULL.</summary>
    Public Function ReadValue(r As BinaryReader) As Object
        Select Case Type
            Case INTN, BITN, DATETIMN
                If r.ReadByte() = 0 Then Return DBNull.Value
                If Type = INTN Then Return r.ReadInt32() ' int, the only integer type the callers send
                If Type = BITN Then Return r.ReadByte() <> 0
                Return FromSqlDateTime(r.ReadInt32(), r.ReadInt32())
            Case IMAGE
                Dim n As Integer = r.ReadInt32()
                If n = -1 Then Return DBNull.Value
                Return r.ReadBytes(n)
        End Select
        ' BIGVARCHAR, NVARCHAR: a length, or PLP for (max)
        Dim bytes As Byte()
        If MaxLength < 0 Then
            bytes = ReadPlp(r)
        Else
            Dim n As Integer = r.ReadUInt16()
            bytes = If(n = &HFFFF, Nothing, r.ReadBytes(n))
        End If
        If bytes Is Nothing Then Return DBNull.Value
        Return If(Type = NVARCHAR, Encoding.Unicode, Ansi).GetString(bytes)
    End Function

    ''' <summary>PLP: 8-byte total length (all ones = NULL), then chunks until a zero length.</summary>
    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadInt64() = -1 Then Return Nothing
        Dim result As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Exit Do
            result.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Writes a value of this type, converted to it (e.g. a Long for an INTN 4). Image values only
    ''' go out in ROW tokens, with the text pointer they carry there.
    ''' </summary>
    Public Sub WriteValue(w As TdsWriter, value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Type
            Case INTN, BITN, DATETIMN
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(MaxLength)
                WriteFixed(w, value)
            Case INT4, BIT, DATETIM8
                WriteFixed(w, value)
            Case IMAGE
                If isNull Then w.WriteByte(0) : Return
                Dim bytes As Byte() = DirectCast(value, Byte())
                w.WriteByte(16) : w.WriteBytes(New Byte(15) {}) ' text pointer
                w.WriteBytes(New Byte(7) {}) ' timestamp
                w.WriteInt32(bytes.Length)
                w.WriteBytes(bytes)
            Case Else ' BIGVARCHAR
                Dim bytes As Byte() = If(isNull, Nothing, Ansi.GetBytes(CStr(value)))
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
        End Select
    End Sub

    ''' <summary>An int, bit or datetime value without its length.</summary>
    Private Sub WriteFixed(w As TdsWriter, value As Object)
        Select Case Type
            Case INTN, INT4
                w.WriteInt32(CInt(value))
            Case BITN, BIT
                w.WriteByte(If(CBool(value), 1, 0))
            Case Else
                Dim days, t As Integer
                ToSqlDateTime(CDate(value), days, t)
                w.WriteInt32(days) : w.WriteInt32(t)
        End Select
    End Sub
End Class
