' Stand-in for the Jet 4.0 SQL dialect: rewrites the Jet SQL the parts send into SQL that SQLite
' takes. Only what SQLite does not take is changed:
'   [name ] (trailing blanks in a bracketed name, which Jet ignores) -> [name]
'   #date# literals -> 'yyyy-MM-dd HH:mm:ss' (the text form Mono.Data.Sqlite stores dates in)
'   FORMAT(x, 'yyyymmdd') -> strftime('%Y%m%d', x)
'   CREATE TABLE column types Memo -> TEXT, Long and Integer -> INT (Jet's 32-bit integer); text
'   columns COLLATE NOCASE (Jet compares text without regard to case)
'   SELECT ... INTO [t] [IN 'file'] FROM ... -> see JetDatabase.ExecuteNonQuery
' Everything else (bracketed names, Text(n), LongText, Date, DateTime, ? parameters, count(*)
' aliases, derived tables, LIKE with %, CREATE INDEX, DROP TABLE) SQLite takes as it is.
Imports System.Globalization
Imports System.Text

Namespace Jet

    Public NotInheritable Class JetSql

        Private Sub New()
        End Sub

        Friend Enum TokenKind
            Space
            Word
            Str      ' 'text'
            Ident    ' [name]
            JetDate  ' #date#
            Other
        End Enum

        Friend Class Token
            Public Kind As TokenKind
            Public Text As String
            Public Sub New(kind As TokenKind, text As String)
                Me.Kind = kind
                Me.Text = text
            End Sub
            Public Function IsWord(word As String) As Boolean
                Return Kind = TokenKind.Word AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
            End Function
        End Class

        ''' <summary>Rewrites one Jet SQL statement for SQLite.</summary>
        Public Shared Function Translate(sql As String) As String
            Return Join(Rewrite(Tokenize(sql)))
        End Function

        ''' <summary>
        ''' Splits a Jet make-table query "SELECT ... INTO [t] [IN 'file'] FROM ...". False when the
        ''' statement is not one. selectSql is the translated query without its INTO and IN parts.
        ''' </summary>
        Public Shared Function ParseSelectInto(sql As String, ByRef selectSql As String, ByRef targetTable As String, ByRef inFile As String) As Boolean
            Dim tokens = Rewrite(Tokenize(sql))
            Dim first = NextSignificant(tokens, 0)
            If first < 0 OrElse Not tokens(first).IsWord("SELECT") Then Return False
            Dim depth = 0
            For i = first To tokens.Count - 1
                Dim t = tokens(i)
                If t.Text = "(" Then depth += 1
                If t.Text = ")" Then depth -= 1
                If depth <> 0 OrElse t.Kind <> TokenKind.Word Then Continue For
                If t.IsWord("FROM") Then Return False
                If Not t.IsWord("INTO") Then Continue For

                Dim target = NextSignificant(tokens, i + 1)
                If target < 0 Then Return False
                targetTable = NameIn(tokens(target))
                inFile = Nothing
                Dim restStart = target + 1
                Dim inWord = NextSignificant(tokens, restStart)
                If inWord >= 0 AndAlso tokens(inWord).IsWord("IN") Then
                    Dim path = NextSignificant(tokens, inWord + 1)
                    If path < 0 OrElse tokens(path).Kind <> TokenKind.Str Then Return False
                    inFile = Unquote(tokens(path).Text)
                    restStart = path + 1
                End If
                Dim rest As New List(Of Token)(tokens.GetRange(0, i))
                rest.Add(New Token(TokenKind.Space, " "))
                rest.AddRange(tokens.GetRange(restStart, tokens.Count - restStart))
                selectSql = Join(rest)
                Return True
            Next
            Return False
        End Function

        ''' <summary>The table named after the first top-level FROM, without brackets; Nothing if none.</summary>
        Friend Shared Function FirstTableOf(sql As String) As String
            Dim tokens = Tokenize(sql)
            Dim depth = 0
            For i = 0 To tokens.Count - 1
                Dim t = tokens(i)
                If t.Text = "(" Then depth += 1
                If t.Text = ")" Then depth -= 1
                If depth = 0 AndAlso t.IsWord("FROM") Then
                    Dim n = NextSignificant(tokens, i + 1)
                    If n >= 0 AndAlso (tokens(n).Kind = TokenKind.Ident OrElse tokens(n).Kind = TokenKind.Word) Then Return NameIn(tokens(n))
                    Return Nothing
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function NameIn(t As Token) As String
            If t.Kind = TokenKind.Ident Then Return t.Text.Substring(1, t.Text.Length - 2).TrimEnd()
            Return t.Text
        End Function

        Private Shared Function Unquote(literal As String) As String
            Return literal.Substring(1, literal.Length - 2).Replace("''", "'")
        End Function

        Private Shared Function NextSignificant(tokens As List(Of Token), start As Integer) As Integer
            For i = start To tokens.Count - 1
                If tokens(i).Kind <> TokenKind.Space Then Return i
            Next
            Return -1
        End Function

        Private Shared Function Join(tokens As List(Of Token)) As String
            Dim sb As New StringBuilder()
            For Each t In tokens
                sb.Append(t.Text)
            Next
            Return sb.ToString()
        End Function

        Friend Shared Function Tokenize(sql As String) As List(Of Token)
            Dim tokens As New List(Of Token)
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                Dim start = i
                If Char.IsWhiteSpace(c) Then
                    While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                        i += 1
                    End While
                    tokens.Add(New Token(TokenKind.Space, sql.Substring(start, i - start)))
                ElseIf c = "'"c Then
                    i += 1
                    While i < sql.Length
                        If sql(i) = "'"c Then
                            If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                                i += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        i += 1
                    End While
                    i = Math.Min(i + 1, sql.Length)
                    tokens.Add(New Token(TokenKind.Str, sql.Substring(start, i - start)))
                ElseIf c = "["c OrElse c = "#"c Then
                    Dim closing = If(c = "["c, "]"c, "#"c)
                    Dim e = sql.IndexOf(closing, i + 1)
                    i = If(e < 0, sql.Length, e + 1)
                    tokens.Add(New Token(If(c = "["c, TokenKind.Ident, TokenKind.JetDate), sql.Substring(start, i - start)))
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                        i += 1
                    End While
                    tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
                Else
                    i += 1
                    tokens.Add(New Token(TokenKind.Other, c.ToString()))
                End If
            End While
            Return tokens
        End Function

        Private Shared Function Rewrite(tokens As List(Of Token)) As List(Of Token)
            Dim output As New List(Of Token)
            Dim i = 0
            While i < tokens.Count
                Dim t = tokens(i)
                Select Case t.Kind
                    Case TokenKind.Ident
                        output.Add(New Token(TokenKind.Ident, "[" & NameIn(t) & "]"))
                    Case TokenKind.JetDate
                        Dim value = DateTime.Parse(t.Text.Trim("#"c), CultureInfo.InvariantCulture)
                        output.Add(New Token(TokenKind.Str, "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"))
                    Case Else
                        If t.IsWord("FORMAT") Then
                            Dim consumed = RewriteFormat(tokens, i, output)
                            If consumed > 0 Then
                                i += consumed
                                Continue While
                            End If
                        End If
                        output.Add(t)
                End Select
                i += 1
            End While
            RewriteColumnTypes(output)
            Return output
        End Function

        ''' <summary>FORMAT(x, 'yyyymmdd') at tokens(at) -> strftime('%Y%m%d', x); returns the tokens used, 0 if not that shape.</summary>
        Private Shared Function RewriteFormat(tokens As List(Of Token), at As Integer, output As List(Of Token)) As Integer
            Dim open = NextSignificant(tokens, at + 1)
            If open < 0 OrElse tokens(open).Text <> "(" Then Return 0
            Dim depth = 0
            Dim comma = -1
            For j = open To tokens.Count - 1
                If tokens(j).Text = "(" Then depth += 1
                If tokens(j).Text = ")" Then depth -= 1
                If depth = 1 AndAlso tokens(j).Text = "," AndAlso comma < 0 Then comma = j
                If depth = 0 Then
                    Dim fmt = NextSignificant(tokens, comma + 1)
                    If comma < 0 OrElse fmt < 0 OrElse tokens(fmt).Kind <> TokenKind.Str OrElse NextSignificant(tokens, fmt + 1) <> j Then Return 0
                    Dim pattern = Unquote(tokens(fmt).Text)
                    pattern = ReplaceText(ReplaceText(ReplaceText(pattern, "yyyy", "%Y"), "mm", "%m"), "dd", "%d")
                    output.Add(New Token(TokenKind.Word, "strftime"))
                    output.Add(New Token(TokenKind.Other, "("))
                    output.Add(New Token(TokenKind.Str, "'" & pattern.Replace("'", "''") & "'"))
                    output.Add(New Token(TokenKind.Other, ","))
                    output.AddRange(Rewrite(tokens.GetRange(open + 1, comma - open - 1)))
                    output.Add(New Token(TokenKind.Other, ")"))
                    Return j - at + 1
                End If
            Next
            Return 0
        End Function

        Private Shared Function ReplaceText(text As String, find As String, replacement As String) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < text.Length
                If String.Compare(text, i, find, 0, find.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                    sb.Append(replacement)
                    i += find.Length
                Else
                    sb.Append(text(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' In CREATE TABLE, the type after each column name: Memo -> TEXT, Long/Integer -> INT; a text
        ''' column compares without regard to case, as Jet does (COLLATE NOCASE).
        ''' </summary>
        Private Shared Sub RewriteColumnTypes(tokens As List(Of Token))
            Dim textColumnEnds As New List(Of Integer)
            Dim first = NextSignificant(tokens, 0)
            If first < 0 OrElse Not tokens(first).IsWord("CREATE") Then Exit Sub
            Dim second = NextSignificant(tokens, first + 1)
            If second < 0 OrElse Not tokens(second).IsWord("TABLE") Then Exit Sub
            Dim depth = 0
            For i = second + 1 To tokens.Count - 1
                Dim t = tokens(i)
                If t.Text = ")" Then depth -= 1
                If t.Text = "(" Then depth += 1
                If depth = 1 AndAlso (t.Text = "(" OrElse t.Text = ",") Then
                    Dim name = NextSignificant(tokens, i + 1)
                    If name < 0 Then Exit Sub
                    Dim type = NextSignificant(tokens, name + 1)
                    If type < 0 OrElse tokens(type).Kind <> TokenKind.Word Then Continue For
                    Select Case tokens(type).Text.ToUpperInvariant()
                        Case "MEMO" : tokens(type) = New Token(TokenKind.Word, "TEXT")
                        ' SQLite keeps up to 64-bit integers in an INT column, so a value beyond
                        ' the 32-bit range is stored as it is, where Jet rejects it in a Long or
                        ' Integer column.
                        Case "LONG", "INTEGER" : tokens(type) = New Token(TokenKind.Word, "INT")
                    End Select
                    If {"TEXT", "LONGTEXT", "CHAR", "VARCHAR"}.Contains(tokens(type).Text.ToUpperInvariant()) Then
                        Dim size = NextSignificant(tokens, type + 1)
                        ' SQLite ignores the (n) of Text(n) or VarChar(n), so longer text is
                        ' stored whole, where Jet limits such a column to n characters.
                        textColumnEnds.Add(If(size >= 0 AndAlso tokens(size).Text = "(", tokens.FindIndex(size, Function(x) x.Text = ")"), type))
                    End If
                End If
            Next
            For i = textColumnEnds.Count - 1 To 0 Step -1
                ' SQLite's NOCASE folds only the ASCII letters A-Z, so accented or other non-ASCII
                ' letters still compare by case, unlike Jet, which ignores case for them too.
                tokens.Insert(textColumnEnds(i) + 1, New Token(TokenKind.Word, " COLLATE NOCASE"))
            Next
        End Sub
    End Class
End Namespace
