' Stands in for Microsoft SQL Server: splits a T-SQL batch into statements and its IF / WHILE / BEGIN...END blocks.

Namespace Engine

    Public Enum StmtKind
        Simple
        Block
        [If]
        [While]
        TryCatch
    End Enum

    Public Class Stmt
        Public Kind As StmtKind
        Public Toks As List(Of Token)        ' Simple: the statement; If/While: the condition
        Public Body As New List(Of Stmt)     ' Block / TryCatch: the statements
        Public CatchBody As New List(Of Stmt)
        Public ThenS As Stmt
        Public ElseS As Stmt
        Public Text As String                ' source text

        Public ReadOnly Property Head As String
            Get
                If Toks Is Nothing OrElse Toks.Count = 0 Then Return ""
                If Toks(0).Kind = TokKind.Word Then Return Toks(0).Up
                Return Toks(0).Value
            End Get
        End Property
    End Class

    Public Class BatchParser

#Region " Fields "
        Private ReadOnly _sql As String
        Private ReadOnly _t As List(Of Token)
        Private _p As Integer

        ''' <summary>
        ''' WITH is not among these words, so a common table expression that follows a statement
        ''' with no semicolon is taken into that statement's tokens here. SQL Server instead rejects
        ''' such a batch, because the statement before a WITH must end with a semicolon.
        ''' </summary>
        Private Shared ReadOnly StartWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "TRUNCATE", "DECLARE", "SET",
            "IF", "ELSE", "WHILE", "BEGIN", "END", "EXEC", "EXECUTE", "PRINT", "RETURN", "USE", "COMMIT",
            "ROLLBACK", "BACKUP", "RESTORE", "RAISERROR", "THROW", "SAVE", "BREAK", "CONTINUE", "DBCC",
            "GRANT", "MERGE", "WAITFOR", "GOTO"}

        Private Shared ReadOnly ObjectWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "TABLE", "VIEW", "INDEX", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "DATABASE", "UNIQUE",
            "CLUSTERED", "NONCLUSTERED", "SCHEMA", "TYPE", "STATISTICS", "LOGIN", "USER"}
#End Region

        Public Sub New(ByVal sql As String)
            _sql = sql
            _t = Lexer.Tokenize(sql)
        End Sub

#Region " Parse "
        Public Function Parse() As List(Of Stmt)
            Dim list As New List(Of Stmt)
            _p = 0
            While True
                SkipSemis()
                If _p >= _t.Count Then Exit While
                If Cur.IsWord("END") Then Throw New SqlSyntaxError("Incorrect syntax near the keyword 'END'.")
                If Cur.IsWord("ELSE") Then Throw New SqlSyntaxError("Incorrect syntax near the keyword 'ELSE'.")
                list.Add(ParseStatement())
            End While
            Return list
        End Function

        Private ReadOnly Property Cur As Token
            Get
                Return _t(_p)
            End Get
        End Property

        Private Function Peek(ByVal k As Integer) As Token
            If _p + k < _t.Count Then Return _t(_p + k)
            Return Nothing
        End Function

        Private Sub SkipSemis()
            While _p < _t.Count AndAlso _t(_p).IsOp(";")
                _p += 1
            End While
        End Sub

        Private Function ParseStatement() As Stmt
            SkipSemis()
            If _p >= _t.Count Then Throw New SqlSyntaxError("Incorrect syntax near the end of the batch.")
            Dim first As Integer = _p
            Dim t As Token = Cur
            Dim s As Stmt
            If t.IsWord("BEGIN") AndAlso Peek(1) IsNot Nothing AndAlso Peek(1).IsWord("TRY") Then
                s = New Stmt With {.Kind = StmtKind.TryCatch}
                _p += 2
                s.Body = ParseUntilEnd("TRY")
                If Not (Peek(0) IsNot Nothing AndAlso Cur.IsWord("BEGIN") AndAlso Peek(1) IsNot Nothing AndAlso Peek(1).IsWord("CATCH")) Then
                    Throw New SqlSyntaxError("Incorrect syntax: END TRY must be followed by BEGIN CATCH.")
                End If
                _p += 2
                s.CatchBody = ParseUntilEnd("CATCH")
            ElseIf t.IsWord("BEGIN") AndAlso Not (Peek(1) IsNot Nothing AndAlso Peek(1).IsWord("TRAN", "TRANSACTION", "DISTRIBUTED")) Then
                s = New Stmt With {.Kind = StmtKind.Block}
                _p += 1
                s.Body = ParseUntilEnd(Nothing)
            ElseIf t.IsWord("IF") OrElse t.IsWord("WHILE") Then
                s = New Stmt With {.Kind = If(t.IsWord("IF"), StmtKind.If, StmtKind.While)}
                _p += 1
                s.Toks = CollectCondition()
                If s.Toks.Count = 0 Then Throw New SqlSyntaxError("Incorrect syntax near '" & t.Value & "'.")
                s.ThenS = ParseStatement()
                If s.Kind = StmtKind.If Then
                    Dim save As Integer = _p
                    SkipSemis()
                    If _p < _t.Count AndAlso Cur.IsWord("ELSE") Then
                        _p += 1
                        s.ElseS = ParseStatement()
                    Else
                        _p = save
                    End If
                End If
            Else
                s = New Stmt With {.Kind = StmtKind.Simple}
                s.Toks = CollectStatement()
            End If
            s.Text = Lexer.SourceText(_sql, _t, first, _p)
            Return s
        End Function

        ' Statements up to END (END TRY / END CATCH when word is given); the END is consumed.
        Private Function ParseUntilEnd(ByVal word As String) As List(Of Stmt)
            Dim list As New List(Of Stmt)
            While True
                SkipSemis()
                If _p >= _t.Count Then Throw New SqlSyntaxError("Incorrect syntax near the end of the batch: END is missing.")
                If Cur.IsWord("END") Then
                    _p += 1
                    If word IsNot Nothing Then
                        If _p < _t.Count AndAlso Cur.IsWord(word) Then
                            _p += 1
                        Else
                            Throw New SqlSyntaxError("Incorrect syntax near 'END': END " & word & " expected.")
                        End If
                    End If
                    Return list
                End If
                If Cur.IsWord("ELSE") Then Throw New SqlSyntaxError("Incorrect syntax near the keyword 'ELSE'.")
                list.Add(ParseStatement())
            End While
            Return list
        End Function

        ' The condition of IF / WHILE: tokens up to the first statement word at the top level.
        Private Function CollectCondition() As List(Of Token)
            Dim list As New List(Of Token)
            Dim depth As Integer = 0, caseDepth As Integer = 0
            While _p < _t.Count
                Dim t As Token = Cur
                If depth = 0 AndAlso caseDepth = 0 AndAlso t.Kind = TokKind.Word AndAlso StartWords.Contains(t.Value) Then Exit While
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
                list.Add(t)
                _p += 1
            End While
            Return list
        End Function

        ' One statement: tokens up to the next statement word (with the continuations each statement allows).
        Private Function CollectStatement() As List(Of Token)
            Dim list As New List(Of Token)
            Dim kind As String = Cur.Up
            If Cur.Kind <> TokKind.Word Then kind = Cur.Value
            list.Add(Cur)
            _p += 1
            ' BEGIN TRAN [name] / COMMIT [TRAN] [name] / ROLLBACK ...: a few words only
            If kind = "BEGIN" OrElse kind = "COMMIT" OrElse kind = "ROLLBACK" OrElse kind = "SAVE" Then
                While _p < _t.Count AndAlso (Cur.IsWord("TRAN", "TRANSACTION", "WORK", "DISTRIBUTED") OrElse ((Cur.Kind = TokKind.Quoted OrElse Cur.Kind = TokKind.Var OrElse (Cur.Kind = TokKind.Word AndAlso Not StartWords.Contains(Cur.Value))) AndAlso list.Count >= 1))
                    list.Add(Cur)
                    _p += 1
                    ' The loop stops after four tokens, so BEGIN TRAN name WITH MARK 'text' is cut
                    ' after WITH, and MARK with its text is parsed as a separate statement. SQL
                    ' Server reads the whole line as one BEGIN TRANSACTION statement.
                    If list.Count > 3 Then Exit While
                End While
                Return list
            End If
            If kind = "BREAK" OrElse kind = "CONTINUE" Then Return list
            Dim depth As Integer = 0, caseDepth As Integer = 0
            Dim seenSelect As Boolean = False, seenValues As Boolean = False, seenSet As Boolean = False, seenCteMain As Boolean = False
            While _p < _t.Count
                Dim t As Token = Cur
                If t.IsOp(";") AndAlso depth = 0 Then Exit While
                If depth = 0 AndAlso caseDepth = 0 AndAlso t.Kind = TokKind.Word AndAlso StartWords.Contains(t.Value) Then
                    Dim prev As Token = list(list.Count - 1)
                    Dim nxt As Token = Peek(1)
                    Dim cont As Boolean = False
                    Dim w As String = t.Up
                    If (w = "DELETE" OrElse w = "UPDATE") AndAlso prev.IsWord("ON") Then
                        cont = True
                    ElseIf w = "SELECT" AndAlso (prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse prev.IsOp("(")) Then
                        cont = True
                    ElseIf kind = "INSERT" AndAlso (w = "SELECT" OrElse w = "EXEC" OrElse w = "EXECUTE") AndAlso Not seenSelect AndAlso Not seenValues Then
                        cont = True : seenSelect = True
                    ElseIf (kind = "CREATE" OrElse kind = "ALTER") AndAlso w = "SELECT" AndAlso prev.IsWord("AS") Then
                        cont = True
                    ElseIf kind = "WITH" AndAlso (w = "SELECT" OrElse w = "INSERT" OrElse w = "UPDATE" OrElse w = "DELETE") AndAlso Not seenCteMain Then
                        cont = True : seenCteMain = True
                        If w = "INSERT" Then kind = "INSERT"
                        If w = "UPDATE" Then kind = "UPDATE"
                    ElseIf w = "SET" AndAlso kind = "UPDATE" AndAlso Not seenSet Then
                        cont = True : seenSet = True
                    ElseIf w = "SET" AndAlso kind = "ALTER" Then
                        cont = True
                    ElseIf w = "ALTER" AndAlso kind = "CREATE" AndAlso prev.IsWord("OR") Then
                        cont = True    ' CREATE OR ALTER
                    ElseIf (w = "ALTER" OrElse w = "DROP") AndAlso kind = "ALTER" AndAlso Not (nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Word AndAlso ObjectWords.Contains(nxt.Value)) Then
                        cont = True
                    ElseIf w = "DROP" AndAlso kind = "RESTORE" Then
                        cont = True
                    End If
                    If Not cont Then Exit While
                End If
                If t.IsWord("VALUES") AndAlso depth = 0 Then seenValues = True
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
                list.Add(t)
                _p += 1
            End While
            Return list
        End Function
#End Region

    End Class

End Namespace
