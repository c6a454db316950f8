' Data access for the GN_IndustryTreePath table: inserting a row, deleting a row by RowID and
' reading a row by RowID. Insert_ and Delete_ run on the connection and transaction held by the
' instance, so these must be supplied through the constructor or the properties before either is
' called. Those two methods catch every exception, record it in Err_ and return False.
' Select_By_RowID opens its own connection from CnString, records any error in Err_ and then
' rethrows it.
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables

Namespace General
Public Class GN_IndustryTreePath
#Region "Class Constants"
    'Class Full Name(Name Space & Name)
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_IndustryTreePath."
#End Region
#Region "Table Constants"
    ''' <summary>
    ''' These constants are the table and column names passed to SQL_Builder, so they must match the
    ''' database schema.
    ''' </summary>
    Public Const TableName_ As String = "GN_IndustryTreePath"
    Public Const RowID As String = "RowID"
    Public Const GN_IndustryTree_ID As String = "GN_IndustryTree_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const GN_IndustryTree_ID_RowLevel As String = "GN_IndustryTree_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
    ''' <summary>
    ''' Only Insert_ and Delete_ use these; Select_By_RowID ignores them.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so both must be assigned before Insert_ or
    ''' Delete_ runs.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Function Insert_(ByVal GN_IndustryTree_ID_ As Long, ByVal RowLevel_ As Integer, ByVal GN_IndustryTree_ID_RowLevel_ As Long, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim flag As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            ' Columns and values are matched by position, so both arrays must keep the same order.
            Dim ColumnsVariables As Object() = {GN_IndustryTree_ID, RowLevel, GN_IndustryTree_ID_RowLevel, UniqueIdentifierValue}
            Dim ValuesVariables As Object() = {GN_IndustryTree_ID_, RowLevel_, GN_IndustryTree_ID_RowLevel_, UniqueIdentifierValue_}
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsVariables, ValuesVariables)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            ' Set only if ExecuteNonQuery returns without throwing; the affected row count is not
            ' checked.
            flag = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' Combines the VB error number and the SQL error code into one string, with the two
            ' numbers separated by a slash.
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            ' Any other failure is stored the same way, and the method then returns False without
            ' rethrowing.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            cmd.Dispose()
        End Try
        Return flag
    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim flag As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim ColumnsVariables As Object() = {RowID}
            Dim ValuesVariables As Object() = {RowID_}

            ' The delete is filtered on RowID alone; the row count is ignored, so a RowID that
            ' matches nothing still returns True.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsVariables, ValuesVariables)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            flag = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            cmd.Dispose()
        End Try
        Return flag
    End Function
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim myDataset As New DataSet

        'Must localy created in order to avoid any conflict in multithreading
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        ' Built from CnString rather than Connection_, so the read runs outside any transaction
        ' held by this instance.
        Dim myConnection As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            myConnection.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = myConnection
            cmd.CommandTimeout = 2000

            ' The RowID is bound as a parameter instead of being concatenated into the filter
            ' text.
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            myDataAdapter.SelectCommand = cmd
            myDataAdapter.Fill(myDataset)

        Catch ex As SqlException
            Err_.ErrDesc() = ex.Message
            Err_.ErrNumber() = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine() = ClassFullName_ & "Select_By_RowID"
            ' Unlike Insert_ and Delete_, the error is rethrown after Err_ is filled, so callers
            ' must handle it.
            Throw

        Catch ex As Exception
            Err_.ErrDesc() = Err.Description
            Err_.ErrNumber() = Err.Number
            Err_.ErrRutine() = ClassFullName_ & "Select_By_RowID"
            Throw

        Finally
            cmd.Dispose()
            myDataAdapter.Dispose()
            ' The state is checked because a failed Open leaves the connection closed.
            If myConnection.State = ConnectionState.Open Then myConnection.Close()

        End Try
        ' Fill puts the result in the first table; it holds zero rows when no row has that RowID.
        Return myDataset.Tables(0)
    End Function
End Class
End Namespace
