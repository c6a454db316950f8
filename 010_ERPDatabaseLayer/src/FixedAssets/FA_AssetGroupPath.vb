' Writes and reads rows of the FA_AssetGroupPath table, pairing the column-name constants below
' with values when asking SQL_Builder for commands. Insert_ and Delete_ run on the connection and
' transaction held by the instance, so a caller must supply them before calling; commit or
' rollback is left to the caller. Both return a Boolean and, on any exception, record details in
' Err_ and return False instead of throwing. Select_By_RowID opens its own connection from
' PublicVariables.CnString, ignores the stored pair, and rethrows after filling Err_.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace FixedAssets
Public Class FA_AssetGroupPath

    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetGroupPath."

#Region "Properties"
    Public Const TableName_ As String = "FA_AssetGroupPath"

    ''' <summary>
    ''' Column names that Insert_ and Delete_ pass in arrays whose order must match the value arrays
    ''' they are paired with.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const FA_AssetGroup_ID As String = "FA_AssetGroup_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const FA_AssetGroup_ID_RowLevel As String = "FA_AssetGroup_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Collector Class"
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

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

    ''' <summary>
    ''' Used when rows are written inside a caller's transaction; both arguments are stored as given
    ''' and attached to each later insert or delete command.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub
#End Region

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so Insert_ and Delete_ fail at
    ''' ExecuteNonQuery and return False unless Connection is set first.
    ''' </summary>
    Public Sub New()
        'BLank
    End Sub

    Public Function Insert_(ByVal FA_AssetGroup_ID_ As Long, ByVal RowLevel_ As Integer, ByVal FA_AssetGroup_ID_RowLevel_ As Long, ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Created here so the Finally block can dispose a real object even if the builder call
        ' throws before cmd is reassigned.
        Dim cmd As New SqlCommand
        Insert_ = False
        Try
            ' The arrays are positional: the fourth column name pairs with the fourth value, so a
            ' new column must go into both at the same index.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, _
                                                            New Object() {FA_AssetGroup_ID, RowLevel, FA_AssetGroup_ID_RowLevel, UniqueIdentifierValue}, _
                                                            New Object() {FA_AssetGroup_ID_, RowLevel_, FA_AssetGroup_ID_RowLevel_, UniqueIdentifierValue_})

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd.Dispose()
        End Try

    End Function
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim cmd As New SqlCommand
        Delete_ = False
        Try
            cmd = SQL_Builder.Build_Delete_Command(TableName_, _
                                               New Object() {RowID}, _
                                               New Object() {RowID_})

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            ' Also True when no row has the given RowID, because the affected-row count from
            ' ExecuteNonQuery is ignored.
            Delete_ = True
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

    End Function
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            Cn.Open()
            ' The filter is parameterized rather than built from RowID_, and its @RowID name must
            ' match the parameter added below.
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = Cmd
            da.Fill(ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' No matching row gives an empty table; if the query failed, the original exception is
        ' rethrown above after Err_ is set.
        Return ds.Tables(0)
    End Function
End Class
End Namespace
