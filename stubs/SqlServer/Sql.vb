' T-SQL text for the SQL Server stand-in (see Program.vb): a tokenizer and the small statement
' parser for the statements it interprets itself (declare, if, begin/end, variable assignment,
' set options); every other statement is kept as tokens and handed to SQLite.

Class Token
    Public ReadOnly Kind As Char ' w word, v @variable, s string, n number, p punctuation
    Public ReadOnly Text As String ' as SQLite gets it
    Public ReadOnly Lower As String
    Public ReadOnly Start As Integer
    Public ReadOnly Finish As Integer

    Sub New(kind As Char, text As String, start As Integer, finish As Integer)
        Me.Kind = kind
        Me.Text = text
        Lower = If(kind = "w"c, text.ToLowerInvariant(), text)
        Me.Start = start
        Me.Finish = finish
    End Sub
End Class

Class Statement
    Public Kind As String ' sql, declare, assign, option, if, block
    Public Tokens As List(Of Token) ' the statement; for "if" the condition
    Public ReadOnly Body As New List(Of Statement)
    Public ThenPart As Statement
    Public ElsePart As Statement
End Class

Class SqlParser
    Private Shared ReadOnly StatementWords As String() = {"select", "insert", "update", "delete", "declare", "if", "begin", "end", "else", "set"}
    Private ReadOnly tokens As List(Of Token)
    Private pos As Integer

    Private Sub New(text As String)
        tokens = Tokenize(text)
    End Sub

    Shared Function Parse(text As String) As List(Of Statement)
        Dim parser As New SqlParser(text)
        Dim statements As New List(Of Statement)
        Do
            parser.SkipSemicolons()
            If parser.pos >= parser.tokens.Count Then Return statements
            statements.Add(parser.ParseStatement())
        Loop
    End Function

    Shared Function Tokenize(text As String) As List(Of Token)
        Dim result As New List(Of Token)
        Dim i = 0
        While i < text.Length
            Dim c = text(i)
            Dim following = If(i + 1 < text.Length, text(i + 1), " "c)
            Dim start = i
            Dim kind = "p"c
            Dim value As String = Nothing
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso following = "-"c Then
                i = text.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = text.Length
                Continue While
            ElseIf c = "/"c AndAlso following = "*"c Then
                i = text.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(i < 0, text.Length, i + 2)
                Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso following = "'"c) Then
                Dim quote = If(c = "'"c, i, i + 1)
                i = quote + 1
                ' An unterminated string runs to the end of the text here and becomes a string
                ' token, whereas SQL Server rejects the batch with an unclosed quotation mark
                ' error.
                While i < text.Length
                    If text(i) = "'"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                            i += 1
                        Else
                            Exit While
                        End If
                    End If
                    i += 1
                End While
                i = Math.Min(i + 1, text.Length)
                kind = "s"c
                value = text.Substring(quote, i - quote)
            ElseIf c = "["c Then
                ' A bracketed name ends at the first ] here, whereas SQL Server reads ]] inside
                ' brackets as a literal ]; here the second ] becomes a separate punctuation token.
                i = text.IndexOf("]"c, i)
                i = If(i < 0, text.Length, i + 1)
                kind = "w"c
            ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetter(c) Then
                i += 1
                While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse "_@#$.".IndexOf(text(i)) >= 0)
                    i += 1
                End While
                kind = If(c = "@"c, "v"c, "w"c)
                value = text.Substring(start, i - start)
                ' Only an unbracketed leading dbo. is dropped, so [dbo].t keeps its schema prefix,
                ' though SQL Server resolves it the same as dbo.t.
                If kind = "w"c AndAlso value.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then value = value.Substring(4)
            ElseIf Char.IsDigit(c) Then
                While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "."c)
                    i += 1
                End While
                kind = "n"c
            Else
                i += 1
            End If
            result.Add(New Token(kind, If(value, text.Substring(start, i - start)), start, i))
        End While
        Return result
    End Function

    ' The SQL text of tokens(first) up to before tokens(last), spaced as in the source.
    Shared Function ToSql(list As List(Of Token), Optional first As Integer = 0, Optional last As Integer = -1) As String
        If last < 0 Then last = list.Count
        Dim sql As New StringBuilder()
        For k = first To last - 1
            If k > first AndAlso list(k).Start > list(k - 1).Finish Then sql.Append(" "c)
            sql.Append(list(k).Text)
        Next
        Return sql.ToString()
    End Function

    Private Sub SkipSemicolons()
        While pos < tokens.Count AndAlso tokens(pos).Text = ";"
            pos += 1
        End While
    End Sub

    Private Function ParseStatement() As Statement
        SkipSemicolons()
        If pos >= tokens.Count Then Throw New InvalidOperationException("Incorrect syntax near the end of the batch.")
        Dim word = tokens(pos).Lower
        Select Case word
            Case "begin"
                pos += 1
                Dim block As New Statement With {.Kind = "block"}
                Do
                    SkipSemicolons()
                    If pos >= tokens.Count Then Throw New InvalidOperationException("Incorrect syntax: BEGIN without END.")
                    If tokens(pos).Lower = "end" Then
                        pos += 1
                        Return block
                    End If
                    block.Body.Add(ParseStatement())
                Loop
            Case "if"
                pos += 1
                Dim test As New Statement With {.Kind = "if", .Tokens = TakeTokens(False)}
                test.ThenPart = ParseStatement()
                SkipSemicolons()
                If pos < tokens.Count AndAlso tokens(pos).Lower = "else" Then
                    pos += 1
                    test.ElsePart = ParseStatement()
                End If
                Return test
            Case "end", "else"
                Throw New InvalidOperationException("Incorrect syntax near '" & tokens(pos).Text & "'.")
        End Select
        Dim taken = TakeTokens(True)
        Dim kind = "sql"
        Dim assigns = taken.Count > 2 AndAlso taken(1).Kind = "v"c AndAlso taken(2).Text = "="
        If word = "declare" Then kind = "declare"
        If word = "set" Then kind = If(assigns, "assign", "option")
        If word = "select" AndAlso assigns Then kind = "assign"
        Return New Statement With {.Kind = kind, .Tokens = taken}
    End Function

    ' The tokens of one statement (or an IF condition): up to a statement keyword at parenthesis
    ' depth 0 outside CASE, or a semicolon.
    Private Function TakeTokens(isStatement As Boolean) As List(Of Token)
        Dim taken As New List(Of Token)
        Dim isUpdate = isStatement AndAlso tokens(pos).Lower = "update"
        Dim depth = 0
        Dim cases = 0
        While pos < tokens.Count
            Dim t = tokens(pos)
            If depth = 0 AndAlso t.Text = ";" Then
                pos += 1
                Exit While
            End If
            If t.Kind = "w"c AndAlso depth = 0 AndAlso (taken.Count > 0 OrElse Not isStatement) AndAlso StatementWords.Contains(t.Lower) Then
                Dim continues = (cases > 0 AndAlso (t.Lower = "end" OrElse t.Lower = "else")) OrElse
                                (t.Lower = "set" AndAlso isUpdate) OrElse
                                (t.Lower = "select" AndAlso taken.Count > 0 AndAlso {"union", "all", "except", "intersect", "as"}.Contains(taken.Last().Lower))
                If Not continues Then Exit While
            End If
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If t.Lower = "case" Then cases += 1
            If t.Lower = "end" AndAlso cases > 0 Then cases -= 1
            taken.Add(t)
            pos += 1
        End While
        Return taken
    End Function
End Class
