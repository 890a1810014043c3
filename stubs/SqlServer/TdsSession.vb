' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' One client connection: pre-login, login (any user is accepted), SQL batches, RPC calls of
' stored procedures and sp_executesql, and the token stream of their answers.

Public Class TdsSession
    ' Message types
    Private Const MsgSqlBatch As Byte = &H1, MsgRpc As Byte = &H3, MsgReply As Byte = &H4, MsgAttention As Byte = &H6
    Private Const MsgTransaction As Byte = &HE, MsgLogin7 As Byte = &H10, MsgPreLogin As Byte = &H12
    ' Tokens
    Private Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF
    ' DONE status bits
    Private Const DoneFinal As Integer = &H0, DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20

    ''' <summary>Set by the environment variable SQLSTANDIN_TRACE=1: requests and answers are dumped to stderr in hex.</summary>
    Public Shared Trace As Boolean

    Private ReadOnly _client As TcpClient
    Private ReadOnly _engine As SqlEngine
    Private _state As New SessionState()
    Private _packets As TdsPacketStream
    Private _transaction As Long

    Public Sub New(client As TcpClient, engine As SqlEngine)
        _client = client
        _engine = engine
    End Sub

    Public Sub Run()
        Try
            _packets = New TdsPacketStream(_client.GetStream())
            If Trace Then AddHandler _packets.Sending, Sub(type, payload) Dump(type, payload, ">>")
            Do
                Dim type As Byte
                Dim reset As Boolean
                Dim message As Byte() = _packets.ReadMessage(type, reset)
                If message Is Nothing Then Exit Do
                If reset Then _state = New SessionState()
                If Trace Then Dump(type, message)
                Try
                    Select Case type
                        Case MsgPreLogin : HandlePreLogin()
                        Case MsgLogin7 : HandleLogin(message)
                        Case MsgSqlBatch : HandleBatch(message)
                        Case MsgRpc : HandleRpc(message)
                        Case MsgTransaction : HandleTransaction(message)
                        Case MsgAttention
                            Dim w As New TdsWriter()
                            WriteDone(w, TokDone, DoneAttn, 0, 0)
                            _packets.WriteMessage(MsgReply, w.ToArray())
                        Case Else
                            Throw New NotSupportedException("The stand-in does not handle TDS message type " & type)
                    End Select
                Catch ex As Exception When TypeOf ex IsNot IOException AndAlso TypeOf ex IsNot SocketException
                    ' A request the stand-in cannot read: answer with an error, keep the connection.
                    Console.Error.WriteLine("request failed: " & ex.ToString())
                    Dim w As New TdsWriter()
                    WriteError(w, New SqlFailure("SQL Server stand-in: " & ex.Message))
                    WriteDone(w, TokDone, DoneError, 0, 0)
                    _packets.WriteMessage(MsgReply, w.ToArray())
                End Try
            Loop
        Catch ex As IOException
            ' the client went away
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("connection failed: " & ex.ToString())
        Finally
            _client.Close()
        End Try
    End Sub

    Private Shared Sub Dump(type As Byte, message As Byte(), Optional direction As String = "<<")
        Dim sb As New StringBuilder()
        sb.AppendFormat("{0} type 0x{1:X2}, {2} bytes", direction, type, message.Length).AppendLine()
        Dim shown As Integer = Math.Min(message.Length, 4096)
        For i As Integer = 0 To shown - 1 Step 16
            Dim hex As New StringBuilder()
            Dim text As New StringBuilder()
            For j As Integer = i To Math.Min(i + 15, shown - 1)
                hex.AppendFormat("{0:X2} ", message(j))
                text.Append(If(message(j) >= 32 AndAlso message(j) < 127, ChrW(message(j)), "."c))
            Next
            sb.AppendFormat("{0:X4}  {1,-48} {2}", i, hex, text).AppendLine()
        Next
        Console.Error.Write(sb.ToString())
    End Sub

    ' ---- login -------------------------------------------------------------------------------

    ''' <summary>Answers the pre-login: version 11.0, encryption not supported, no instance, no MARS.</summary>
    Private Sub HandlePreLogin()
        Dim options As New List(Of KeyValuePair(Of Byte, Byte())) From {
            New KeyValuePair(Of Byte, Byte())(0, New Byte() {11, 0, 0, 0, 0, 0}),
            New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}),
            New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}),
            New KeyValuePair(Of Byte, Byte())(4, New Byte() {0})}
        Dim w As New TdsWriter()
        Dim offset As Integer = options.Count * 5 + 1
        For Each o As KeyValuePair(Of Byte, Byte()) In options
            w.WriteByte(o.Key)
            w.WriteByte(offset >> 8) : w.WriteByte(offset)
            w.WriteByte(o.Value.Length >> 8) : w.WriteByte(o.Value.Length)
            offset += o.Value.Length
        Next
        w.WriteByte(&HFF)
        For Each o As KeyValuePair(Of Byte, Byte()) In options
            w.WriteBytes(o.Value)
        Next
        _packets.WriteMessage(MsgReply, w.ToArray())
    End Sub

    ''' <summary>LOGIN7: takes the packet size and database; answers ENVCHANGEs, LOGINACK and DONE.</summary>
    Private Sub HandleLogin(message As Byte())
        Dim packetSize As Integer = BitConverter.ToInt32(message, 8)
        Dim dbOffset As Integer = BitConverter.ToUInt16(message, 68)
        Dim dbLength As Integer = BitConverter.ToUInt16(message, 70)
        Dim database As String = Encoding.Unicode.GetString(message, dbOffset, dbLength * 2)
        If database.Length = 0 Then database = "master"
        packetSize = Math.Max(512, Math.Min(32767, If(packetSize = 0, 4096, packetSize)))

        Dim w As New TdsWriter()
        WriteEnvChange(w, 1, database, "master")
        WriteEnvChangeBytes(w, 7, DefaultCollation, New Byte() {})
        WriteEnvChange(w, 2, "us_english", "")
        ' LOGINACK: interface T-SQL, TDS 7.4, program name and version 11.0.2100
        Dim ack As New TdsWriter()
        ack.WriteByte(1)
        ack.WriteBytes(New Byte() {&H74, 0, 0, 4})
        ack.WriteBVarChar("Microsoft SQL Server")
        ack.WriteBytes(New Byte() {11, 0, 8, &H34})
        w.WriteByte(&HAD) : w.WriteUInt16(ack.Length) : w.WriteBytes(ack.ToArray())
        WriteEnvChange(w, 4, packetSize.ToString(CultureInfo.InvariantCulture), "4096")
        WriteDone(w, TokDone, DoneFinal, 0, 0)
        _packets.WriteMessage(MsgReply, w.ToArray())
        _packets.PacketSize = packetSize
    End Sub

    Private Shared Sub WriteEnvChange(w As TdsWriter, type As Integer, newValue As String, oldValue As String)
        Dim body As New TdsWriter()
        body.WriteByte(type) : body.WriteBVarChar(newValue) : body.WriteBVarChar(oldValue)
        w.WriteByte(&HE3) : w.WriteUInt16(body.Length) : w.WriteBytes(body.ToArray())
    End Sub

    Private Shared Sub WriteEnvChangeBytes(w As TdsWriter, type As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TdsWriter()
        body.WriteByte(type)
        body.WriteByte(newValue.Length) : body.WriteBytes(newValue)
        body.WriteByte(oldValue.Length) : body.WriteBytes(oldValue)
        w.WriteByte(&HE3) : w.WriteUInt16(body.Length) : w.WriteBytes(body.ToArray())
    End Sub

    ' ---- requests ----------------------------------------------------------------------------

    ''' <summary>Skips the ALL_HEADERS block that TDS 7.2+ puts before batches and RPCs.</summary>
    Private Shared Function SkipAllHeaders(message As Byte()) As Integer
        If message.Length < 4 Then Return 0
        Dim total As Integer = BitConverter.ToInt32(message, 0)
        If total >= 4 AndAlso total <= message.Length Then Return total
        Return 0
    End Function

    Private Sub HandleBatch(message As Byte())
        Dim start As Integer = SkipAllHeaders(message)
        Dim sql As String = Encoding.Unicode.GetString(message, start, message.Length - start)
        Dim result As ExecResult = _engine.ExecuteBatch(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), _state)
        Dim w As New TdsWriter()
        WriteStatements(w, result.Statements, TokDone)
        If result.Error IsNot Nothing Then
            WriteError(w, result.Error)
            WriteDone(w, TokDone, DoneError, 0, 0)
        Else
            WriteDone(w, TokDone, DoneFinal, 0, 0)
        End If
        _packets.WriteMessage(MsgReply, w.ToArray())
    End Sub

    Private Class RpcParameter
        Public Name As String
        Public Status As Byte
        Public Type As TdsTypeInfo
        Public Value As Object

        Public ReadOnly Property IsOutput As Boolean
            Get
                Return (Status And 1) <> 0
            End Get
        End Property

        ''' <summary>Sent with fDefaultValue: the procedure's default applies.</summary>
        Public ReadOnly Property UsesDefault As Boolean
            Get
                Return (Status And 2) <> 0
            End Get
        End Property

        Public ReadOnly Property Key As String
            Get
                Return Name.TrimStart("@"c).ToLowerInvariant()
            End Get
        End Property
    End Class

    ''' <summary>One or more RPC calls: stored procedures by name, sp_executesql by name or id 10.</summary>
    Private Sub HandleRpc(message As Byte())
        Dim r As New TdsReader(message, SkipAllHeaders(message))
        Dim w As New TdsWriter()
        Do
            Dim name As String
            Dim nameLength As Integer = r.ReadUInt16()
            If nameLength = &HFFFF Then
                Dim procId As Integer = r.ReadUInt16()
                name = If(procId = 10, "sp_executesql", "procedure id " & procId)
            Else
                name = r.ReadUnicode(nameLength)
            End If
            r.ReadUInt16() ' option flags
            Dim params As New List(Of RpcParameter)
            While Not r.AtEnd AndAlso r.PeekByte() <> &H80 AndAlso r.PeekByte() <> &HFF AndAlso r.PeekByte() <> &HFE
                Dim p As New RpcParameter()
                p.Name = r.ReadBVarChar()
                p.Status = r.ReadByte()
                p.Type = TdsTypeInfo.Read(r)
                p.Value = p.Type.ReadValue(r)
                params.Add(p)
            End While
            If Not r.AtEnd Then r.ReadByte() ' batch separator
            RunRpc(w, name, params, If(r.AtEnd, DoneFinal, DoneMore))
        Loop Until r.AtEnd
        _packets.WriteMessage(MsgReply, w.ToArray())
    End Sub

    Private Sub RunRpc(w As TdsWriter, name As String, params As List(Of RpcParameter), finalStatus As Integer)
        Dim result As ExecResult
        Dim plainName As String = SqlText.PlainName(Tokenize(name))
        If plainName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            result = RunExecuteSql(params)
        Else
            Dim arguments As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As RpcParameter In params
                If Not p.UsesDefault Then arguments(p.Key) = p.Value
            Next
            result = _engine.ExecuteProcedure(name, arguments, _state)
        End If

        WriteStatements(w, result.Statements, TokDoneInProc)
        If result.Error IsNot Nothing Then
            WriteError(w, result.Error, plainName)
            WriteDone(w, TokDoneProc, finalStatus Or DoneError, 0, 0)
            Return
        End If
        ' RETURNSTATUS, then the OUTPUT parameters as RETURNVALUE tokens.
        w.WriteByte(&H79) : w.WriteInt32(result.ReturnStatus)
        For ordinal As Integer = 0 To params.Count - 1
            Dim p As RpcParameter = params(ordinal)
            If Not p.IsOutput Then Continue For
            Dim value As Object = p.Value
            If result.Variables IsNot Nothing AndAlso result.Variables.ContainsKey(p.Key) Then value = result.Variables(p.Key)
            WriteReturnValue(w, ordinal, p, value)
        Next
        WriteDone(w, TokDoneProc, finalStatus, 0, 0)
    End Sub

    ''' <summary>sp_executesql @stmt, @params (declarations), @p1 = ..., ...</summary>
    Private Function RunExecuteSql(params As List(Of RpcParameter)) As ExecResult
        If params.Count = 0 OrElse TypeOf params(0).Value IsNot String Then
            Return New ExecResult With {.Error = New SqlFailure("sp_executesql needs a statement (@stmt).")}
        End If
        Dim variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If params.Count > 1 AndAlso TypeOf params(1).Value Is String Then
            ' Declared parameters that are not sent are NULL.
            For Each t As Token In Tokenize(DirectCast(params(1).Value, String))
                If t.Kind = TokenKind.Var Then variables(t.VarName) = DBNull.Value
            Next
        End If
        For i As Integer = 2 To params.Count - 1
            variables(params(i).Key) = params(i).Value
        Next
        ' Like SQL Server, SET options made inside sp_executesql end with it (SqlClient puts
        ' "SET FMTONLY ON" etc. in front of the statement for CommandBehavior.SchemaOnly/KeyInfo).
        Return _engine.ExecuteBatch(DirectCast(params(0).Value, String), variables, _state.Copy())
    End Function

    ''' <summary>
    ''' TM requests (BeginTransaction, Commit, Rollback) are acknowledged, but the stand-in has no
    ''' transactions: every statement is committed at once and a rollback undoes nothing.
    ''' </summary>
    Private Sub HandleTransaction(message As Byte())
        Dim r As New TdsReader(message, SkipAllHeaders(message))
        Dim request As Integer = r.ReadUInt16()
        Dim w As New TdsWriter()
        Select Case request
            Case 5 ' begin
                _transaction += 1
                WriteEnvChangeBytes(w, 8, BitConverter.GetBytes(_transaction), New Byte() {})
            Case 7, 8 ' commit, rollback
                WriteEnvChangeBytes(w, If(request = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(_transaction))
        End Select
        WriteDone(w, TokDone, DoneFinal, 0, 0)
        _packets.WriteMessage(MsgReply, w.ToArray())
    End Sub

    ' ---- answer tokens -----------------------------------------------------------------------

    Private Sub WriteStatements(w As TdsWriter, statements As List(Of StatementResult), doneToken As Byte)
        For Each statement As StatementResult In statements
            If statement.Columns IsNot Nothing Then WriteResultSet(w, statement)
            Dim status As Integer = DoneMore Or If(statement.RowCount >= 0, DoneCount, 0)
            WriteDone(w, doneToken, status, statement.Command, Math.Max(0, statement.RowCount))
        Next
    End Sub

    Private Shared Sub WriteDone(w As TdsWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.WriteByte(token)
        w.WriteUInt16(status)
        w.WriteUInt16(command)
        w.WriteInt64(count)
    End Sub

    Private Shared Sub WriteError(w As TdsWriter, failure As SqlFailure, Optional procName As String = "")
        Dim text As String = failure.Message
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        Dim body As New TdsWriter()
        body.WriteInt32(failure.Number)
        body.WriteByte(1) ' state
        body.WriteByte(16) ' class: an error the user can correct; SqlClient throws SqlException
        body.WriteUsVarChar(text)
        body.WriteBVarChar("SqlServerStandIn")
        body.WriteBVarChar(If(procName, ""))
        body.WriteInt32(1) ' line
        w.WriteByte(&HAA) : w.WriteUInt16(body.Length) : w.WriteBytes(body.ToArray())
    End Sub

    Private Shared Sub WriteReturnValue(w As TdsWriter, ordinal As Integer, p As RpcParameter, value As Object)
        Dim type As TdsTypeInfo = OutputType(p.Type)
        w.WriteByte(&HAC)
        w.WriteUInt16(ordinal)
        w.WriteBVarChar(If(p.Name.StartsWith("@"), p.Name, "@" & p.Name))
        w.WriteByte(1) ' output parameter
        w.WriteInt32(0) ' user type
        w.WriteUInt16(1) ' flags: nullable
        type.Write(w)
        type.WriteValue(w, value, False)
    End Sub

    ''' <summary>The nullable TDS type for sending a parameter's value back.</summary>
    Private Shared Function OutputType(sent As TdsTypeInfo) As TdsTypeInfo
        Select Case sent.Type
            Case INT1 : Return New TdsTypeInfo(INTN, 1)
            Case INT2 : Return New TdsTypeInfo(INTN, 2)
            Case INT4 : Return New TdsTypeInfo(INTN, 4)
            Case INT8 : Return New TdsTypeInfo(INTN, 8)
            Case BIT : Return New TdsTypeInfo(BITN, 1)
            Case FLT4, FLT8, MONEY, MONEY4, MONEYN, DECIMALN, NUMERICN : Return New TdsTypeInfo(FLTN, 8)
            Case DATETIM8, DATETIM4, DATEN, DATETIME2N : Return New TdsTypeInfo(DATETIMN, 8)
            Case TIMEN : Return New TdsTypeInfo(NVARCHAR, 4000)
            Case TEXT : Return New TdsTypeInfo(BIGVARCHAR, -1)
            Case NTEXT : Return New TdsTypeInfo(NVARCHAR, -1)
            Case IMAGE : Return New TdsTypeInfo(BIGVARBINARY, -1)
        End Select
        Return sent
    End Function

    ''' <summary>
    ''' The TDS type of a result column of the given kind; SqlClient reads NOT NULL columns with
    ''' the fixed-length types (INT4, BIT, ...) and nullable ones with INTN, BITN, ...
    ''' </summary>
    Private Shared Function TypeInfoFor(col As ResultColumn) As TdsTypeInfo
        Select Case col.Kind
            Case ColKind.Int : Return If(col.Nullable, New TdsTypeInfo(INTN, 4), New TdsTypeInfo(INT4, 4))
            Case ColKind.BigInt : Return If(col.Nullable, New TdsTypeInfo(INTN, 8), New TdsTypeInfo(INT8, 8))
            Case ColKind.Bit : Return If(col.Nullable, New TdsTypeInfo(BITN, 1), New TdsTypeInfo(BIT, 1))
            Case ColKind.DateTime : Return If(col.Nullable, New TdsTypeInfo(DATETIMN, 8), New TdsTypeInfo(DATETIM8, 8))
            Case ColKind.Float : Return If(col.Nullable, New TdsTypeInfo(FLTN, 8), New TdsTypeInfo(FLT8, 8))
            Case ColKind.Text : Return New TdsTypeInfo(TEXT, Integer.MaxValue)
            Case ColKind.Image : Return New TdsTypeInfo(IMAGE, Integer.MaxValue)
            Case Else : Return New TdsTypeInfo(BIGVARCHAR, col.Size)
        End Select
    End Function

    ''' <summary>
    ''' COLMETADATA, in browse mode (SET NO_BROWSETABLE ON, as SqlClient sends for
    ''' CommandBehavior.KeyInfo) TABNAME and COLINFO with base tables, base columns and keys, then
    ''' the rows.
    ''' </summary>
    Private Sub WriteResultSet(w As TdsWriter, statement As StatementResult)
        Dim columns As List(Of ResultColumn) = statement.Columns
        Dim types As New List(Of TdsTypeInfo)
        w.WriteByte(&H81)
        w.WriteUInt16(columns.Count)
        For Each col As ResultColumn In columns
            Dim type As TdsTypeInfo = TypeInfoFor(col)
            types.Add(type)
            w.WriteInt32(0) ' user type
            Dim flags As Integer = If(col.Nullable, &H1, 0) Or If(col.IsExpression, 0, &H8) ' updatable: unknown
            w.WriteUInt16(flags)
            type.Write(w, If(col.BaseTable, ""))
            w.WriteBVarChar(col.Name)
        Next

        If statement.BrowseMode Then
            Dim tables As New List(Of String)
            For Each col As ResultColumn In columns
                If Not col.IsExpression AndAlso Not tables.Contains(col.BaseTable) Then tables.Add(col.BaseTable)
            Next
            Dim tabName As New TdsWriter()
            For Each table As String In tables
                tabName.WriteByte(1) ' one name part
                tabName.WriteUsVarChar(table)
            Next
            w.WriteByte(&HA4) : w.WriteUInt16(tabName.Length) : w.WriteBytes(tabName.ToArray())

            Dim colInfo As New TdsWriter()
            For i As Integer = 0 To columns.Count - 1
                Dim col As ResultColumn = columns(i)
                Dim differentName As Boolean = Not col.IsExpression AndAlso Not String.IsNullOrEmpty(col.BaseColumn) AndAlso col.BaseColumn <> col.Name
                colInfo.WriteByte(i + 1)
                colInfo.WriteByte(If(col.IsExpression, 0, tables.IndexOf(col.BaseTable) + 1))
                colInfo.WriteByte(If(col.IsExpression, &H4, 0) Or If(col.IsKey, &H8, 0) Or If(differentName, &H20, 0))
                If differentName Then colInfo.WriteBVarChar(col.BaseColumn)
            Next
            w.WriteByte(&HA5) : w.WriteUInt16(colInfo.Length) : w.WriteBytes(colInfo.ToArray())
        End If

        For Each row As Object() In statement.Rows
            w.WriteByte(&HD1)
            For i As Integer = 0 To columns.Count - 1
                types(i).WriteValue(w, row(i), True)
            Next
        Next
    End Sub
End Class
