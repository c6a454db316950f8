' Runs schema-maintenance and seed-data SQL against SQL Server, and locks or unlocks a record
' through GN_LockedRecords. The shared Lock_Recod and Unlock_Recod open their own connection from
' CnString and commit their own transaction. Every instance method instead runs on the Connection_
' and Transaction_ given through the two-argument constructor or the properties, so opening,
' committing and closing those stay with the caller. Each instance method builds a T-SQL batch as
' text, mostly guarded by an IF existence check so it can be rerun, executes it and returns
' whether it ran without error. Errors are written into Err_ instead of being thrown.
Imports ERP_Common.Enums
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Namespace General
    Public Class Operations

        ''' <summary>
        ''' Prefix joined with the method name to fill Err_.ErrRutine; the two shared subs write
        ''' their full routine names literally instead.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.General.Operations."

#Region "Properties"

        ''' <summary>
        ''' Transaction given to every command of the instance methods; it has to belong to
        ''' Connection_, and SqlClient refuses to run a command that omits it while Connection_ has
        ''' a pending transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Connection used by all instance methods; none of them opens it, so it must already be
        ''' open when they are called.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(value As SqlConnection)
                Connection_ = value
            End Set
        End Property

#End Region

#Region "New"

        ''' <summary>
        ''' Stores the caller's transaction and connection so every instance method joins the same
        ''' unit of work; commit or rollback stays with the caller.
        ''' </summary>
        Public Sub New(_Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves both fields Nothing; set Connection and Transaction through the properties first,
        ''' or ExecuteNonQuery throws, the error is recorded in Err_ and the method returns False.
        ''' </summary>
        Public Sub New()
        End Sub


#End Region


#Region "Functions"

        ''' <summary>
        ''' Writes a lock row in its own short transaction, apart from any instance's Connection_
        ''' and Transaction_, so the lock is committed at once. The commit happens only when Insert_
        ''' returns True; on False or an exception the transaction stays uncommitted and closing the
        ''' connection below rolls it back.
        ''' </summary>
        Public Shared Sub Lock_Recod(ByVal GN_Fix_LockedRecordsType_ID_ As GN_Fix_LockedRecordsType, ByVal Record_RowID_ As Double)
            Dim Connection As New SqlConnection(CnString)
            Dim Transaction As SqlTransaction
            Try
                Connection.Open()
                Transaction = Connection.BeginTransaction()

                Dim Obj As New ERP_DatabaseLayer.General.GN_LockedRecords(Transaction, Connection)
                If Obj.Insert_(GN_Fix_LockedRecordsType_ID_, Record_RowID_) = True Then
                    Transaction.Commit()
                End If

            Catch On_Err As SqlException
                ' SQL errors store the message and a number built as Err.Number, a slash, then the
                ' exception's ErrorCode; no exception leaves the sub.
                Err_.ErrDesc = On_Err.Message
                Err_.ErrNumber = Err.Number & "/" & On_Err.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.Operations.Lock_Recod"
            Catch On_Err As Exception
                ' Other exceptions are recorded through the VB Err object, which carries the
                ' description and number of the exception just caught.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.Operations.Lock_Recod"
            End Try

            ' Reached after either catch too, since nothing escapes the Try; the State check skips
            ' Close when Open itself failed.
            If Connection.State = ConnectionState.Open Then Connection.Close()
            Transaction = Nothing
            Connection = Nothing
        End Sub

        ''' <summary>
        ''' Counterpart of Lock_Recod: removes the lock row in its own transaction and commits only
        ''' when Delete_ returns True, with the same error recording and rollback on close.
        ''' </summary>
        Public Shared Sub Unlock_Recod(ByVal GN_Fix_LockedRecordsType_ID_ As GN_Fix_LockedRecordsType, ByVal Record_RowID_ As Double)
            Dim Connection As New SqlConnection(CnString)
            Dim Transaction As SqlTransaction

            Try
                Connection.Open()
                Transaction = Connection.BeginTransaction
                Dim Obj As New ERP_DatabaseLayer.General.GN_LockedRecords(Transaction, Connection)
                If Obj.Delete_(GN_Fix_LockedRecordsType_ID_, Record_RowID_) = True Then
                    Transaction.Commit()
                End If
            Catch On_Err As SqlException
                Err_.ErrDesc = On_Err.Message
                Err_.ErrNumber = Err.Number & "/" & On_Err.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.Operations.Unlock_Recod"
            Catch On_Err As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.Operations.Unlock_Recod"
            End Try

            If Connection.State = ConnectionState.Open Then Connection.Close()
            Transaction = Nothing
            Connection = Nothing
        End Sub

        ''' <summary>
        ''' Adds the column only when SYSCOLUMNS has no entry of that name for the user table, so a
        ''' rerun changes nothing and still returns True. _ColumnDefinition follows the bracketed
        ''' name as raw SQL: table Orders, column Note and definition NVARCHAR(200) NULL give ADD
        ''' [Note] NVARCHAR(200) NULL. True only means the batch ran without error.
        ''' </summary>
        Public Function ALTER_TABLE_ADD_Column(ByVal _TableName As String, ByVal _ColumnName As String, ByVal _ColumnDefinition As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                ' OBJECT_ID with 'U' returns NULL for a missing table, making the count 0; the
                ' ALTER then runs, fails on the missing table, and the result is False.
                SqlCommandText &= "IF (SELECT COUNT(*) FROM SYSCOLUMNS WHERE id=OBJECT_ID('" & _TableName & "','U') AND name='" & _ColumnName & "') = 0" & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     ALTER TABLE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     ADD [" & _ColumnName & "] " & _ColumnDefinition & " " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                ' 300 seconds instead of the 30-second default, giving schema changes on large
                ' tables room to finish.
                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                ' Set only after ExecuteNonQuery returns, so any exception leaves the initial
                ' False.
                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_Column"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_Column"

            Finally
                ' Runs on success and failure alike; only the command is disposed, so the
                ' connection and transaction remain usable for the caller's next call.
                SqlCommand_.Dispose()

            End Try

            Return _Result_

        End Function

        ''' <summary>
        ''' Changes an existing column; the guard needs exactly one matching SYSCOLUMNS row, so a
        ''' missing column or table skips the ALTER and still returns True. _ColumnDefinition
        ''' carries the new type and nullability in one string, as in INT NOT NULL.
        ''' </summary>
        Public Function ALTER_TABLE_ALTER_Column_DataType(ByVal _TableName As String, ByVal _ColumnName As String, ByVal _ColumnDefinition As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "IF (SELECT COUNT(*) FROM SYSCOLUMNS WHERE id=OBJECT_ID('" & _TableName & "','U') AND name='" & _ColumnName & "') = 1" & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     ALTER TABLE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     ALTER COLUMN [" & _ColumnName & "] " & _ColumnDefinition & " " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ALTER_Column_DataType"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ALTER_Column_DataType"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_

        End Function

        ''' <summary>
        ''' Adds a named default only when OBJECT_ID finds no object called _ConstraintName; the
        ''' lookup is by name, not by table, so any object with that name skips the add. Unlike the
        ''' column methods, _ColumnName is not bracketed here.
        ''' </summary>
        Public Function ALTER_TABLE_ADD_Default_Constraint(ByVal _TableName As String, ByVal _ColumnName As String, ByVal _ConstraintName As String, ByVal _DefaultValue As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NULL  " & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     ALTER TABLE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     ADD CONSTRAINT " & _ConstraintName & "  " & vbCrLf
                ' _DefaultValue is raw SQL inside the parentheses: 0 gives DEFAULT (0), while text
                ' needs its own quotes, as N'x'.
                SqlCommandText &= "     DEFAULT (" & _DefaultValue & ") FOR " & _ColumnName & "   " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_Default_Constraint"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_Default_Constraint"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_


        End Function

        ''' <summary>
        ''' Adds a named foreign key from _TableName(_ColumnName) to
        ''' _ReferenceTableName(_ReferenceColumnName) unless an object named _ConstraintName exists.
        ''' An existing constraint is never redefined, so changing its columns or cascade needs
        ''' ALTER_TABLE_DROP_CONSTRAINT_If_Exist first.
        ''' </summary>
        Function ALTER_TABLE_ADD_ForeignKey_Constraint(ByVal _TableName As String, ByVal _ColumnName As String, ByVal _ConstraintName As String, ByVal _ReferenceTableName As String, ByVal _ReferenceColumnName As String, Optional IsOnDeleteCascade_ As Boolean = False) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NULL  " & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     ALTER TABLE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     ADD CONSTRAINT " & _ConstraintName & "  " & vbCrLf
                SqlCommandText &= "     FOREIGN KEY (" & _ColumnName & ") " & vbCrLf
                SqlCommandText &= "     REFERENCES " & _ReferenceTableName & "(" & _ReferenceColumnName & ") " & vbCrLf
                ' Appended only when requested; without it SQL Server's NO ACTION applies and
                ' deleting a referenced row fails while child rows point at it.
                If IsOnDeleteCascade_ = True Then SqlCommandText &= "      ON DELETE CASCADE " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_ForeignKey_Constraint"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_ADD_ForeignKey_Constraint"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_
        End Function

        ''' <summary>
        ''' Seeds one row into a lookup table unless a row with RowID = _RowID exists, then returns
        ''' True either way. Both lists are pasted in order, so their counts and positions must
        ''' match, e.g. columns RowID, RowName with values 3, N'x'. A later call only skips if the
        ''' inserted row carries RowID = _RowID, so the lists normally include RowID.
        ''' </summary>
        Function FixTables_ADD_Row_If_Not_Exist(ByVal _TableName As String, ByVal _RowID As Long, ByVal _ColumnsCommaSeprated As String, ByVal _ValuesCommaSeprated As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                ' _RowID goes into the text as its decimal digits; the edit method below binds it
                ' as a parameter instead.
                SqlCommandText &= "IF (SELECT COUNT(*) FROM " & _TableName & " WHERE (RowID = " & _RowID & ") ) = 0  " & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     INSERT INTO " & _TableName & " " & vbCrLf
                SqlCommandText &= "     (" & _ColumnsCommaSeprated & ")  " & vbCrLf
                SqlCommandText &= "     VALUES " & vbCrLf
                SqlCommandText &= "     (" & _ValuesCommaSeprated & ") " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "FixTables_ADD_Row_If_Not_Exist"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "FixTables_ADD_Row_If_Not_Exist"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_

        End Function

        ''' <summary>
        ''' Updates the row with RowID = _RowID when it exists; a missing row is skipped and still
        ''' returns True. _ColumnsAndValuesCommaSeprated is the SET list, e.g. RowName = N'x',
        ''' IsActive = 1.
        ''' </summary>
        Function FixTables_EDIT_Row_If_Exist(ByVal _TableName As String, ByVal _RowID As Long, ByVal _ColumnsAndValuesCommaSeprated As String, Optional ByVal Where_ As String = "") As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "IF (SELECT COUNT(*) FROM " & _TableName & " WHERE (RowID = @RowID) ) > 0  " & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     UPDATE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     SET " & _ColumnsAndValuesCommaSeprated & "  " & vbCrLf
                SqlCommandText &= "     WHERE (RowID = @RowID) " & vbCrLf
                ' Where_ follows the RowID condition directly, so it must start with AND or OR, as
                ' AND (IsActive = 1); the empty default only adds a blank line.
                SqlCommandText &= Where_ & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                ' Bound once and read by both the existence check and the UPDATE; AddWithValue
                ' infers bigint from the Long.
                SqlCommand_.Parameters.AddWithValue("@RowID", _RowID)

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "FixTables_EDIT_Row_If_Exist"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "FixTables_EDIT_Row_If_Exist"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_

        End Function

        ''' <summary>
        ''' Drops the constraint only when OBJECT_ID finds the name, so a missing constraint returns
        ''' True with no change. The lookup is by name alone; if the name belongs to another table
        ''' or is not a constraint, the ALTER on _TableName fails and returns False.
        ''' </summary>
        Function ALTER_TABLE_DROP_CONSTRAINT_If_Exist(ByVal _TableName As String, ByVal _ConstraintName As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NOT NULL  " & vbCrLf
                SqlCommandText &= "BEGIN" & vbCrLf
                SqlCommandText &= "     ALTER TABLE " & _TableName & " " & vbCrLf
                SqlCommandText &= "     DROP CONSTRAINT " & _ConstraintName & "  " & vbCrLf
                SqlCommandText &= "END" & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_DROP_CONSTRAINT_If_Exist"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ALTER_TABLE_DROP_CONSTRAINT_If_Exist"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_
        End Function

        ''' <summary>
        ''' Inserts one row with no existence check, unlike FixTables_ADD_Row_If_Not_Exist; a
        ''' repeated call inserts again or hits a key violation, which is stored in Err_ and returns
        ''' False. Columns and values must line up position by position.
        ''' </summary>
        Function ADD_PreferedData(ByVal _TableName As String, ByVal _ColumnsCommaSeprated As String, ByVal _ValuesCommaSeprated As String) As Boolean

            Dim _Result_ As Boolean = False

            Dim SqlCommand_ As New SqlClient.SqlCommand
            Try

                Dim SqlCommandText As String = "" & vbCrLf
                SqlCommandText &= "     INSERT INTO " & _TableName & " " & vbCrLf
                SqlCommandText &= "     (" & _ColumnsCommaSeprated & ")  " & vbCrLf
                SqlCommandText &= "     VALUES " & vbCrLf
                SqlCommandText &= "     (" & _ValuesCommaSeprated & ") " & vbCrLf

                SqlCommand_.CommandTimeout = 300
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_

                SqlCommand_.CommandType = CommandType.Text
                SqlCommand_.CommandText = SqlCommandText

                SqlCommand_.ExecuteNonQuery()

                _Result_ = True

            Catch SqlError_ As SqlClient.SqlException
                Err_.ErrDesc = SqlError_.Message
                Err_.ErrNumber = Err.Number & "/" & SqlError_.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "ADD_PreferedData"

            Catch Error_ As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "ADD_PreferedData"

            Finally
                SqlCommand_.Dispose()

            End Try

            Return _Result_

        End Function

#End Region

    End Class
End Namespace
