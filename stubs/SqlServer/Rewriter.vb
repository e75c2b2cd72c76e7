' Stand-in (test double) for the company's SQL Server: turns the T-SQL the library sends into SQLite.
' It rewrites only the forms SQLite lacks, as a short list of rules over the statement's tokens;
' everything else passes through unchanged. It is not a SQL parser.
Imports System.Globalization
Imports System.Text

Namespace SqlServerStandIn

    Friend Enum StepKind
        Query
        BeginTransaction
        Commit
        Rollback
        IfThen
    End Enum

    ''' <summary>One thing a batch asks for: a SQLite statement, a transaction request, or IF … ELSE.</summary>
    Friend Class SqlStep
        Public Kind As StepKind
        ''' <summary>Query: the SQLite text. IfThen: a SELECT that gives 1 when the condition holds.</summary>
        Public Sql As String
        Public ThenSteps As New List(Of SqlStep)
        Public ElseSteps As New List(Of SqlStep)
        ''' <summary>An UPDATE's steps for when SQLite's row-by-row key check fails (see KeySafeUpdate).</summary>
        Public KeySafe As List(Of String)
    End Class

    Friend Enum TokenKind
        Word      ' identifier, keyword or function name
        Quoted    ' [name] or "name"; Value holds the name
        Text      ' 'text' or N'text'; Value holds the text
        Number
        Param     ' @name
        Symbol
        Raw       ' SQLite text put in by a rule, written out as it is
    End Enum

    Friend Class Token
        Public Kind As TokenKind
        Public Value As String
        ''' <summary>Whitespace stood before the token.</summary>
        Public Spaced As Boolean
        ''' <summary>An N'…' literal.</summary>
        Public Unicode As Boolean

        Public Sub New(kind As TokenKind, value As String, Optional spaced As Boolean = True)
            Me.Kind = kind
            Me.Value = value
            Me.Spaced = spaced
        End Sub

        Public Function IsWord(ParamArray words As String()) As Boolean
            Return Kind = TokenKind.Word AndAlso words.Any(Function(w) String.Equals(w, Value, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function IsSymbol(symbol As String) As Boolean
            Return Kind = TokenKind.Symbol AndAlso Value = symbol
        End Function
    End Class

    Friend Module Rewriter

        Private ReadOnly TextTypes As String() = {"nvarchar", "varchar", "nchar", "char", "ntext", "text"}
        Private ReadOnly TypeNames As String() = TextTypes.Concat({"int", "bigint", "smallint", "numeric", "decimal", "datetime", "date", "float", "bit"}).ToArray()
        Private ReadOnly SelectListEnd As String() = {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "LIMIT"}
        Private ReadOnly StatementStart As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "TRUNCATE", "BEGIN", "COMMIT", "ROLLBACK", "SET"}
        Private ReadOnly ExpressionBreak As String() = {"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "CASE", "WHEN", "THEN", "ELSE", "END",
            "IS", "IN", "LIKE", "BETWEEN", "SET", "VALUES", "BY", "HAVING", "JOIN", "UNION", "DISTINCT", "INTO", "LIMIT", "ASC", "DESC", "EXISTS"}
        Private ReadOnly TextFunctions As String() = {"substr", "strftime", "lower", "upper", "ltrim", "rtrim", "trim", "replace"}
        Private ReadOnly DateForms As String() = {"yyyyMMdd", "yyyyMMdd HH:mm", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd H:mm:ss",
            "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"}

        ''' <summary>The INFORMATION_SCHEMA views, answered from sqlite_master and pragma_table_info.</summary>
        Private ReadOnly SchemaViews As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"TABLES", "(SELECT 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME, " &
                "CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE " &
                "FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite~_%' ESCAPE '~')"},
            {"COLUMNS", "(SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, " &
                "p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE p.""notnull"" WHEN 0 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, " &
                "lower(trim(substr(p.type, 1, instr(p.type || '(', '(') - 1))) AS DATA_TYPE, " &
                "CASE WHEN p.type LIKE '%char(%' THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS int) END AS CHARACTER_MAXIMUM_LENGTH " &
                "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite~_%' ESCAPE '~')"},
            {"ROUTINES", "(SELECT NULL AS ROUTINE_SCHEMA, NULL AS ROUTINE_NAME, NULL AS ROUTINE_TYPE WHERE 0)"}}

        ''' <summary>The steps of a T-SQL batch; @name parameters are put in as literals.</summary>
        Friend Function Translate(tsql As String, parameters As IDictionary(Of String, Object)) As List(Of SqlStep)
            Dim tokens = Tokenize(tsql)
            If parameters IsNot Nothing Then
                For i = 0 To tokens.Count - 1
                    Dim value As Object = Nothing
                    If tokens(i).Kind = TokenKind.Param AndAlso TryGetParameter(parameters, tokens(i).Value, value) Then
                        tokens(i) = Literal(value, tokens(i).Spaced)
                    End If
                Next
            End If
            Return ParseBatch(tokens)
        End Function

        Private Function TryGetParameter(parameters As IDictionary(Of String, Object), name As String, ByRef value As Object) As Boolean
            For Each pair In parameters
                If String.Equals(pair.Key.TrimStart("@"c), name.TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then
                    value = pair.Value
                    Return True
                End If
            Next
            Return False
        End Function

        Private Function Literal(value As Object, spaced As Boolean) As Token
            If value Is Nothing OrElse value Is DBNull.Value Then Return New Token(TokenKind.Word, "NULL", spaced)
            If TypeOf value Is String Then Return New Token(TokenKind.Text, CStr(value), spaced) With {.Unicode = True}
            ' A DateTime parameter is written to whole seconds, so its fractional part is lost.
            ' SQL Server keeps the fraction of a datetime parameter, to about 3 ms for datetime.
            If TypeOf value Is DateTime Then Return New Token(TokenKind.Text, CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), spaced)
            If TypeOf value Is Boolean Then Return New Token(TokenKind.Number, If(CBool(value), "1", "0"), spaced)
            Return New Token(TokenKind.Number, Convert.ToString(value, CultureInfo.InvariantCulture), spaced)
        End Function

        ' ---------------------------------------------------------------- tokens

        Friend Function Tokenize(text As String) As List(Of Token)
            Dim tokens As New List(Of Token)
            Dim i = 0
            Dim spaced = False
            While i < text.Length
                Dim c = text(i)
                Dim start = i
                If Char.IsWhiteSpace(c) Then
                    spaced = True
                    i += 1
                    Continue While
                ElseIf c = "-"c AndAlso At(text, i + 1) = "-"c Then
                    While i < text.Length AndAlso text(i) <> vbLf(0) : i += 1 : End While
                    spaced = True
                    Continue While
                ElseIf c = "/"c AndAlso At(text, i + 1) = "*"c Then
                    Dim close = text.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(close < 0, text.Length, close + 2)
                    spaced = True
                    Continue While
                End If
                Dim token As Token
                If (c = "N"c OrElse c = "n"c) AndAlso At(text, i + 1) = "'"c Then
                    token = New Token(TokenKind.Text, Delimited(text, i + 1, "'"c), spaced) With {.Unicode = True}
                ElseIf c = "'"c Then
                    ' An unclosed quote is read to the end of the text and accepted as a literal.
                    ' SQL Server rejects such a batch with error 105.
                    token = New Token(TokenKind.Text, Delimited(text, i, "'"c), spaced)
                ElseIf c = "["c Then
                    token = New Token(TokenKind.Quoted, Delimited(text, i, "]"c), spaced)
                ElseIf c = """"c Then
                    token = New Token(TokenKind.Quoted, Delimited(text, i, """"c), spaced)
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(At(text, i + 1))) Then
                    ' A number is only digits and dots. So 1e5 becomes the number 1 followed by
                    ' the word e5, and 0x1F becomes 0 followed by the word x1F. SQL Server reads
                    ' each of these as a single literal.
                    While i < text.Length AndAlso (Char.IsDigit(text(i)) OrElse text(i) = "."c) : i += 1 : End While
                    token = New Token(TokenKind.Number, text.Substring(start, i - start), spaced)
                ElseIf IsWordChar(c) OrElse c = "@"c Then
                    i += 1
                    While i < text.Length AndAlso (IsWordChar(text(i)) OrElse (c = "@"c AndAlso text(i) = "@"c)) : i += 1 : End While
                    token = New Token(If(c = "@"c, TokenKind.Param, TokenKind.Word), text.Substring(start, i - start), spaced)
                Else
                    Dim pair = If(i + 1 < text.Length, text.Substring(i, 2), "")
                    Dim symbol = If({"<=", ">=", "<>", "!=", "||", "!<", "!>"}.Contains(pair), pair, c.ToString())
                    i += symbol.Length
                    token = New Token(TokenKind.Symbol, symbol, spaced)
                End If
                If token.Kind = TokenKind.Text OrElse token.Kind = TokenKind.Quoted Then i = EndOfDelimited(text, If(token.Unicode, start + 1, start))
                tokens.Add(token)
                spaced = False
            End While
            Return tokens
        End Function

        Private Function At(text As String, index As Integer) As Char
            Return If(index < text.Length, text(index), ChrW(0))
        End Function

        Private Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c
        End Function

        ''' <summary>The content of '…', […] or "…" starting at open; a doubled closing character stands for itself.</summary>
        Private Function Delimited(text As String, open As Integer, close As Char) As String
            Dim value As New StringBuilder()
            Dim i = open + 1
            While i < text.Length
                If text(i) = close Then
                    If At(text, i + 1) <> close Then Exit While
                    i += 1
                End If
                value.Append(text(i))
                i += 1
            End While
            Return value.ToString()
        End Function

        Private Function EndOfDelimited(text As String, open As Integer) As Integer
            Dim close = If(text(open) = "["c, "]"c, text(open))
            Dim i = open + 1
            While i < text.Length
                If text(i) = close Then
                    If At(text, i + 1) <> close Then Return i + 1
                    i += 1
                End If
                i += 1
            End While
            Return text.Length
        End Function

        Private Function IsWordish(c As Char) As Boolean
            Return IsWordChar(c) OrElse c = "'"c OrElse c = """"c
        End Function

        ''' <summary>The SQLite text of the tokens.</summary>
        Friend Function Render(tokens As IEnumerable(Of Token)) As String
            Dim sql As New StringBuilder()
            For Each t In tokens
                Dim text As String
                Select Case t.Kind
                    Case TokenKind.Quoted
                        text = """" & t.Value.Replace("""", """""") & """"
                    Case TokenKind.Text
                        text = "'" & If(t.Unicode, t.Value, DateLiteral(t.Value)).Replace("'", "''") & "'"
                    Case Else
                        text = t.Value
                End Select
                If sql.Length > 0 AndAlso (t.Spaced OrElse (IsWordish(sql(sql.Length - 1)) AndAlso IsWordish(text(0)))) Then sql.Append(" "c)
                sql.Append(text)
            Next
            Return sql.ToString()
        End Function

        ''' <summary>
        ''' A 'yyyyMMdd' or 'yyyy-MM-dd' literal (with or without a time) becomes 'yyyy-MM-dd HH:mm:ss', the form
        ''' datetime columns are stored in, so that it compares with them as SQL Server compares it.
        ''' </summary>
        Private Function DateLiteral(value As String) As String
            Dim d As DateTime
            ' This applies to every non-N text literal that parses as a date, whatever it is
            ' compared with or stored in. '20240131' inserted into a varchar column arrives as
            ' '2024-01-31 00:00:00', and '… 10:00:00.123' loses its milliseconds. SQL Server keeps
            ' the string as written.
            If value.Length >= 8 AndAlso Char.IsDigit(value(0)) AndAlso
               DateTime.TryParseExact(value.Trim(), DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso d.Year >= 1753 Then
                Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            End If
            Return value
        End Function

        ''' <summary>Parses a token list made from text, for rules that put SQL in.</summary>
        Private Function Seq(ParamArray parts As Object()) As List(Of Token)
            Dim tokens As New List(Of Token)
            For Each part In parts
                If TypeOf part Is String Then tokens.AddRange(Tokenize(CStr(part))) Else tokens.AddRange(DirectCast(part, IEnumerable(Of Token)))
            Next
            Return tokens
        End Function

        ''' <summary>The index of the ")" that closes the "(" at open.</summary>
        Private Function Closing(tokens As List(Of Token), open As Integer) As Integer
            Dim depth = 0
            For i = open To tokens.Count - 1
                If tokens(i).IsSymbol("(") Then depth += 1
                If tokens(i).IsSymbol(")") Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw New EngineException("Incorrect syntax: a parenthesis is not closed.", 102)
        End Function

        ''' <summary>The arguments of the call whose "(" is at open, split at its own commas.</summary>
        Private Function Arguments(tokens As List(Of Token), open As Integer) As List(Of List(Of Token))
            Dim result As New List(Of List(Of Token)) From {New List(Of Token)}
            Dim i = open + 1
            Dim close = Closing(tokens, open)
            While i < close
                If tokens(i).IsSymbol("(") Then
                    Dim inner = Closing(tokens, i)
                    result.Last().AddRange(tokens.GetRange(i, inner - i + 1))
                    i = inner + 1
                    Continue While
                End If
                If tokens(i).IsSymbol(",") Then result.Add(New List(Of Token)) Else result.Last().Add(tokens(i))
                i += 1
            End While
            Return result
        End Function

        ''' <summary>Replaces tokens first … last with others; the first new token keeps the old spacing.</summary>
        Private Sub Splice(tokens As List(Of Token), first As Integer, last As Integer, replacement As List(Of Token))
            If replacement.Count > 0 Then replacement(0).Spaced = tokens(first).Spaced
            tokens.RemoveRange(first, last - first + 1)
            tokens.InsertRange(first, replacement)
        End Sub

        ''' <summary>The index of the first token from start, at the depth of start, that matches; -1 when none.</summary>
        Private Function FindAtDepth(tokens As List(Of Token), start As Integer, match As Func(Of Token, Boolean), Optional finish As Integer = -1) As Integer
            If finish < 0 Then finish = tokens.Count
            Dim i = start
            While i < finish
                If tokens(i).IsSymbol(")") Then Return -1
                If match(tokens(i)) Then Return i
                i = If(tokens(i).IsSymbol("("), Closing(tokens, i) + 1, i + 1)
            End While
            Return -1
        End Function

        ' ---------------------------------------------------------------- batches and statements

        Private Function ParseBatch(tokens As List(Of Token)) As List(Of SqlStep)
            Dim steps As New List(Of SqlStep)
            Dim pos = 0
            While pos < tokens.Count
                If tokens(pos).IsSymbol(";") Then
                    pos += 1
                ElseIf tokens(pos).IsWord("IF") Then
                    steps.Add(ParseIf(tokens, pos))
                ElseIf IsBlock(tokens, pos) Then
                    steps.AddRange(ParseBlock(tokens, pos))
                Else
                    Dim finish = StatementEnd(tokens, pos, False)
                    AddStatement(steps, tokens.GetRange(pos, finish - pos))
                    pos = finish
                End If
            End While
            Return steps
        End Function

        ''' <summary>Where the statement at start ends: at ";" (or ELSE) outside parentheses and CASE … END.</summary>
        Private Function StatementEnd(tokens As List(Of Token), start As Integer, stopAtElse As Boolean) As Integer
            Dim depth = 0
            For i = start To tokens.Count - 1
                Dim t = tokens(i)
                If t.IsSymbol("(") OrElse t.IsWord("CASE") Then depth += 1
                If t.IsSymbol(")") OrElse t.IsWord("END") Then depth -= 1
                If depth = 0 AndAlso (t.IsSymbol(";") OrElse (stopAtElse AndAlso t.IsWord("ELSE"))) Then Return i
            Next
            Return tokens.Count
        End Function

        ''' <summary>IF condition BEGIN … END [ELSE BEGIN … END], or with single statements.</summary>
        Private Function ParseIf(tokens As List(Of Token), ByRef pos As Integer) As SqlStep
            pos += 1
            Dim start = pos
            While pos < tokens.Count
                If tokens(pos).IsSymbol("(") Then pos = Closing(tokens, pos)
                If pos > start AndAlso tokens(pos).IsWord(StatementStart) Then Exit While
                pos += 1
            End While
            Dim condition = tokens.GetRange(start, pos - start)
            Expressions(condition)
            Dim result As New SqlStep With {.Kind = StepKind.IfThen, .Sql = "SELECT CASE WHEN " & Render(condition) & " THEN 1 ELSE 0 END"}
            result.ThenSteps = ParseBlock(tokens, pos)
            If pos < tokens.Count AndAlso tokens(pos).IsWord("ELSE") Then
                pos += 1
                result.ElseSteps = ParseBlock(tokens, pos)
            End If
            Return result
        End Function

        ''' <summary>Whether a BEGIN … END block starts at pos (BEGIN TRAN begins a transaction instead).</summary>
        Private Function IsBlock(tokens As List(Of Token), pos As Integer) As Boolean
            Return pos < tokens.Count AndAlso tokens(pos).IsWord("BEGIN") AndAlso Not (pos + 1 < tokens.Count AndAlso tokens(pos + 1).IsWord("TRAN", "TRANSACTION"))
        End Function

        ''' <summary>A BEGIN … END block or a single statement.</summary>
        Private Function ParseBlock(tokens As List(Of Token), ByRef pos As Integer) As List(Of SqlStep)
            If IsBlock(tokens, pos) Then
                Dim depth = 0
                For i = pos To tokens.Count - 1
                    If tokens(i).IsWord("BEGIN", "CASE") Then depth += 1
                    If tokens(i).IsWord("END") Then depth -= 1
                    If depth = 0 Then
                        Dim body = tokens.GetRange(pos + 1, i - pos - 1)
                        pos = i + 1
                        Return ParseBatch(body)
                    End If
                Next
                Throw New EngineException("Incorrect syntax: BEGIN without END.", 102)
            End If
            Dim finish = StatementEnd(tokens, pos, True)
            Dim steps As New List(Of SqlStep)
            AddStatement(steps, tokens.GetRange(pos, finish - pos))
            pos = finish
            Return steps
        End Function

        Private Sub AddStatement(steps As List(Of SqlStep), tokens As List(Of Token))
            If tokens.Count = 0 Then Return
            Dim first = tokens(0)
            If first.IsWord("BEGIN") AndAlso tokens.Count > 1 AndAlso tokens(1).IsWord("TRAN", "TRANSACTION") Then
                steps.Add(New SqlStep With {.Kind = StepKind.BeginTransaction})
            ElseIf first.IsWord("COMMIT") Then
                steps.Add(New SqlStep With {.Kind = StepKind.Commit})
            ElseIf first.IsWord("ROLLBACK") Then
                steps.Add(New SqlStep With {.Kind = StepKind.Rollback})
            ElseIf first.IsWord("SET") Then
                ' Session options (NOCOUNT, TRANSACTION ISOLATION LEVEL, …) have no SQLite counterpart.
            Else
                Expressions(tokens)
                If first.IsWord("ALTER") AndAlso tokens.Count > 3 AndAlso tokens(1).IsWord("TABLE") AndAlso tokens(3).IsWord("ADD") Then
                    ' SQLite adds one column per statement: ALTER TABLE t ADD a int, b int becomes two.
                    For Each definition In Arguments(Seq("(", tokens.GetRange(4, tokens.Count - 4), ")"), 0)
                        If definition.Count > 0 AndAlso definition(0).IsWord("COLUMN") Then definition.RemoveAt(0)
                        ColumnTypes(definition)
                        steps.Add(Query(Seq("ALTER TABLE", {tokens(2)}, "ADD COLUMN", definition)))
                    Next
                    Return
                End If
                ' TRUNCATE TABLE in SQL Server resets the identity seed. Here it becomes DELETE
                ' FROM, so an AUTOINCREMENT key keeps counting after the old highest value.
                If first.IsWord("TRUNCATE") Then Splice(tokens, 0, 1, Seq("DELETE FROM"))
                If first.IsWord("SELECT") Then SelectInto(tokens)
                If first.IsWord("UPDATE") Then UpdateFrom(tokens)
                If first.IsWord("CREATE") AndAlso tokens.Count > 1 AndAlso tokens(1).IsWord("TABLE") Then ColumnTypes(tokens)
                steps.Add(Query(tokens))
                If first.IsWord("UPDATE") Then steps.Last().KeySafe = KeySafeUpdate(tokens)
            End If
        End Sub

        Private Function Query(tokens As List(Of Token)) As SqlStep
            Return New SqlStep With {.Kind = StepKind.Query, .Sql = Render(tokens)}
        End Function

        ' ---------------------------------------------------------------- rules inside a statement

        ''' <summary>The rules that apply anywhere in a statement, in this order.</summary>
        Private Sub Expressions(tokens As List(Of Token))
            SchemaNames(tokens)
            AtEachToken(tokens, AddressOf FunctionAt)
            AtEachToken(tokens, AddressOf TopToLimit)
            Concatenation(tokens, 0, tokens.Count)
            AtEachToken(tokens, AddressOf SelectAliases)
            AtEachToken(tokens, AddressOf EmptyInList)
        End Sub

        ''' <summary>SQL Server refuses an empty IN list, which SQLite would take.</summary>
        Private Sub EmptyInList(tokens As List(Of Token), i As Integer)
            If tokens(i).IsWord("IN") AndAlso i + 2 < tokens.Count AndAlso tokens(i + 1).IsSymbol("(") AndAlso tokens(i + 2).IsSymbol(")") Then
                Throw New EngineException("Incorrect syntax near ')'.", 102)
            End If
        End Sub

        ''' <summary>Applies a rule at every position; the rule may change the tokens from its position on.</summary>
        Private Sub AtEachToken(tokens As List(Of Token), rule As Action(Of List(Of Token), Integer))
            Dim i = 0
            While i < tokens.Count
                rule(tokens, i)
                i += 1
            End While
        End Sub

        ''' <summary>Drops the schema dbo. and answers INFORMATION_SCHEMA.x from SQLite's own catalogue.</summary>
        Private Sub SchemaNames(tokens As List(Of Token))
            Dim i = 0
            While i + 2 < tokens.Count
                Dim t = tokens(i)
                ' Only the schema dbo is dropped. Another schema prefix such as sales.Orders
                ' stays, and SQLite reads it as the name of an attached database, so the statement
                ' fails here while SQL Server finds the table.
                If (t.IsWord("dbo") OrElse (t.Kind = TokenKind.Quoted AndAlso t.Value.Equals("dbo", StringComparison.OrdinalIgnoreCase))) AndAlso tokens(i + 1).IsSymbol(".") Then
                    tokens(i + 2).Spaced = t.Spaced
                    tokens.RemoveRange(i, 2)
                ElseIf t.IsWord("INFORMATION_SCHEMA") AndAlso tokens(i + 1).IsSymbol(".") AndAlso SchemaViews.ContainsKey(tokens(i + 2).Value) Then
                    ' The views have only the columns in SchemaViews, with no TABLE_CATALOG. Every
                    ' table is reported under schema dbo, and ROUTINES never gives a row. SQL
                    ' Server's views have more columns and list the real routines.
                    Splice(tokens, i, i + 2, New List(Of Token) From {New Token(TokenKind.Raw, SchemaViews(tokens(i + 2).Value))})
                End If
                i += 1
            End While
        End Sub

        ''' <summary>T-SQL functions SQLite lacks or names differently.</summary>
        Private Sub FunctionAt(tokens As List(Of Token), i As Integer)
            Dim t = tokens(i)
            If t.Kind <> TokenKind.Word OrElse i + 1 >= tokens.Count OrElse Not tokens(i + 1).IsSymbol("(") Then Return
            Select Case t.Value.ToUpperInvariant()
                Case "ISNULL" : t.Value = "ifnull"
                ' SQL Server's LEN leaves out trailing spaces, but SQLite's length counts them.
                ' LEN('ab  ') is 2 in SQL Server and 4 here.
                Case "LEN" : t.Value = "length"
                Case "SUBSTRING" : t.Value = "substr"
                Case "GETDATE"
                    ' datetime('now', 'localtime') gives text to the whole second. SQL Server's
                    ' GETDATE returns a datetime with milliseconds.
                    Splice(tokens, i, Closing(tokens, i + 1), Seq("datetime('now', 'localtime')"))
                Case "RIGHT"
                    Dim args = Arguments(tokens, i + 1)
                    If args.Count = 2 Then Splice(tokens, i, Closing(tokens, i + 1), Seq("substr(", args(0), ", -(", args(1), "))"))
                Case "CONVERT"
                    Dim args = Arguments(tokens, i + 1)
                    Dim style = If(args.Count = 3, Render(args(2)), "")
                    If args.Count = 2 Then
                        Splice(tokens, i, Closing(tokens, i + 1), Seq("CAST(", args(1), "AS", args(0), ")"))
                    ElseIf style = "112" OrElse style = "108" Then
                        Splice(tokens, i, Closing(tokens, i + 1), Seq(If(style = "112", "strftime('%Y%m%d', ", "strftime('%H:%M:%S', "), args(1), ")"))
                    End If
                Case "OBJECT_ID"
                    Dim args = Arguments(tokens, i + 1)
                    ' The result is 1 when a table or view of that name exists and NULL otherwise,
                    ' not the object's id number that SQL Server returns. A second argument (the
                    ' object type) is ignored, and only tables and views are found.
                    If args(0).Count = 1 AndAlso args(0)(0).Kind = TokenKind.Text Then
                        Dim name = args(0)(0).Value.Split("."c).Last().Trim("["c, "]"c).Replace("'", "''")
                        Splice(tokens, i, Closing(tokens, i + 1), New List(Of Token) From {New Token(TokenKind.Raw,
                            "(SELECT 1 FROM sqlite_master WHERE type IN ('table', 'view') AND name = '" & name & "' COLLATE NOCASE)")})
                    End If
            End Select
        End Sub

        ''' <summary>SELECT [DISTINCT] TOP n … becomes SELECT [DISTINCT] … LIMIT n, at the end of that SELECT.</summary>
        Private Sub TopToLimit(tokens As List(Of Token), i As Integer)
            If Not tokens(i).IsWord("SELECT") Then Return
            Dim j = i + 1
            If j < tokens.Count AndAlso tokens(j).IsWord("DISTINCT", "ALL") Then j += 1
            ' Only the count moves to LIMIT. TOP … PERCENT and WITH TIES are not rewritten, so
            ' those words stay in the select list, while SQL Server applies them.
            If j + 1 >= tokens.Count OrElse Not tokens(j).IsWord("TOP") Then Return
            Dim countEnd = If(tokens(j + 1).IsSymbol("("), Closing(tokens, j + 1), j + 1)
            Dim count = tokens.GetRange(j + 1, countEnd - j)
            count(0).Spaced = True
            tokens.RemoveRange(j, countEnd - j + 1)
            tokens.InsertRange(FindClose(tokens, j), Seq(" LIMIT", count))
        End Sub

        ''' <summary>The index of the ")" that closes the level start is in, or the end.</summary>
        Private Function FindClose(tokens As List(Of Token), start As Integer) As Integer
            Dim i = start
            While i < tokens.Count
                If tokens(i).IsSymbol(")") Then Return i
                i = If(tokens(i).IsSymbol("("), Closing(tokens, i) + 1, i + 1)
            End While
            Return tokens.Count
        End Function

        ''' <summary>
        ''' A + b + c between strings becomes a || b || c. A chain of operands joined by + concatenates when one
        ''' of them is a text literal or a call that gives text (Cast(… as nvarchar), Right, IsNull(…, ''), …).
        ''' </summary>
        Private Sub Concatenation(tokens As List(Of Token), start As Integer, finish As Integer)
            Dim pluses As New List(Of Integer)
            Dim textual = False
            Dim operand = start
            Dim i = start
            While i <= finish
                Dim atEnd = (i = finish)
                Dim t = If(atEnd, Nothing, tokens(i))
                If Not atEnd AndAlso t.IsSymbol("(") Then
                    Dim close = Closing(tokens, i)
                    Concatenation(tokens, i + 1, close)
                    i = close + 1
                    Continue While
                End If
                If atEnd OrElse t.IsSymbol("+") OrElse (t.Kind = TokenKind.Symbol AndAlso t.Value <> ".") OrElse t.IsWord(ExpressionBreak) Then
                    ' A chain is turned into || only when some operand is recognised as text. The
                    ' + between two nvarchar columns holding 'x' and 'y' stays +. SQLite adds them
                    ' as numbers and gives 0, where SQL Server gives 'xy'.
                    If IsText(tokens, operand, i) Then textual = True
                    If Not atEnd AndAlso t.IsSymbol("+") Then
                        pluses.Add(i)
                    Else
                        If textual Then pluses.ForEach(Sub(p) tokens(p).Value = "||")
                        pluses.Clear()
                        textual = False
                    End If
                    operand = i + 1
                End If
                i += 1
            End While
        End Sub

        ''' <summary>Whether tokens first … last-1 form an operand that gives text.</summary>
        Private Function IsText(tokens As List(Of Token), first As Integer, last As Integer) As Boolean
            If last - first = 1 Then Return tokens(first).Kind = TokenKind.Text
            If last - first < 3 Then Return False
            If tokens(first).IsSymbol("(") AndAlso Closing(tokens, first) = last - 1 Then
                Return FindAtDepth(tokens, first + 1, Function(t) t.IsSymbol("||"), last - 1) >= 0 OrElse IsText(tokens, first + 1, last - 1)
            End If
            If tokens(first).Kind <> TokenKind.Word OrElse Not tokens(first + 1).IsSymbol("(") OrElse Closing(tokens, first + 1) <> last - 1 Then Return False
            Dim name = tokens(first).Value.ToLowerInvariant()
            If TextFunctions.Contains(name) Then Return True
            Dim args = Arguments(tokens, first + 1)
            If name = "cast" Then
                Dim inside = args(0)
                Dim asAt = inside.FindLastIndex(Function(t) t.IsWord("AS"))
                Return asAt >= 0 AndAlso asAt + 1 < inside.Count AndAlso inside(asAt + 1).IsWord(TextTypes)
            End If
            If name = "ifnull" OrElse name = "coalesce" Then Return args.Any(Function(a) IsText(a, 0, a.Count))
            Return False
        End Function

        ''' <summary>SELECT name = expr, [name] = expr becomes SELECT expr AS "name", in every select list.</summary>
        Private Sub SelectAliases(tokens As List(Of Token), i As Integer)
            If Not tokens(i).IsWord("SELECT") Then Return
            Dim j = i + 1
            If j < tokens.Count AndAlso tokens(j).IsWord("DISTINCT", "ALL") Then j += 1
            Dim listEnd = FindAtDepth(tokens, j, Function(t) t.IsSymbol(";") OrElse t.IsWord(SelectListEnd))
            If listEnd < 0 Then listEnd = FindClose(tokens, j)
            ' The items, last first, so that earlier indexes stay valid.
            Dim starts As New List(Of Integer) From {j}
            Dim k = j
            While k < listEnd
                k = FindAtDepth(tokens, k, Function(t) t.IsSymbol(","), listEnd)
                If k < 0 Then Exit While
                k += 1
                starts.Add(k)
            End While
            For n = starts.Count - 1 To 0 Step -1
                Dim first = starts(n)
                Dim last = If(n + 1 < starts.Count, starts(n + 1) - 2, listEnd - 1)
                If last - first < 2 Then Continue For
                Dim label = tokens(first)
                If (label.Kind <> TokenKind.Word AndAlso label.Kind <> TokenKind.Quoted) OrElse Not tokens(first + 1).IsSymbol("=") Then Continue For
                Dim expression = tokens.GetRange(first + 2, last - first - 1)
                Splice(tokens, first, last, Seq(expression, " AS", {New Token(TokenKind.Quoted, label.Value)}))
            Next
        End Sub

        ' ---------------------------------------------------------------- rules for one kind of statement

        ''' <summary>
        ''' SELECT list INTO t FROM … becomes CREATE TABLE t AS SELECT list FROM …, with identity(int,1,1)
        ''' numbering the rows in the statement's ORDER BY.
        ''' </summary>
        Private Sub SelectInto(tokens As List(Of Token))
            Dim into = FindAtDepth(tokens, 1, Function(t) t.IsWord(SelectListEnd))
            If into < 0 OrElse Not tokens(into).IsWord("INTO") OrElse into + 1 >= tokens.Count Then Return
            Dim orderBy = FindAtDepth(tokens, into, Function(t) t.IsWord("ORDER"))
            Dim order = If(orderBy < 0, "", "ORDER BY " & Render(tokens.GetRange(orderBy + 2, tokens.Count - orderBy - 2)))
            Dim identity = FindAtDepth(tokens, 1, Function(t) t.IsWord("IDENTITY"), into)
            If identity > 0 AndAlso tokens(identity + 1).IsSymbol("(") Then
                ' row_number() counts from 1 in steps of 1, whatever the seed and increment given
                ' to identity. The new column is also an ordinary column, not the identity column
                ' SQL Server's SELECT INTO creates.
                Splice(tokens, identity, Closing(tokens, identity + 1), New List(Of Token) From {New Token(TokenKind.Raw, "row_number() OVER (" & order & ")")})
                into = FindAtDepth(tokens, 1, Function(t) t.IsWord("INTO"))
            End If
            Dim name = tokens(into + 1)
            tokens.RemoveRange(into, 2)
            tokens.RemoveAt(0)
            tokens.InsertRange(0, Seq("CREATE TABLE", {name}, "AS SELECT"))
        End Sub

        ''' <summary>
        ''' UPDATE alias SET … FROM table alias [JOIN other o ON cond] [WHERE w] becomes
        ''' UPDATE table AS alias SET … [FROM other o] WHERE cond AND w; SET columns lose their qualifier.
        ''' </summary>
        Private Sub UpdateFrom(tokens As List(Of Token))
            Dim setAt = FindAtDepth(tokens, 1, Function(t) t.IsWord("SET"))
            If setAt < 0 Then Return
            ' Unqualify SET T1.col = … (SQLite names only the column).
            Dim k = setAt + 1
            Do
                If k + 3 < tokens.Count AndAlso tokens(k + 1).IsSymbol(".") AndAlso tokens(k + 3).IsSymbol("=") Then
                    tokens(k + 2).Spaced = tokens(k).Spaced
                    tokens.RemoveRange(k, 2)
                End If
                k = FindAtDepth(tokens, k, Function(t) t.IsSymbol(",") OrElse t.IsWord("FROM", "WHERE"))
                If k < 0 OrElse Not tokens(k).IsSymbol(",") Then Exit Do
                k += 1
            Loop
            Dim fromAt = FindAtDepth(tokens, setAt, Function(t) t.IsWord("FROM", "WHERE"))
            If fromAt < 0 OrElse Not tokens(fromAt).IsWord("FROM") Then Return
            Dim target = tokens(1).Value
            Dim table = tokens(fromAt + 1)
            Dim pos = fromAt + 2
            If pos < tokens.Count AndAlso tokens(pos).IsWord("AS") Then pos += 1
            Dim label As Token = Nothing
            If pos < tokens.Count AndAlso (tokens(pos).Kind = TokenKind.Quoted OrElse (tokens(pos).Kind = TokenKind.Word AndAlso
                    Not tokens(pos).IsWord("WHERE", "INNER", "LEFT", "JOIN", "CROSS", "ON"))) Then
                label = tokens(pos)
                pos += 1
            End If
            If Not String.Equals(target, table.Value, StringComparison.OrdinalIgnoreCase) AndAlso
               (label Is Nothing OrElse Not String.Equals(target, label.Value, StringComparison.OrdinalIgnoreCase)) Then Return
            Dim whereAt = FindAtDepth(tokens, pos, Function(t) t.IsWord("WHERE"))
            Dim where = If(whereAt < 0, New List(Of Token), tokens.GetRange(whereAt + 1, tokens.Count - whereAt - 1))
            Dim joins = tokens.GetRange(pos, If(whereAt < 0, tokens.Count, whereAt) - pos)
            Dim assignments = tokens.GetRange(setAt, fromAt - setAt)
            Dim result = Seq("UPDATE", {table}, If(label Is Nothing, "", "AS"), If(label Is Nothing, New Token() {}, {label}), assignments)
            Dim conditions As New List(Of List(Of Token))
            If joins.Count > 0 Then
                ' The first joined table becomes UPDATE's FROM; its ON condition moves to WHERE.
                Dim joinAt = joins.FindIndex(Function(t) t.IsWord("JOIN"))
                Dim onAt = If(joinAt < 0, -1, FindAtDepth(joins, joinAt, Function(t) t.IsWord("ON")))
                If onAt < 0 Then Return
                Dim nextJoin = FindAtDepth(joins, onAt, Function(t) t.IsWord("INNER", "LEFT", "CROSS", "JOIN"))
                If nextJoin < 0 Then nextJoin = joins.Count
                ' A LEFT before JOIN is dropped and the ON condition moves to WHERE. So an UPDATE
                ' with a LEFT JOIN changes only matched rows here, while SQL Server also updates
                ' target rows without a match.
                result.AddRange(Seq(" FROM", joins.GetRange(joinAt + 1, onAt - joinAt - 1), joins.GetRange(nextJoin, joins.Count - nextJoin)))
                conditions.Add(joins.GetRange(onAt + 1, nextJoin - onAt - 1))
            End If
            If where.Count > 0 Then conditions.Add(where)
            For n = 0 To conditions.Count - 1
                result.AddRange(Seq(If(n = 0, " WHERE (", " AND ("), conditions(n), ")"))
            Next
            tokens.Clear()
            tokens.AddRange(result)
        End Sub

        ''' <summary>
        ''' The UPDATE in steps that never break a unique key midway: SQLite checks keys row by row, SQL Server
        ''' at the end of the statement (renumbering LineId under the key DocEntry, LineId needs that). The new
        ''' values are computed first, the rows moved out of the way, then set. Nothing when the form is unusual.
        ''' </summary>
        Private Function KeySafeUpdate(tokens As List(Of Token)) As List(Of String)
            Dim setAt = FindAtDepth(tokens, 1, Function(t) t.IsWord("SET"))
            If setAt < 2 Then Return Nothing
            Dim restAt = FindAtDepth(tokens, setAt, Function(t) t.IsWord("FROM", "WHERE"))
            If restAt < 0 Then restAt = tokens.Count
            Dim assignments = Arguments(Seq("(", tokens.GetRange(setAt + 1, restAt - setAt - 1), ")"), 0)
            If assignments.Any(Function(a) a.Count < 3 OrElse Not a(1).IsSymbol("=")) Then Return Nothing
            Dim target = tokens.GetRange(1, setAt - 1)
            Dim table = Render({target(0)})
            Dim rows = " WHERE rowid IN (SELECT standin_rowid FROM temp.standin_update)"
            Dim rest = tokens.GetRange(restAt, tokens.Count - restAt)
            If rest.Count > 0 AndAlso rest(0).IsWord("FROM") Then rest(0) = New Token(TokenKind.Word, "JOIN")
            Dim n = Enumerable.Range(0, assignments.Count)
            Return New List(Of String) From {
                "DROP TABLE IF EXISTS temp.standin_update",
                "CREATE TEMP TABLE standin_update AS SELECT " & Render({target.Last()}) & ".rowid AS standin_rowid, " &
                    String.Join(", ", n.Select(Function(i) Render(assignments(i).Skip(2)) & " AS v" & i)) & " FROM " & Render(target.Concat(rest)),
                "UPDATE " & table & " SET " & String.Join(", ", n.Select(Function(i) Render({assignments(i)(0)}) & " = -1 - rowid")) & rows,
                "UPDATE " & table & " SET " & String.Join(", ", n.Select(Function(i) Render({assignments(i)(0)}) &
                    " = (SELECT v" & i & " FROM temp.standin_update WHERE standin_rowid = " & table & ".rowid)")) & rows,
                "DROP TABLE temp.standin_update"}
        End Function

        ''' <summary>
        ''' Column types of CREATE TABLE and ALTER TABLE ADD: text columns compare case-insensitively, as in
        ''' SAP's databases; (max) is dropped; int IDENTITY(1,1) becomes INTEGER PRIMARY KEY AUTOINCREMENT.
        ''' </summary>
        Private Sub ColumnTypes(tokens As List(Of Token))
            Dim i = 0
            While i < tokens.Count
                Dim t = tokens(i)
                ' [nvarchar](50), as scripts write it, in the type position: right after the column's name.
                If t.Kind = TokenKind.Quoted AndAlso IsTypeName(t, TypeNames) AndAlso i > 0 AndAlso tokens(i - 1).Kind <> TokenKind.Symbol AndAlso
                   (i = 1 OrElse tokens(i - 2).IsSymbol("(") OrElse tokens(i - 2).IsSymbol(",")) Then t.Kind = TokenKind.Word
                If IsTypeName(t, TextTypes) AndAlso i > 0 AndAlso Not tokens(i - 1).IsSymbol("(") AndAlso Not tokens(i - 1).IsSymbol(",") Then
                    Dim after = i + 1
                    If after < tokens.Count AndAlso tokens(after).IsSymbol("(") Then
                        Dim close = Closing(tokens, after)
                        If tokens(after + 1).IsWord("MAX") Then tokens.RemoveRange(after, close - after + 1) Else after = close + 1
                    End If
                    ' SQLite's NOCASE folds only ASCII letters, so 'É' and 'é' differ here but
                    ' match under SQL Server's case-insensitive collations. The declared length is
                    ' not enforced either: an over-long string is stored whole, where SQL Server
                    ' fails with a truncation error.
                    tokens.InsertRange(after, Seq(" COLLATE NOCASE"))
                    i = after + 2
                    Continue While
                End If
                If t.IsWord("IDENTITY") Then
                    Dim last = If(i + 1 < tokens.Count AndAlso tokens(i + 1).IsSymbol("("), Closing(tokens, i + 1), i)
                    ' The seed and increment are ignored, and keys start at 1 and step by 1. With
                    ' IDENTITY(100,10), SQL Server gives 100, 110, …, but this gives 1, 2, ….
                    Splice(tokens, i, last, Seq(" PRIMARY KEY AUTOINCREMENT"))
                    If IsTypeName(tokens(i - 1), "int", "bigint") Then tokens(i - 1) = New Token(TokenKind.Word, "INTEGER")
                ElseIf t.IsWord("CLUSTERED", "NONCLUSTERED") Then
                    tokens.RemoveAt(i)
                    Continue While
                End If
                i += 1
            End While
        End Sub

        Private Function IsTypeName(t As Token, ParamArray names As String()) As Boolean
            Return (t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Quoted) AndAlso names.Contains(t.Value, StringComparer.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
