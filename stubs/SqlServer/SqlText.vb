' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' Reading T-SQL: a tokenizer, the splitting of scripts into batches (GO) and statements, and the
' translation of the few T-SQL constructs that SQLite does not take.

Public Enum TokenKind
    Word        ' keyword, name or number
    Name        ' [bracketed] name
    Str         ' 'string literal'
    Var         ' @variable
    SysVar      ' @@ERROR
    Space       ' white space (a comment becomes a space)
    Punct       ' any other single character
End Enum

Public Class Token
    Public Kind As TokenKind
    Public Text As String

    Public Sub New(kind As TokenKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function IsWord(ParamArray words As String()) As Boolean
        If Kind <> TokenKind.Word Then Return False
        For Each w As String In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsPunct(p As String) As Boolean
        Return Kind = TokenKind.Punct AndAlso Text = p
    End Function

    ''' <summary>The variable's name without @, in lower case (T-SQL names are case-insensitive).</summary>
    Public ReadOnly Property VarName As String
        Get
            Return Text.Substring(1).ToLowerInvariant()
        End Get
    End Property
End Class

Public Module SqlText

    ''' <summary>Splits a script into batches at lines holding only GO.</summary>
    Public Function SplitBatches(script As String) As List(Of String)
        Dim batches As New List(Of String)
        Dim current As New StringBuilder()
        For Each line As String In script.Replace(vbCrLf, vbLf).Split(ChrW(10))
            If Regex.IsMatch(line, "^\s*GO\s*$", RegexOptions.IgnoreCase) Then
                batches.Add(current.ToString())
                current.Clear()
            Else
                current.Append(line).Append(vbLf)
            End If
        Next
        batches.Add(current.ToString())
        Return batches.FindAll(Function(b) b.Trim().Length > 0)
    End Function

    Public Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i As Integer = 0
        Dim n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Space, sql.Substring(start, i - start)))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> ChrW(10) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c Then
                Do ' to the closing quote; '' stands for a quote inside
                    Dim e As Integer = sql.IndexOf("'"c, i + 1)
                    i = If(e < 0, n, e + 1)
                Loop While i < n AndAlso sql(i) = "'"c
                tokens.Add(New Token(TokenKind.Str, sql.Substring(start, i - start)))
            ElseIf c = "["c Then
                Dim e As Integer = sql.IndexOf("]"c, i + 1)
                i = If(e < 0, n, e + 1)
                tokens.Add(New Token(TokenKind.Name, sql.Substring(start, i - start)))
            ElseIf c = "@"c Then
                Dim kind As TokenKind = TokenKind.Var
                i += 1
                If i < n AndAlso sql(i) = "@"c Then kind = TokenKind.SysVar : i += 1
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                tokens.Add(New Token(kind, sql.Substring(start, i - start)))
            ElseIf IsWordChar(c) Then
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                i += 1
                tokens.Add(New Token(TokenKind.Punct, c.ToString()))
            End If
        End While
        Return tokens
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    Public Function Join(tokens As IEnumerable(Of Token)) As String
        Dim sb As New StringBuilder()
        For Each t As Token In tokens
            sb.Append(t.Text)
        Next
        Return sb.ToString().Trim()
    End Function

    ''' <summary>The tokens without white space, for looking at the shape of a statement.</summary>
    Public Function Solid(tokens As List(Of Token)) As List(Of Token)
        Return tokens.FindAll(Function(t) t.Kind <> TokenKind.Space)
    End Function

    ''' <summary>
    ''' Splits a batch into statements at ';' (the schema ends each statement in a procedure with
    ''' one; SqlClient puts "SET FMTONLY ON;" etc. in front of a command's text).
    ''' </summary>
    Public Function SplitStatements(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim statements As New List(Of List(Of Token)) From {New List(Of Token)}
        For Each t As Token In tokens
            If t.IsPunct(";") Then
                statements.Add(New List(Of Token))
            Else
                statements(statements.Count - 1).Add(t)
            End If
        Next
        Return statements.FindAll(Function(s) Solid(s).Count > 0)
    End Function

    ''' <summary>A name as written (x, [x], dbo.[x]), without brackets and without a dbo. prefix.</summary>
    Public Function PlainName(tokens As List(Of Token)) As String
        Dim parts As List(Of Token) = tokens.FindAll(Function(t) t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name)
        If parts.Count = 0 Then Return ""
        Return parts(parts.Count - 1).Text.Trim("["c, "]"c)
    End Function

    ''' <summary>
    ''' Translates one T-SQL statement into SQLite's dialect: @@ERROR is 0 (a failing statement ends
    ''' the request, so a later one only runs after success), CURRENT_TIMESTAMP becomes the
    ''' parameter @__now (SQL Server's local time, see SqlEngine.Bind), varchar(max) becomes
    ''' varchar, and variables are written in lower case.
    ''' </summary>
    Public Function Translate(statement As List(Of Token)) As String
        Dim tokens As New List(Of Token)(statement)
        For i As Integer = tokens.Count - 1 To 0 Step -1
            Dim t As Token = tokens(i)
            If t.Kind = TokenKind.SysVar AndAlso t.Text.ToUpperInvariant() = "@@ERROR" Then
                tokens(i) = New Token(TokenKind.Word, "0")
            ElseIf t.Kind = TokenKind.Var Then
                tokens(i) = New Token(TokenKind.Var, "@" & t.VarName)
            ElseIf t.IsWord("CURRENT_TIMESTAMP") Then
                tokens(i) = New Token(TokenKind.Var, "@__now")
            ElseIf t.IsWord("MAX") AndAlso i > 0 AndAlso i + 1 < tokens.Count AndAlso tokens(i - 1).IsPunct("(") AndAlso tokens(i + 1).IsPunct(")") Then
                tokens.RemoveRange(i - 1, 3) ' varchar(max) -> varchar
                i -= 1
            End If
        Next
        Return Join(tokens)
    End Function
End Module
