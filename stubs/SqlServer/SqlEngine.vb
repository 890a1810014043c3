' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' Runs T-SQL batches and stored procedures on a SQLite database: the statements go to SQLite
' after SqlText.Translate; SET and the procedures themselves are run here.

''' <summary>A failing statement; it goes back to the client as an ERROR token.</summary>
Public Class SqlFailure
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ResultColumn
    Public Name As String
    Public Type As TdsTypeInfo
    Public Nullable As Boolean = True
    Public BaseTable As String
    Public IsKey As Boolean

    Public ReadOnly Property IsExpression As Boolean
        Get
            Return String.IsNullOrEmpty(BaseTable)
        End Get
    End Property
End Class

''' <summary>What one statement produced: a result set and/or a row count.</summary>
Public Class StatementResult
    ''' <summary>Nothing when the statement was not a query.</summary>
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public RowCount As Integer
    ''' <summary>SET NO_BROWSETABLE ON was in force: the answer describes base tables and keys.</summary>
    Public BrowseMode As Boolean
End Class

''' <summary>One request's run: its SET options, the statements' results and the variables.</summary>
Public Class ExecResult
    Public Statements As New List(Of StatementResult)
    ''' <summary>The variables at the end (a procedure's parameters), by name without @.</summary>
    Public Variables As Dictionary(Of String, Object)
    ''' <summary>SET FMTONLY ON: result sets are only described. The SET options end with the request.</summary>
    Public FmtOnly As Boolean
    Public BrowseMode As Boolean
    ''' <summary>Nothing when all statements succeeded.</summary>
    Public [Error] As SqlFailure
End Class

Friend Class StoredProcedure
    ''' <summary>The parameters by name without @, each with its default value (Nothing: none).</summary>
    Public Params As New Dictionary(Of String, List(Of Token))(StringComparer.OrdinalIgnoreCase)
    Public Body As List(Of List(Of Token))
End Class

Public Class SqlEngine
    Private ReadOnly _db As SqliteConnection
    Private ReadOnly _procedures As New Dictionary(Of String, StoredProcedure)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object()

    ''' <summary>Creates the database file afresh.</summary>
    Public Sub New(databaseFile As String)
        If File.Exists(databaseFile) Then File.Delete(databaseFile)
        _db = New SqliteConnection("Data Source=" & databaseFile)
        _db.Open()
        Execute("PRAGMA synchronous = OFF")
    End Sub

    Private Sub Execute(sql As String)
        Using cmd As New SqliteCommand(sql, _db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a T-SQL script (batches separated by GO); throws on the first failing batch.</summary>
    Public Sub LoadFile(path As String)
        For Each batch As String In SplitBatches(File.ReadAllText(path))
            Dim result As ExecResult = ExecuteBatch(batch)
            If result.Error IsNot Nothing Then
                Throw New SqlFailure(String.Format("{0}: {1}{2}in the batch: {3}", path, result.Error.Message, Environment.NewLine, batch.Trim()))
            End If
        Next
        NormalizeDateTimes()
    End Sub

    ''' <summary>A language batch, or the statement of sp_executesql with its parameters.</summary>
    Public Function ExecuteBatch(sql As String, Optional variables As Dictionary(Of String, Object) = Nothing) As ExecResult
        Return Run(variables,
            Sub(result)
                Dim tokens As List(Of Token) = Tokenize(sql)
                Dim s As List(Of Token) = Solid(tokens)
                If s.Count > 1 AndAlso s(0).IsWord("CREATE") AndAlso s(1).IsWord("PROC", "PROCEDURE") Then
                    DefineProcedure(tokens)
                Else
                    RunStatements(SplitStatements(tokens), result)
                End If
            End Sub)
    End Function

    ''' <summary>
    ''' Runs a stored procedure. arguments holds the parameters the client sent (name without @);
    ''' the others get their declared default, else NULL.
    ''' </summary>
    Public Function ExecuteProcedure(name As String, arguments As Dictionary(Of String, Object)) As ExecResult
        Return Run(Nothing,
            Sub(result)
                Dim proc As StoredProcedure = Nothing
                If Not _procedures.TryGetValue(PlainName(Tokenize(name)), proc) Then
                    Throw New SqlFailure(String.Format("Could not find stored procedure '{0}'.", name))
                End If
                For Each p As KeyValuePair(Of String, List(Of Token)) In proc.Params
                    Dim value As Object = Nothing
                    If Not arguments.TryGetValue(p.Key, value) Then value = If(p.Value Is Nothing, DBNull.Value, Evaluate(p.Value, result.Variables))
                    result.Variables(p.Key) = value
                Next
                RunStatements(proc.Body, result)
            End Sub)
    End Function

    ''' <summary>
    ''' Runs a request under the engine's lock, with the given variables or none yet; the first
    ''' failing statement ends it.
    ''' </summary>
    Private Function Run(variables As Dictionary(Of String, Object), body As Action(Of ExecResult)) As ExecResult
        Dim result As New ExecResult With {.Variables = If(variables, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))}
        SyncLock _lock
            Try
                body(result)
            Catch ex As Exception
                If TypeOf ex IsNot SqlFailure AndAlso TypeOf ex IsNot SqliteException Then Console.Error.WriteLine(ex)
                result.Error = If(TryCast(ex, SqlFailure), New SqlFailure(ex.Message.Replace(vbCr, "").Replace(vbLf, " ").Trim()))
            End Try
        End SyncLock
        Return result
    End Function

    Private Sub RunStatements(statements As List(Of List(Of Token)), result As ExecResult)
        For Each tokens As List(Of Token) In statements
            Dim s As List(Of Token) = Solid(tokens)
            If s(0).IsWord("SET") AndAlso s(1).Kind = TokenKind.Var Then
                ' SET @x = expression
                Dim valueAt As Integer = tokens.IndexOf(s(2)) + 1
                result.Variables(s(1).VarName) = Evaluate(tokens.GetRange(valueAt, tokens.Count - valueAt), result.Variables)
            ElseIf s(0).IsWord("SET") Then
                ' SET option ON|OFF: SqlClient's FMTONLY and NO_BROWSETABLE; others change nothing here
                Dim isOn As Boolean = s(s.Count - 1).IsWord("ON")
                If s(1).IsWord("FMTONLY") Then result.FmtOnly = isOn
                If s(1).IsWord("NO_BROWSETABLE") Then result.BrowseMode = isOn
            Else
                RunSql(tokens, result)
            End If
        Next
    End Sub

    ''' <summary>A statement for SQLite: a query adds a result set, others a row count.</summary>
    Private Sub RunSql(tokens As List(Of Token), result As ExecResult)
        If result.FmtOnly AndAlso Not Solid(tokens)(0).IsWord("SELECT") Then Return ' FMTONLY only describes result sets
        Dim statement As New StatementResult With {.BrowseMode = result.BrowseMode}
        Using cmd As New SqliteCommand(Translate(tokens), _db)
            Bind(cmd, result.Variables)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    statement.Columns = Describe(reader)
                    While Not result.FmtOnly AndAlso reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        statement.Rows.Add(row)
                    End While
                    statement.RowCount = statement.Rows.Count
                Else
                    statement.RowCount = reader.RecordsAffected
                End If
            End Using
        End Using
        result.Statements.Add(statement)
    End Sub

    ''' <summary>The value of an expression, computed by SQLite as SELECT expression.</summary>
    Private Function Evaluate(expression As List(Of Token), variables As Dictionary(Of String, Object)) As Object
        Using cmd As New SqliteCommand("SELECT " & Translate(expression), _db)
            Bind(cmd, variables)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Binds every @name of the translated statement, @__now (CURRENT_TIMESTAMP) to the local time.
    ''' Values go in as SQLite stores them: bit as 0/1, datetime as text at datetime's precision.
    ''' </summary>
    Private Shared Sub Bind(cmd As SqliteCommand, variables As Dictionary(Of String, Object))
        For Each t As Token In Tokenize(cmd.CommandText)
            If t.Kind <> TokenKind.Var OrElse cmd.Parameters.Contains(t.Text) Then Continue For
            Dim value As Object = Nothing
            If t.Text = "@__now" Then
                value = DateTime.Now
            ElseIf Not variables.TryGetValue(t.VarName, value) Then
                Throw New SqlFailure(String.Format("Must declare the scalar variable ""{0}"".", t.Text))
            End If
            If TypeOf value Is Boolean Then value = If(CBool(value), 1, 0)
            If TypeOf value Is DateTime Then value = RoundToSqlDateTime(CDate(value)).ToString("yyyy-MM-dd HH:mm:ss.fff")
            cmd.Parameters.Add(New SqliteParameter(t.Text, value))
        Next
    End Sub

    ''' <summary>Column metadata of a query, with base table, key and nullability from SQLite.</summary>
    Private Shared Function Describe(reader As SqliteDataReader) As List(Of ResultColumn)
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim columns As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim row As DataRow = schema.Rows(i)
            Dim col As New ResultColumn With {.Name = reader.GetName(i), .BaseTable = TryCast(row("BaseTableName"), String)}
            If Not col.IsExpression Then
                col.IsKey = Equals(row("IsKey"), True)
                col.Nullable = Not Equals(row("AllowDBNull"), False)
            End If
            col.Type = TypeFor(reader.GetDataTypeName(i), col.Nullable)
            columns.Add(col)
        Next
        Return columns
    End Function

    ''' <summary>The TDS type of a column declared int, bit, datetime, image or varchar(n) (else varchar(max)).</summary>
    Private Shared Function TypeFor(declared As String, nullable As Boolean) As TdsTypeInfo
        Dim t As String = If(declared, "").ToLowerInvariant()
        If t = "int" Then Return New TdsTypeInfo(If(nullable, INTN, INT4), 4)
        If t = "bit" Then Return New TdsTypeInfo(If(nullable, BITN, BIT), 1)
        If t = "datetime" Then Return New TdsTypeInfo(If(nullable, DATETIMN, DATETIM8), 8)
        If t = "image" Then Return New TdsTypeInfo(IMAGE, Integer.MaxValue)
        Dim size As Match = Regex.Match(t, "\((\d+)\)")
        Return New TdsTypeInfo(BIGVARCHAR, If(size.Success, Integer.Parse(size.Groups(1).Value), -1))
    End Function

    ''' <summary>
    ''' Rewrites the loaded datetime values ('2026-01-05T09:00:00') in the text form Bind stores
    ''' ('2026-01-05 09:00:00.000'), so that a value read by the client and sent back as a
    ''' parameter compares equal (the optimistic-concurrency WHERE of SqlCommandBuilder).
    ''' </summary>
    Private Sub NormalizeDateTimes()
        Dim updates As New List(Of String)
        Using cmd As New SqliteCommand("SELECT m.name, c.name FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type = 'table' AND c.type = 'datetime'", _db)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    updates.Add(String.Format("UPDATE [{0}] SET [{1}] = strftime('%Y-%m-%d %H:%M:%f', [{1}])", reader.GetString(0), reader.GetString(1)))
                End While
            End Using
        End Using
        updates.ForEach(AddressOf Execute)
    End Sub

    ''' <summary>CREATE PROCEDURE name @p type [= default] [OUTPUT], ... AS [BEGIN] statements [END]</summary>
    Private Sub DefineProcedure(tokens As List(Of Token))
        Dim s As List(Of Token) = Solid(tokens)
        Dim asAt As Integer = s.FindIndex(Function(t) t.IsWord("AS"))
        Dim paramsAt As Integer = s.FindIndex(Function(t) t.Kind = TokenKind.Var OrElse t.IsWord("AS"))
        Dim proc As New StoredProcedure()
        Dim param As String = Nothing
        For Each t As Token In s.GetRange(paramsAt, asAt - paramsAt)
            If t.Kind = TokenKind.Var Then
                param = t.VarName
                proc.Params(param) = Nothing
            ElseIf t.IsPunct("=") Then
                proc.Params(param) = New List(Of Token)
            ElseIf proc.Params(param) IsNot Nothing AndAlso Not t.IsPunct(",") AndAlso Not t.IsWord("OUTPUT", "OUT") Then
                proc.Params(param).Add(t)
            End If
        Next

        ' The body, without an enclosing BEGIN ... END.
        Dim body As List(Of Token) = tokens.GetRange(tokens.IndexOf(s(asAt)) + 1, tokens.Count - tokens.IndexOf(s(asAt)) - 1)
        Dim bs As List(Of Token) = Solid(body)
        If bs(0).IsWord("BEGIN") AndAlso bs(bs.Count - 1).IsWord("END") Then
            body.Remove(bs(bs.Count - 1))
            body.Remove(bs(0))
        End If
        proc.Body = SplitStatements(body)
        _procedures(PlainName(s.GetRange(2, paramsAt - 2))) = proc
    End Sub
End Class
