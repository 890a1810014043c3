' Part of the SQL Server stand-in for the project's tests and example (not a real SQL Server).
' Reading T-SQL: a tokenizer, the splitting of scripts into batches (GO) and statements, and the
' translation of the few T-SQL constructs that SQLite does not take.

Public Enum TokenKind
    Word        ' keyword, name or number
    Name        ' [bracketed] or "quoted" name
    Str         ' 'string literal'
    Var         ' @variable
    SysVar      ' @@ERROR and friends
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

    ''' <summary>A word or [name] that is one of names (for type names written as [int]).</summary>
    Public Function IsName(ParamArray names As String()) As Boolean
        If Kind <> TokenKind.Word AndAlso Kind <> TokenKind.Name Then Return False
        Dim plain As String = SqlText.Unquote(Text)
        For Each n As String In names
            If String.Equals(plain, n, StringComparison.OrdinalIgnoreCase) Then Return True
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

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

Public Module SqlText

    ''' <summary>Splits a script into batches at lines holding only GO.</summary>
    Public Function SplitBatches(script As String) As List(Of String)
        Dim batches As New List(Of String)
        Dim current As New StringBuilder()
        For Each line As String In script.Replace(vbCrLf, vbLf).Split(ChrW(10))
            If Regex.IsMatch(line, "^\s*GO\s*;?\s*$", RegexOptions.IgnoreCase) Then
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
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i ' N'...' is just a string here
                i += 1
                Do
                    If i >= n Then Exit Do
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            i += 2
                        Else
                            i += 1 : Exit Do
                        End If
                    Else
                        i += 1
                    End If
                Loop
                tokens.Add(New Token(TokenKind.Str, sql.Substring(start, i - start)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, """"c)
                Dim e As Integer = sql.IndexOf(close, i + 1)
                i = If(e < 0, n, e + 1)
                tokens.Add(New Token(TokenKind.Name, sql.Substring(start, i - start)))
            ElseIf c = "@"c Then
                Dim kind As TokenKind = TokenKind.Var
                i += 1
                If i < n AndAlso sql(i) = "@"c Then kind = TokenKind.SysVar : i += 1
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                tokens.Add(New Token(kind, sql.Substring(start, i - start)))
            ElseIf IsWordChar(c) Then
                While i < n AndAlso (IsWordChar(sql(i)) OrElse (sql(i) = "."c AndAlso Char.IsDigit(c))) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                i += 1
                tokens.Add(New Token(TokenKind.Punct, c.ToString()))
            End If
        End While
        Return tokens
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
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
    ''' Splits a batch into statements: at ';' and, since T-SQL does not need semicolons, before
    ''' SET @x / SET option ON|OFF (anywhere: SqlClient appends " SET FMTONLY OFF;" right after
    ''' a command's text), and before a line that starts with INSERT, UPDATE, DELETE, CREATE,
    ''' DROP, DECLARE, RETURN, EXEC, SET or SELECT (unless it continues an INSERT ... SELECT or a
    ''' UNION).
    ''' </summary>
    Public Function SplitStatements(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim statements As New List(Of List(Of Token))
        Dim current As New List(Of Token)
        Dim depth As Integer = 0
        Dim atLineStart As Boolean = True
        For i As Integer = 0 To tokens.Count - 1
            Dim t As Token = tokens(i)
            If t.IsPunct("(") Then depth += 1
            If t.IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso t.IsPunct(";") Then
                statements.Add(current) : current = New List(Of Token)
                atLineStart = False
                Continue For
            End If
            If depth = 0 AndAlso t.Kind = TokenKind.Word AndAlso StartsStatement(tokens, i, current, atLineStart) Then
                statements.Add(current) : current = New List(Of Token)
            End If
            If t.Kind = TokenKind.Space Then
                If t.Text.Contains(vbLf) Then atLineStart = True
            Else
                atLineStart = False
            End If
            current.Add(t)
        Next
        statements.Add(current)
        Return statements.FindAll(Function(s) Solid(s).Count > 0)
    End Function

    Private Function StartsStatement(tokens As List(Of Token), i As Integer, current As List(Of Token), atLineStart As Boolean) As Boolean
        Dim soFar As List(Of Token) = Solid(current)
        If soFar.Count = 0 Then Return False
        Dim t As Token = tokens(i)
        If t.IsWord("SET") Then
            Dim nextToken As Token = NextSolid(tokens, i)
            If nextToken Is Nothing Then Return False
            If nextToken.Kind = TokenKind.Var Then
                ' Not the SET of "UPDATE t SET @x = ..." (but the SET after an UPDATE's own SET).
                Return Not soFar(0).IsWord("UPDATE") OrElse soFar.Exists(Function(x) x.IsWord("SET"))
            End If
            Dim after As Token = NextSolid(tokens, tokens.IndexOf(nextToken))
            If after IsNot Nothing AndAlso after.IsWord("ON", "OFF") Then Return True
            Return atLineStart AndAlso Not soFar(0).IsWord("UPDATE")
        End If
        If Not atLineStart Then Return False
        If t.IsWord("INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "DECLARE", "RETURN", "EXEC", "EXECUTE") Then Return True
        If t.IsWord("SELECT") Then
            If soFar(0).IsWord("INSERT") Then Return False
            Return Not soFar(soFar.Count - 1).IsWord("UNION", "ALL", "EXCEPT", "INTERSECT")
        End If
        Return False
    End Function

    Private Function NextSolid(tokens As List(Of Token), i As Integer) As Token
        For j As Integer = i + 1 To tokens.Count - 1
            If tokens(j).Kind <> TokenKind.Space Then Return tokens(j)
        Next
        Return Nothing
    End Function

    ''' <summary>A name as written ([x], "x", x), without brackets and without a dbo. prefix.</summary>
    Public Function PlainName(tokens As List(Of Token)) As String
        Dim parts As New List(Of String)
        For Each t As Token In tokens
            If t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name Then parts.Add(Unquote(t.Text))
        Next
        If parts.Count > 1 Then parts.RemoveRange(0, parts.Count - 1) ' drop database/schema parts
        Return If(parts.Count = 0, "", parts(0))
    End Function

    Public Function Unquote(name As String) As String
        If name.Length >= 2 AndAlso (name(0) = "["c OrElse name(0) = """"c) Then Return name.Substring(1, name.Length - 2)
        Return name
    End Function

    ''' <summary>
    ''' Translates one T-SQL statement into SQLite's dialect. isString tells whether a variable
    ''' currently holds a string (for '+' as concatenation).
    ''' </summary>
    Public Function Translate(statement As List(Of Token), isString As Func(Of String, Boolean)) As String
        Dim tokens As New List(Of Token)(statement)
        Dim solidTokens As List(Of Token) = Solid(tokens)
        Dim isCreateTable As Boolean = solidTokens.Count > 1 AndAlso solidTokens(0).IsWord("CREATE") AndAlso solidTokens(1).IsWord("TABLE")

        ' Names: drop "dbo." / "[dbo]." and a database part before it.
        For i As Integer = tokens.Count - 1 To 0 Step -1
            Dim t As Token = tokens(i)
            If (t.IsWord("dbo") OrElse t.Text.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) AndAlso i + 1 < tokens.Count AndAlso tokens(i + 1).IsPunct(".") Then
                Dim first As Integer = i
                If i >= 2 AndAlso tokens(i - 1).IsPunct(".") AndAlso (tokens(i - 2).Kind = TokenKind.Word OrElse tokens(i - 2).Kind = TokenKind.Name) Then first = i - 2
                tokens.RemoveRange(first, i + 2 - first)
                i = first
            End If
        Next

        ' Words and system variables.
        For i As Integer = tokens.Count - 1 To 0 Step -1
            Dim t As Token = tokens(i)
            If t.Kind = TokenKind.SysVar Then
                Select Case t.Text.ToUpperInvariant()
                    Case "@@ERROR" : tokens(i) = New Token(TokenKind.Word, "0")
                    Case "@@ROWCOUNT" : tokens(i) = New Token(TokenKind.Var, "@__rowcount")
                    Case "@@IDENTITY" : tokens(i) = New Token(TokenKind.Word, "last_insert_rowid()")
                End Select
            ElseIf t.Kind = TokenKind.Var Then
                tokens(i) = New Token(TokenKind.Var, "@" & t.VarName)
            ElseIf t.Kind = TokenKind.Word Then
                Select Case t.Text.ToUpperInvariant()
                    Case "ISNULL" : t = New Token(TokenKind.Word, "IFNULL")
                    Case "LEN" : t = New Token(TokenKind.Word, "LENGTH")
                    Case "SUBSTRING" : t = New Token(TokenKind.Word, "SUBSTR")
                    Case "CURRENT_TIMESTAMP" : t = New Token(TokenKind.Var, "@__now")
                    Case "GETDATE", "GETUTCDATE", "SCOPE_IDENTITY"
                        Dim close As Integer = EmptyCall(tokens, i)
                        If close > 0 Then
                            tokens.RemoveRange(i + 1, close - i)
                            Select Case t.Text.ToUpperInvariant()
                                Case "GETDATE" : t = New Token(TokenKind.Var, "@__now")
                                Case "GETUTCDATE" : t = New Token(TokenKind.Var, "@__utcnow")
                                Case Else : t = New Token(TokenKind.Word, "last_insert_rowid()")
                            End Select
                        End If
                    Case "CLUSTERED", "NONCLUSTERED"
                        t = New Token(TokenKind.Space, " ")
                    Case "MAX"
                        ' varchar(max) -> varchar
                        Dim open As Integer = PrevSolidIndex(tokens, i)
                        Dim close As Integer = NextSolidIndex(tokens, i)
                        If open >= 0 AndAlso close > 0 AndAlso tokens(open).IsPunct("(") AndAlso tokens(close).IsPunct(")") Then
                            tokens.RemoveRange(open, close - open + 1)
                            i = open
                            Continue For
                        End If
                    Case "NOLOCK"
                        ' WITH (NOLOCK) -> nothing
                        Dim open As Integer = PrevSolidIndex(tokens, i)
                        Dim close As Integer = NextSolidIndex(tokens, i)
                        Dim withIndex As Integer = If(open > 0, PrevSolidIndex(tokens, open), -1)
                        If withIndex >= 0 AndAlso tokens(withIndex).IsWord("WITH") AndAlso close > 0 AndAlso tokens(close).IsPunct(")") Then
                            tokens.RemoveRange(withIndex, close - withIndex + 1)
                            i = withIndex
                            Continue For
                        End If
                End Select
                tokens(i) = t
            End If
        Next

        If isCreateTable Then TranslateCreateTable(tokens)
        TranslateConvert(tokens)
        TranslateTop(tokens)
        TranslateConcatenation(tokens, isString)
        Return Join(tokens)
    End Function

    ''' <summary>If tokens(i) is followed by "( )", the index of ")"; else -1.</summary>
    Private Function EmptyCall(tokens As List(Of Token), i As Integer) As Integer
        Dim open As Integer = NextSolidIndex(tokens, i)
        If open < 0 OrElse Not tokens(open).IsPunct("(") Then Return -1
        Dim close As Integer = NextSolidIndex(tokens, open)
        If close < 0 OrElse Not tokens(close).IsPunct(")") Then Return -1
        Return close
    End Function

    Private Function NextSolidIndex(tokens As List(Of Token), i As Integer) As Integer
        For j As Integer = i + 1 To tokens.Count - 1
            If tokens(j).Kind <> TokenKind.Space Then Return j
        Next
        Return -1
    End Function

    Private Function PrevSolidIndex(tokens As List(Of Token), i As Integer) As Integer
        For j As Integer = i - 1 To 0 Step -1
            If tokens(j).Kind <> TokenKind.Space Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Index of the ")" that closes the "(" at index open.</summary>
    Private Function MatchingParen(tokens As List(Of Token), open As Integer) As Integer
        Dim depth As Integer = 0
        For j As Integer = open To tokens.Count - 1
            If tokens(j).IsPunct("(") Then depth += 1
            If tokens(j).IsPunct(")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' CREATE TABLE: int IDENTITY(1,1) -> integer (SQLite's rowid, numbered by itself when it is the
    ''' PRIMARY KEY), character columns compare case-insensitively like the CI collation (COLLATE
    ''' NOCASE, ASCII letters only), and "ON [PRIMARY]" / "TEXTIMAGE_ON [PRIMARY]" go away.
    ''' </summary>
    Private Sub TranslateCreateTable(tokens As List(Of Token))
        Dim depth As Integer = 0
        Dim wordInItem As Integer = 0
        Dim i As Integer = 0
        While i < tokens.Count
            Dim t As Token = tokens(i)
            If t.IsPunct("(") Then
                depth += 1
                If depth = 1 Then wordInItem = 0
            ElseIf t.IsPunct(")") Then
                depth -= 1
            ElseIf depth = 1 AndAlso t.IsPunct(",") Then
                wordInItem = 0
            ElseIf depth = 0 AndAlso (t.IsWord("ON") OrElse t.IsWord("TEXTIMAGE_ON")) Then
                Dim nextIndex As Integer = NextSolidIndex(tokens, i)
                If nextIndex > 0 Then tokens.RemoveRange(i, nextIndex - i + 1) : Continue While
            ElseIf depth = 1 AndAlso (t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name) Then
                wordInItem += 1
                If t.IsWord("IDENTITY") Then
                    Dim open As Integer = NextSolidIndex(tokens, i)
                    Dim last As Integer = i
                    If open > 0 AndAlso tokens(open).IsPunct("(") Then last = MatchingParen(tokens, open)
                    tokens.RemoveRange(i, last - i + 1)
                    Dim typeIndex As Integer = PrevSolidIndex(tokens, i)
                    If typeIndex >= 0 AndAlso tokens(typeIndex).IsName("int", "bigint") Then tokens(typeIndex) = New Token(TokenKind.Word, "integer")
                    Continue While
                End If
                If wordInItem = 2 AndAlso t.IsName("varchar", "char", "nvarchar", "nchar", "text", "ntext") Then
                    Dim insertAt As Integer = i + 1
                    Dim open As Integer = NextSolidIndex(tokens, i)
                    If open > 0 AndAlso tokens(open).IsPunct("(") Then insertAt = MatchingParen(tokens, open) + 1
                    tokens.Insert(insertAt, New Token(TokenKind.Word, " COLLATE NOCASE"))
                End If
            End If
            i += 1
        End While
    End Sub

    ''' <summary>The date styles of CONVERT that are understood, as strftime formats.</summary>
    Private ReadOnly DateStyles As New Dictionary(Of String, String) From {
        {"103", "%d/%m/%Y"}, {"104", "%d.%m.%Y"}, {"108", "%H:%M:%S"}, {"112", "%Y%m%d"},
        {"120", "%Y-%m-%d %H:%M:%S"}, {"121", "%Y-%m-%d %H:%M:%f"}}

    ''' <summary>
    ''' CONVERT(type, expr [, style]) -> CAST(expr AS type), or strftime for the date styles 103,
    ''' 104, 108, 112, 120 and 121 (other styles are ignored); with varchar(n) cut to n characters.
    ''' </summary>
    Private Sub TranslateConvert(tokens As List(Of Token))
        For i As Integer = tokens.Count - 1 To 0 Step -1
            If Not tokens(i).IsWord("CONVERT") Then Continue For
            Dim open As Integer = NextSolidIndex(tokens, i)
            If open < 0 OrElse Not tokens(open).IsPunct("(") Then Continue For
            Dim close As Integer = MatchingParen(tokens, open)
            If close < 0 Then Continue For
            Dim args As New List(Of List(Of Token)) From {New List(Of Token)}
            Dim depth As Integer = 0
            For j As Integer = open + 1 To close - 1
                Dim t As Token = tokens(j)
                If t.IsPunct("(") Then depth += 1
                If t.IsPunct(")") Then depth -= 1
                If depth = 0 AndAlso t.IsPunct(",") Then
                    args.Add(New List(Of Token))
                Else
                    args(args.Count - 1).Add(t)
                End If
            Next
            If args.Count < 2 Then Continue For
            Dim replacement As New List(Of Token)
            Dim format As String = Nothing
            If args.Count > 2 AndAlso DateStyles.TryGetValue(Join(args(2)), format) Then
                ' A date style: strftime with the style's format.
                replacement.Add(New Token(TokenKind.Word, "strftime('" & format & "', "))
                replacement.AddRange(args(1))
                replacement.Add(New Token(TokenKind.Punct, ")"))
            Else
                replacement.Add(New Token(TokenKind.Word, "CAST"))
                replacement.Add(New Token(TokenKind.Punct, "("))
                replacement.AddRange(args(1))
                replacement.Add(New Token(TokenKind.Word, " AS "))
                replacement.AddRange(args(0))
                replacement.Add(New Token(TokenKind.Punct, ")"))
            End If
            ' varchar(n) keeps the first n characters, as in SQL Server.
            Dim length As Match = Regex.Match(Join(args(0)), "^\[?n?(var)?char\]?\s*\(\s*(\d+)\s*\)$", RegexOptions.IgnoreCase)
            If length.Success Then
                replacement.Insert(0, New Token(TokenKind.Word, "substr("))
                replacement.Add(New Token(TokenKind.Word, ", 1, " & length.Groups(2).Value & ")"))
            End If
            tokens.RemoveRange(i, close - i + 1)
            tokens.InsertRange(i, replacement)
        Next
    End Sub

    ''' <summary>SELECT [DISTINCT] TOP n / TOP (n) ... -> SELECT ... LIMIT n (statement level only).</summary>
    Private Sub TranslateTop(tokens As List(Of Token))
        Dim s As List(Of Token) = Solid(tokens)
        If s.Count < 3 OrElse Not s(0).IsWord("SELECT") Then Return
        Dim topAt As Integer = If(s(1).IsWord("DISTINCT"), 2, 1)
        If topAt >= s.Count OrElse Not s(topAt).IsWord("TOP") Then Return
        Dim first As Integer = tokens.IndexOf(s(topAt))
        Dim last As Integer = NextSolidIndex(tokens, first)
        Dim count As String
        If tokens(last).IsPunct("(") Then
            Dim close As Integer = MatchingParen(tokens, last)
            count = Join(tokens.GetRange(last + 1, close - last - 1))
            last = close
        Else
            count = tokens(last).Text
        End If
        tokens.RemoveRange(first, last - first + 1)
        tokens.Add(New Token(TokenKind.Word, " LIMIT " & count))
    End Sub

    ''' <summary>
    ''' '+' between strings -> '||'. A '+' chain (an expression between commas, keywords and
    ''' comparisons at one parenthesis level) becomes a concatenation when one of its operands is
    ''' a string literal, a variable holding a string, a CAST/CONVERT to a character type or a
    ''' parenthesised concatenation. A chain of column names only stays '+': use CONCAT() there.
    ''' </summary>
    Private Sub TranslateConcatenation(tokens As List(Of Token), isString As Func(Of String, Boolean))
        Dim levels As New Stack(Of ConcatRegion)
        levels.Push(New ConcatRegion())
        Dim lastClosed As ConcatRegion = Nothing ' the group closed by the token just before
        For i As Integer = 0 To tokens.Count - 1
            Dim t As Token = tokens(i)
            If t.Kind = TokenKind.Space Then Continue For
            Dim closed As ConcatRegion = Nothing
            If t.IsPunct("(") Then
                Dim region As New ConcatRegion()
                Dim before As Integer = PrevSolidIndex(tokens, i)
                region.IsCast = before >= 0 AndAlso tokens(before).IsWord("CAST")
                ' The token before the group's start ("+" in "x + CAST(...)").
                Dim start As Integer = If(region.IsCast, before, i)
                Dim beforeStart As Integer = PrevSolidIndex(tokens, start)
                region.AfterPlus = beforeStart >= 0 AndAlso tokens(beforeStart).IsPunct("+")
                levels.Push(region)
            ElseIf t.IsPunct(")") AndAlso levels.Count > 1 Then
                closed = levels.Pop()
                closed.Finish(tokens)
                If closed.IsStringish AndAlso closed.AfterPlus Then levels.Peek().HasString = True
            ElseIf t.IsPunct("+") Then
                Dim current As ConcatRegion = levels.Peek()
                current.Pluses.Add(i)
                Dim prev As Integer = PrevSolidIndex(tokens, i)
                Dim nxt As Integer = NextSolidIndex(tokens, i)
                If prev >= 0 AndAlso IsStringOperand(tokens(prev), isString) Then current.HasString = True
                If nxt >= 0 AndAlso IsStringOperand(tokens(nxt), isString) Then current.HasString = True
                If lastClosed IsNot Nothing AndAlso lastClosed.IsStringish Then current.HasString = True
            Else
                Dim current As ConcatRegion = levels.Peek()
                If current.IsCast AndAlso t.IsWord("varchar", "char", "nvarchar", "nchar", "text", "ntext") Then current.CastsToText = True
                If t.IsPunct(",") OrElse t.IsPunct("=") OrElse t.IsPunct("<") OrElse t.IsPunct(">") OrElse t.IsPunct("!") OrElse
                   t.IsWord("SELECT", "FROM", "WHERE", "AND", "OR", "AS", "ON", "SET", "VALUES", "WHEN", "THEN", "ELSE", "END",
                            "CASE", "ORDER", "GROUP", "BY", "HAVING", "LIKE", "IN", "NOT", "IS", "BETWEEN", "INTO", "JOIN") Then
                    current.Finish(tokens) ' the chain ends here
                End If
            End If
            lastClosed = closed
        Next
        While levels.Count > 0
            levels.Pop().Finish(tokens)
        End While
    End Sub

    Private Function IsStringOperand(t As Token, isString As Func(Of String, Boolean)) As Boolean
        If t.Kind = TokenKind.Str Then Return True
        If t.Kind = TokenKind.Var AndAlso isString IsNot Nothing Then Return isString(t.VarName)
        Return False
    End Function

    Private Class ConcatRegion
        Public Pluses As New List(Of Integer)
        Public HasString As Boolean
        Public IsCast As Boolean
        Public CastsToText As Boolean
        Public Converted As Boolean

        Public ReadOnly Property IsStringish As Boolean
            Get
                Return Converted OrElse (IsCast AndAlso CastsToText)
            End Get
        End Property

        Public AfterPlus As Boolean

        ''' <summary>Ends a chain: its '+' become '||' when an operand was a string.</summary>
        Public Sub Finish(tokens As List(Of Token))
            If HasString AndAlso Pluses.Count > 0 Then
                For Each p As Integer In Pluses
                    tokens(p) = New Token(TokenKind.Punct, "||")
                Next
                Converted = True
            End If
            Pluses.Clear()
            HasString = False
        End Sub
    End Class
End Module
