Imports System.Data.SqlClient
Imports WelmeviaLibrary

Namespace SharedSQL
''' <summary>
''' Runs schema changes and seed-data statements that can be repeated, on a connection and
''' transaction supplied by the caller. Every method builds one IF...BEGIN...END batch, runs it with
''' ExecuteNonQuery, and returns True when the batch ran without an exception, whether or not the
''' guarded statement inside actually executed. The connection is never opened or closed here, so
''' the caller must open it first and keeps ownership of it and of the transaction. Failures store
''' the message in PublicVariables.LastErrorDesc_ and return False.
''' </summary>
Public Class GeneralOperations
    Private Const ClassFullName_ As String = "SR_DatabaseLayer\Namespace General\Public Class GeneralOperations\"

    ''' <summary>
    ''' Use this form when a transaction has been begun on the connection. SqlCommand refuses to run
    ''' on a connection that has a pending local transaction unless its Transaction is set to that
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction = _Transaction
        Connection = _Connection
    End Sub
    ''' <summary>
    ''' Leaves both properties Nothing; they must be assigned before any method is called. Otherwise
    ''' ExecuteNonQuery throws, the exception is caught, and the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    Dim Transaction_ As SqlTransaction
    Dim Connection_ As SqlConnection

    ''' <summary>
    ''' Adds the column only when SYSCOLUMNS has no row for it in the user table named by
    ''' _TableName; the 'U' argument limits OBJECT_ID to user tables. Example: ("Items","Code","INT
    ''' NULL") yields IF (SELECT COUNT(*) FROM SYSCOLUMNS WHERE id=OBJECT_ID('Items','U') AND
    ''' name='Code') = 0 followed by ALTER TABLE Items ADD [Code] INT NULL. If Items does not exist,
    ''' OBJECT_ID is NULL and the count is 0, so the ALTER runs, fails, and the method returns
    ''' False.
    ''' </summary>
    Public Function ALTER_TABLE_ADD_Column(ByVal _TableName As String, _
                                ByVal _ColumnName As String, _
                                ByVal _ColumnDefinition As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT COUNT(*) FROM SYSCOLUMNS WHERE id=OBJECT_ID('" & _TableName & "','U') AND name='" & _ColumnName & "') = 0" & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER TABLE " & _TableName & " " & vbCrLf
            ' The column name is bracketed, so names with spaces or reserved words still work.
            ' _ColumnDefinition is inserted verbatim and must be a full type clause such as
            ' NVARCHAR(50) NOT NULL.
            CommandStr_ = CommandStr_ & "     ADD [" & _ColumnName & "] " & _ColumnDefinition & " " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Changes the column definition only when exactly one matching SYSCOLUMNS row exists. A
    ''' missing column skips the ALTER and still returns True, so True does not prove the change
    ''' took place.
    ''' </summary>
    Public Function ALTER_TABLE_ALTER_Column_DataType(ByVal _TableName As String, _
                                ByVal _ColumnName As String, _
                                ByVal _ColumnDefinition As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT COUNT(*) FROM SYSCOLUMNS WHERE id=OBJECT_ID('" & _TableName & "','U') AND name='" & _ColumnName & "') = 1" & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER TABLE " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER COLUMN [" & _ColumnName & "] " & _ColumnDefinition & " " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Adds a named DEFAULT constraint unless an object called _ConstraintName already exists.
    ''' OBJECT_ID is called without a type, so any other object with that name, such as a table,
    ''' also blocks the add.
    ''' </summary>
    Public Function ALTER_TABLE_ADD_Default_Constraint(ByVal _TableName As String, _
                                ByVal _ColumnName As String, _
                                ByVal _ConstraintName As String, _
                                ByVal _DefaultValue As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NULL  " & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER TABLE " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     ADD CONSTRAINT " & _ConstraintName & "  " & vbCrLf
            ' _DefaultValue is placed inside the parentheses verbatim, so text values need their
            ' own quotes: "N'None'" gives DEFAULT (N'None'), while "0" or "GETDATE()" pass through
            ' as written. Unlike ALTER_TABLE_ADD_Column, the column name is not bracketed here.
            CommandStr_ = CommandStr_ & "     DEFAULT (" & _DefaultValue & ") FOR " & _ColumnName & "   " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Adds a foreign key from _TableName(_ColumnName) to
    ''' _ReferenceTableName(_ReferenceColumnName), using the same by-name existence check as the
    ''' default constraint. SQL Server accepts the key only when the referenced column is a primary
    ''' key or has a unique constraint; otherwise the result is a SqlException and False.
    ''' </summary>
    Public Function ALTER_TABLE_ADD_ForeignKey_Constraint(ByVal _TableName As String, _
                                    ByVal _ColumnName As String, _
                                    ByVal _ConstraintName As String, _
                                    ByVal _ReferenceTableName As String, _
                                    ByVal _ReferenceColumnName As String, _
                                    Optional ByVal IsOnDeleteCascade_ As Boolean = False _
                                    ) As Boolean
        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NULL  " & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER TABLE " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     ADD CONSTRAINT " & _ConstraintName & "  " & vbCrLf
            CommandStr_ = CommandStr_ & "     FOREIGN KEY (" & _ColumnName & ") " & vbCrLf
            CommandStr_ = CommandStr_ & "     REFERENCES " & _ReferenceTableName & "(" & _ReferenceColumnName & ") " & vbCrLf
            ' With True, deleting a referenced row also deletes the rows that point to it. The
            ' default False keeps SQL Server's NO ACTION rule, which blocks such deletes.
            If IsOnDeleteCascade_ = True Then
                CommandStr_ = CommandStr_ & "      ON DELETE CASCADE " & vbCrLf
            End If
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Inserts a seed row only when no row with _RowID exists. The inserted row gets that RowID
    ''' only if the caller also lists RowID in _ColumnsCommaSeprated and its value in
    ''' _ValuesCommaSeprated; otherwise the check need not find the row it inserted. Both lists are
    ''' pasted in order and must match in count and order, e.g. columns "RowID, Title" with values
    ''' "5, N'Cash'".
    ''' </summary>
    Public Function FixTables_ADD_Row_If_Not_Exist(ByVal _TableName As String, _
                                ByVal _RowID As Long, _
                                ByVal _ColumnsCommaSeprated As String, _
                                ByVal _ValuesCommaSeprated As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            ' _RowID is written into the text as a number (5 becomes RowID = 5) rather than passed
            ' as a parameter, as FixTables_EDIT_Row_If_Exist does.
            CommandStr_ = CommandStr_ & "IF (SELECT COUNT(*) FROM " & _TableName & " WHERE (RowID = " & _RowID & ") ) = 0  " & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     INSERT INTO " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     (" & _ColumnsCommaSeprated & ")  " & vbCrLf
            CommandStr_ = CommandStr_ & "     VALUES " & vbCrLf
            CommandStr_ = CommandStr_ & "     (" & _ValuesCommaSeprated & ") " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Updates the row with _RowID only when it exists; a missing row changes nothing and still
    ''' returns True. _ColumnsAndValuesCommaSeprated is the body of the SET clause, e.g. "Title =
    ''' N'Cash', IsActive = 1", and is pasted verbatim.
    ''' </summary>
    Public Function FixTables_EDIT_Row_If_Exist(ByVal _TableName As String, _
                                ByVal _RowID As Long, _
                                ByVal _ColumnsAndValuesCommaSeprated As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT COUNT(*) FROM " & _TableName & " WHERE (RowID = @RowID) ) > 0  " & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     UPDATE " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     SET " & _ColumnsAndValuesCommaSeprated & "  " & vbCrLf
            CommandStr_ = CommandStr_ & "     WHERE (RowID = @RowID) " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
                ' One @RowID parameter serves both the existence check and the UPDATE's WHERE
                ' clause, so both test the same value.
                .Parameters.AddWithValue("@RowID", _RowID)
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Drops the constraint when any object named _ConstraintName exists. If that object is not a
    ''' constraint on _TableName, the DROP fails and the method returns False.
    ''' </summary>
    Public Function ALTER_TABLE_DROP_CONSTRAINT_If_Exist(ByVal _TableName As String, _
                                ByVal _ConstraintName As String _
                                ) As Boolean

        Dim Result_ As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim CommandStr_ As String = "" & vbCrLf
            CommandStr_ = CommandStr_ & "IF (SELECT OBJECT_ID('" & _ConstraintName & "')) IS NOT NULL  " & vbCrLf
            CommandStr_ = CommandStr_ & "BEGIN" & vbCrLf
            CommandStr_ = CommandStr_ & "     ALTER TABLE " & _TableName & " " & vbCrLf
            CommandStr_ = CommandStr_ & "     DROP CONSTRAINT " & _ConstraintName & "  " & vbCrLf
            CommandStr_ = CommandStr_ & "END" & vbCrLf


            With Command_
                .CommandTimeout = 300
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandType = CommandType.Text
                .CommandText = CommandStr_
            End With


            Command_.ExecuteNonQuery()
            Result_ = True

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
        End Try
        Return Result_
    End Function
End Class
End Namespace
