' Stands in for Microsoft SQL Server: runs a T-SQL batch statement by statement on the session's SQLite
' database: variables, IF / WHILE / BEGIN...END / TRY...CATCH, transactions, DDL, BACKUP / RESTORE.
Imports System.IO
Imports System.Threading
Imports Mono.Data.Sqlite

Namespace Engine

    Public Class Executor

#Region " Signals "
        Private Class ControlSignal
            Inherits Exception
        End Class
        Private Class BatchAbort
            Inherits ControlSignal
        End Class
        Private Class ReturnSignal
            Inherits ControlSignal
        End Class
        Private Class BreakSignal
            Inherits ControlSignal
        End Class
        Private Class ContinueSignal
            Inherits ControlSignal
        End Class
        Private Class TryJump
            Inherits ControlSignal
            Public ReadOnly Err As SqlError
            Public Sub New(ByVal e As SqlError)
                Err = e
            End Sub
        End Class
#End Region

#Region " Fields "
        Private ReadOnly _s As Session
        Private ReadOnly _sink As IResultSink
        Private ReadOnly _ctx As RewriteContext
        Private _tryDepth As Integer
        Private ReadOnly _tableVars As New List(Of KeyValuePair(Of Database, String))
        Private Shared _tvCounter As Integer
        Private ReadOnly _savepoints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Log As Boolean = True
#End Region

        Public Sub New(ByVal s As Session, ByVal sink As IResultSink)
            _s = s
            _sink = sink
            _ctx = New RewriteContext With {.Session = s}
        End Sub

        ' A parameter of sp_executesql.
        Public Sub AddParameter(ByVal name As String, ByVal type As TypeSpec, ByVal value As Object)
            If Not name.StartsWith("@") Then name = "@" & name
            _ctx.Vars(name) = New VarInfo With {.Type = If(type, TypeSpec.OfValue(value)), .Value = ToSqlite(value)}
        End Sub

#Region " Batch "
        Public Sub Run(ByVal sql As String)
            Dim stmts As List(Of Stmt)
            Try
                stmts = New BatchParser(sql).Parse()
            Catch ex As SqlSyntaxError
                Report(New SqlError(102, ex.Message, 15), sql)
                Return
            End Try
            Try
                RunList(stmts)
            Catch ex As ControlSignal
            Finally
                DropTableVars()
            End Try
        End Sub

        Private Sub RunList(ByVal list As List(Of Stmt))
            For Each st As Stmt In list
                RunStmt(st)
            Next
        End Sub

        Private Sub RunStmt(ByVal st As Stmt)
            Select Case st.Kind
                Case StmtKind.Block
                    RunList(st.Body)
                Case StmtKind.If
                    If Condition(st) Then
                        RunStmt(st.ThenS)
                    ElseIf st.ElseS IsNot Nothing Then
                        RunStmt(st.ElseS)
                    End If
                Case StmtKind.While
                    Dim guard As Integer = 0
                    While Condition(st)
                        guard += 1
                        ' A WHILE loop that passes its condition more than 1,000,000 times aborts
                        ' the batch here, with no error sent to the client; SQL Server puts no cap
                        ' on loop iterations.
                        If guard > 1000000 Then Throw New BatchAbort
                        Try
                            RunStmt(st.ThenS)
                        Catch ex As BreakSignal
                            Exit While
                        Catch ex As ContinueSignal
                        End Try
                    End While
                Case StmtKind.TryCatch
                    Dim jumped As TryJump = Nothing
                    _tryDepth += 1
                    Try
                        RunList(st.Body)
                    Catch ex As TryJump
                        jumped = ex
                    Finally
                        _tryDepth -= 1
                    End Try
                    If jumped IsNot Nothing Then
                        _ctx.Vars("@@error_message") = New VarInfo With {.Type = New TypeSpec("nvarchar", 4000), .Value = jumped.Err.Message}
                        RunList(st.CatchBody)
                    End If
                Case Else
                    RunSimple(st)
            End Select
        End Sub

        Private Function Condition(ByVal st As Stmt) As Boolean
            Dim result As Boolean = False
            Guard(st.Text, "SELECT", False,
                  Sub()
                      Dim rw As New Rewriter(_ctx, st.Toks)
                      Dim q As QueryResult = Query("SELECT CASE WHEN (" & rw.Run() & ") THEN 1 ELSE 0 END")
                      result = q.Rows.Count > 0 AndAlso TypeOf q.Rows(0)(0) Is Long AndAlso CLng(q.Rows(0)(0)) = 1
                  End Sub)
            Return result
        End Function

        Private Shared ReadOnly WriteHeads As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "INSERT", "UPDATE", "DELETE", "MERGE", "CREATE", "ALTER", "DROP", "TRUNCATE"}

        Private Sub RunSimple(ByVal st As Stmt)
            Dim head As String = st.Head
            Dim isWrite As Boolean = WriteHeads.Contains(head) OrElse (head = "SELECT" AndAlso st.Toks.Any(Function(t) t.IsWord("INTO"))) OrElse (head = "WITH" AndAlso st.Toks.Any(Function(t) t.IsWord("INSERT", "UPDATE", "DELETE")))
            Guard(st.Text, head, isWrite, Sub() Dispatch(st, head))
        End Sub

        ' Runs an action on the session's database under its lock; errors become SQL Server errors.
        Private Sub Guard(ByVal text As String, ByVal head As String, ByVal isWrite As Boolean, ByVal action As Action)
            Dim db As Database = _s.Db
            SyncLock db.Gate
                Try
                    _ctx.UsedVars.Clear()
                    ' Only writes wait for another session's open transaction on this database,
                    ' and they pass a 3000 ms limit to WaitForOtherTxn; reads never wait. SQL
                    ' Server by default blocks both on conflicting locks, with no time limit
                    ' (LOCK_TIMEOUT -1).
                    If isWrite AndAlso db.TxnOpen AndAlso Not db.Participants.Contains(_s) Then db.WaitForOtherTxn(_s, 3000)
                    TsqlFn.PendingError = Nothing
                    action()
                    _s.LastError = 0
                Catch ex As ControlSignal
                    Throw
                Catch ex As SqlError
                    Fail(ex, text)
                Catch ex As SqliteException
                    Fail(ErrorMap.FromSqlite(ex, db, head, text), text)
                Catch ex As InvalidCastException
                    Fail(New SqlError(245, ex.Message), text)
                Catch ex As FormatException
                    Fail(New SqlError(8114, ex.Message), text)
                Catch ex As OverflowException
                    Fail(New SqlError(8115, "Arithmetic overflow error: " & ex.Message), text)
                Catch ex As Exception
                    Fail(New SqlError(50000, "The SQL Server stand-in failed (" & ex.GetType.Name & ": " & ex.Message & ") on: " & Shorten(text)), text)
                End Try
            End SyncLock
        End Sub

        Private Sub Fail(ByVal e As SqlError, ByVal text As String)
            _s.LastError = e.Number
            If _tryDepth > 0 Then Throw New TryJump(e)
            Report(e, text)
            If Not e.StatementOnly Then Throw New BatchAbort
        End Sub

        Private Sub Report(ByVal e As SqlError, ByVal text As String)
            If Log Then Console.Error.WriteLine("[session " & _s.Id & "] error " & e.Number & ": " & e.Message & " <- " & Shorten(text))
            _sink.Error(e)
            _sink.Done(0, 0, False, True)
        End Sub

        Private Sub Dispatch(ByVal st As Stmt, ByVal head As String)
            Dim toks As List(Of Token) = st.Toks
            Select Case head
                Case "SELECT", "("
                    RunSelect(toks)
                Case "WITH"
                    If toks.Any(Function(t) t.IsWord("INSERT", "UPDATE", "DELETE")) Then RunDml(toks, MainVerb(toks)) Else RunSelect(toks)
                Case "INSERT", "UPDATE", "DELETE"
                    RunDml(toks, head)
                Case "DECLARE"
                    RunDeclare(toks)
                Case "SET"
                    RunSet(toks)
                Case "CREATE", "ALTER", "DROP", "TRUNCATE"
                    RunDdl(toks, head, st.Text)
                Case "BEGIN"
                    _s.Begin()
                    If _s.TranCount = 1 Then _sink.TranBegin(_s.Descriptor)
                Case "COMMIT"
                    If _s.TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                    Dim old As Long = _s.Descriptor
                    SyncLock _s.TxnDb.Gate
                        If _s.Commit() Then _sink.TranEnd(True, old)
                    End SyncLock
                Case "ROLLBACK"
                    Dim name As String = TranName(toks)
                    If name IsNot Nothing AndAlso _savepoints.Contains(name) Then
                        _s.TxnDb.RollbackToSave(_s, name)
                    Else
                        If _s.TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                        Dim old As Long = _s.Descriptor
                        SyncLock _s.TxnDb.Gate
                            _s.Rollback()
                        End SyncLock
                        _sink.TranEnd(False, old)
                    End If
                Case "SAVE"
                    Dim name As String = TranName(toks)
                    If _s.TranCount = 0 Then Throw New SqlError(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
                    _s.TxnDb.SaveTran(_s, name)
                    _savepoints.Add(name)
                Case "PRINT"
                    _sink.Info(AsText(If(Eval(toks, 1, toks.Count), "")))
                Case "RAISERROR"
                    RaiseError(toks)
                Case "THROW"
                    Dim parts As List(Of Integer()) = Lexer.SplitTop(toks, 1, toks.Count)
                    ' A bare THROW always fails with this message, even inside a CATCH block; in
                    ' SQL Server a bare THROW inside CATCH re-raises the caught error.
                    If parts.Count < 3 Then Throw New SqlError(50000, "THROW without arguments outside CATCH.")
                    ' The third argument (state) is never evaluated, and the number is not
                    ' range-checked. SQL Server requires THROW's error number to be 50000 or
                    ' higher and always raises it at severity 16.
                    Dim num As Integer = CInt(TsqlFunctions.ToLong(Eval(toks, parts(0)(0), parts(0)(1))))
                    Throw New SqlError(num, AsText(Eval(toks, parts(1)(0), parts(1)(1))))
                Case "RETURN"
                    Throw New ReturnSignal
                Case "BREAK"
                    Throw New BreakSignal
                Case "CONTINUE"
                    Throw New ContinueSignal
                Case "USE"
                    If toks.Count < 2 Then Throw New SqlError(102, "Incorrect syntax near 'USE'.", 15)
                    Dim name As String = toks(1).Value
                    If Not Database.Exists(name) Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                    Dim old As String = _s.Db.Name
                    _s.Db = Database.Get(name)
                    _sink.DatabaseChanged(_s.Db.Name, old)
                Case "BACKUP"
                    Backup(toks)
                Case "RESTORE"
                    Restore(toks)
                Case "EXEC", "EXECUTE"
                    Dim name As String = If(toks.Count > 1, toks(1).Value, "")
                    ' Every EXEC fails with error 2812, system procedures included; SQL Server
                    ' runs stored procedures.
                    Throw New SqlError(2812, "Could not find stored procedure '" & name & "'. (The SQL Server stand-in runs no stored procedures: " & Shorten(st.Text) & ")")
                Case "WAITFOR"
                    ' Only WAITFOR DELAY does anything here, and a delay text that TimeSpan cannot
                    ' parse is silently skipped. WAITFOR TIME returns at once, whereas SQL Server
                    ' waits until that clock time.
                    If toks.Count > 2 AndAlso toks(1).IsWord("DELAY") Then
                        Dim ts As TimeSpan
                        If TimeSpan.TryParse(AsText(Eval(toks, 2, toks.Count)), ts) Then Thread.Sleep(ts)
                    End If
                Case Else
                    Throw New SqlError(50000, "The SQL Server stand-in cannot run this statement: " & Shorten(st.Text))
            End Select
        End Sub

        Private Function MainVerb(ByVal toks As List(Of Token)) As String
            Dim depth As Integer = 0
            For Each t As Token In toks
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If depth = 0 AndAlso t.IsWord("INSERT", "UPDATE", "DELETE") Then Return t.Up
            Next
            Return "SELECT"
        End Function

        Private Function TranName(ByVal toks As List(Of Token)) As String
            For k As Integer = 1 To toks.Count - 1
                If toks(k).IsWord("TRAN", "TRANSACTION", "WORK") Then Continue For
                If toks(k).Kind = TokKind.Var Then Return AsText(_ctx.Vars(toks(k).Value).Value)
                Return toks(k).Value
            Next
            Return Nothing
        End Function

        Private Sub DropTableVars()
            For Each kv As KeyValuePair(Of Database, String) In _tableVars
                SyncLock kv.Key.Gate
                    Try
                        kv.Key.Exec("DROP TABLE IF EXISTS temp." & Lexer.QuoteName(kv.Value))
                        kv.Key.InvalidateSchema()
                    Catch ex As Exception
                    End Try
                End SyncLock
            Next
            _tableVars.Clear()
        End Sub
#End Region

#Region " SQLite "
        Private Class QueryResult
            Public Names As New List(Of String)
            Public Decl As New List(Of String)
            Public Rows As New List(Of Object())
        End Class

        Private Sub Bind(ByVal cmd As SqliteCommand)
            For Each name As String In _ctx.UsedVars
                Dim v As VarInfo = _ctx.Vars(name)
                cmd.Parameters.Add(New SqliteParameter(name.ToLowerInvariant, If(v.Value, DBNull.Value)))
            Next
        End Sub

        Private Sub CheckPending()
            Dim e As String = TsqlFn.PendingError
            If e Is Nothing Then Return
            TsqlFn.PendingError = Nothing
            If e.StartsWith("Conversion failed") Then Throw New SqlError(245, e)
            If e.StartsWith("Error converting") Then Throw New SqlError(8114, e)
            If e.StartsWith("Invalid length parameter") Then Throw New SqlError(537, e)
            If e.Contains("datepart") Then Throw New SqlError(155, e, 15)
            Throw New SqlError(50000, e)
        End Sub

        Private Function Query(ByVal sql As String) As QueryResult
            Dim q As New QueryResult
            Using cmd As New SqliteCommand(sql, _s.Db.Conn)
                Bind(cmd)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To r.FieldCount - 1
                        q.Names.Add(r.GetName(i))
                        Dim d As String = ""
                        Try
                            d = r.GetDataTypeName(i)
                        Catch ex As Exception
                        End Try
                        q.Decl.Add(If(d, ""))
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i As Integer = 0 To r.FieldCount - 1
                            row(i) = r.GetValue(i)
                        Next
                        q.Rows.Add(row)
                    End While
                End Using
            End Using
            CheckPending()
            Return q
        End Function

        ' A data change, undone when a function inside failed.
        Private Function NonQuery(ByVal sql As String) As Integer
            Dim db As Database = _s.Db
            db.Exec("SAVEPOINT stmt")
            Dim n As Integer
            Try
                Using cmd As New SqliteCommand(sql, db.Conn)
                    Bind(cmd)
                    n = cmd.ExecuteNonQuery()
                End Using
                If TsqlFn.PendingError IsNot Nothing Then db.Exec("ROLLBACK TO stmt")
            Catch
                Try
                    db.Exec("ROLLBACK TO stmt")
                    db.Exec("RELEASE stmt")
                Catch
                End Try
                Throw
            End Try
            db.Exec("RELEASE stmt")
            CheckPending()
            Return n
        End Function

        ' The value of an expression [a, b) of toks.
        Private Function Eval(ByVal toks As List(Of Token), ByVal a As Integer, ByVal b As Integer) As Object
            If b <= a Then Return DBNull.Value
            Dim list As New List(Of Token)
            list.Add(New Token With {.Kind = TokKind.Word, .Value = "SELECT", .Text = "SELECT"})
            list.AddRange(toks.GetRange(a, b - a))
            Dim q As QueryResult = Query(New Rewriter(_ctx, list).Run())
            If q.Rows.Count = 0 Then Return DBNull.Value
            Return q.Rows(0)(0)
        End Function
#End Region

#Region " SELECT "
        Private Sub RunSelect(ByVal toks As List(Of Token))
            Dim n As Integer = toks.Count
            Dim sel As Integer = MainSelect(toks)
            Dim rw As New Rewriter(_ctx, toks)
            If sel >= 0 Then
                Dim listStart As Integer, listEnd As Integer, topA As Integer = -1, topB As Integer = -1
                rw.FindSelectList(sel, n, listStart, listEnd, topA, topB)
                Dim items As List(Of Integer()) = Lexer.SplitTop(toks, listStart, listEnd)
                If items.Count > 0 AndAlso items(0)(1) - items(0)(0) >= 2 AndAlso toks(items(0)(0)).Kind = TokKind.Var AndAlso (toks(items(0)(0) + 1).IsOp("=") OrElse toks(items(0)(0) + 1).IsOp("+=")) Then
                    AssignSelect(toks, sel, items, listEnd)
                    Return
                End If
                If listEnd < n AndAlso toks(listEnd).IsWord("INTO") Then
                    SelectInto(toks, listEnd)
                    Return
                End If
            End If
            Dim positional As List(Of SelectItem) = If(sel >= 0, rw.SelectItems(sel, n), Nothing)
            Dim byName As New Dictionary(Of String, TypeSpec)(StringComparer.OrdinalIgnoreCase)
            For k As Integer = 0 To n - 1
                If toks(k).IsWord("SELECT") Then
                    For Each it As SelectItem In rw.SelectItems(k, n)
                        If it.IsStar Then
                            For Each kv As KeyValuePair(Of String, TypeSpec) In rw.StarTypes(it)
                                If Not byName.ContainsKey(kv.Key) Then byName(kv.Key) = kv.Value
                            Next
                        ElseIf it.Alias <> "" AndAlso it.Type IsNot Nothing AndAlso Not byName.ContainsKey(it.Alias) Then
                            byName(it.Alias) = it.Type
                        End If
                    Next
                End If
            Next
            Dim q As QueryResult = Query(rw.Run())
            Dim rs As ResultSet = ResultBuilder.Build(q.Names, q.Decl, q.Rows, positional, byName)
            _sink.Result(rs)
            _sink.Done(CmdSelect, rs.Rows.Count, True, False)
            _s.LastRowCount = rs.Rows.Count
        End Sub

        ' The SELECT at the top level (after a WITH's common table expressions), or -1.
        Private Function MainSelect(ByVal toks As List(Of Token)) As Integer
            Dim depth As Integer = 0
            For k As Integer = 0 To toks.Count - 1
                If toks(k).IsOp("(") Then depth += 1
                If toks(k).IsOp(")") Then depth -= 1
                If depth = 0 AndAlso toks(k).IsWord("SELECT") Then Return k
            Next
            Return -1
        End Function

        ' SELECT [TOP (n)] @a = x, @b = y FROM ...: the variables take the last row's values.
        Private Sub AssignSelect(ByVal toks As List(Of Token), ByVal sel As Integer, ByVal items As List(Of Integer()), ByVal listEnd As Integer)
            Dim list As New List(Of Token)
            list.AddRange(toks.GetRange(0, items(0)(0)))
            Dim targets As New List(Of String)
            Dim adds As New List(Of Boolean)
            For Each it As Integer() In items
                Dim v As Token = toks(it(0))
                If v.Kind <> TokKind.Var OrElse it(1) - it(0) < 3 Then Throw New SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.", 15)
                If Not _ctx.Vars.ContainsKey(v.Value) Then Throw New SqlError(137, "Must declare the scalar variable """ & v.Value & """.", 15)
                targets.Add(v.Value)
                adds.Add(toks(it(0) + 1).IsOp("+="))
                If list.Count > items(0)(0) Then list.Add(New Token With {.Kind = TokKind.Op, .Value = ",", .Text = ","})
                If adds(adds.Count - 1) Then
                    list.Add(v)
                    list.Add(New Token With {.Kind = TokKind.Op, .Value = "+", .Text = "+"})
                    list.Add(New Token With {.Kind = TokKind.Op, .Value = "(", .Text = "("})
                    list.AddRange(toks.GetRange(it(0) + 2, it(1) - it(0) - 2))
                    list.Add(New Token With {.Kind = TokKind.Op, .Value = ")", .Text = ")"})
                Else
                    list.AddRange(toks.GetRange(it(0) + 2, it(1) - it(0) - 2))
                End If
            Next
            list.AddRange(toks.GetRange(listEnd, toks.Count - listEnd))
            Dim q As QueryResult = Query(New Rewriter(_ctx, list).Run())
            If q.Rows.Count > 0 Then
                Dim row As Object() = q.Rows(q.Rows.Count - 1)
                For k As Integer = 0 To targets.Count - 1
                    Dim vi As VarInfo = _ctx.Vars(targets(k))
                    vi.Value = CastTo(row(k), vi.Type)
                Next
            End If
            _s.LastRowCount = q.Rows.Count
        End Sub

        ' SELECT ... INTO table FROM ...: a new table typed from the result.
        Private Sub SelectInto(ByVal toks As List(Of Token), ByVal intoAt As Integer)
            Dim i As Integer = intoAt + 1
            Dim isTemp As Boolean
            Dim name As String = Ddl.TableName(_ctx, toks, i, isTemp)
            Dim rest As New List(Of Token)
            rest.AddRange(toks.GetRange(0, intoAt))
            rest.AddRange(toks.GetRange(i, toks.Count - i))
            Dim rw As New Rewriter(_ctx, rest)
            Dim sel As Integer = MainSelect(rest)
            Dim positional As List(Of SelectItem) = If(sel >= 0, rw.SelectItems(sel, rest.Count), Nothing)
            Dim q As QueryResult = Query(rw.Run())
            Dim rs As ResultSet = ResultBuilder.Build(q.Names, q.Decl, q.Rows, positional, Nothing)
            Dim cols As New List(Of String)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = 0 To rs.Columns.Count - 1
                Dim col As ResultColumn = rs.Columns(c)
                If col.Name = "" Then Throw New SqlError(1038, "An object or column name is missing or empty. For SELECT INTO statements, verify each column has a name.")
                If Not seen.Add(col.Name) Then Throw New SqlError(2705, "Column names in each table must be unique. Column name '" & col.Name & "' in table '" & name & "' is specified more than once.")
                Dim decl As TypeSpec = TypeSpec.Parse(q.Decl(c))
                cols.Add(Lexer.QuoteName(col.Name) & " " & StoredTypeOf(col, decl))
            Next
            _s.Db.Exec("CREATE " & If(isTemp, "TEMP ", "") & "TABLE " & Lexer.QuoteName(name) & " (" & String.Join(", ", cols) & ")")
            If isTemp Then _s.TempTables.Add(New KeyValuePair(Of Database, String)(_s.Db, name))
            _s.Db.InvalidateSchema()
            If q.Rows.Count > 0 Then
                Dim ph As String = String.Join(", ", Enumerable.Range(0, rs.Columns.Count).Select(Function(k) "@p" & k))
                Using cmd As New SqliteCommand("INSERT INTO " & Lexer.QuoteName(name) & " VALUES (" & ph & ")", _s.Db.Conn)
                    For Each row As Object() In q.Rows
                        cmd.Parameters.Clear()
                        For k As Integer = 0 To row.Length - 1
                            cmd.Parameters.Add(New SqliteParameter("@p" & k, If(row(k), DBNull.Value)))
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                End Using
            End If
            _s.LastRowCount = q.Rows.Count
            _sink.Done(CmdSelect, q.Rows.Count, True, False)
        End Sub

        Private Function StoredTypeOf(ByVal col As ResultColumn, ByVal decl As TypeSpec) As String
            If decl IsNot Nothing AndAlso Not (col.Kind <> ColKind.Int8 AndAlso decl.Name = "bigint") Then
                Return Ddl.StoredType(decl) & If(decl.IsChar OrElse decl.Name = "uniqueidentifier", " COLLATE NOCASE", "")
            End If
            Select Case col.Kind
                Case ColKind.Int1 : Return "t_tinyint"
                Case ColKind.Int2 : Return "t_smallint"
                Case ColKind.Int4 : Return "t_int"
                Case ColKind.Int8 : Return "t_bigint"
                Case ColKind.Bit : Return "t_bit"
                Case ColKind.Float : Return "t_float"
                Case ColKind.Dec : Return "t_decimal(" & col.Prec & "," & col.Scale & ")"
                Case ColKind.DateTime : Return "t_datetime"
                Case ColKind.Guid : Return "t_uniqueidentifier COLLATE NOCASE"
                Case ColKind.VarBinary : Return "t_varbinary(-1)"
            End Select
            Return "t_nvarchar(" & If(col.IsMax, -1, 4000) & ") COLLATE NOCASE"
        End Function
#End Region

#Region " INSERT / UPDATE / DELETE "
        Private Sub RunDml(ByVal toks As List(Of Token), ByVal verb As String)
            Dim rw As New Rewriter(_ctx, toks)
            Dim t As List(Of Token) = rw.Tokens
            Dim n As Integer = t.Count
            Dim v As Integer = t.FindIndex(Function(x) x.IsWord(verb))
            Dim target As String = Nothing
            ' OUTPUT INSERTED.x ... -> RETURNING x
            Dim outA As Integer = -1, outB As Integer = -1
            Dim depth As Integer = 0
            For k As Integer = v To n - 1
                If t(k).IsOp("(") Then depth += 1
                If t(k).IsOp(")") Then depth -= 1
                If depth = 0 AndAlso t(k).IsWord("OUTPUT") Then
                    outA = k
                    outB = k + 1
                    Dim d2 As Integer = 0
                    While outB < n AndAlso Not (d2 = 0 AndAlso t(outB).IsWord("VALUES", "SELECT", "DEFAULT", "FROM", "WHERE", "EXEC", "EXECUTE", "INTO"))
                        If t(outB).IsOp("(") Then d2 += 1
                        If t(outB).IsOp(")") Then d2 -= 1
                        outB += 1
                    End While
                    ' OUTPUT ... INTO is refused in this stub; SQL Server supports it and writes
                    ' the output rows into the named table.
                    If outB < n AndAlso t(outB).IsWord("INTO") Then Throw New SqlError(50000, "The SQL Server stand-in cannot run OUTPUT ... INTO.")
                    Exit For
                End If
            Next
            Select Case verb
                Case "INSERT"
                    Dim k As Integer = v + 1
                    ' INSERT TOP, DELETE TOP (just below) and UPDATE TOP (further below) are all
                    ' refused with error 50000 in this stub, while SQL Server runs them.
                    If k < n AndAlso t(k).IsWord("TOP") Then Throw New SqlError(50000, "The SQL Server stand-in cannot run INSERT TOP.")
                    If k < n AndAlso t(k).IsWord("INTO") Then
                        k += 1
                    Else
                        t(v).Suffix = " INTO"
                    End If
                    Dim tmp As Boolean
                    Dim nameAt As Integer = k
                    target = Ddl.TableName(_ctx, t, nameAt, tmp)
                Case "DELETE"
                    Dim k As Integer = v + 1
                    If k < n AndAlso t(k).IsWord("TOP") Then Throw New SqlError(50000, "The SQL Server stand-in cannot run DELETE TOP.")
                    If k < n AndAlso Not t(k).IsWord("FROM") Then
                        If k + 1 < n AndAlso t(k + 1).IsWord("FROM") Then
                            ' DELETE alias FROM table alias WHERE ...
                            t(k).Text = ""
                            Dim f As Integer = k + 2
                            Dim tmp As Boolean
                            Ddl.TableName(_ctx, t, f, tmp)
                            If f < n AndAlso t(f).IsName AndAlso Not t(f).IsWord("WHERE", "INNER", "LEFT", "JOIN", "OUTPUT") Then t(f).Prefix = "AS "
                        Else
                            t(v).Suffix = " FROM"
                        End If
                    ElseIf k < n Then
                        Dim f As Integer = k + 1
                        Dim tmp As Boolean
                        Ddl.TableName(_ctx, t, f, tmp)
                        If f < n AndAlso t(f).IsName AndAlso Not t(f).IsWord("WHERE", "OUTPUT") Then t(f).Prefix = If(t(f).IsWord("AS"), "", "AS ")
                    End If
                Case "UPDATE"
                    Dim k As Integer = v + 1
                    If k < n AndAlso t(k).IsWord("TOP") Then Throw New SqlError(50000, "The SQL Server stand-in cannot run UPDATE TOP.")
                    Dim setAt As Integer = t.FindIndex(k, Function(x) x.IsWord("SET"))
                    If setAt > 0 Then
                        Dim e As Integer = setAt + 1
                        Dim d2 As Integer = 0
                        While e < n AndAlso Not (d2 = 0 AndAlso t(e).IsWord("FROM", "WHERE", "OUTPUT", "OPTION"))
                            If t(e).IsOp("(") Then d2 += 1
                            If t(e).IsOp(")") Then d2 -= 1
                            e += 1
                        End While
                        For Each p As Integer() In Lexer.SplitTop(t, setAt + 1, e)
                            ' A.col = ... -> col = ...
                            If p(1) - p(0) > 3 AndAlso t(p(0)).IsName AndAlso t(p(0) + 1).IsOp(".") AndAlso t(p(0) + 2).IsName Then
                                t(p(0)).Text = "" : t(p(0) + 1).Text = ""
                            End If
                        Next
                    End If
            End Select
            Dim returning As String = Nothing
            If outA >= 0 Then
                For k As Integer = outA + 1 To outB - 2
                    ' Stripping the INSERTED. and DELETED. prefixes turns OUTPUT into SQLite
                    ' RETURNING, which for an UPDATE yields the values after the change. In SQL
                    ' Server, DELETED.x in an UPDATE gives the value before the change.
                    If t(k).IsWord("INSERTED", "DELETED") AndAlso t(k + 1).IsOp(".") Then t(k).Kind = TokKind.Op : t(k).Value = "" : t(k + 1).Value = ""
                Next
                Dim outToks As New List(Of Token)
                For k As Integer = outA + 1 To outB - 1
                    If t(k).Value <> "" OrElse t(k).Kind <> TokKind.Op Then outToks.Add(t(k))
                Next
                returning = New Rewriter(_ctx, outToks).Run()
                For k As Integer = outA To outB - 1
                    t(k).Text = "" : t(k).Kind = TokKind.Op : t(k).Value = "~"
                Next
            End If
            Dim used As New HashSet(Of String)(_ctx.UsedVars, StringComparer.OrdinalIgnoreCase)
            Dim sql As String = rw.Run()
            _ctx.UsedVars.UnionWith(used)
            Dim count As Long
            If returning IsNot Nothing Then
                Dim q As QueryResult = Query(sql & " RETURNING " & returning)
                Dim rs As ResultSet = ResultBuilder.Build(q.Names, q.Decl, q.Rows, Nothing, _s.Db.TableColumns(target))
                _sink.Result(rs)
                count = q.Rows.Count
            Else
                count = NonQuery(sql)
            End If
            If verb = "INSERT" AndAlso count > 0 AndAlso target IsNot Nothing Then
                Dim seq As Object = Nothing
                Try
                    seq = _s.Db.Scalar("SELECT seq FROM sqlite_sequence WHERE name = @p0 COLLATE NOCASE", target)
                Catch ex As SqliteException
                End Try
                If seq IsNot Nothing AndAlso TypeOf seq IsNot DBNull Then _s.LastIdentity = _s.Db.Scalar("SELECT last_insert_rowid()")
            End If
            _s.LastRowCount = count
            _sink.Done(If(verb = "INSERT", CmdInsert, If(verb = "DELETE", CmdDelete, CmdUpdate)), count, True, False)
        End Sub
#End Region

#Region " DECLARE / SET "
        Private Sub RunDeclare(ByVal toks As List(Of Token))
            For Each p As Integer() In Lexer.SplitTop(toks, 1, toks.Count)
                Dim a As Integer = p(0), b As Integer = p(1)
                If b <= a Then Continue For
                If toks(a).Kind <> TokKind.Var Then Throw New SqlError(102, "Incorrect syntax near '" & toks(a).Value & "'.", 15)
                Dim name As String = toks(a).Value
                If _ctx.Vars.ContainsKey(name) Then Throw New SqlError(134, "The variable name '" & name & "' has already been declared. Variable names must be unique within a query batch or stored procedure.", 15)
                Dim k As Integer = a + 1
                If k < b AndAlso toks(k).IsWord("AS") Then k += 1
                If k >= b Then Throw New SqlError(102, "Incorrect syntax near '" & name & "'.", 15)
                If toks(k).IsWord("TABLE") Then
                    _tvCounter += 1
                    Dim tname As String = name & "__s" & _s.Id & "_" & _tvCounter
                    Dim isTemp As Boolean, seed As Long, outName As String = Nothing
                    Dim sql As String = Ddl.CreateTable(_ctx, toks.GetRange(0, b), k + 1, tname, outName, isTemp, seed)
                    _s.Db.Exec(sql)
                    _s.Db.InvalidateSchema()
                    _tableVars.Add(New KeyValuePair(Of Database, String)(_s.Db, tname))
                    _ctx.Vars(name) = New VarInfo With {.TableName = tname}
                    Continue For
                End If
                ' Cursor variables are refused here; SQL Server supports DECLARE ... CURSOR.
                If toks(k).IsWord("CURSOR") Then Throw New SqlError(50000, "The SQL Server stand-in cannot run cursors.")
                Dim eq As Integer = -1
                For q As Integer = k To b - 1
                    If toks(q).IsOp("=") Then eq = q : Exit For
                Next
                Dim typeEnd As Integer = If(eq >= 0, eq, b)
                Dim rw As New Rewriter(_ctx, toks)
                Dim t As TypeSpec = TypeSpec.Parse(rw.TypeText(k, typeEnd))
                If t Is Nothing Then Throw New SqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & rw.TypeText(k, typeEnd) & ".", 16)
                Dim vi As New VarInfo With {.Type = t}
                If eq >= 0 Then vi.Value = CastTo(Eval(toks, eq + 1, b), t)
                _ctx.Vars(name) = vi
            Next
        End Sub

        Private Sub RunSet(ByVal toks As List(Of Token))
            If toks.Count < 2 Then Throw New SqlError(102, "Incorrect syntax near 'SET'.", 15)
            ' SET options such as NOCOUNT, DATEFORMAT and ISOLATION LEVEL are accepted and
            ' ignored, so row counts are still reported and date parsing is unchanged. In SQL
            ' Server these options change session behaviour.
            If toks(1).Kind <> TokKind.Var Then Return          ' SET NOCOUNT / TRANSACTION ISOLATION LEVEL / DATEFORMAT ...: nothing to do here
            Dim name As String = toks(1).Value
            Dim vi As VarInfo = Nothing
            If Not _ctx.Vars.TryGetValue(name, vi) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15)
            If toks.Count < 4 Then Throw New SqlError(102, "Incorrect syntax near '" & name & "'.", 15)
            Dim op As String = toks(2).Value
            Dim value As Object
            If op = "=" Then
                value = Eval(toks, 3, toks.Count)
            ElseIf op.Length = 2 AndAlso op.EndsWith("=") Then
                Dim list As New List(Of Token)
                list.Add(toks(1))
                list.Add(New Token With {.Kind = TokKind.Op, .Value = op.Substring(0, 1), .Text = op.Substring(0, 1)})
                list.Add(New Token With {.Kind = TokKind.Op, .Value = "(", .Text = "("})
                list.AddRange(toks.GetRange(3, toks.Count - 3))
                list.Add(New Token With {.Kind = TokKind.Op, .Value = ")", .Text = ")"})
                value = Eval(list, 0, list.Count)
            Else
                Throw New SqlError(102, "Incorrect syntax near '" & op & "'.", 15)
            End If
            vi.Value = CastTo(value, vi.Type)
        End Sub

        Private Sub RaiseError(ByVal toks As List(Of Token))
            Dim a As Integer = 1, b As Integer = toks.Count
            If a < b AndAlso toks(a).IsOp("(") Then b = Lexer.MatchParen(toks, a) : a += 1
            Dim parts As List(Of Integer()) = Lexer.SplitTop(toks, a, b)
            If parts.Count = 0 Then Throw New SqlError(102, "Incorrect syntax near 'RAISERROR'.", 15)
            ' The first argument is always taken as message text. In SQL Server, a numeric first
            ' argument to RAISERROR looks up that message number in sys.messages.
            Dim msg As String = AsText(Eval(toks, parts(0)(0), parts(0)(1)))
            Dim sev As Integer = 16
            If parts.Count > 1 Then sev = CInt(TsqlFunctions.ToLong(Eval(toks, parts(1)(0), parts(1)(1))))
            ' The state argument (parts(2)) is skipped. Each later argument replaces the next %d,
            ' %s, %i, %u, %x or %X placeholder as plain text, ignoring flags and width. SQL Server
            ' applies the flags, width and precision, so for example %5d pads 42 to three spaces
            ' then 42, where the stub inserts 42 alone.
            For k As Integer = 3 To parts.Count - 1
                Dim arg As String = AsText(Eval(toks, parts(k)(0), parts(k)(1)))
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(msg, "%[-+ 0#]*\d*[dsiuxX]")
                If m.Success Then msg = msg.Substring(0, m.Index) & arg & msg.Substring(m.Index + m.Length)
            Next
            If sev <= 10 Then
                _sink.Info(msg)
            Else
                ' Every raised error gets number 50000, and severities above 18 are lowered to 18,
                ' which also drops WITH LOG and NOWAIT. In SQL Server, severities 19 to 25 need
                ' WITH LOG, and 20 and above end the connection.
                Throw New SqlError(50000, msg, CByte(Math.Min(sev, 18)))
            End If
        End Sub
#End Region

#Region " DDL "
        Private Sub RunDdl(ByVal toks As List(Of Token), ByVal head As String, ByVal text As String)
            Dim db As Database = _s.Db
            Dim k As Integer = 1
            If toks.Count < 2 Then Throw New SqlError(102, "Incorrect syntax near '" & head & "'.", 15)
            If head = "CREATE" AndAlso toks(1).IsWord("OR") Then head = "ALTER" : k = 3 ' CREATE OR ALTER VIEW: as ALTER VIEW, which drops the view if it exists
            Try
                Select Case head
                    Case "CREATE"
                        Dim unique As Boolean = False
                        While k < toks.Count AndAlso toks(k).IsWord("UNIQUE", "CLUSTERED", "NONCLUSTERED")
                            If toks(k).IsWord("UNIQUE") Then unique = True
                            k += 1
                        End While
                        Select Case toks(k).Up
                            Case "TABLE"
                                Dim name As String = Nothing, isTemp As Boolean, seed As Long
                                Dim sql As String = Ddl.CreateTable(_ctx, toks, k + 1, Nothing, name, isTemp, seed)
                                db.Exec(sql)
                                If isTemp Then _s.TempTables.Add(New KeyValuePair(Of Database, String)(db, name))
                                If seed <> 1 Then db.Exec("INSERT INTO sqlite_sequence (name, seq) VALUES (@p0, @p1)", name, seed - 1)
                            Case "INDEX"
                                db.Exec(Ddl.CreateIndex(_ctx, toks, unique, k + 1))
                            Case "VIEW"
                                db.Exec(ViewSql(toks, k + 1))
                            Case "DATABASE"
                                Dim name As String = toks(k + 1).Value
                                If Database.Exists(name) Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
                                Dim nd As Database = Database.Get(name)
                                SyncLock nd.Gate
                                    ' CREATE DATABASE reads only the name; file, size and COLLATE
                                    ' clauses are ignored. SQL Server applies them.
                                    nd.Exec("PRAGMA user_version = 1")
                                End SyncLock
                            Case Else
                                Throw New SqlError(50000, "The SQL Server stand-in cannot run CREATE " & toks(k).Value & ": " & Shorten(text))
                        End Select
                    Case "ALTER"
                        Select Case toks(k).Up
                            Case "TABLE"
                                Ddl.AlterTable(_ctx, toks, k + 1)
                            Case "VIEW"
                                Dim j As Integer = k + 1, tmp As Boolean
                                Dim name As String = Ddl.TableName(_ctx, toks, j, tmp)
                                Dim sql As String = ViewSql(toks, k + 1)
                                db.Exec("DROP VIEW IF EXISTS " & Lexer.QuoteName(name))
                                db.Exec(sql)
                            Case "DATABASE"
                                ' SET SINGLE_USER / MULTI_USER / RECOVERY ...: nothing to do for a file
                            Case Else
                                Throw New SqlError(50000, "The SQL Server stand-in cannot run ALTER " & toks(k).Value & ": " & Shorten(text))
                        End Select
                    Case "DROP"
                        Dim what As String = toks(k).Up
                        k += 1
                        Dim ifExists As Boolean = False
                        If k + 1 < toks.Count AndAlso toks(k).IsWord("IF") AndAlso toks(k + 1).IsWord("EXISTS") Then ifExists = True : k += 2
                        Select Case what
                            Case "TABLE", "VIEW"
                                For Each p As Integer() In Lexer.SplitTop(toks, k, toks.Count)
                                    Dim j As Integer = p(0), isTemp As Boolean
                                    Dim name As String = Ddl.TableName(_ctx, toks, j, isTemp)
                                    Dim schema As String = If(isTemp, "temp", "main")
                                    Dim exists As Object = db.Scalar("SELECT name FROM " & schema & ".sqlite_master WHERE type = @p0 AND name = @p1 COLLATE NOCASE", what.ToLowerInvariant, name)
                                    If exists Is Nothing OrElse TypeOf exists Is DBNull Then
                                        If ifExists Then Continue For
                                        Throw New SqlError(3701, "Cannot drop the " & what.ToLowerInvariant & " '" & toks(p(0)).Value & "', because it does not exist or you do not have permission.", 11)
                                    End If
                                    db.Exec("DROP " & what & " " & schema & "." & Lexer.QuoteName(CStr(exists)))
                                    If what = "TABLE" Then
                                        Try
                                            db.Exec("DELETE FROM sqlite_sequence WHERE name = @p0", CStr(exists))
                                        Catch ex As SqliteException
                                        End Try
                                    End If
                                Next
                            Case "INDEX"
                                For Each p As Integer() In Lexer.SplitTop(toks, k, toks.Count)
                                    Dim name As String = toks(p(0)).Value
                                    ' DROP INDEX t.ix / DROP INDEX ix ON t
                                    If p(1) - p(0) >= 3 AndAlso toks(p(0) + 1).IsOp(".") Then name = toks(p(0) + 2).Value
                                    db.Exec("DROP INDEX " & If(ifExists, "IF EXISTS ", "") & Lexer.QuoteName(name))
                                Next
                            Case "DATABASE"
                                DropDatabase(toks(k).Value)
                            Case Else
                                Throw New SqlError(50000, "The SQL Server stand-in cannot run DROP " & what & ": " & Shorten(text))
                        End Select
                    Case "TRUNCATE"
                        Dim j As Integer = k
                        If toks(j).IsWord("TABLE") Then j += 1
                        Dim isTemp As Boolean
                        Dim name As String = Ddl.TableName(_ctx, toks, j, isTemp)
                        db.Exec("DELETE FROM " & Lexer.QuoteName(name))
                        Try
                            db.Exec("DELETE FROM sqlite_sequence WHERE name = @p0 COLLATE NOCASE", name)
                        Catch ex As SqliteException
                        End Try
                End Select
            Finally
                db.InvalidateSchema()
            End Try
        End Sub

        ' CREATE / ALTER VIEW name [(cols)] AS select
        Private Function ViewSql(ByVal toks As List(Of Token), ByVal i As Integer) As String
            Dim isTemp As Boolean
            Dim name As String = Ddl.TableName(_ctx, toks, i, isTemp)
            Dim cols As String = ""
            If i < toks.Count AndAlso toks(i).IsOp("(") Then
                Dim e As Integer = Lexer.MatchParen(toks, i)
                cols = " (" & String.Join(", ", toks.GetRange(i + 1, e - i - 1).Where(Function(t) t.IsName).Select(Function(t) Lexer.QuoteName(t.Value))) & ")"
                i = e + 1
            End If
            While i < toks.Count AndAlso Not toks(i).IsWord("AS")
                ' WITH SCHEMABINDING and other view options are skipped unchecked. In SQL Server,
                ' SCHEMABINDING blocks changes to the tables the view uses.
                i += 1    ' WITH SCHEMABINDING ...
            End While
            Dim body As List(Of Token) = toks.GetRange(i + 1, toks.Count - i - 1)
            Return "CREATE VIEW " & Lexer.QuoteName(name) & cols & " AS " & New Rewriter(_ctx, body).Run()
        End Function
#End Region

#Region " Databases: CREATE / DROP / BACKUP / RESTORE "
        ' A name or path given as a literal, a variable or a bare name.
        Private Function ValueAt(ByVal toks As List(Of Token), ByVal i As Integer) As String
            Dim t As Token = toks(i)
            If t.Kind = TokKind.Var Then
                Dim v As VarInfo = Nothing
                If Not _ctx.Vars.TryGetValue(t.Value, v) Then Throw New SqlError(137, "Must declare the scalar variable """ & t.Value & """.", 15)
                Return AsText(v.Value)
            End If
            Return t.Value
        End Function

        ' A path that the client wrote (a Windows path under Mono, relative paths from the data folder).
        Private Shared Function LocalPath(ByVal p As String) As String
            Dim s As String = p.Trim
            If Path.DirectorySeparatorChar = "/"c AndAlso s.Contains("\") Then
                s = s.Replace("\"c, "/"c)
                If s.Length > 2 AndAlso s(1) = ":"c Then s = s.Substring(2)
            End If
            If Not Path.IsPathRooted(s) Then s = Path.Combine(Database.DataFolder, s)
            Return Path.GetFullPath(s)
        End Function

        Private Sub DropDatabase(ByVal name As String)
            If Not Database.Exists(name) Then Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.", 11)
            Dim db As Database = Database.Get(name)
            ' Only this session's current database counts as in use; the file is deleted even if
            ' other sessions have it selected without a transaction. SQL Server refuses with error
            ' 3702 while any connection uses the database.
            If db Is _s.Db Then Throw New SqlError(3702, "Cannot drop database """ & name & """ because it is currently in use.")
            SyncLock db.Gate
                If db.TxnOpen Then Throw New SqlError(3702, "Cannot drop database """ & name & """ because it is currently in use.")
                db.CloseConnection()
                For Each ext As String In {"", "-wal", "-shm", "-journal"}
                    If File.Exists(Database.FileOf(name) & ext) Then File.Delete(Database.FileOf(name) & ext)
                Next
            End SyncLock
            Database.Forget(name)
        End Sub

        ' BACKUP DATABASE name TO DISK = 'file' [WITH ...]: a copy of the database's SQLite file.
        Private Sub Backup(ByVal toks As List(Of Token))
            If toks.Count < 6 OrElse Not toks(1).IsWord("DATABASE") Then Throw New SqlError(50000, "The SQL Server stand-in runs only BACKUP DATABASE name TO DISK = 'file'.")
            Dim name As String = ValueAt(toks, 2)
            Dim i As Integer = toks.FindIndex(Function(t) t.IsWord("DISK"))
            If i < 0 OrElse i + 2 >= toks.Count Then Throw New SqlError(50000, "The SQL Server stand-in runs only BACKUP DATABASE name TO DISK = 'file'.")
            Dim target As String = LocalPath(ValueAt(toks, i + 2))
            If Not Database.Exists(name) Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            Dim db As Database = Database.Get(name)
            SyncLock db.Gate
                If db.TxnOpen Then Throw New SqlError(3021, "Cannot perform a backup or restore operation within a transaction.")
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' An existing backup file is always replaced, and any WITH options are ignored.
                ' SQL Server by default (NOINIT) appends the new backup set to the existing media.
                If File.Exists(target) Then File.Delete(target)
                db.Exec("VACUUM INTO @p0", target)
            End SyncLock
            Dim pages As Long = New FileInfo(target).Length \ 8192
            _sink.Info("Processed " & pages & " pages for database '" & name & "'.")
            _sink.Info("BACKUP DATABASE successfully processed " & pages & " pages.")
        End Sub

        ' RESTORE DATABASE name FROM DISK = 'file' [WITH REPLACE, MOVE ...]: the backup becomes the database's SQLite file.
        Private Sub Restore(ByVal toks As List(Of Token))
            If toks.Count < 6 OrElse Not toks(1).IsWord("DATABASE") Then Throw New SqlError(50000, "The SQL Server stand-in runs only RESTORE DATABASE name FROM DISK = 'file'.")
            Dim name As String = ValueAt(toks, 2)
            Dim i As Integer = toks.FindIndex(Function(t) t.IsWord("DISK"))
            If i < 0 OrElse i + 2 >= toks.Count Then Throw New SqlError(50000, "The SQL Server stand-in runs only RESTORE DATABASE name FROM DISK = 'file'.")
            Dim given As String = ValueAt(toks, i + 2)
            Dim source As String = LocalPath(given)
            If Not File.Exists(source) Then Throw New SqlError(3201, "Cannot open backup device '" & given & "'. Operating system error 2(The system cannot find the file specified.).")
            Dim head(15) As Byte
            Using f As FileStream = File.OpenRead(source)
                f.Read(head, 0, 16)
            End Using
            If Text.Encoding.ASCII.GetString(head, 0, 15) <> "SQLite format 3" Then
                Throw New SqlError(3241, "The media family on device '" & given & "' is incorrectly formed. SQL Server cannot process this media family.")
            End If
            ' RESTORE creates the database if needed and always overwrites an existing one, with
            ' WITH REPLACE and MOVE ignored. SQL Server refuses to overwrite an unrelated existing
            ' database without REPLACE (error 3154).
            Dim db As Database = Database.Get(name)
            ' Only use by this session and open transactions block the restore. SQL Server needs
            ' exclusive access and fails with error 3101 whenever any other connection uses the
            ' database.
            If db Is _s.Db Then Throw New SqlError(3102, "RESTORE cannot process database '" & name & "' because it is in use by this session.")
            SyncLock db.Gate
                If db.TxnOpen Then Throw New SqlError(3101, "Exclusive access could not be obtained because the database is in use.")
                db.CloseConnection()
                Dim file0 As String = Database.FileOf(name)
                For Each ext As String In {"-wal", "-shm", "-journal"}
                    If File.Exists(file0 & ext) Then File.Delete(file0 & ext)
                Next
                File.Copy(source, file0, True)
            End SyncLock
            _sink.Info("RESTORE DATABASE successfully processed database '" & name & "'.")
        End Sub
#End Region

    End Class

End Namespace
