' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' Runs T-SQL batches and stored procedures on a SQLite database: the statements go to SQLite
' after SqlText.Translate; SET, DECLARE, RETURN, EXEC and the procedures themselves are run here.

''' <summary>A failing statement; it goes back to the client as an ERROR token.</summary>
Public Class SqlFailure
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(message As String, Optional number As Integer = 50000)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>The kinds of result columns; each has one TDS type (see TdsSession.TypeInfoFor).</summary>
Public Enum ColKind
    Unknown ' an expression without declared type: decided from its values
    Int
    BigInt
    Bit
    DateTime
    Float
    VarChar
    Text
    Image
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColKind
    ''' <summary>varchar length in bytes; -1 for varchar(max).</summary>
    Public Size As Integer = -1
    Public Nullable As Boolean = True
    Public BaseTable As String
    Public BaseColumn As String
    Public IsKey As Boolean

    Public ReadOnly Property IsExpression As Boolean
        Get
            Return String.IsNullOrEmpty(BaseTable)
        End Get
    End Property
End Class

''' <summary>What one statement produced: a result set and/or a row count.</summary>
Public Class StatementResult
    Public Const CmdSelect As Integer = &HC1, CmdInsert As Integer = &HC3, CmdDelete As Integer = &HC4, CmdUpdate As Integer = &HC5

    ''' <summary>Nothing when the statement was not a query.</summary>
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    ''' <summary>-1 when no count is reported (SET NOCOUNT ON).</summary>
    Public RowCount As Integer = -1
    ''' <summary>The TDS CurCmd of the DONE token.</summary>
    Public Command As Integer
    ''' <summary>SET NO_BROWSETABLE ON was in force: the answer describes base tables and keys.</summary>
    Public BrowseMode As Boolean
End Class

''' <summary>The SET options of one client connection.</summary>
Public Class SessionState
    Public FmtOnly As Boolean
    Public BrowseMode As Boolean
    Public NoCount As Boolean

    Public Function Copy() As SessionState
        Return DirectCast(MemberwiseClone(), SessionState)
    End Function
End Class

Public Class ExecResult
    Public Statements As New List(Of StatementResult)
    ''' <summary>The variables at the end (a procedure's parameters), by name without @, lower case.</summary>
    Public Variables As Dictionary(Of String, Object)
    Public ReturnStatus As Integer
    ''' <summary>Nothing when all statements succeeded.</summary>
    Public [Error] As SqlFailure
End Class

Friend Class ProcParam
    Public Name As String
    Public TypeName As String
    Public DefaultValue As List(Of Token)
    Public IsOutput As Boolean
End Class

Friend Class StoredProcedure
    Public Name As String
    Public Params As New List(Of ProcParam)
    Public Body As List(Of List(Of Token))
End Class

''' <summary>T-SQL's CONCAT (NULL counts as ''), which SQLite before 3.44 lacks.</summary>
<SqliteFunction(Name:="CONCAT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class ConcatFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Dim sb As New StringBuilder()
        For Each a As Object In args
            If a IsNot Nothing AndAlso Not TypeOf a Is DBNull Then sb.Append(Convert.ToString(a, CultureInfo.InvariantCulture))
        Next
        Return sb.ToString()
    End Function
End Class

Public Class SqlEngine
    Private ReadOnly _db As SqliteConnection
    Private ReadOnly _procedures As New Dictionary(Of String, StoredProcedure)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object()

    ''' <summary>Creates the database file afresh.</summary>
    Public Sub New(databaseFile As String)
        If File.Exists(databaseFile) Then File.Delete(databaseFile)
        SqliteFunction.RegisterFunction(GetType(ConcatFunction))
        _db = New SqliteConnection("Data Source=" & databaseFile)
        _db.Open()
        Using cmd As New SqliteCommand("PRAGMA synchronous = OFF", _db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a T-SQL script (batches separated by GO); throws on the first failing batch.</summary>
    Public Sub LoadFile(path As String)
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Dim script As String
        Try
            script = New UTF8Encoding(False, True).GetString(bytes)
        Catch ex As DecoderFallbackException
            script = Ansi.GetString(bytes) ' not UTF-8: take it as Windows-1252
        End Try
        script = script.TrimStart(ChrW(&HFEFF))
        For Each batch As String In SplitBatches(script)
            Dim result As ExecResult = ExecuteBatch(batch, New Dictionary(Of String, Object), New SessionState())
            If result.Error IsNot Nothing Then
                Throw New SqlFailure(String.Format("{0}: {1}{2}in the batch: {3}", path, result.Error.Message, Environment.NewLine, batch.Trim()))
            End If
        Next
        NormalizeDateTimes()
    End Sub

    ''' <summary>A language batch, or the statement of sp_executesql with its parameters.</summary>
    Public Function ExecuteBatch(sql As String, variables As Dictionary(Of String, Object), session As SessionState) As ExecResult
        SyncLock _lock
            Dim result As New ExecResult With {.Variables = variables}
            Try
                Dim tokens As List(Of Token) = Tokenize(sql)
                If IsCreateProcedure(Solid(tokens)) Then
                    DefineProcedure(tokens)
                Else
                    RunStatements(SplitStatements(tokens), variables, session, result)
                End If
            Catch ex As Exception
                result.Error = AsFailure(ex)
            End Try
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs a stored procedure. arguments holds the parameters the client sent (name without @);
    ''' the others get their declared default, else NULL.
    ''' </summary>
    Public Function ExecuteProcedure(name As String, arguments As Dictionary(Of String, Object), session As SessionState) As ExecResult
        SyncLock _lock
            Dim result As New ExecResult With {.Variables = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)}
            Try
                RunProcedure(name, arguments, session, result)
            Catch ex As Exception
                result.Error = AsFailure(ex)
            End Try
            Return result
        End SyncLock
    End Function

    Private Shared Function AsFailure(ex As Exception) As SqlFailure
        If TypeOf ex Is SqlFailure Then Return DirectCast(ex, SqlFailure)
        Dim message As String = ex.Message.Replace(vbCr, "").Replace(vbLf, " ").Trim()
        If TypeOf ex IsNot SqliteException AndAlso TypeOf ex IsNot FormatException AndAlso TypeOf ex IsNot InvalidCastException AndAlso TypeOf ex IsNot OverflowException Then
            Console.Error.WriteLine(ex)
        End If
        Return New SqlFailure(message)
    End Function

    Private Sub RunProcedure(name As String, arguments As Dictionary(Of String, Object), session As SessionState, result As ExecResult)
        Dim key As String = PlainName(Tokenize(name))
        Dim proc As StoredProcedure = Nothing
        If Not _procedures.TryGetValue(key, proc) Then
            Throw New SqlFailure(String.Format("Could not find stored procedure '{0}'.", name), 2812)
        End If
        For Each argName As String In arguments.Keys
            If Not proc.Params.Exists(Function(p) p.Name.Equals(argName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlFailure(String.Format("@{0} is not a parameter for procedure {1}.", argName, proc.Name), 8145)
            End If
        Next
        Dim variables As Dictionary(Of String, Object) = result.Variables
        For Each p As ProcParam In proc.Params
            Dim value As Object = Nothing
            If arguments.TryGetValue(p.Name, value) Then
                variables(p.Name) = Coerce(value, p.TypeName)
            ElseIf p.DefaultValue IsNot Nothing Then
                variables(p.Name) = Coerce(Evaluate(p.DefaultValue, variables), p.TypeName)
            Else
                variables(p.Name) = DBNull.Value
            End If
        Next
        ' SET options made inside a procedure end with it.
        RunStatements(proc.Body, variables, session.Copy(), result)
    End Sub

    Private Sub RunStatements(statements As List(Of List(Of Token)), variables As Dictionary(Of String, Object), session As SessionState, result As ExecResult)
        For Each statement As List(Of Token) In statements
            If Not RunStatement(statement, variables, session, result) Then Exit For
        Next
    End Sub

    ''' <summary>Runs one statement; False after RETURN.</summary>
    Private Function RunStatement(tokens As List(Of Token), variables As Dictionary(Of String, Object), session As SessionState, result As ExecResult) As Boolean
        Dim s As List(Of Token) = Solid(tokens)
        Dim first As Token = s(0)
        If first.IsWord("SET") AndAlso s.Count >= 2 Then
            If s(1).Kind = TokenKind.Var Then
                ' SET @x = expression
                If s.Count < 4 OrElse Not s(2).IsPunct("=") Then Throw New SqlFailure("Only SET @variable = expression is supported: " & Join(tokens))
                RequireVariable(s(1), variables)
                variables(s(1).VarName) = Evaluate(After(tokens, s(2)), variables)
            Else
                Dim isOn As Boolean = s(s.Count - 1).IsWord("ON")
                Select Case s(1).Text.ToUpperInvariant()
                    Case "NOCOUNT" : session.NoCount = isOn
                    Case "FMTONLY" : session.FmtOnly = isOn
                    Case "NO_BROWSETABLE" : session.BrowseMode = isOn
                End Select ' other options (ANSI_NULLS, TEXTSIZE, ...) change nothing here
            End If
            Return True
        End If
        If first.IsWord("DECLARE") Then
            For Each part As List(Of Token) In SplitAtCommas(After(tokens, first))
                Dim p As List(Of Token) = Solid(part)
                If p.Count = 0 OrElse p(0).Kind <> TokenKind.Var Then Throw New SqlFailure("Bad DECLARE: " & Join(tokens))
                Dim eq As Token = p.Find(Function(t) t.IsPunct("="))
                variables(p(0).VarName) = If(eq Is Nothing, DBNull.Value, Evaluate(After(part, eq), variables))
            Next
            Return True
        End If
        If first.IsWord("RETURN") Then
            If s.Count > 1 Then result.ReturnStatus = Convert.ToInt32(Evaluate(After(tokens, first), variables))
            Return False
        End If
        If first.IsWord("PRINT") OrElse first.IsWord("COMMIT") OrElse first.IsWord("ROLLBACK") OrElse
           (first.IsWord("BEGIN") AndAlso s.Count >= 2 AndAlso s(1).IsWord("TRAN", "TRANSACTION")) Then
            Return True ' no transactions in the stand-in: each statement commits by itself
        End If
        If first.IsWord("EXEC", "EXECUTE") Then
            RunExec(tokens, variables, session, result)
            Return True
        End If
        If first.IsWord("DROP") AndAlso s.Count >= 3 AndAlso s(1).IsWord("PROC", "PROCEDURE") Then
            Dim nameStart As Integer = If(s(2).IsWord("IF") AndAlso s.Count > 4, 4, 2)
            _procedures.Remove(PlainName(s.GetRange(nameStart, s.Count - nameStart)))
            Return True
        End If
        If IsCreateProcedure(s) Then Throw New SqlFailure("CREATE PROCEDURE must be the only statement in its batch (separate batches with GO).", 111)
        RunSql(tokens, variables, session, result)
        Return True
    End Function

    ''' <summary>EXEC name [@p =] value, ... (values are constants or variables).</summary>
    Private Sub RunExec(tokens As List(Of Token), variables As Dictionary(Of String, Object), session As SessionState, result As ExecResult)
        Dim s As List(Of Token) = Solid(tokens)
        Dim i As Integer = 1
        Dim nameTokens As New List(Of Token)
        While i < s.Count AndAlso (s(i).Kind = TokenKind.Word OrElse s(i).Kind = TokenKind.Name OrElse s(i).IsPunct("."))
            nameTokens.Add(s(i)) : i += 1
        End While
        Dim name As String = PlainName(nameTokens)
        Dim proc As StoredProcedure = Nothing
        If Not _procedures.TryGetValue(name, proc) Then Throw New SqlFailure(String.Format("Could not find stored procedure '{0}'.", name), 2812)
        Dim arguments As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If i < s.Count Then
            Dim position As Integer = 0
            For Each part As List(Of Token) In SplitAtCommas(After(tokens, s(i - 1)))
                Dim p As List(Of Token) = Solid(part)
                If p.Count > 0 AndAlso p(p.Count - 1).IsWord("OUTPUT", "OUT") Then part = part.GetRange(0, part.IndexOf(p(p.Count - 1)))
                If p.Count >= 3 AndAlso p(0).Kind = TokenKind.Var AndAlso p(1).IsPunct("=") Then
                    arguments(p(0).VarName) = Evaluate(After(part, p(1)), variables)
                ElseIf position < proc.Params.Count Then
                    arguments(proc.Params(position).Name) = Evaluate(part, variables)
                End If
                position += 1
            Next
        End If
        Dim inner As New ExecResult With {.Variables = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), .Statements = result.Statements}
        RunProcedure(name, arguments, session, inner)
    End Sub

    ''' <summary>A statement for SQLite: a query adds a result set, INSERT/UPDATE/DELETE a row count.</summary>
    Private Sub RunSql(tokens As List(Of Token), variables As Dictionary(Of String, Object), session As SessionState, result As ExecResult)
        Dim s As List(Of Token) = Solid(tokens)
        Dim isQuery As Boolean = s(0).IsWord("SELECT", "WITH", "VALUES", "PRAGMA")
        ' SELECT @a = x, @b = y FROM ...: assigns the values of the last row, returns no result set.
        Dim assigned As List(Of String) = Nothing
        If s(0).IsWord("SELECT") AndAlso s.Count >= 3 AndAlso s(1).Kind = TokenKind.Var AndAlso s(2).IsPunct("=") Then
            tokens = TakeAssignments(tokens, assigned)
        End If
        If session.FmtOnly AndAlso (Not isQuery OrElse assigned IsNot Nothing) Then Return ' FMTONLY only describes result sets

        Dim sql As String = Translate(tokens, Function(name) variables.ContainsKey(name) AndAlso TypeOf variables(name) Is String)
        Dim statement As New StatementResult With {.BrowseMode = session.BrowseMode}
        Using cmd As New SqliteCommand(sql, _db)
            Bind(cmd, sql, variables)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    statement.Command = StatementResult.CmdSelect
                    statement.Columns = Describe(reader)
                    If Not session.FmtOnly Then ReadRows(reader, statement)
                    statement.RowCount = statement.Rows.Count
                Else
                    statement.RowCount = reader.RecordsAffected
                    If s(0).IsWord("INSERT") Then
                        statement.Command = StatementResult.CmdInsert
                    ElseIf s(0).IsWord("UPDATE") Then
                        statement.Command = StatementResult.CmdUpdate
                    ElseIf s(0).IsWord("DELETE") Then
                        statement.Command = StatementResult.CmdDelete
                    End If
                End If
            End Using
        End Using
        variables("__rowcount") = Math.Max(0, statement.RowCount)
        If assigned IsNot Nothing Then
            If statement.Rows.Count > 0 Then
                Dim last As Object() = statement.Rows(statement.Rows.Count - 1)
                For i As Integer = 0 To assigned.Count - 1
                    variables(assigned(i)) = last(i)
                Next
            End If
            Return
        End If
        If session.NoCount Then statement.RowCount = -1
        If statement.Columns IsNot Nothing OrElse statement.Command <> 0 Then result.Statements.Add(statement)
    End Sub

    ''' <summary>Removes the "@x =" of a SELECT's assignments; their names go to assigned.</summary>
    Private Shared Function TakeAssignments(tokens As List(Of Token), ByRef assigned As List(Of String)) As List(Of Token)
        assigned = New List(Of String)
        Dim result As New List(Of Token)(tokens)
        Dim depth As Integer = 0
        Dim itemStart As Boolean = False
        Dim i As Integer = 0
        While i < result.Count
            Dim t As Token = result(i)
            If t.IsPunct("(") Then depth += 1
            If t.IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso t.IsWord("FROM") Then Exit While
            If t.Kind = TokenKind.Space Then i += 1 : Continue While
            If depth = 0 AndAlso (t.IsWord("SELECT") OrElse t.IsPunct(",")) Then
                itemStart = True
            ElseIf itemStart AndAlso t.Kind = TokenKind.Var Then
                Dim eq As Integer = result.FindIndex(i + 1, Function(x) x.Kind <> TokenKind.Space)
                If eq > 0 AndAlso result(eq).IsPunct("=") Then
                    assigned.Add(t.VarName)
                    result.RemoveRange(i, eq - i + 1)
                    itemStart = False
                    Continue While
                End If
                itemStart = False
            Else
                itemStart = False
            End If
            i += 1
        End While
        Return result
    End Function

    ''' <summary>Binds every @name of the translated statement (case-insensitive names).</summary>
    Private Sub Bind(cmd As SqliteCommand, sql As String, variables As Dictionary(Of String, Object))
        Dim seen As New HashSet(Of String)
        For Each t As Token In Tokenize(sql)
            If t.Kind <> TokenKind.Var OrElse Not seen.Add(t.VarName) Then Continue For
            Dim value As Object = Nothing
            Select Case t.VarName
                Case "__now" : value = FormatDateTime(RoundToSqlDateTime(DateTime.Now))
                Case "__utcnow" : value = FormatDateTime(RoundToSqlDateTime(DateTime.UtcNow))
                Case "__rowcount" : value = If(variables.ContainsKey("__rowcount"), variables("__rowcount"), 0)
                Case Else
                    If Not variables.TryGetValue(t.VarName, value) Then
                        Throw New SqlFailure(String.Format("Must declare the scalar variable ""{0}"".", t.Text), 137)
                    End If
                    value = ToSqlite(value)
            End Select
            cmd.Parameters.Add(New SqliteParameter(t.Text, value))
        Next
    End Sub

    Private Shared Sub RequireVariable(t As Token, variables As Dictionary(Of String, Object))
        If Not variables.ContainsKey(t.VarName) Then Throw New SqlFailure(String.Format("Must declare the scalar variable ""{0}"".", t.Text), 137)
    End Sub

    ''' <summary>The value of an expression, computed by SQLite as SELECT expression.</summary>
    Private Function Evaluate(expression As List(Of Token), variables As Dictionary(Of String, Object)) As Object
        Dim tokens As New List(Of Token) From {New Token(TokenKind.Word, "SELECT"), New Token(TokenKind.Space, " ")}
        tokens.AddRange(expression)
        Dim result As New ExecResult()
        RunSql(tokens, variables, New SessionState(), result)
        If result.Statements.Count = 0 OrElse result.Statements(0).Rows.Count = 0 Then Return DBNull.Value
        Return result.Statements(0).Rows(0)(0)
    End Function

    ''' <summary>A .NET value as SQLite stores it: datetime as text, bit as 0/1.</summary>
    Private Shared Function ToSqlite(value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
        If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), 1, 0)
        If TypeOf value Is DateTime Then Return FormatDateTime(RoundToSqlDateTime(DirectCast(value, DateTime)))
        If TypeOf value Is Decimal OrElse TypeOf value Is Single Then Return Convert.ToDouble(value)
        If TypeOf value Is Short OrElse TypeOf value Is Byte Then Return Convert.ToInt32(value)
        If TypeOf value Is Guid OrElse TypeOf value Is TimeSpan Then Return value.ToString()
        Return value
    End Function

    ''' <summary>A parameter value converted to the procedure's declared parameter type.</summary>
    Private Shared Function Coerce(value As Object, typeName As String) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
        Dim t As String = typeName.ToLowerInvariant()
        Try
            If t.Contains("char") OrElse t.Contains("text") Then
                If TypeOf value Is DateTime Then Return FormatDateTime(DirectCast(value, DateTime))
                If TypeOf value Is Byte() Then Return Ansi.GetString(DirectCast(value, Byte()))
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            ElseIf t = "bit" Then
                If TypeOf value Is String Then Return CDbl(Convert.ToString(value)) <> 0
                Return Convert.ToBoolean(value)
            ElseIf t.Contains("int") Then
                If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), 1, 0)
                Return If(t = "bigint", CObj(Convert.ToInt64(value, CultureInfo.InvariantCulture)), Convert.ToInt32(value, CultureInfo.InvariantCulture))
            ElseIf t.Contains("date") OrElse t.Contains("time") Then
                If TypeOf value Is String Then Return ParseDateTime(DirectCast(value, String))
                Return Convert.ToDateTime(value)
            ElseIf t = "image" OrElse t.Contains("binary") Then
                If TypeOf value Is String Then Return Ansi.GetBytes(DirectCast(value, String))
            End If
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Throw New SqlFailure(String.Format("Error converting '{0}' to {1}.", value, typeName), 8114)
        End Try
        Return value
    End Function

    Public Shared Function FormatDateTime(value As DateTime) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Private Shared ReadOnly DateFormats As String() = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm", "dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss.FFFFFFF", "dd.MM.yyyy HH:mm"}

    Public Shared Function ParseDateTime(text As String) As DateTime
        Dim value As DateTime
        If DateTime.TryParseExact(text.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, value) Then Return value
        If DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, value) Then Return value
        Throw New SqlFailure(String.Format("Conversion failed when converting date and/or time from character string '{0}'.", text), 241)
    End Function

    ''' <summary>Column metadata of a query, with base table/column and key from SQLite.</summary>
    Private Function Describe(reader As SqliteDataReader) As List(Of ResultColumn)
        Dim schema As DataTable = Nothing
        Try
            schema = reader.GetSchemaTable()
        Catch ex As Exception
            schema = Nothing ' no base-table information: every column counts as an expression
        End Try
        Dim columns As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim col As New ResultColumn With {.Name = reader.GetName(i)}
            Dim declared As String = If(reader.GetDataTypeName(i), "")
            If Not KindFromDeclaredType(declared, col) Then col.Kind = ColKind.Unknown
            If schema IsNot Nothing AndAlso i < schema.Rows.Count Then
                Dim row As DataRow = schema.Rows(i)
                col.BaseTable = TryCast(row("BaseTableName"), String)
                col.BaseColumn = TryCast(row("BaseColumnName"), String)
                col.IsKey = TypeOf row("IsKey") Is Boolean AndAlso CBool(row("IsKey"))
                col.Nullable = Not (TypeOf row("AllowDBNull") Is Boolean) OrElse CBool(row("AllowDBNull"))
                If col.IsExpression Then col.Nullable = True : col.IsKey = False
            End If
            columns.Add(col)
        Next
        Return columns
    End Function

    ''' <summary>Maps a declared column type (varchar(255), int, image, ...) to its kind and size.</summary>
    Private Shared Function KindFromDeclaredType(declared As String, col As ResultColumn) As Boolean
        Dim t As String = declared.ToLowerInvariant()
        If t.Length = 0 Then Return False
        Dim m As Match = Regex.Match(t, "\(\s*(\d+)")
        If t.Contains("bigint") Then
            col.Kind = ColKind.BigInt
        ElseIf t.Contains("int") Then
            col.Kind = ColKind.Int
        ElseIf t.StartsWith("bit") OrElse t.StartsWith("bool") Then
            col.Kind = ColKind.Bit
        ElseIf t.Contains("date") OrElse t.Contains("time") Then
            col.Kind = ColKind.DateTime
        ElseIf t.Contains("char") Then
            col.Kind = ColKind.VarChar
            col.Size = If(m.Success, Math.Min(8000, Integer.Parse(m.Groups(1).Value)), -1)
        ElseIf t.Contains("text") OrElse t.Contains("clob") Then
            col.Kind = ColKind.Text
        ElseIf t.Contains("image") OrElse t.Contains("blob") OrElse t.Contains("binary") Then
            col.Kind = ColKind.Image
        ElseIf t.Contains("real") OrElse t.Contains("floa") OrElse t.Contains("doub") OrElse t.Contains("dec") OrElse t.Contains("num") OrElse t.Contains("money") Then
            col.Kind = ColKind.Float
        Else
            Return False
        End If
        Return True
    End Function

    Private Shared Sub ReadRows(reader As SqliteDataReader, statement As StatementResult)
        Dim columns As List(Of ResultColumn) = statement.Columns
        While reader.Read()
            Dim row(columns.Count - 1) As Object
            For i As Integer = 0 To columns.Count - 1
                row(i) = ReadValue(reader, i, columns(i))
            Next
            statement.Rows.Add(row)
        End While
        ' Expression columns take the kind of their values.
        For i As Integer = 0 To columns.Count - 1
            If columns(i).Kind <> ColKind.Unknown Then Continue For
            Dim kind As ColKind = ColKind.VarChar
            Dim size As Integer = 1
            For Each row As Object() In statement.Rows
                Dim v As Object = row(i)
                If TypeOf v Is DBNull Then Continue For
                If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                    Dim n As Long = Convert.ToInt64(v)
                    If kind <> ColKind.BigInt Then kind = If(n >= Integer.MinValue AndAlso n <= Integer.MaxValue, ColKind.Int, ColKind.BigInt)
                ElseIf TypeOf v Is Double Then
                    kind = ColKind.Float
                ElseIf TypeOf v Is Byte() Then
                    kind = ColKind.Image
                ElseIf TypeOf v Is Boolean Then
                    kind = ColKind.Bit
                ElseIf TypeOf v Is DateTime Then
                    kind = ColKind.DateTime
                Else
                    kind = ColKind.VarChar
                    size = Math.Max(size, Ansi.GetByteCount(Convert.ToString(v, CultureInfo.InvariantCulture)))
                End If
                Exit For
            Next
            columns(i).Kind = kind
            If kind = ColKind.VarChar Then
                For Each row As Object() In statement.Rows
                    If TypeOf row(i) Is DBNull Then Continue For
                    row(i) = ConvertValue(row(i), ColKind.VarChar)
                    size = Math.Max(size, Ansi.GetByteCount(DirectCast(row(i), String)))
                Next
                columns(i).Size = If(size > 8000, -1, 8000)
            Else
                For Each row As Object() In statement.Rows
                    row(i) = ConvertValue(row(i), kind)
                Next
            End If
        Next
        For i As Integer = 0 To columns.Count - 1
            If columns(i).Kind = ColKind.Unknown Then columns(i).Kind = ColKind.VarChar : columns(i).Size = 8000
            ' A NOT NULL column can still be NULL here (outer join).
            Dim index As Integer = i
            If statement.Rows.Exists(Function(row) TypeOf row(index) Is DBNull) Then columns(i).Nullable = True
        Next
    End Sub

    Private Shared Function ReadValue(reader As SqliteDataReader, i As Integer, col As ResultColumn) As Object
        If reader.IsDBNull(i) Then Return DBNull.Value
        Dim raw As Object
        Try
            raw = reader.GetValue(i)
        Catch ex As FormatException
            raw = reader.GetString(i) ' a datetime column holding text Mono.Data.Sqlite cannot parse
        End Try
        If col.Kind = ColKind.Unknown Then Return raw
        Return ConvertValue(raw, col.Kind)
    End Function

    Private Shared Function ConvertValue(raw As Object, kind As ColKind) As Object
        If TypeOf raw Is DBNull Then Return raw
        Select Case kind
            Case ColKind.Int : Return Convert.ToInt32(raw, CultureInfo.InvariantCulture)
            Case ColKind.BigInt : Return Convert.ToInt64(raw, CultureInfo.InvariantCulture)
            Case ColKind.Bit
                If TypeOf raw Is String Then Return CDbl(DirectCast(raw, String)) <> 0
                Return Convert.ToBoolean(raw)
            Case ColKind.Float : Return Convert.ToDouble(raw, CultureInfo.InvariantCulture)
            Case ColKind.DateTime
                If TypeOf raw Is DateTime Then Return raw
                Return ParseDateTime(Convert.ToString(raw, CultureInfo.InvariantCulture))
            Case ColKind.Image
                If TypeOf raw Is Byte() Then Return raw
                Return Ansi.GetBytes(Convert.ToString(raw, CultureInfo.InvariantCulture))
            Case Else
                If TypeOf raw Is Byte() Then Return Ansi.GetString(DirectCast(raw, Byte()))
                If TypeOf raw Is DateTime Then Return FormatDateTime(DirectCast(raw, DateTime))
                If TypeOf raw Is Boolean Then Return If(DirectCast(raw, Boolean), "1", "0")
                Return Convert.ToString(raw, CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Rewrites the datetime columns' values in one text form at datetime's precision
    ''' ('2020-01-02' becomes '2020-01-02 00:00:00.000'), so that a value read by the client and
    ''' sent back as a parameter compares equal (the optimistic-concurrency WHERE of
    ''' SqlCommandBuilder).
    ''' </summary>
    Private Sub NormalizeDateTimes()
        Dim tables As New List(Of String)
        Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'", _db)
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read() : tables.Add(r.GetString(0)) : End While
            End Using
        End Using
        For Each table As String In tables
            Dim columns As New List(Of String)
            Using cmd As New SqliteCommand(String.Format("PRAGMA table_info([{0}])", table), _db)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim type As String = Convert.ToString(r("type")).ToLowerInvariant()
                        If type.Contains("date") OrElse type.Contains("time") Then columns.Add(Convert.ToString(r("name")))
                    End While
                End Using
            End Using
            For Each column As String In columns
                Dim updates As New List(Of KeyValuePair(Of Long, String))
                Using cmd As New SqliteCommand(String.Format("SELECT rowid, CAST([{1}] AS TEXT) FROM [{0}] WHERE [{1}] IS NOT NULL", table, column), _db)
                    Using r As SqliteDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim text As String = Convert.ToString(r.GetValue(1))
                            Dim normal As String = FormatDateTime(RoundToSqlDateTime(ParseDateTime(text)))
                            If normal <> text Then updates.Add(New KeyValuePair(Of Long, String)(Convert.ToInt64(r.GetValue(0)), normal))
                        End While
                    End Using
                End Using
                For Each u As KeyValuePair(Of Long, String) In updates
                    Using cmd As New SqliteCommand(String.Format("UPDATE [{0}] SET [{1}] = @v WHERE rowid = @r", table, column), _db)
                        cmd.Parameters.Add(New SqliteParameter("@v", u.Value))
                        cmd.Parameters.Add(New SqliteParameter("@r", u.Key))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        Next
    End Sub

    Private Shared Function IsCreateProcedure(s As List(Of Token)) As Boolean
        If s.Count < 2 Then Return False
        If s(0).IsWord("ALTER") Then Return s(1).IsWord("PROC", "PROCEDURE")
        If Not s(0).IsWord("CREATE") Then Return False
        If s(1).IsWord("PROC", "PROCEDURE") Then Return True
        Return s.Count >= 4 AndAlso s(1).IsWord("OR") AndAlso s(2).IsWord("ALTER") AndAlso s(3).IsWord("PROC", "PROCEDURE")
    End Function

    ''' <summary>
    ''' CREATE PROCEDURE name [(] @p type [= default] [OUTPUT], ... [)] AS [BEGIN] statements [END]
    ''' </summary>
    Private Sub DefineProcedure(tokens As List(Of Token))
        Dim s As List(Of Token) = Solid(tokens)
        Dim i As Integer = s.FindIndex(Function(t) t.IsWord("PROC", "PROCEDURE")) + 1
        Dim nameTokens As New List(Of Token)
        While i < s.Count AndAlso (s(i).Kind = TokenKind.Word OrElse s(i).Kind = TokenKind.Name OrElse s(i).IsPunct(".")) AndAlso Not s(i).IsWord("AS")
            nameTokens.Add(s(i)) : i += 1
        End While
        Dim proc As New StoredProcedure With {.Name = PlainName(nameTokens)}
        If proc.Name.Length = 0 Then Throw New SqlFailure("CREATE PROCEDURE without a name")

        ' The parameter list ends at the AS outside parentheses.
        Dim asIndex As Integer = -1
        Dim depth As Integer = 0
        For j As Integer = tokens.IndexOf(s(i - 1)) + 1 To tokens.Count - 1
            If tokens(j).IsPunct("(") Then depth += 1
            If tokens(j).IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso tokens(j).IsWord("AS") Then asIndex = j : Exit For
        Next
        If asIndex < 0 Then Throw New SqlFailure("CREATE PROCEDURE " & proc.Name & ": AS missing")
        Dim header As List(Of Token) = tokens.GetRange(tokens.IndexOf(s(i - 1)) + 1, asIndex - tokens.IndexOf(s(i - 1)) - 1)
        Dim withAt As Integer = header.FindIndex(Function(t) t.IsWord("WITH"))
        If withAt >= 0 Then header = header.GetRange(0, withAt)
        Dim hs As List(Of Token) = Solid(header)
        If hs.Count >= 2 AndAlso hs(0).IsPunct("(") AndAlso hs(hs.Count - 1).IsPunct(")") Then
            header = header.GetRange(header.IndexOf(hs(0)) + 1, header.LastIndexOf(hs(hs.Count - 1)) - header.IndexOf(hs(0)) - 1)
        End If
        For Each part As List(Of Token) In SplitAtCommas(header)
            Dim p As List(Of Token) = Solid(part)
            If p.Count = 0 Then Continue For
            If p(0).Kind <> TokenKind.Var OrElse p.Count < 2 Then Throw New SqlFailure("CREATE PROCEDURE " & proc.Name & ": bad parameter " & Join(part))
            Dim param As New ProcParam With {.Name = p(0).VarName, .TypeName = p(1).Text}
            Dim k As Integer = 2
            If k < p.Count AndAlso p(k).IsPunct("(") Then
                While k < p.Count AndAlso Not p(k).IsPunct(")") : k += 1 : End While
                k += 1
            End If
            Dim last As Integer = p.Count
            While last > k AndAlso p(last - 1).IsWord("OUTPUT", "OUT", "READONLY")
                If Not p(last - 1).IsWord("READONLY") Then param.IsOutput = True
                last -= 1
            End While
            If k < last AndAlso p(k).IsPunct("=") Then param.DefaultValue = p.GetRange(k + 1, last - k - 1)
            proc.Params.Add(param)
        Next

        ' The body, without an enclosing BEGIN ... END.
        Dim body As List(Of Token) = tokens.GetRange(asIndex + 1, tokens.Count - asIndex - 1)
        Dim bs As List(Of Token) = Solid(body)
        While bs.Count > 0 AndAlso bs(bs.Count - 1).IsPunct(";")
            body.RemoveAt(body.LastIndexOf(bs(bs.Count - 1)))
            bs.RemoveAt(bs.Count - 1)
        End While
        If bs.Count >= 2 AndAlso bs(0).IsWord("BEGIN") AndAlso bs(bs.Count - 1).IsWord("END") Then
            body.RemoveAt(body.LastIndexOf(bs(bs.Count - 1)))
            body.RemoveAt(body.IndexOf(bs(0)))
        End If
        proc.Body = SplitStatements(body)
        _procedures(proc.Name) = proc
    End Sub

    Private Shared Function After(tokens As List(Of Token), t As Token) As List(Of Token)
        Dim i As Integer = tokens.IndexOf(t)
        Return tokens.GetRange(i + 1, tokens.Count - i - 1)
    End Function

    Private Shared Function SplitAtCommas(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim parts As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth As Integer = 0
        For Each t As Token In tokens
            If t.IsPunct("(") Then depth += 1
            If t.IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso t.IsPunct(",") Then
                parts.Add(New List(Of Token))
            Else
                parts(parts.Count - 1).Add(t)
            End If
        Next
        Return parts
    End Function
End Class
