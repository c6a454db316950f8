' Inserts, deletes and looks up rows of the GN_PersonCategoryPath table, each row pairing a person
' category ID with a RowLevel and a GN_PersonCategory_ID_RowLevel value. Insert_ and Delete_ run
' on a connection and transaction supplied by the caller, so these must be set through the
' constructor or properties first, and the caller decides when to commit. Select_By_RowID opens
' its own connection from the shared connection string instead. Failures are recorded in the
' shared ERP_Common.PublicVariables.Err_ object. The write methods then return False, while the
' lookup rethrows.
Namespace General
Public Class GN_PersonCategoryPath

    ''' <summary>
    ''' Prefix for ErrRutine, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.General.GN_PersonCategoryPath.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PersonCategoryPath."

    Public Const TableName_ As String = "GN_PersonCategoryPath"

    ''' <summary>
    ''' Column-name constants handed to SQL_Builder as the column list, so each must match a real
    ''' column of the table.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_PersonCategory_ID As String = "GN_PersonCategory_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const GN_PersonCategory_ID_RowLevel As String = "GN_PersonCategory_ID_RowLevel"

    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, so both properties must be set before Insert_
    ''' or Delete_ is called.
    ''' </summary>
    Sub New()
    End Sub


    Public Function Insert_(ByVal GN_PersonCategory_ID_ As Long, ByVal RowLevel_ As Integer, ByVal GN_PersonCategory_ID_RowLevel_ As Long, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        ' ColumnNames and ColumnValues are matched by position, so a column added to one array
        ' must go at the same index in the other.
        Dim ColumnNames() As Object = {GN_PersonCategory_ID, RowLevel, GN_PersonCategory_ID_RowLevel, UniqueIdentifierValue}
        Dim ColumnValues() As Object = {GN_PersonCategory_ID_, RowLevel_, GN_PersonCategory_ID_RowLevel_, UniqueIdentifierValue_}
        Try

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, ColumnValues)
            ' The command joins the caller's connection and transaction; nothing here opens,
            ' commits or closes them.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            Result_ = True
        Catch ex As SqlClient.SqlException
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = ex.Message
            ' Combines the VB error number and the SQL error code as "Number/ErrorCode".
            Errors_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Errors_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = Err.Description
            Errors_.ErrNumber = Err.Number
            Errors_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd.Dispose()
        End Try
        Return Result_
    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Dim ColumnNames() As Object = {RowID}
        Dim ColumnValues() As Object = {RowID_}
        Try

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ColumnValues)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            ' True even when no row has the given RowID, because the affected-row count from
            ' ExecuteNonQuery is ignored.
            Result_ = True
        Catch ex As SqlClient.SqlException
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = ex.Message
            Errors_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Errors_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = Err.Description
            Errors_.ErrNumber = Err.Number
            Errors_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try
        Return Result_
    End Function

    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim adp As New SqlClient.SqlDataAdapter
        ' A fresh connection built from CnString, not Connection_, so the query runs outside any
        ' transaction set on this instance.
        Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            adp.SelectCommand = cmd
            adp.Fill(DS_)
        Catch ex As SqlClient.SqlException
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = ex.Message
            Errors_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Errors_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, the lookup records the error and then rethrows it to the
            ' caller.
            Throw
        Catch ex As Exception
            Dim Errors_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Errors_.ErrDesc = Err.Description
            Errors_.ErrNumber = Err.Number
            Errors_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            adp.Dispose()
            ' The private connection is closed here on both success and failure, because the
            ' caller never sees it.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Fill builds the first table from the result schema, so a RowID with no matching row
        ' yields an empty table rather than Nothing.
        Return DS_.Tables(0)
    End Function
End Class

End Namespace
