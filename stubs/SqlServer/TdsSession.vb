' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' One client connection: pre-login, login (any user is accepted), SQL batches, RPC calls of
' stored procedures and sp_executesql, and the token stream of their answers.

Public Class TdsSession
    ' Message types
    Private Const MsgSqlBatch As Byte = &H1, MsgRpc As Byte = &H3, MsgReply As Byte = &H4, MsgLogin7 As Byte = &H10, MsgPreLogin As Byte = &H12
    ' Tokens
    Private Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF
    ' DONE status bits
    Private Const DoneFinal As Integer = &H0, DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10

    Private ReadOnly _client As TcpClient
    Private ReadOnly _engine As SqlEngine
    Private _packets As TdsPacketStream

    Public Sub New(client As TcpClient, engine As SqlEngine)
        _client = client
        _engine = engine
    End Sub

    Public Sub Run()
        Try
            _packets = New TdsPacketStream(_client.GetStream())
            Do
                Dim type As Byte
                Dim message As Byte() = _packets.ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim w As New TdsWriter()
                Try
                    Select Case type
                        Case MsgPreLogin : WritePreLogin(w)
                        Case MsgLogin7 : HandleLogin(w, message)
                        Case MsgSqlBatch : HandleBatch(w, message)
                        Case MsgRpc : HandleRpc(w, message)
                        Case Else
                            Throw New NotSupportedException("The stand-in does not handle TDS message type " & type)
                    End Select
                Catch ex As Exception
                    ' A request the stand-in cannot read: answer with an error, keep the connection.
                    Console.Error.WriteLine("request failed: " & ex.ToString())
                    w = New TdsWriter()
                    WriteError(w, "SQL Server stand-in: " & ex.Message)
                    WriteDone(w, TokDone, DoneError, 0, 0)
                End Try
                _packets.WriteMessage(MsgReply, w.ToArray())
            Loop
        Catch ex As IOException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("connection failed: " & ex.ToString())
        Finally
            _client.Close()
        End Try
    End Sub

    ' ---- login -------------------------------------------------------------------------------

    ''' <summary>Answers the pre-login: version 11.0, encryption not supported.</summary>
    Private Shared Sub WritePreLogin(w As TdsWriter)
        w.WriteBytes(New Byte() {
            0, 0, 11, 0, 6,     ' VERSION: offset 11, 6 bytes
            1, 0, 17, 0, 1,     ' ENCRYPTION: offset 17, 1 byte
            &HFF,               ' end of the options
            11, 0, 0, 0, 0, 0,  ' version 11.0.0, sub-build 0
            2})                 ' ENCRYPT_NOT_SUP
    End Sub

    ''' <summary>LOGIN7: takes the packet size and database; answers ENVCHANGEs, LOGINACK and DONE.</summary>
    Private Sub HandleLogin(w As TdsWriter, message As Byte())
        _packets.PacketSize = BitConverter.ToInt32(message, 8)
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        WriteEnvChange(w, 1, database)
        Dim collation As New TdsWriter() ' ENVCHANGE 7: new collation, no old one
        collation.WriteByte(7)
        collation.WriteByte(DefaultCollation.Length) : collation.WriteBytes(DefaultCollation)
        collation.WriteByte(0)
        w.WriteToken(&HE3, collation)
        ' LOGINACK: interface T-SQL, TDS 7.4, program name and version 11.0.2100
        Dim ack As New TdsWriter()
        ack.WriteByte(1)
        ack.WriteBytes(New Byte() {&H74, 0, 0, 4})
        ack.WriteBVarChar("Microsoft SQL Server")
        ack.WriteBytes(New Byte() {11, 0, 8, &H34})
        w.WriteToken(&HAD, ack)
        WriteEnvChange(w, 4, _packets.PacketSize.ToString())
        WriteDone(w, TokDone, DoneFinal, 0, 0)
    End Sub

    Private Shared Sub WriteEnvChange(w As TdsWriter, type As Integer, newValue As String)
        Dim body As New TdsWriter()
        body.WriteByte(type) : body.WriteBVarChar(newValue) : body.WriteBVarChar("") ' no old value
        w.WriteToken(&HE3, body)
    End Sub

    ' ---- requests (after the ALL_HEADERS block, whose total length comes first) ---------------

    Private Sub HandleBatch(w As TdsWriter, message As Byte())
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Dim result As ExecResult = _engine.ExecuteBatch(Encoding.Unicode.GetString(message, start, message.Length - start))
        WriteStatements(w, result.Statements, TokDone)
        WriteEnd(w, result, TokDone)
    End Sub

    Private Class RpcParameter
        Public Name As String
        Public IsOutput As Boolean
        Public Type As TdsTypeInfo
        Public Value As Object

        Public ReadOnly Property Key As String
            Get
                Return Name.TrimStart("@"c)
            End Get
        End Property
    End Class

    ''' <summary>An RPC call: a stored procedure by name, or sp_executesql by its id 10.</summary>
    Private Sub HandleRpc(w As TdsWriter, message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim name As String = If(nameLength = &HFFFF, "procedure id " & r.ReadUInt16(), ReadUnicode(r, nameLength))
        If name = "procedure id 10" Then name = "sp_executesql"
        r.ReadUInt16() ' option flags
        Dim params As New List(Of RpcParameter)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim p As New RpcParameter()
            p.Name = ReadUnicode(r, r.ReadByte())
            p.IsOutput = (r.ReadByte() And 1) <> 0
            p.Type = TdsTypeInfo.Read(r)
            p.Value = p.Type.ReadValue(r)
            params.Add(p)
        End While

        Dim result As ExecResult
        If name = "sp_executesql" Then
            ' sp_executesql @stmt, @params (their declarations), @p1 = ..., ...
            result = _engine.ExecuteBatch(CStr(params(0).Value), Arguments(params.GetRange(2, params.Count - 2)))
        Else
            result = _engine.ExecuteProcedure(name, Arguments(params))
        End If
        WriteStatements(w, result.Statements, TokDoneInProc)
        If result.Error Is Nothing Then
            w.WriteByte(&H79) : w.WriteInt32(0) ' RETURNSTATUS
            For ordinal As Integer = 0 To params.Count - 1
                If params(ordinal).IsOutput Then WriteReturnValue(w, ordinal, params(ordinal), result.Variables)
            Next
        End If
        WriteEnd(w, result, TokDoneProc)
    End Sub

    Private Shared Function ReadUnicode(r As BinaryReader, chars As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(chars * 2))
    End Function

    ''' <summary>The parameters' values by name without @ (T-SQL names are case-insensitive).</summary>
    Private Shared Function Arguments(params As List(Of RpcParameter)) As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As RpcParameter In params
            values(p.Key) = p.Value
        Next
        Return values
    End Function

    ' ---- answer tokens -----------------------------------------------------------------------

    Private Shared Sub WriteStatements(w As TdsWriter, statements As List(Of StatementResult), doneToken As Byte)
        For Each statement As StatementResult In statements
            If statement.Columns IsNot Nothing Then WriteResultSet(w, statement)
            ' CurCmd SELECT (&HC1) for a query: SqlClient counts only the others' rows as affected.
            WriteDone(w, doneToken, DoneMore Or DoneCount, If(statement.Columns Is Nothing, 0, &HC1), statement.RowCount)
        Next
    End Sub

    ''' <summary>The request's last DONE, after the ERROR of a failed statement.</summary>
    Private Shared Sub WriteEnd(w As TdsWriter, result As ExecResult, doneToken As Byte)
        If result.Error IsNot Nothing Then WriteError(w, result.Error.Message)
        WriteDone(w, doneToken, If(result.Error Is Nothing, DoneFinal, DoneError), 0, 0)
    End Sub

    Private Shared Sub WriteDone(w As TdsWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.WriteByte(token)
        w.WriteUInt16(status)
        w.WriteUInt16(command)
        w.WriteInt64(count)
    End Sub

    Private Shared Sub WriteError(w As TdsWriter, message As String)
        Dim body As New TdsWriter()
        body.WriteInt32(50000) ' number
        body.WriteByte(1) ' state
        body.WriteByte(16) ' class: an error the user can correct; SqlClient throws SqlException
        body.WriteUsVarChar(message)
        body.WriteBVarChar("SqlServerStandIn")
        body.WriteBVarChar("") ' procedure
        body.WriteInt32(1) ' line
        w.WriteToken(&HAA, body)
    End Sub

    ''' <summary>RETURNVALUE: an OUTPUT parameter with its value at the end (the sent one if unset).</summary>
    Private Shared Sub WriteReturnValue(w As TdsWriter, ordinal As Integer, p As RpcParameter, variables As Dictionary(Of String, Object))
        Dim value As Object = Nothing
        If Not variables.TryGetValue(p.Key, value) Then value = p.Value
        w.WriteByte(&HAC)
        w.WriteUInt16(ordinal)
        w.WriteBVarChar(p.Name)
        w.WriteByte(1) ' output parameter
        w.WriteInt32(0) ' user type
        w.WriteUInt16(1) ' flags: nullable
        p.Type.Write(w)
        p.Type.WriteValue(w, value)
    End Sub

    ''' <summary>
    ''' COLMETADATA, in browse mode (SET NO_BROWSETABLE ON, as SqlClient sends for
    ''' CommandBehavior.KeyInfo) TABNAME and COLINFO with base tables and keys, then the rows.
    ''' </summary>
    Private Shared Sub WriteResultSet(w As TdsWriter, statement As StatementResult)
        Dim columns As List(Of ResultColumn) = statement.Columns
        w.WriteByte(&H81)
        w.WriteUInt16(columns.Count)
        For Each col As ResultColumn In columns
            w.WriteInt32(0) ' user type
            Dim flags As Integer = If(col.Nullable, &H1, 0) Or If(col.IsExpression, 0, &H8) ' updatable: unknown
            w.WriteUInt16(flags)
            col.Type.Write(w, If(col.BaseTable, ""))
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
            w.WriteToken(&HA4, tabName)

            Dim colInfo As New TdsWriter()
            For i As Integer = 0 To columns.Count - 1
                Dim col As ResultColumn = columns(i)
                colInfo.WriteByte(i + 1)
                colInfo.WriteByte(If(col.IsExpression, 0, tables.IndexOf(col.BaseTable) + 1))
                colInfo.WriteByte(If(col.IsExpression, &H4, 0) Or If(col.IsKey, &H8, 0))
            Next
            w.WriteToken(&HA5, colInfo)
        End If

        For Each row As Object() In statement.Rows
            w.WriteByte(&HD1)
            For i As Integer = 0 To columns.Count - 1
                columns(i).Type.WriteValue(w, row(i))
            Next
        Next
    End Sub
End Class
