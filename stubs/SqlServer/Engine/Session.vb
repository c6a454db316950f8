' Stands in for Microsoft SQL Server: a client session (one TDS connection) and SQL Server's errors.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Engine

#Region " SqlError "
    ' An error as SQL Server reports it: number, severity class, message.
    Public Class SqlError
        Inherits Exception

        Public ReadOnly Number As Integer
        Public ReadOnly [Class] As Byte
        ''' <summary>
        ''' State is always 1 here, whereas SQL Server reports a state that varies with the cause of
        ''' the error.
        ''' </summary>
        Public ReadOnly State As Byte = 1

        Public Sub New(ByVal number As Integer, ByVal message As String, Optional ByVal cls As Byte = 16)
            MyBase.New(message)
            Me.Number = number
            Me.Class = cls
        End Sub

        ' Errors after which SQL Server goes on with the next statement of the batch.
        Public ReadOnly Property StatementOnly As Boolean
            Get
                Select Case Number
                    Case 2627, 2601, 547, 515, 8152, 2628, 245, 8114, 220, 8115, 50000, 3902, 3903, 537, 8134
                        Return True
                End Select
                Return False
            End Get
        End Property
    End Class
#End Region

    Public Class Session

#Region " Fields "
        Private Shared _next As Integer = 50
        Public ReadOnly Id As Integer
        Public Db As Database
        Public LoginDb As String = "master"
        Public UserName As String = ""

        ' transaction
        Public TranCount As Integer
        Public TxnDb As Database
        Public Savepoint As String
        Public Descriptor As Long

        ' state read by @@ variables
        Public LastIdentity As Object = DBNull.Value
        Public LastRowCount As Long
        Public LastError As Integer

        ' #temp tables: T-SQL name -> SQLite temp table, per database
        Public ReadOnly TempTables As New List(Of KeyValuePair(Of Database, String))
#End Region

        Public Sub New()
            Id = Threading.Interlocked.Increment(_next)
        End Sub

        Public Function TempName(ByVal tsqlName As String) As String
            Return tsqlName & "__s" & Id
        End Function

#Region " Transactions "
        Public Sub Begin()
            If TranCount > 0 Then
                TranCount += 1
                Return
            End If
            Db.BeginTran(Me)
            TxnDb = Db
            TranCount = 1
            Descriptor = (CLng(Id) << 32) Or (DateTime.Now.Ticks And &HFFFFFFL)
        End Sub

        ' True when the outermost COMMIT ended the transaction.
        Public Function Commit() As Boolean
            If TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            TranCount -= 1
            If TranCount > 0 Then Return False
            TxnDb.CommitTran(Me)
            TxnDb = Nothing
            Return True
        End Function

        Public Sub Rollback()
            If TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            TranCount = 0
            TxnDb.RollbackTran(Me)
            TxnDb = Nothing
        End Sub

        ' Ends the session: open transaction rolled back, #temp tables dropped.
        Public Sub Reset()
            If TranCount > 0 AndAlso TxnDb IsNot Nothing Then
                SyncLock TxnDb.Gate
                    Try
                        Rollback()
                    Catch ex As Exception
                    End Try
                End SyncLock
            End If
            TranCount = 0
            For Each kv As KeyValuePair(Of Database, String) In TempTables
                SyncLock kv.Key.Gate
                    Try
                        kv.Key.Exec("DROP TABLE IF EXISTS temp." & Lexer.QuoteName(kv.Value))
                        kv.Key.InvalidateSchema()
                    Catch ex As Exception
                    End Try
                End SyncLock
            Next
            TempTables.Clear()
        End Sub
#End Region

    End Class

#Region " SQLite errors as SQL Server errors "
    Public Module ErrorMap

        ' The SQL Server error for a SQLite error met while running a statement.
        Public Function FromSqlite(ByVal ex As Exception, ByVal db As Database, ByVal stmtKind As String, ByVal stmtText As String) As SqlError
            Dim msg As String = ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " ")
            Dim m As Match
            Dim dbName As String = db.Name
            m = Regex.Match(msg, "UNIQUE constraint failed: ([^ ,]+(?:, [^ ,]+)*)")
            If m.Success Then
                Dim cols() As String = m.Groups(1).Value.Split(","c)
                Dim table As String = cols(0).Trim.Split("."c)(0)
                Dim names As New List(Of String)
                For Each c As String In cols
                    Dim p() As String = c.Trim.Split("."c)
                    names.Add(p(p.Length - 1))
                Next
                Dim kind As String = "UNIQUE KEY"
                Dim cname As String = FindKeyName(db, table, names, kind)
                If kind = "INDEX" Then
                    ' SQL Server puts the duplicate key values in the parentheses, but this stub
                    ' puts the column names there, and it always names the schema dbo.
                    Return New SqlError(2601, "Cannot insert duplicate key row in object 'dbo." & table & "' with unique index '" & cname & "'. The duplicate key value is (" & String.Join(", ", names) & ").", 14)
                End If
                Return New SqlError(2627, "Violation of " & kind & " constraint '" & cname & "'. Cannot insert duplicate key in object 'dbo." & table & "'. The duplicate key value is (" & String.Join(", ", names) & ").", 14)
            End If
            ' SQL Server's 547 messages also name the constraint, table and column. This stub
            ' gives only the database, both for foreign keys and, below, for CHECK constraints.
            If msg.Contains("FOREIGN KEY constraint failed") Then
                Dim verb As String = If(stmtKind = "", "INSERT", stmtKind)
                If verb = "DELETE" Then
                    Return New SqlError(547, "The DELETE statement conflicted with the REFERENCE constraint. The conflict occurred in database """ & dbName & """. The statement has been terminated.")
                End If
                Return New SqlError(547, "The " & verb & " statement conflicted with the FOREIGN KEY constraint. The conflict occurred in database """ & dbName & """. The statement has been terminated.")
            End If
            m = Regex.Match(msg, "CHECK constraint failed: ?([^ ]*)")
            If m.Success Then
                Return New SqlError(547, "The " & If(stmtKind = "", "INSERT", stmtKind) & " statement conflicted with the CHECK constraint """ & m.Groups(1).Value & """. The conflict occurred in database """ & dbName & """. The statement has been terminated.")
            End If
            m = Regex.Match(msg, "NOT NULL constraint failed: ([^ .]+)\.([^ ]+)")
            If m.Success Then
                Return New SqlError(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & dbName & ".dbo." & m.Groups(1).Value & "'; column does not allow nulls. " & If(stmtKind = "", "INSERT", stmtKind) & " fails.")
            End If
            m = Regex.Match(msg, "no such table: (?:main\.|temp\.)?([^ ]+)")
            If m.Success Then Return New SqlError(208, "Invalid object name '" & CleanName(m.Groups(1).Value) & "'.")
            m = Regex.Match(msg, "no such column: ([^ ]+)")
            If m.Success Then Return New SqlError(207, "Invalid column name '" & CleanName(m.Groups(1).Value) & "'.")
            m = Regex.Match(msg, "ambiguous column name: ([^ ]+)")
            If m.Success Then Return New SqlError(209, "Ambiguous column name '" & m.Groups(1).Value & "'.")
            m = Regex.Match(msg, "no such function: ([^ ]+)")
            If m.Success Then Return New SqlError(195, "'" & m.Groups(1).Value & "' is not a recognized built-in function name. Statement: " & Shorten(stmtText))
            m = Regex.Match(msg, "(?:table|index|view) ""?([^ ""]+)""? already exists")
            If m.Success Then Return New SqlError(2714, "There is already an object named '" & CleanName(m.Groups(1).Value) & "' in the database.")
            If msg.Contains("database is locked") OrElse msg.Contains("database table is locked") Then
                Return New SqlError(1222, "Lock request time out period exceeded.")
            End If
            m = Regex.Match(msg, "near ""([^""]*)"": syntax error")
            ' SQL Server's message 102 ends after the quoted token, but the stub appends its own
            ' note and the shortened statement text.
            If m.Success Then Return New SqlError(102, "Incorrect syntax near '" & m.Groups(1).Value & "'. The SQL Server stand-in could not run: " & Shorten(stmtText), 15)
            Return New SqlError(50000, "The SQL Server stand-in could not run the statement (" & msg & "): " & Shorten(stmtText))
        End Function

        ' Name and kind (PRIMARY KEY / UNIQUE KEY / INDEX) of the unique key over those columns.
        Private Function FindKeyName(ByVal db As Database, ByVal table As String, ByVal cols As List(Of String), ByRef kind As String) As String
            Try
                Dim want As String = String.Join(",", cols).ToLowerInvariant
                ' unique indexes made by CREATE UNIQUE INDEX
                For Each r As Object() In db.Rows("SELECT name FROM main.sqlite_master WHERE type = 'index' AND tbl_name = @p0 AND sql IS NOT NULL", table)
                    Dim ix As String = CStr(r(0))
                    Dim ic As New List(Of String)
                    For Each c As Object() In db.Rows("SELECT name FROM pragma_index_info(@p0)", ix)
                        ic.Add(CStr(c(0)))
                    Next
                    If String.Join(",", ic).ToLowerInvariant = want Then kind = "INDEX" : Return ix
                Next
                Dim exact As String = Nothing
                Dim sql As String = db.TableSql(table, exact)
                If sql IsNot Nothing Then
                    For Each item As String In Ddl.TableItems(sql)
                        Dim t As List(Of Token) = Lexer.Tokenize(item)
                        If t.Count > 2 AndAlso t(0).IsWord("CONSTRAINT") Then
                            Dim isPk As Boolean = t(2).IsWord("PRIMARY")
                            If (isPk OrElse t(2).IsWord("UNIQUE")) Then
                                Dim open As Integer = t.FindIndex(Function(x) x.IsOp("("))
                                If open > 0 Then
                                    Dim names As New List(Of String)
                                    For k As Integer = open + 1 To t.Count - 1
                                        If t(k).IsName AndAlso Not t(k).IsWord("ASC", "DESC") Then names.Add(t(k).Value)
                                        If t(k).IsOp(")") Then Exit For
                                    Next
                                    If String.Join(",", names).ToLowerInvariant = want Then
                                        kind = If(isPk, "PRIMARY KEY", "UNIQUE KEY")
                                        Return t(1).Value
                                    End If
                                End If
                            End If
                        ElseIf t.Count > 0 AndAlso cols.Count = 1 AndAlso String.Equals(t(0).Value, cols(0), StringComparison.OrdinalIgnoreCase) Then
                            For k As Integer = 1 To t.Count - 3
                                If t(k).IsWord("CONSTRAINT") AndAlso (t(k + 2).IsWord("PRIMARY") OrElse t(k + 2).IsWord("UNIQUE")) Then
                                    kind = If(t(k + 2).IsWord("PRIMARY"), "PRIMARY KEY", "UNIQUE KEY")
                                    Return t(k + 1).Value
                                End If
                            Next
                            For k As Integer = 1 To t.Count - 1
                                ' SQL Server gives an unnamed primary key a generated name that
                                ' starts with PK__ and ends in a hex suffix. This stub uses PK_
                                ' plus the whole table name.
                                If t(k).IsWord("PRIMARY") Then kind = "PRIMARY KEY" : Return "PK_" & table
                            Next
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            ' SQL Server gives an unnamed unique key a generated UQ__ name with a hex suffix. This
            ' stub returns UQ_ plus the table name, and does so for every key it could not match.
            Return "UQ_" & table
        End Function

        Private Function CleanName(ByVal s As String) As String
            s = s.Trim(""""c)
            Dim i As Integer = s.IndexOf("__s", StringComparison.Ordinal)
            If s.StartsWith("#") AndAlso i > 0 Then s = s.Substring(0, i)
            Return s
        End Function

        Public Function Shorten(ByVal s As String) As String
            s = Regex.Replace(s, "\s+", " ").Trim
            If s.Length > 400 Then s = s.Substring(0, 400) & " ..."
            Return s
        End Function

    End Module
#End Region

End Namespace
