' Wraps the category path table with column-name constants and three operations whose commands
' come from the SQL_Builder helpers. Insert_ and Delete_ run on the Connection and Transaction the
' caller supplies, so these must be set first through the two-argument constructor or the
' properties; the parameterless constructor leaves both Nothing. Select_By_RowID opens and closes
' its own connection from the shared connection string instead. No method rethrows: errors are
' written into the shared ERP_Common.PublicVariables.Err_ record, and the method returns False or
' an empty table.
Namespace CommodityManagement
Public Class CM_GoodCategoryPath
    ''' <summary>
    ''' The method name is appended to this prefix to fill ErrRutine, so the error record shows
    ''' which routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodCategoryPath."
    Public Const TableName_ As String = "CM_GoodCategoryPath"

    ''' <summary>
    ''' These constants serve as field lists for the builder and as SQL parameter names, so each
    ''' must match the real column name.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const CM_GoodCategory_ID As String = "CM_GoodCategory_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const CM_GoodCategory_ID_RowLevel As String = "CM_GoodCategory_ID_RowLevel"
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

#Region "Insert - Update - Delete [Need Transaction]"

    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Sub New()
    End Sub
    ''' <summary>
    ''' The two arrays pair field names with values by position, so their order must stay aligned.
    ''' The result is True only when ExecuteNonQuery returns without an exception.
    ''' </summary>
    Public Function Insert_(ByVal CM_GoodCategory_ID_ As Int64, ByVal RowLevel_ As Int32, ByVal CM_GoodCategory_ID_RowLevel_ As Int64, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Starts as False so that any caught exception leaves the failure result in place.
        Insert_ = False

        Dim Command As New SqlClient.SqlCommand
        Dim Tbl_Fields() As Object = {CM_GoodCategory_ID, RowLevel, CM_GoodCategory_ID_RowLevel, UniqueIdentifierValue}
        Dim FieldValue() As Object = {CM_GoodCategory_ID_, RowLevel_, CM_GoodCategory_ID_RowLevel_, UniqueIdentifierValue_}
        Try
            ' Call Function Build_Insert_Command 
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Tbl_Fields, FieldValue)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' 5 * 60 gives a 300-second command timeout.
            Command.CommandTimeout = 5 * 60
            Command.ExecuteNonQuery()
            Insert_ = True
        Catch sqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = sqlExp.Message
                ' Joins the VB error number and the SqlException ErrorCode with a slash, so the
                ' field holds text such as "5/-2146232060".
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and on failure, so the command built by the helper is always
            ' disposed.
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by RowID alone. The rows-affected count is not checked, so it returns True even when
    ''' no row matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Command As New SqlClient.SqlCommand
        Dim Tbl_Fields() As Object = {RowID}
        Dim FieldValue() As Object = {RowID_}
        Try
            ' Call Function Build_Delete_Command 
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Tbl_Fields, FieldValue)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 5 * 60
            Command.ExecuteNonQuery()
            Delete_ = True
        Catch sqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command.Dispose()
        End Try
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Runs outside Transaction_ on a fresh connection. A lookup filter is passed to the builder
    ''' and its value is bound as a parameter.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DataSet As New DataSet
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim DBConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            DBConnection.Open()
            ' Call Function Build_SelectAll_Command
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            Command.Connection = DBConnection
            ' 20 * 60 gives a 1200-second timeout, longer than the insert and delete timeout.
            Command.CommandTimeout = 20 * 60

            Command.Parameters.AddWithValue("@" & RowID, RowID_)

            DataAdapter.SelectCommand = Command
            DataAdapter.Fill(DataSet)
        Catch sqlExp As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Command.Dispose()
            DataAdapter.Dispose()
            ' Closes only an opened connection, so it is safe when Open itself failed.
            If DBConnection.State = ConnectionState.Open Then DBConnection.Close()
        End Try
        ' If Fill never ran because of an error, the DataSet has no tables. An empty DataTable
        ' named after the table is returned instead of Nothing, so callers must check Err_ to tell
        ' a failure from a missing row.
        If DataSet.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DataSet.Tables(0)
    End Function
#End Region

End Class
End Namespace
