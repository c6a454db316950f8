' Stands in for Microsoft SQL Server: one database (Initial Catalog) = one SQLite file in the data folder,
' with the SQL Server sessions' transactions on its connection.
Imports System.IO
Imports System.Threading
Imports Mono.Data.Sqlite

Namespace Engine

    Public Class Database

#Region " Registry "
        Public Shared DataFolder As String = "."
        Private Shared ReadOnly All As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

        ' The database of that name; its file is made on first use.
        Public Shared Function [Get](ByVal name As String) As Database
            If String.IsNullOrWhiteSpace(name) Then name = "master"
            SyncLock All
                Dim db As Database = Nothing
                If Not All.TryGetValue(name, db) Then
                    If name.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 OrElse name.Contains("..") Then Throw New SqlError(4060, "Cannot open database """ & name & """ requested by the login. The login failed.", 11)
                    ' A name not seen before makes a new, empty database file on first connection
                    ' instead of failing. SQL Server refuses a login to a database that does not
                    ' exist with error 4060.
                    db = New Database(name)
                    All(name) = db
                End If
                Return db
            End SyncLock
        End Function

        Public Shared Function FileOf(ByVal name As String) As String
            Return Path.Combine(DataFolder, name & ".sqlite")
        End Function

        Public Shared Function Exists(ByVal name As String) As Boolean
            Return File.Exists(FileOf(name))
        End Function

        Public Shared Sub Forget(ByVal name As String)
            SyncLock All
                All.Remove(name)
            End SyncLock
        End Sub
#End Region

#Region " Fields "
        Public ReadOnly Name As String
        Public ReadOnly Gate As New Object()     ' held while a statement runs; pulsed when a transaction ends
        Private _conn As SqliteConnection
        Private _schema As Dictionary(Of String, Dictionary(Of String, TypeSpec))

        ' Transaction state: one SQLite transaction, shared by the sessions that began one (each with its savepoint).
        Public TxnOpen As Boolean
        Public ReadOnly Participants As New List(Of Session)
        Private _spCounter As Integer
#End Region

        Private Sub New(ByVal name As String)
            Me.Name = name
        End Sub

#Region " Connection "
        Public ReadOnly Property Conn As SqliteConnection
            Get
                If _conn Is Nothing Then Open()
                Return _conn
            End Get
        End Property

        Private Sub Open()
            Directory.CreateDirectory(DataFolder)
            Dim c As New SqliteConnection("Data Source=" & FileOf(Name) & ";Version=3;")
            c.Open()
            _conn = c
            Exec("PRAGMA foreign_keys = ON")
            Exec("PRAGMA journal_mode = WAL")
            Exec("PRAGMA synchronous = NORMAL")
            ' SQL Server's catalog views that the code reads
            Exec("CREATE TEMP VIEW IF NOT EXISTS sysobjects AS SELECT m.rowid AS id, m.name COLLATE NOCASE AS name, " &
                 "CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS xtype, CASE m.type WHEN 'table' THEN 'U' ELSE 'V' END AS type, " &
                 "1 AS uid, 0 AS parent_obj, '' AS crdate FROM main.sqlite_master m " &
                 "WHERE m.type IN ('table','view') AND m.name NOT LIKE 'sqlite\_%' ESCAPE '\'")
            ' sysobjects here holds only tables and views, with a fixed empty crdate, uid 1 and
            ' parent_obj 0. SQL Server's sysobjects also lists constraints, procedures and other
            ' objects, with real creation dates. syscolumns here has a typename column, which SQL
            ' Server's syscolumns does not have.
            Exec("CREATE TEMP VIEW IF NOT EXISTS syscolumns AS SELECT m.rowid AS id, p.name COLLATE NOCASE AS name, p.cid + 1 AS colid, " &
                 "CASE WHEN p.""notnull"" THEN 0 ELSE 1 END AS isnullable, " &
                 "CASE WHEN substr(lower(p.type),1,2) = 't_' THEN substr(p.type,3) ELSE lower(p.type) END AS typename " &
                 "FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table','view')")
        End Sub

        Public Sub CloseConnection()
            If _conn IsNot Nothing Then
                Try
                    _conn.Close()
                    _conn.Dispose()
                Catch ex As Exception
                End Try
                _conn = Nothing
            End If
            TxnOpen = False
            Participants.Clear()
            InvalidateSchema()
        End Sub

        Public Sub Exec(ByVal sql As String, ParamArray args() As Object)
            Using cmd As New SqliteCommand(sql, Conn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, args(i)))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function Scalar(ByVal sql As String, ParamArray args() As Object) As Object
            Using cmd As New SqliteCommand(sql, Conn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, args(i)))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function Rows(ByVal sql As String, ParamArray args() As Object) As List(Of Object())
            Dim list As New List(Of Object())
            Using cmd As New SqliteCommand(sql, Conn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, args(i)))
                Next
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        list.Add(row)
                    End While
                End Using
            End Using
            Return list
        End Function
#End Region

#Region " Schema "
        Public Sub InvalidateSchema()
            _schema = Nothing
            _allLoaded = False
        End Sub

        Private _allLoaded As Boolean

        ' Declared SQL Server type of table.column (tables of main and temp), or Nothing.
        Public Function ColumnType(ByVal table As String, ByVal column As String) As TypeSpec
            Dim t As TypeSpec = Nothing
            If TableColumns(table).TryGetValue(column, t) Then Return t
            Return Nothing
        End Function

        ' The type of a column of that name in any table.
        Public Function AnyColumnType(ByVal column As String) As TypeSpec
            If Not _allLoaded Then
                For Each r As Object() In Rows("SELECT name FROM main.sqlite_master WHERE type IN ('table','view') UNION ALL SELECT name FROM temp.sqlite_master WHERE type = 'table'")
                    TableColumns(CStr(r(0)))
                Next
                _allLoaded = True
            End If
            For Each cols As Dictionary(Of String, TypeSpec) In Schema.Values
                Dim t As TypeSpec = Nothing
                If cols.TryGetValue(column, t) AndAlso t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function

        ' The columns of a table with their types (empty when there is no such table); read once until the schema changes.
        Public Function TableColumns(ByVal table As String) As Dictionary(Of String, TypeSpec)
            Dim cols As Dictionary(Of String, TypeSpec) = Nothing
            If table Is Nothing Then Return New Dictionary(Of String, TypeSpec)(StringComparer.OrdinalIgnoreCase)
            If Schema.TryGetValue(table, cols) Then Return cols
            cols = New Dictionary(Of String, TypeSpec)(StringComparer.OrdinalIgnoreCase)
            For Each schemaName As String In {"temp", "main"}
                Dim sql As Object = Scalar("SELECT sql FROM " & schemaName & ".sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", table)
                If sql Is Nothing Then Continue For
                Dim sqlText As String = If(TryCast(sql, String), "")
                For Each c As Object() In Rows("SELECT name, type FROM pragma_table_info(@p0, @p1)", table, schemaName)
                    Dim typ As String = If(TypeOf c(1) Is String, CStr(c(1)), "")
                    If String.Equals(typ, "INTEGER", StringComparison.OrdinalIgnoreCase) Then
                        ' identity: its SQL Server type from the comment in the table's text
                        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sqlText, Text.RegularExpressions.Regex.Escape(Lexer.QuoteName(CStr(c(0)))) & "\s+INTEGER\s*/\*tsql:([^*]+)\*/", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If m.Success Then typ = m.Groups(1).Value
                    End If
                    cols(CStr(c(0))) = TypeSpec.Parse(typ)
                Next
                Exit For
            Next
            Schema(table) = cols
            Return cols
        End Function

        Public Function HasTable(ByVal table As String) As Boolean
            Return TableColumns(table).Count > 0
        End Function

        Private ReadOnly Property Schema As Dictionary(Of String, Dictionary(Of String, TypeSpec))
            Get
                If _schema Is Nothing Then _schema = New Dictionary(Of String, Dictionary(Of String, TypeSpec))(StringComparer.OrdinalIgnoreCase)
                Return _schema
            End Get
        End Property

        ' The CREATE TABLE text of a table (main schema), with its exact name.
        Public Function TableSql(ByVal table As String, ByRef exactName As String) As String
            Dim rs As List(Of Object()) = Rows("SELECT name, sql FROM main.sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", table)
            If rs.Count = 0 Then Return Nothing
            exactName = CStr(rs(0)(0))
            Return CStr(rs(0)(1))
        End Function

        ' Replaces the CREATE TABLE text of a table (changes that leave the stored rows as they are: defaults, constraints, types).
        Public Sub SetTableSql(ByVal exactName As String, ByVal sql As String)
            Dim v As Long = CLng(Scalar("PRAGMA schema_version"))
            Exec("PRAGMA writable_schema = ON")
            Try
                Exec("UPDATE main.sqlite_master SET sql = @p0 WHERE type = 'table' AND name = @p1", sql, exactName)
                Exec("PRAGMA schema_version = " & (v + 1).ToString)
            Finally
                Exec("PRAGMA writable_schema = OFF")
            End Try
            InvalidateSchema()
        End Sub
#End Region

#Region " Transactions "
        ' Waits (holding Gate) up to ms for another session's transaction to end. True when none is open.
        Public Function WaitForOtherTxn(ByVal s As Session, ByVal ms As Integer) As Boolean
            Dim until As DateTime = DateTime.Now.AddMilliseconds(ms)
            While TxnOpen AndAlso Not Participants.Contains(s)
                Dim left As Integer = CInt((until - DateTime.Now).TotalMilliseconds)
                If left <= 0 Then Return False
                Monitor.Wait(Gate, left)
            End While
            Return True
        End Function

        Public Sub BeginTran(ByVal s As Session)
            ' BEGIN TRAN waits up to three seconds for another session's open transaction. If that
            ' transaction is still open afterwards, this session joins it as one more participant.
            ' In SQL Server, each session's BEGIN TRAN starts its own transaction at once, and
            ' locks come only from later statements.
            WaitForOtherTxn(s, 3000)
            If Not TxnOpen Then
                Exec("BEGIN IMMEDIATE")
                TxnOpen = True
            End If
            _spCounter += 1
            s.Savepoint = "sp_" & s.Id & "_" & _spCounter
            Exec("SAVEPOINT " & s.Savepoint)
            Participants.Add(s)
        End Sub

        Public Sub CommitTran(ByVal s As Session)
            ' A session's COMMIT only leaves the shared transaction. Its work is written when the
            ' last participant commits and is lost if that last one rolls back. SQL Server commits
            ' each session's transaction on its own.
            Participants.Remove(s)
            If Participants.Count = 0 AndAlso TxnOpen Then
                TxnOpen = False
                Try
                    Exec("COMMIT")
                Finally
                    Monitor.PulseAll(Gate)
                End Try
            End If
        End Sub

        Public Sub RollbackTran(ByVal s As Session)
            Participants.Remove(s)
            If Participants.Count = 0 Then
                If TxnOpen Then
                    TxnOpen = False
                    Try
                        Exec("ROLLBACK")
                    Catch ex As Exception
                    Finally
                        Monitor.PulseAll(Gate)
                    End Try
                End If
                InvalidateSchema()
            Else
                Try
                    ' A rollback by one of several participants returns to its own savepoint on
                    ' the shared connection. That also undoes other sessions' work done after that
                    ' savepoint. In SQL Server, a rollback touches only the session's own
                    ' transaction.
                    Exec("ROLLBACK TO " & s.Savepoint)
                Catch ex As Exception
                End Try
                InvalidateSchema()
            End If
        End Sub

        Public Sub SaveTran(ByVal s As Session, ByVal name As String)
            Exec("SAVEPOINT " & Lexer.QuoteName("u_" & s.Id & "_" & name))
        End Sub

        Public Sub RollbackToSave(ByVal s As Session, ByVal name As String)
            Exec("ROLLBACK TO " & Lexer.QuoteName("u_" & s.Id & "_" & name))
            InvalidateSchema()
        End Sub
#End Region

    End Class

End Namespace
