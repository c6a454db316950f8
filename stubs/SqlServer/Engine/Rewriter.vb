' Stands in for Microsoft SQL Server: rewrites T-SQL expressions and queries into SQLite's dialect
' ([names], dbo., N'..', TOP, ISNULL, GETDATE, + on strings, CAST/CONVERT, #temp ...), and infers
' the SQL Server type of expressions (for result columns and for + between strings).
Imports System.Text

Namespace Engine

    ' A T-SQL variable of the batch (or a parameter of sp_executesql).
    Public Class VarInfo
        Public Type As TypeSpec
        Public Value As Object = DBNull.Value     ' SQLite value
        Public TableName As String                ' table variables: their SQLite temp table
    End Class

    ' What a rewrite needs: the session, its database, the batch's variables.
    Public Class RewriteContext
        Public Session As Session
        Public Vars As New Dictionary(Of String, VarInfo)(StringComparer.OrdinalIgnoreCase)
        Public UsedVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Db As Database
            Get
                Return Session.Db
            End Get
        End Property
    End Class

    ' A result column hint: the alias and the inferred type of one select-list item.
    Public Class SelectItem
        Public [Alias] As String = ""
        Public Type As TypeSpec
        Public IsStar As Boolean
        Public A As Integer, B As Integer          ' expression range
    End Class

    Public Class Rewriter

#Region " Fields "
        Private ReadOnly _ctx As RewriteContext
        Private ReadOnly _t As List(Of Token)
        Private _aliases As Dictionary(Of String, String)

        Private Shared ReadOnly ClauseWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "FROM", "INTO", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION"}

        Private Shared ReadOnly NotOperandWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AND", "OR", "NOT", "WHEN", "THEN", "ELSE", "SELECT", "WHERE", "ON", "IN", "LIKE", "IS", "BETWEEN",
            "RETURN", "SET", "AS", "BY", "CASE", "IF", "WHILE", "HAVING", "VALUES", "EXISTS", "TOP", "DISTINCT",
            "FROM", "JOIN", "PRINT", "ALL", "ANY", "SOME", "UNION", "ESCAPE"}

        Private Shared ReadOnly NotAliasWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "WHERE", "ON", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "GROUP", "ORDER", "UNION",
            "EXCEPT", "INTERSECT", "SET", "WITH", "HAVING", "VALUES", "SELECT", "OPTION", "AS", "OUTPUT", "DEFAULT",
            "END", "FOR", "APPLY", "PIVOT", "UNPIVOT", "WHEN", "THEN", "ELSE", "AND", "OR", "NOT", "INTO", "FROM",
            "NATURAL", "USING", "LIMIT", "BEGIN", "IF", "INSERT", "UPDATE", "DELETE", "EXEC", "EXECUTE", "DECLARE"}

        Private Shared ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "NOLOCK", "READUNCOMMITTED", "UPDLOCK", "HOLDLOCK", "ROWLOCK", "PAGLOCK", "TABLOCK", "TABLOCKX",
            "READPAST", "XLOCK", "INDEX", "NOWAIT", "SERIALIZABLE", "REPEATABLEREAD", "READCOMMITTED", "NOEXPAND",
            "FORCESEEK", "FORCESCAN"}
#End Region

        ' The rewriter works on copies of the tokens: the statement may run many times (WHILE).
        Public Sub New(ByVal ctx As RewriteContext, ByVal toks As IList(Of Token))
            _ctx = ctx
            _t = New List(Of Token)
            For Each t As Token In toks
                Dim c As Token = t.Clone
                c.Text = Lexer.DefaultText(c)
                c.Prefix = "" : c.Suffix = ""
                _t.Add(c)
            Next
        End Sub

        Public ReadOnly Property Tokens As List(Of Token)
            Get
                Return _t
            End Get
        End Property

#Region " Rewrite "
        ' Rewrites all tokens and returns the SQLite text.
        Public Function Run() As String
            Return Run(0, _t.Count)
        End Function

        Public Function Run(ByVal a As Integer, ByVal b As Integer) As String
            Names(a, b)
            SelectLists(a, b)
            BitLiterals(a, b)
            Concats(a, b)
            Functions(a, b)
            Return Lexer.Render(_t, a, b)
        End Function

        ' Pass 1: names. [x] / dbo. / db.dbo. / db.. / #temp / table variables / table hints / COLLATE.
        Private Sub Names(ByVal a As Integer, ByVal b As Integer)
            For i As Integer = a To b - 1
                Dim t As Token = _t(i)
                Select Case t.Kind
                    Case TokKind.Temp
                        t.Text = Lexer.QuoteName(_ctx.Session.TempName(t.Value))
                    Case TokKind.Var
                        Dim v As VarInfo = Nothing
                        If _ctx.Vars.TryGetValue(t.Value, v) AndAlso v.TableName IsNot Nothing Then t.Text = Lexer.QuoteName(v.TableName)
                    Case TokKind.Word, TokKind.Quoted
                        If String.Equals(t.Value, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 2 < b AndAlso _t(i + 1).IsOp(".") AndAlso (i = a OrElse Not _t(i - 1).IsOp(".") OrElse (i >= 2 AndAlso _t(i - 2).IsName)) Then
                            ' dbo.X / db.dbo.X
                            t.Text = "" : _t(i + 1).Text = ""
                            If i - 2 >= a AndAlso _t(i - 1).IsOp(".") AndAlso _t(i - 2).IsName Then _t(i - 1).Text = "" : _t(i - 2).Text = ""
                        ElseIf t.IsName AndAlso i + 3 < b AndAlso _t(i + 1).IsOp(".") AndAlso _t(i + 2).IsOp(".") AndAlso _t(i + 3).IsName Then
                            ' db..X
                            t.Text = "" : _t(i + 1).Text = "" : _t(i + 2).Text = ""
                        ElseIf t.IsWord("WITH") AndAlso i + 1 < b AndAlso _t(i + 1).IsOp("(") AndAlso i + 2 < b AndAlso _t(i + 2).Kind = TokKind.Word AndAlso Hints.Contains(_t(i + 2).Value) Then
                            Dim e As Integer = Lexer.MatchParen(_t, i + 1)
                            If e > 0 Then
                                For k As Integer = i To e
                                    _t(k).Text = ""
                                Next
                            End If
                        ElseIf t.IsWord("COLLATE") AndAlso i + 1 < b Then
                            ' Only _CS or _BIN in the collation name picks BINARY. Everything else
                            ' becomes SQLite NOCASE, which folds only ASCII letters, while SQL
                            ' Server's case-insensitive collations fold all letters and may also
                            ' ignore accents.
                            Dim cs As Boolean = _t(i + 1).Value.ToUpperInvariant.Contains("_CS") OrElse _t(i + 1).Value.ToUpperInvariant.Contains("_BIN")
                            _t(i + 1).Text = If(cs, "BINARY", "NOCASE")
                        ElseIf t.IsWord("OPTION") AndAlso i + 1 < b AndAlso _t(i + 1).IsOp("(") Then
                            Dim e As Integer = Lexer.MatchParen(_t, i + 1)
                            If e > 0 Then
                                For k As Integer = i To e
                                    _t(k).Text = ""
                                Next
                            End If
                        End If
                    Case TokKind.Op
                        ' legacy hint: T (NOLOCK)
                        If t.IsOp("(") AndAlso i > a AndAlso _t(i - 1).IsName AndAlso Not _t(i - 1).IsWord("IN", "VALUES", "EXISTS", "AS", "OVER", "USING") AndAlso i + 2 < b AndAlso _t(i + 1).Kind = TokKind.Word AndAlso Hints.Contains(_t(i + 1).Value) AndAlso _t(i + 2).IsOp(")") Then
                            t.Text = "" : _t(i + 1).Text = "" : _t(i + 2).Text = ""
                        End If
                End Select
            Next
        End Sub

        ' Pass 2: each SELECT's list: "alias = expr" -> "expr AS alias"; TOP n -> LIMIT n.
        Private Sub SelectLists(ByVal a As Integer, ByVal b As Integer)
            For i As Integer = a To b - 1
                If Not _t(i).IsWord("SELECT") Then Continue For
                Dim listStart As Integer, listEnd As Integer
                Dim topA As Integer = -1, topB As Integer = -1
                FindSelectList(i, b, listStart, listEnd, topA, topB)
                For Each it As Integer() In Lexer.SplitTop(_t, listStart, listEnd)
                    Dim x As Integer = it(0), y As Integer = it(1)
                    If y - x >= 3 AndAlso (_t(x).IsName OrElse _t(x).Kind = TokKind.Str) AndAlso _t(x + 1).IsOp("=") Then
                        _t(x).Text = "" : _t(x + 1).Text = ""
                        _t(y - 1).Suffix &= " AS " & Lexer.QuoteName(_t(x).Value)
                    ElseIf y - x >= 2 AndAlso (_t(y - 1).Kind = TokKind.Str OrElse _t(y - 1).IsName) AndAlso _t(y - 2).IsWord("AS") Then
                        _t(y - 1).Text = Lexer.QuoteName(_t(y - 1).Value)
                    ElseIf y - x >= 2 AndAlso (_t(y - 1).Kind = TokKind.Quoted OrElse (_t(y - 1).Kind = TokKind.Word AndAlso Not NotAliasWords.Contains(_t(y - 1).Value))) AndAlso
                           Not _t(y - 2).IsOp(".") AndAlso IsOperandEnd(y - 2) Then
                        _t(y - 1).Text = Lexer.QuoteName(_t(y - 1).Value)
                    End If
                Next
                If topA >= 0 Then
                    ' n: a number or (expression)
                    Dim nText As String
                    Dim percent As Boolean = False
                    Dim k As Integer = topA + 1
                    If _t(k).IsOp("(") Then
                        Dim e As Integer = Lexer.MatchParen(_t, k)
                        Names(k + 1, e)
                        nText = Lexer.Render(_t, k + 1, e)
                    Else
                        nText = _t(k).Text
                    End If
                    ' WITH TIES is erased along with TOP, so only a plain LIMIT n applies here,
                    ' whereas SQL Server also returns the rows tied with the last one in the ORDER
                    ' BY.
                    For q As Integer = topA To topB - 1
                        If _t(q).IsWord("PERCENT") Then percent = True
                        If _t(q).Kind = TokKind.Var Then _ctx.UsedVars.Add(_t(q).Value)
                        _t(q).Text = ""
                    Next
                    ' Only 100 PERCENT runs, and then the TOP is simply removed with no LIMIT. SQL
                    ' Server supports any percentage.
                    If percent Then
                        If nText.Trim = "100" Then Continue For
                        Throw New SqlError(50000, "The SQL Server stand-in cannot run TOP ... PERCENT other than 100 PERCENT.")
                    End If
                    ' the end of this SELECT: its closing paren, a UNION, or the end
                    Dim depth As Integer = 0, scopeEnd As Integer = b
                    For q As Integer = listEnd To b - 1
                        If _t(q).IsOp("(") Then depth += 1
                        If _t(q).IsOp(")") Then
                            depth -= 1
                            If depth < 0 Then scopeEnd = q : Exit For
                        End If
                        If depth = 0 AndAlso (_t(q).IsWord("UNION", "EXCEPT", "INTERSECT") OrElse _t(q).IsOp(";")) Then scopeEnd = q : Exit For
                    Next
                    Dim last As Integer = scopeEnd - 1
                    While last > i AndAlso (_t(last).Prefix & _t(last).Text & _t(last).Suffix).Length = 0
                        last -= 1
                    End While
                    _t(last).Suffix &= " LIMIT " & nText
                End If
            Next
        End Sub

        ' The select list of the SELECT at s: [listStart, listEnd); the TOP clause [topA, topB) if any.
        Public Sub FindSelectList(ByVal s As Integer, ByVal b As Integer, ByRef listStart As Integer, ByRef listEnd As Integer, ByRef topA As Integer, ByRef topB As Integer)
            Dim j As Integer = s + 1
            While j < b AndAlso _t(j).IsWord("DISTINCT", "ALL")
                j += 1
            End While
            If j < b AndAlso _t(j).IsWord("TOP") Then
                topA = j
                j += 1
                If j < b AndAlso _t(j).IsOp("(") Then
                    j = Lexer.MatchParen(_t, j) + 1
                Else
                    j += 1
                End If
                If j < b AndAlso _t(j).IsWord("PERCENT") Then j += 1
                If j + 1 < b AndAlso _t(j).IsWord("WITH") AndAlso _t(j + 1).IsWord("TIES") Then j += 2
                topB = j
            End If
            listStart = j
            Dim depth As Integer = 0, caseDepth As Integer = 0
            listEnd = b
            For q As Integer = j To b - 1
                Dim t As Token = _t(q)
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then
                    depth -= 1
                    If depth < 0 Then listEnd = q : Exit For
                End If
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1 : Continue For
                If depth = 0 AndAlso caseDepth = 0 AndAlso ((t.Kind = TokKind.Word AndAlso ClauseWords.Contains(t.Value)) OrElse t.IsOp(";")) Then listEnd = q : Exit For
            Next
        End Sub

        ' The items of the SELECT at s, with aliases and inferred types.
        Public Function SelectItems(ByVal s As Integer, ByVal b As Integer) As List(Of SelectItem)
            Dim listStart As Integer, listEnd As Integer, topA As Integer = -1, topB As Integer = -1
            FindSelectList(s, b, listStart, listEnd, topA, topB)
            Dim items As New List(Of SelectItem)
            For Each it As Integer() In Lexer.SplitTop(_t, listStart, listEnd)
                Dim x As Integer = it(0), y As Integer = it(1)
                Dim si As New SelectItem With {.A = x, .B = y}
                If y - x = 1 AndAlso _t(x).IsOp("*") Then
                    si.IsStar = True
                ElseIf y - x >= 3 AndAlso _t(y - 1).IsOp("*") AndAlso _t(y - 2).IsOp(".") Then
                    si.IsStar = True
                ElseIf y - x >= 3 AndAlso (_t(x).IsName OrElse _t(x).Kind = TokKind.Str) AndAlso _t(x + 1).IsOp("=") Then
                    si.Alias = _t(x).Value : si.A = x + 2
                ElseIf y - x >= 3 AndAlso _t(y - 2).IsWord("AS") Then
                    si.Alias = _t(y - 1).Value : si.B = y - 2
                ElseIf y - x >= 2 AndAlso (_t(y - 1).Kind = TokKind.Quoted OrElse (_t(y - 1).Kind = TokKind.Word AndAlso Not NotAliasWords.Contains(_t(y - 1).Value))) AndAlso
                       Not _t(y - 2).IsOp(".") AndAlso IsOperandEnd(y - 2) Then
                    si.Alias = _t(y - 1).Value : si.B = y - 1
                Else
                    ' a column keeps its name
                    If _t(y - 1).IsName AndAlso (y - x = 1 OrElse _t(y - 2).IsOp(".")) Then si.Alias = _t(y - 1).Value
                End If
                If Not si.IsStar Then
                    Try
                        si.Type = InferType(si.A, si.B)
                    Catch ex As Exception
                        si.Type = Nothing
                    End Try
                End If
                items.Add(si)
            Next
            Return items
        End Function

        ' The column types of the tables that a * or alias.* item stands for.
        Public Function StarTypes(ByVal it As SelectItem) As Dictionary(Of String, TypeSpec)
            Dim result As New Dictionary(Of String, TypeSpec)(StringComparer.OrdinalIgnoreCase)
            Dim tables As New List(Of String)
            If it.B - it.A >= 3 Then
                Dim table As String = Nothing
                If Aliases.TryGetValue(_t(it.B - 3).Value, table) Then tables.Add(table)
            Else
                tables.AddRange(Aliases.Values.Distinct(StringComparer.OrdinalIgnoreCase))
            End If
            For Each tb As String In tables
                For Each kv As KeyValuePair(Of String, TypeSpec) In _ctx.Db.TableColumns(tb)
                    If kv.Value IsNot Nothing AndAlso Not result.ContainsKey(kv.Key) Then result(kv.Key) = kv.Value
                Next
            Next
            Return result
        End Function

        ' Pass 2b: 'True' / 'False' compared with (or set into) a bit column, or ISNULL's fallback for one, become 1 / 0, as SQL Server converts them.
        Private Sub BitLiterals(ByVal a As Integer, ByVal b As Integer)
            For i As Integer = a To b - 1
                Dim t As Token = _t(i)
                ' SQL Server converts 'true' and 'false' whenever it implicitly converts to bit.
                ' Here they become 1 or 0 only next to =, <> or !=, or as the last argument of
                ' ISNULL or COALESCE, and only when the other side infers as bit. For example,
                ' bitcol IN ('true') keeps the text.
                If t.Kind <> TokKind.Str OrElse Not (String.Equals(t.Value, "true", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t.Value, "false", StringComparison.OrdinalIgnoreCase)) Then Continue For
                Dim other As TypeSpec = Nothing
                Try
                    If i - 2 >= a AndAlso IsCompare(_t(i - 1)) Then
                        Dim s As Integer = TermStart(i - 2, a)
                        If s >= 0 Then other = InferType(s, i - 1)
                    End If
                    If other Is Nothing AndAlso i + 2 < b AndAlso IsCompare(_t(i + 1)) Then
                        Dim e As Integer = TermEnd(i + 2, b)
                        If e > i + 2 Then other = InferType(i + 2, e)
                    End If
                    If other Is Nothing AndAlso i - 1 >= a AndAlso i + 1 < b AndAlso _t(i - 1).IsOp(",") AndAlso _t(i + 1).IsOp(")") Then
                        Dim open As Integer = Lexer.MatchParenBack(_t, i + 1)
                        If open > a AndAlso _t(open - 1).IsWord("ISNULL", "COALESCE") Then other = InferType(open + 1, Lexer.SplitTop(_t, open + 1, i + 1)(0)(1))
                    End If
                Catch ex As Exception
                End Try
                If other IsNot Nothing AndAlso other.Name = "bit" Then t.Text = If(String.Equals(t.Value, "true", StringComparison.OrdinalIgnoreCase), "1", "0")
            Next
        End Sub

        Private Shared Function IsCompare(ByVal t As Token) As Boolean
            Return t.IsOp("=") OrElse t.IsOp("<>") OrElse t.IsOp("!=")
        End Function

        ' Pass 3: "+" joining strings becomes "||" (closing parens go before an " AS alias" / LIMIT that pass 2 put on the last operand).
        Private Sub Concats(ByVal a As Integer, ByVal b As Integer)
            For i As Integer = a + 1 To b - 2
                Dim t As Token = _t(i)
                If Not (t.IsOp("+") OrElse t.IsOp("+=")) OrElse Not IsOperandEnd(i - 1) Then Continue For
                Dim ls As Integer = ChainStart(i - 1, a)
                Dim re As Integer = TermEnd(i + 1, b)
                If ls < 0 OrElse re <= i + 1 Then Continue For
                Dim lt As TypeSpec = Nothing, rt As TypeSpec = Nothing
                Try
                    lt = InferType(ls, i)
                    rt = InferType(i + 1, re)
                Catch ex As Exception
                End Try
                ' SQL Server joins strings only when neither side is a number or a date (those win the type precedence)
                Dim lChar As Boolean = lt IsNot Nothing AndAlso lt.IsChar, rChar As Boolean = rt IsNot Nothing AndAlso rt.IsChar
                If (lChar AndAlso (rt Is Nothing OrElse rChar)) OrElse (rChar AndAlso lt Is Nothing) Then
                    If t.IsOp("+=") Then
                        t.Text = "= " & _t(i - 1).Text & " ||"
                        _t(i + 1).Prefix = "(" & _t(i + 1).Prefix
                        _t(re - 1).Suffix = ")" & _t(re - 1).Suffix
                    Else
                        t.Text = "||"
                        _t(ls).Prefix = "(" & _t(ls).Prefix
                        _t(i - 1).Suffix &= ")"
                        _t(i + 1).Prefix = "(" & _t(i + 1).Prefix
                        _t(re - 1).Suffix = ")" & _t(re - 1).Suffix
                    End If
                ElseIf t.IsOp("+=") Then
                    t.Text = "= " & _t(i - 1).Text & " +"
                End If
            Next
        End Sub

        ' Pass 4: functions and @@variables.
        Private Sub Functions(ByVal a As Integer, ByVal b As Integer)
            For i As Integer = a To b - 1
                Dim t As Token = _t(i)
                If t.Kind = TokKind.SysVar Then
                    t.Text = SysVar(t.Value)
                    Continue For
                End If
                If t.Kind = TokKind.Var Then
                    Dim v As VarInfo = Nothing
                    If Not _ctx.Vars.TryGetValue(t.Value, v) Then Throw New SqlError(137, "Must declare the scalar variable """ & t.Value & """.", 15)
                    If v.TableName Is Nothing Then _ctx.UsedVars.Add(t.Value)
                    Continue For
                End If
                If t.Kind <> TokKind.Word Then Continue For
                Dim isCall As Boolean = i + 1 < b AndAlso _t(i + 1).IsOp("(")
                If Not isCall Then
                    If t.IsWord("CURRENT_TIMESTAMP") Then t.Text = "tsql_getdate()"
                    Continue For
                End If
                Dim close As Integer = Lexer.MatchParen(_t, i + 1)
                If close < 0 Then Continue For
                Select Case t.Up
                    Case "ISNULL" : t.Text = "ifnull"
                    Case "LEN" : t.Text = "tsql_len"
                    Case "DATALENGTH" : t.Text = "tsql_datalength"
                    Case "CHARINDEX" : t.Text = "tsql_charindex"
                    Case "SUBSTRING" : t.Text = "tsql_substring"
                    Case "LEFT" : t.Text = "tsql_left"
                    Case "RIGHT" : t.Text = "tsql_right"
                    Case "STR" : t.Text = "tsql_str"
                    Case "ROUND" : t.Text = "tsql_round"
                    Case "FLOOR" : t.Text = "tsql_floor"
                    Case "CEILING" : t.Text = "tsql_ceiling"
                    Case "POWER" : t.Text = "tsql_power"
                    Case "REPLICATE" : t.Text = "tsql_replicate"
                    Case "SPACE" : t.Text = "tsql_space"
                    Case "ISNUMERIC" : t.Text = "tsql_isnumeric"
                    Case "COUNT_BIG" : t.Text = "count"
                    ' SYSDATETIME and SYSUTCDATETIME share GETDATE's functions here, and
                    ' FunctionType types them datetime, while SQL Server returns datetime2(7) with
                    ' finer precision.
                    Case "GETDATE", "SYSDATETIME" : t.Text = "tsql_getdate"
                    Case "GETUTCDATE", "SYSUTCDATETIME" : t.Text = "tsql_getutcdate"
                    Case "NEWID" : t.Text = "tsql_newid"
                    Case "DATEDIFF", "DATEADD", "DATEPART", "DATENAME"
                        t.Text = "tsql_" & t.Value.ToLowerInvariant
                        If _t(i + 2).IsName Then _t(i + 2).Text = Lexer.QuoteString(_t(i + 2).Value)
                    Case "YEAR", "MONTH", "DAY"
                        t.Text = "tsql_datepart"
                        _t(i + 1).Text = "( " & Lexer.QuoteString(t.Value.ToLowerInvariant) & " ,"
                    Case "CAST", "TRY_CAST"
                        t.Text = If(t.Up = "CAST", "tsql_cast", "tsql_trycast")
                        Dim asAt As Integer = -1, depth As Integer = 0
                        For k As Integer = i + 2 To close - 1
                            If _t(k).IsOp("(") Then depth += 1
                            If _t(k).IsOp(")") Then depth -= 1
                            If depth = 0 AndAlso _t(k).IsWord("AS") Then asAt = k
                        Next
                        If asAt < 0 Then Throw New SqlError(102, "Incorrect syntax near 'CAST'.", 15)
                        _t(asAt).Text = ","
                        Dim typeStr As String = TypeText(asAt + 1, close)
                        For k As Integer = asAt + 1 To close - 1
                            _t(k).Text = ""
                        Next
                        _t(asAt + 1).Text = Lexer.QuoteString(typeStr)
                    Case "CONVERT", "TRY_CONVERT"
                        t.Text = "tsql_convert"
                        Dim parts As List(Of Integer()) = Lexer.SplitTop(_t, i + 2, close)
                        If parts.Count < 2 Then Throw New SqlError(102, "Incorrect syntax near 'CONVERT'.", 15)
                        Dim typeStr As String = TypeText(parts(0)(0), parts(0)(1))
                        For k As Integer = parts(0)(0) To parts(0)(1) - 1
                            _t(k).Text = ""
                        Next
                        _t(parts(0)(0)).Text = Lexer.QuoteString(typeStr)
                    Case "SCOPE_IDENTITY", "IDENT_CURRENT", "OBJECT_ID", "DB_NAME", "DB_ID", "SUSER_SNAME", "SUSER_NAME",
                         "USER_NAME", "HOST_NAME", "APP_NAME", "ERROR_MESSAGE", "ERROR_NUMBER"
                        t.Text = CallValue(t.Up, i + 2, close)
                        For k As Integer = i + 1 To close
                            _t(k).Text = ""
                        Next
                End Select
            Next
        End Sub

        Private Function SysVar(ByVal name As String) As String
            Dim s As Session = _ctx.Session
            Select Case name.ToUpperInvariant
                Case "@@IDENTITY" : Return Literal(s.LastIdentity)
                Case "@@ROWCOUNT" : Return s.LastRowCount.ToString(Inv)
                Case "@@TRANCOUNT" : Return s.TranCount.ToString(Inv)
                Case "@@ERROR" : Return s.LastError.ToString(Inv)
                Case "@@SPID" : Return s.Id.ToString(Inv)
                Case "@@VERSION" : Return Lexer.QuoteString("Microsoft SQL Server 2019 (SQL Server stand-in over SQLite)")
                ' @@SERVERNAME, @@LANGUAGE and @@DATEFIRST are constants here, whereas SQL Server
                ' reflects the actual server and the session's SET LANGUAGE and SET DATEFIRST.
                Case "@@SERVERNAME" : Return "'SQLSTANDIN'"
                Case "@@LANGUAGE" : Return "'us_english'"
                Case "@@DATEFIRST" : Return "7"
                ' @@FETCH_STATUS is always -1 here, so a loop testing it for 0 never runs. SQL
                ' Server gives 0 after a successful FETCH.
                Case "@@FETCH_STATUS" : Return "-1"
            End Select
            Throw New SqlError(50000, "The SQL Server stand-in does not know the variable " & name & ".")
        End Function

        Public Shared Function Literal(ByVal v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
            If TypeOf v Is String Then Return Lexer.QuoteString(CStr(v))
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
            If TypeOf v Is Byte() Then Return "X'" & BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "") & "'"
            Return System.Convert.ToString(v, Inv)
        End Function

        ' The value of a function that the server knows without SQLite (SCOPE_IDENTITY, OBJECT_ID ...).
        Private Function CallValue(ByVal fname As String, ByVal a As Integer, ByVal b As Integer) As String
            Dim s As Session = _ctx.Session
            Dim args As New List(Of Object)
            For Each p As Integer() In Lexer.SplitTop(_t, a, b)
                If p(1) > p(0) Then args.Add(ArgValue(p(0), p(1)))
            Next
            Select Case fname
                Case "SCOPE_IDENTITY" : Return Literal(s.LastIdentity)
                Case "IDENT_CURRENT"
                    If args.Count = 0 Then Return "NULL"
                    Return "(SELECT seq FROM sqlite_sequence WHERE name = " & Lexer.QuoteString(StripSchema(AsText(args(0)))) & " COLLATE NOCASE)"
                Case "OBJECT_ID"
                    If args.Count = 0 OrElse TypeOf args(0) Is DBNull Then Return "NULL"
                    Return Literal(Catalog.ObjectId(_ctx, AsText(args(0)), If(args.Count > 1 AndAlso TypeOf args(1) IsNot DBNull, AsText(args(1)), Nothing)))
                ' DB_NAME ignores any argument and always names the session's database, whereas
                ' SQL Server's DB_NAME(id) names the database with that id.
                Case "DB_NAME" : Return Lexer.QuoteString(_ctx.Db.Name)
                ' DB_ID answers 1 for every existing database, while SQL Server gives each
                ' database its own id.
                Case "DB_ID"
                    If args.Count = 0 Then Return "1"
                    Return If(Database.Exists(AsText(args(0))), "1", "NULL")
                Case "SUSER_SNAME", "SUSER_NAME" : Return Lexer.QuoteString(s.UserName)
                ' USER_NAME is always dbo here and ignores any id argument, while SQL Server
                ' returns the current database user or the user with that id.
                Case "USER_NAME" : Return "'dbo'"
                Case "HOST_NAME" : Return Lexer.QuoteString(Environment.MachineName)
                ' APP_NAME is always empty here, whereas SQL Server returns the application name
                ' the client sent at login.
                Case "APP_NAME" : Return "''"
                Case "ERROR_MESSAGE"
                    Dim v As VarInfo = Nothing
                    If _ctx.Vars.TryGetValue("@@error_message", v) Then Return Literal(v.Value)
                    Return "NULL"
                ' ERROR_NUMBER returns the session's last error anywhere here, whereas SQL Server
                ' returns NULL outside a CATCH block.
                Case "ERROR_NUMBER"
                    Return s.LastError.ToString(Inv)
            End Select
            Return "NULL"
        End Function

        ' A constant argument: literal or variable.
        Private Function ArgValue(ByVal a As Integer, ByVal b As Integer) As Object
            If b - a = 1 Then
                Dim t As Token = _t(a)
                Select Case t.Kind
                    Case TokKind.Str : Return t.Value
                    Case TokKind.Num : Return t.Value
                    Case TokKind.Var
                        Dim v As VarInfo = Nothing
                        If _ctx.Vars.TryGetValue(t.Value, v) Then Return v.Value
                        Throw New SqlError(137, "Must declare the scalar variable """ & t.Value & """.", 15)
                    Case TokKind.Word, TokKind.Quoted
                        Return t.Value
                End Select
            End If
            ' SQL Server accepts any expression as an argument to these functions. Here only a
            ' single literal, variable or name is taken, and anything else raises error 50000.
            Throw New SqlError(50000, "The SQL Server stand-in takes only literals or variables here: " & Lexer.Render(_t, a, b))
        End Function

        Public Shared Function StripSchema(ByVal name As String) As String
            Dim s As String = name.Trim
            Dim parts As New List(Of String)
            For Each p As String In s.Split("."c)
                parts.Add(p.Trim.Trim("["c, "]"c, """"c))
            Next
            Return parts(parts.Count - 1)
        End Function

        ' A type written in tokens [a, b): NVARCHAR ( 50 ) -> "nvarchar(50)".
        Public Function TypeText(ByVal a As Integer, ByVal b As Integer) As String
            Dim sb As New StringBuilder
            For k As Integer = a To b - 1
                sb.Append(_t(k).Value)
                If _t(k).IsName AndAlso k + 1 < b AndAlso _t(k + 1).IsName Then sb.Append(" ")
            Next
            Return sb.ToString.ToLowerInvariant
        End Function
#End Region

#Region " Operands "
        Private Function IsOperandEnd(ByVal i As Integer) As Boolean
            If i < 0 Then Return False
            Dim t As Token = _t(i)
            Select Case t.Kind
                Case TokKind.Num, TokKind.Str, TokKind.Var, TokKind.SysVar, TokKind.Quoted, TokKind.Temp
                    Return True
                Case TokKind.Op
                    Return t.IsOp(")") OrElse t.IsOp("*") AndAlso i > 0 AndAlso _t(i - 1).IsOp(".")
                Case TokKind.Word
                    Return t.IsWord("END", "NULL") OrElse Not NotOperandWords.Contains(t.Value)
            End Select
            Return False
        End Function

        ' Start of the primary that ends at i (or -1).
        Private Function PrimaryStart(ByVal i As Integer, ByVal a As Integer) As Integer
            If i < a Then Return -1
            Dim t As Token = _t(i)
            Dim s As Integer
            If t.IsOp(")") Then
                s = Lexer.MatchParenBack(_t, i)
                If s < a Then Return -1
                If s - 1 >= a AndAlso _t(s - 1).IsWord("OVER") Then
                    ' f(...) OVER (...)
                    s = PrimaryStart(s - 2, a)
                    If s < 0 Then Return -1
                ElseIf s - 1 >= a AndAlso _t(s - 1).Kind = TokKind.Word AndAlso Not NotOperandWords.Contains(_t(s - 1).Value) Then
                    s -= 1
                End If
            ElseIf t.IsWord("END") Then
                Dim depth As Integer = 0
                s = -1
                For k As Integer = i To a Step -1
                    If _t(k).IsWord("END") Then depth += 1
                    If _t(k).IsWord("CASE") Then
                        depth -= 1
                        If depth = 0 Then s = k : Exit For
                    End If
                Next
                If s < 0 Then Return -1
            ElseIf t.IsName OrElse t.IsOp("*") Then
                s = i
                While s - 2 >= a AndAlso _t(s - 1).IsOp(".") AndAlso _t(s - 2).IsName
                    s -= 2
                End While
            ElseIf t.Kind = TokKind.Num OrElse t.Kind = TokKind.Str OrElse t.Kind = TokKind.Var OrElse t.Kind = TokKind.SysVar OrElse t.Kind = TokKind.Temp Then
                s = i
            Else
                Return -1
            End If
            ' unary sign
            If s - 1 >= a AndAlso (_t(s - 1).IsOp("-") OrElse _t(s - 1).IsOp("+") OrElse _t(s - 1).IsOp("~")) AndAlso Not IsOperandEnd(s - 2) Then s -= 1
            Return s
        End Function

        ' Start of the term (primaries joined by * / %) that ends at i.
        Private Function TermStart(ByVal i As Integer, ByVal a As Integer) As Integer
            Dim s As Integer = PrimaryStart(i, a)
            While s > a AndAlso s - 1 >= a AndAlso (_t(s - 1).IsOp("*") OrElse _t(s - 1).IsOp("/") OrElse _t(s - 1).IsOp("%"))
                Dim p As Integer = PrimaryStart(s - 2, a)
                If p < 0 Then Exit While
                s = p
            End While
            Return s
        End Function

        ' Start of the additive chain (terms joined by + and -) that ends at i.
        Private Function ChainStart(ByVal i As Integer, ByVal a As Integer) As Integer
            Dim s As Integer = TermStart(i, a)
            If s < 0 Then Return -1
            While s - 2 >= a AndAlso (_t(s - 1).IsOp("+") OrElse _t(s - 1).IsOp("-")) AndAlso IsOperandEnd(s - 2)
                Dim p As Integer = TermStart(s - 2, a)
                If p < 0 Then Exit While
                s = p
            End While
            Return s
        End Function

        ' End (exclusive) of the primary that starts at i.
        Private Function PrimaryEnd(ByVal i As Integer, ByVal b As Integer) As Integer
            If i >= b Then Return -1
            Dim t As Token = _t(i)
            If t.IsOp("-") OrElse t.IsOp("+") OrElse t.IsOp("~") Then Return PrimaryEnd(i + 1, b)
            If t.IsOp("(") Then
                Dim e As Integer = Lexer.MatchParen(_t, i)
                Return If(e < 0 OrElse e >= b, -1, e + 1)
            End If
            If t.IsWord("CASE") Then
                Dim depth As Integer = 0
                For k As Integer = i To b - 1
                    If _t(k).IsWord("CASE") Then depth += 1
                    If _t(k).IsWord("END") Then
                        depth -= 1
                        If depth = 0 Then Return k + 1
                    End If
                Next
                Return -1
            End If
            If t.IsName AndAlso i + 1 < b AndAlso _t(i + 1).IsOp("(") Then
                Dim e As Integer = Lexer.MatchParen(_t, i + 1)
                If e < 0 OrElse e >= b Then Return -1
                If e + 2 < b AndAlso _t(e + 1).IsWord("OVER") AndAlso _t(e + 2).IsOp("(") Then e = Lexer.MatchParen(_t, e + 2)
                Return e + 1
            End If
            If t.IsName Then
                Dim e As Integer = i + 1
                While e + 1 < b AndAlso _t(e).IsOp(".") AndAlso (_t(e + 1).IsName OrElse _t(e + 1).IsOp("*"))
                    e += 2
                End While
                Return e
            End If
            Select Case t.Kind
                Case TokKind.Num, TokKind.Str, TokKind.Var, TokKind.SysVar, TokKind.Temp
                    Return i + 1
            End Select
            Return -1
        End Function

        Private Function TermEnd(ByVal i As Integer, ByVal b As Integer) As Integer
            Dim e As Integer = PrimaryEnd(i, b)
            While e > 0 AndAlso e + 1 < b AndAlso (_t(e).IsOp("*") OrElse _t(e).IsOp("/") OrElse _t(e).IsOp("%"))
                Dim n As Integer = PrimaryEnd(e + 1, b)
                If n < 0 Then Exit While
                e = n
            End While
            Return e
        End Function
#End Region

#Region " Types "
        ' table aliases of the statement: alias -> table (SQLite name)
        Private ReadOnly Property Aliases As Dictionary(Of String, String)
            Get
                If _aliases Is Nothing Then
                    _aliases = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To _t.Count - 1
                        If Not _t(i).IsWord("FROM", "JOIN", "UPDATE", "INTO") AndAlso Not (_t(i).IsOp(",") AndAlso InFromList(i)) Then Continue For
                        Dim j As Integer = i + 1
                        If j >= _t.Count Then Exit For
                        Dim table As String = Nothing
                        If _t(j).Kind = TokKind.Temp Then
                            table = _ctx.Session.TempName(_t(j).Value)
                        ElseIf _t(j).Kind = TokKind.Var Then
                            Dim v As VarInfo = Nothing
                            If _ctx.Vars.TryGetValue(_t(j).Value, v) Then table = v.TableName
                        ElseIf _t(j).IsName AndAlso Not NotAliasWords.Contains(_t(j).Value) Then
                            table = _t(j).Value
                            While j + 2 < _t.Count AndAlso _t(j + 1).IsOp(".") AndAlso (_t(j + 2).IsName OrElse _t(j + 2).IsOp("."))
                                j += 2
                                If _t(j).IsName Then table = _t(j).Value
                            End While
                        End If
                        If table Is Nothing Then Continue For
                        _aliases(table) = table
                        Dim k As Integer = j + 1
                        If k < _t.Count AndAlso _t(k).IsWord("AS") Then k += 1
                        If k < _t.Count AndAlso _t(k).IsName AndAlso Not NotAliasWords.Contains(_t(k).Value) AndAlso Not (k + 1 < _t.Count AndAlso _t(k + 1).IsOp("(")) Then
                            _aliases(_t(k).Value) = table
                        End If
                    Next
                End If
                Return _aliases
            End Get
        End Property

        Private Function InFromList(ByVal i As Integer) As Boolean
            ' a comma at the level of a FROM clause
            Dim depth As Integer = 0
            For k As Integer = i - 1 To 0 Step -1
                If _t(k).IsOp(")") Then depth += 1
                If _t(k).IsOp("(") Then
                    depth -= 1
                    If depth < 0 Then Return False
                End If
                If depth = 0 Then
                    If _t(k).IsWord("FROM") Then Return True
                    If _t(k).IsWord("SELECT", "WHERE", "SET", "ON", "GROUP", "ORDER", "VALUES", "HAVING") Then Return False
                End If
            Next
            Return False
        End Function

        Private Function LookupColumn(ByVal qualifier As String, ByVal column As String) As TypeSpec
            Dim db As Database = _ctx.Db
            Dim table As String = Nothing
            If qualifier IsNot Nothing Then
                If Not Aliases.TryGetValue(qualifier, table) Then table = qualifier
                Dim t As TypeSpec = db.ColumnType(table, column)
                If t IsNot Nothing Then Return t
            End If
            For Each tb As String In Aliases.Values
                Dim t As TypeSpec = db.ColumnType(tb, column)
                If t IsNot Nothing Then Return t
            Next
            Return db.AnyColumnType(column)
        End Function

        ' The SQL Server type of the expression in tokens [a, b), or Nothing when unknown.
        Public Function InferType(ByVal a As Integer, ByVal b As Integer) As TypeSpec
            While b - a >= 2 AndAlso _t(a).IsOp("(") AndAlso Lexer.MatchParen(_t, a) = b - 1
                a += 1 : b -= 1
            End While
            If b <= a Then Return Nothing
            ' scalar subquery: its first item
            If _t(a).IsWord("SELECT") Then
                Dim items As List(Of SelectItem) = SelectItems(a, b)
                If items.Count > 0 Then Return items(0).Type
                Return Nothing
            End If
            ' top-level operators
            Dim ops As New List(Of Integer)
            Dim depth As Integer = 0, caseDepth As Integer = 0
            For k As Integer = a To b - 1
                Dim t As Token = _t(k)
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
                If depth = 0 AndAlso caseDepth = 0 AndAlso k > a AndAlso (t.IsOp("+") OrElse t.IsOp("-") OrElse t.IsOp("*") OrElse t.IsOp("/") OrElse t.IsOp("%") OrElse t.IsOp("||")) AndAlso IsOperandEnd(k - 1) Then ops.Add(k)
                If depth = 0 AndAlso caseDepth = 0 AndAlso (t.IsOp("=") OrElse t.IsOp("<") OrElse t.IsOp(">") OrElse t.IsWord("AND", "OR", "LIKE", "IN", "BETWEEN", "IS")) Then Return New TypeSpec("bit")
            Next
            If ops.Count > 0 Then
                Dim result As TypeSpec = Nothing
                Dim s As Integer = a
                Dim hasPlus As Boolean = False, hasChar As Boolean = False
                ops.Add(b)
                For Each o As Integer In ops
                    If o < b AndAlso (_t(o).IsOp("+") OrElse _t(o).IsOp("||")) Then hasPlus = True
                    Dim ot As TypeSpec = InferType(s, o)
                    If ot IsNot Nothing AndAlso ot.IsChar Then
                        hasChar = True
                    Else
                        result = Wider(result, ot)
                    End If
                    s = o + 1
                Next
                ' Concatenation is typed nvarchar(4000) here whatever the operand lengths, whereas
                ' SQL Server adds the lengths, so 'ab' + 'cde' has length 5 there.
                If hasChar AndAlso hasPlus AndAlso result Is Nothing Then Return New TypeSpec("nvarchar", 4000)
                Return result
            End If
            Dim f As Token = _t(a)
            If (f.IsOp("-") OrElse f.IsOp("+")) AndAlso b - a > 1 Then Return InferType(a + 1, b)
            ' A CASE takes the type of its first THEN or ELSE branch whose type is known, while
            ' SQL Server uses the branch type of highest precedence. For example, CASE WHEN c THEN
            ' 1 ELSE 2.5 END is int here but numeric in SQL Server.
            If f.IsWord("CASE") AndAlso _t(b - 1).IsWord("END") Then
                depth = 0 : caseDepth = 0
                Dim thenAt As Integer = -1
                For k As Integer = a + 1 To b - 2
                    If _t(k).IsOp("(") Then depth += 1
                    If _t(k).IsOp(")") Then depth -= 1
                    If _t(k).IsWord("CASE") Then caseDepth += 1
                    If _t(k).IsWord("END") Then caseDepth -= 1
                    If depth = 0 AndAlso caseDepth = 0 AndAlso (_t(k).IsWord("THEN") OrElse _t(k).IsWord("ELSE")) Then
                        Dim e As Integer = k + 1
                        Dim d2 As Integer = 0, c2 As Integer = 0
                        While e < b - 1
                            If _t(e).IsOp("(") Then d2 += 1
                            If _t(e).IsOp(")") Then d2 -= 1
                            If _t(e).IsWord("CASE") Then c2 += 1
                            If _t(e).IsWord("END") Then c2 -= 1
                            If d2 = 0 AndAlso c2 = 0 AndAlso _t(e).IsWord("WHEN", "ELSE") Then Exit While
                            e += 1
                        End While
                        Dim bt As TypeSpec = InferType(k + 1, e)
                        If bt IsNot Nothing Then Return bt
                    End If
                Next
                Return Nothing
            End If
            If b - a = 1 Then
                Select Case f.Kind
                    ' With the N prefix gone after lexing, every string literal is typed nvarchar
                    ' here. SQL Server types a plain literal as varchar and only N'...' as
                    ' nvarchar. For example, 'abc' gives nvarchar(3) here.
                    Case TokKind.Str : Return New TypeSpec("nvarchar", Math.Max(1, f.Value.Length))
                    Case TokKind.Num
                        ' A binary constant is typed varbinary(8000) here, while SQL Server types
                        ' it by its own length, so 0x0102 is varbinary(2) there.
                        If f.Value.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return New TypeSpec("varbinary", 8000)
                        If f.Value.Contains("e") OrElse f.Value.Contains("E") Then Return New TypeSpec("float")
                        If f.Value.Contains(".") Then
                            Dim sc As Integer = f.Value.Length - f.Value.IndexOf("."c) - 1
                            Return New TypeSpec("numeric", Math.Max(f.Value.Length - 1, sc + 1), sc)
                        End If
                        Dim l As Long
                        If Long.TryParse(f.Value, l) AndAlso (l > Integer.MaxValue) Then Return New TypeSpec("numeric", f.Value.Length, 0)
                        Return New TypeSpec("int")
                    Case TokKind.Var
                        Dim v As VarInfo = Nothing
                        If _ctx.Vars.TryGetValue(f.Value, v) Then Return v.Type
                        Return Nothing
                    Case TokKind.SysVar
                        Select Case f.Value.ToUpperInvariant
                            Case "@@IDENTITY" : Return New TypeSpec("numeric", 38, 0)
                            Case "@@VERSION", "@@SERVERNAME", "@@LANGUAGE" : Return New TypeSpec("nvarchar", 128)
                        End Select
                        Return New TypeSpec("int")
                    Case TokKind.Word
                        If f.IsWord("NULL") Then Return Nothing
                        If f.IsWord("CURRENT_TIMESTAMP") Then Return New TypeSpec("datetime")
                        Return LookupColumn(Nothing, f.Value)
                    Case TokKind.Quoted
                        Return LookupColumn(Nothing, f.Value)
                End Select
                Return Nothing
            End If
            ' qualified column: q.col / db.q.col
            Dim allNames As Boolean = True
            For k As Integer = a To b - 1
                If Not (If((k - a) Mod 2 = 0, _t(k).IsName, _t(k).IsOp("."))) Then allNames = False : Exit For
            Next
            If allNames AndAlso (b - a) Mod 2 = 1 Then Return LookupColumn(_t(b - 3).Value, _t(b - 1).Value)
            ' function call
            If f.Kind = TokKind.Word AndAlso _t(a + 1).IsOp("(") Then
                Dim close As Integer = Lexer.MatchParen(_t, a + 1)
                If close = b - 1 OrElse (close + 1 < b AndAlso _t(close + 1).IsWord("OVER")) Then Return FunctionType(f.Up, a + 2, close)
            End If
            Return Nothing
        End Function

        Private Function FunctionType(ByVal name As String, ByVal a As Integer, ByVal b As Integer) As TypeSpec
            Dim args As List(Of Integer()) = Lexer.SplitTop(_t, a, b)
            Dim arg0 As TypeSpec = Nothing
            If args.Count > 0 AndAlso args(0)(1) > args(0)(0) Then
                Dim s As Integer = args(0)(0)
                If _t(s).IsWord("DISTINCT", "ALL") Then s += 1
                If Not (name = "CAST" OrElse name = "TRY_CAST" OrElse name = "CONVERT" OrElse name = "TRY_CONVERT") Then arg0 = InferType(s, args(0)(1))
            End If
            Select Case name
                Case "CAST", "TRY_CAST"
                    Dim depth As Integer = 0
                    For k As Integer = a To b - 1
                        If _t(k).IsOp("(") Then depth += 1
                        If _t(k).IsOp(")") Then depth -= 1
                        If depth = 0 AndAlso _t(k).IsWord("AS") Then Return TypeSpec.Parse(TypeText(k + 1, b))
                    Next
                    Return Nothing
                Case "CONVERT", "TRY_CONVERT"
                    If args.Count = 0 Then Return Nothing
                    Return TypeSpec.Parse(TypeText(args(0)(0), args(0)(1)))
                Case "COUNT" : Return New TypeSpec("int")
                Case "COUNT_BIG", "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE" : Return New TypeSpec("bigint")
                Case "SUM", "AVG"
                    If arg0 Is Nothing Then Return Nothing
                    If arg0.Name = "tinyint" OrElse arg0.Name = "smallint" OrElse arg0.Name = "bit" Then Return New TypeSpec("int")
                    If arg0.Name = "decimal" OrElse arg0.Name = "numeric" Then Return New TypeSpec("decimal", 38, arg0.Scale)
                    If arg0.Name = "smallmoney" Then Return New TypeSpec("money")
                    If arg0.Name = "real" Then Return New TypeSpec("float")
                    Return arg0
                Case "MIN", "MAX", "ABS", "ROUND", "FLOOR", "CEILING", "POWER", "SIGN"
                    Return arg0
                ' ISNULL and NULLIF take the first argument's type as in SQL Server. COALESCE here
                ' also takes the first known type, whereas SQL Server uses the highest precedence
                ' among all its arguments, so COALESCE(intcol, 1.5) is int here.
                Case "ISNULL", "COALESCE", "NULLIF"
                    If arg0 IsNot Nothing Then Return arg0
                    For k As Integer = 1 To args.Count - 1
                        Dim t As TypeSpec = InferType(args(k)(0), args(k)(1))
                        If t IsNot Nothing Then Return t
                    Next
                    Return Nothing
                ' IIF takes its first branch with a known type, while SQL Server uses the
                ' higher-precedence branch type.
                Case "IIF"
                    For k As Integer = 1 To args.Count - 1
                        Dim t As TypeSpec = InferType(args(k)(0), args(k)(1))
                        If t IsNot Nothing Then Return t
                    Next
                    Return Nothing
                Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "SYSUTCDATETIME", "DATEADD"
                    Return New TypeSpec("datetime")
                Case "NEWID" : Return New TypeSpec("uniqueidentifier")
                Case "LEN", "CHARINDEX", "DATEDIFF", "DATEPART", "YEAR", "MONTH", "DAY", "DATALENGTH", "PATINDEX", "ISNUMERIC", "OBJECT_ID", "DB_ID", "ERROR_NUMBER"
                    Return New TypeSpec("int")
                ' These string functions are all typed nvarchar(4000) here, while SQL Server
                ' derives their type and length from their arguments, for example varchar for
                ' varchar input and a max type for max input.
                Case "SUBSTRING", "LEFT", "RIGHT", "LTRIM", "RTRIM", "UPPER", "LOWER", "REPLACE", "STR", "REPLICATE", "SPACE",
                     "REVERSE", "CONCAT", "DATENAME", "FORMAT", "STUFF", "CHAR", "NCHAR", "DB_NAME", "SUSER_SNAME", "HOST_NAME", "ERROR_MESSAGE", "TRIM"
                    Return New TypeSpec("nvarchar", 4000)
                Case "SCOPE_IDENTITY", "IDENT_CURRENT"
                    Return New TypeSpec("numeric", 38, 0)
            End Select
            Return Nothing
        End Function

        ' The type of a numeric operation of two types.
        Private Shared Function Wider(ByVal x As TypeSpec, ByVal y As TypeSpec) As TypeSpec
            If x Is Nothing Then Return y
            If y Is Nothing Then Return x
            If x.IsFloat OrElse y.IsFloat Then Return New TypeSpec("float")
            If x.IsDate Then Return x
            If y.IsDate Then Return y
            If x.IsExact OrElse y.IsExact Then
                If x.Name = "money" AndAlso Not y.IsExact Then Return x
                If y.Name = "money" AndAlso Not x.IsExact Then Return y
                ' Exact numerics combine here to decimal(38, larger scale), whereas SQL Server
                ' computes precision and scale by per-operator formulas. For example, decimal(5,2)
                ' + decimal(5,2) is decimal(6,2) there but decimal(38,2) here.
                Return New TypeSpec("decimal", 38, Math.Max(If(x.IsExact, x.Scale, 0), If(y.IsExact, y.Scale, 0)))
            End If
            If x.Name = "bigint" OrElse y.Name = "bigint" Then Return New TypeSpec("bigint")
            If x.IsInteger OrElse y.IsInteger Then Return New TypeSpec("int")
            Return x
        End Function
#End Region

    End Class

End Namespace
