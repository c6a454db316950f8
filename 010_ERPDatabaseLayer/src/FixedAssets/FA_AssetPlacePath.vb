' Data access for the FA_AssetPlacePath table: Insert_ and Delete_ run against a connection and
' transaction supplied by the caller, while Select_By_RowID opens its own connection from
' PublicVariables.CnString. SQL_Builder builds the statement text from the column-name constants.
' Insert_ and Delete_ never throw; they record failures in Err_ and return False. Select_By_RowID
' records the failure and then rethrows it. Connection, and Transaction if one is used, must be
' set before Insert_ or Delete_ is called.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL

Namespace FixedAssets
Public Class FA_AssetPlacePath
    ''' <summary>
    ''' This prefix is joined with the method name to fill ErrRutine, for example
    ''' "ERP_DatabaseLayer.FixedAssets.FA_AssetPlacePath.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetPlacePath."
    Public Const TableName_ As String = "FA_AssetPlacePath"

    ''' <summary>
    ''' These constants are the column names, and they are also the parameter names handed to
    ''' SQL_Builder.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const FA_AssetPlace_ID As String = "FA_AssetPlace_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const FA_AssetPlace_ID_RowLevel As String = "FA_AssetPlace_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


#Region "Constructors"

    ''' <summary>
    ''' Binding to the caller's connection and transaction makes inserts and deletes part of the
    ''' caller's unit of work.
    ''' </summary>
    Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' This constructor leaves the connection and transaction as Nothing, so the properties must be
    ''' set before Insert_ or Delete_ runs.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Propertys"

    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "Method"

    Public Function Insert_(FA_AssetPlace_ID_ As Long, RowLevel_ As Integer, FA_AssetPlace_ID_RowLevel_ As Long _
                            , UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Com_ As New SqlCommand
        Try
            ' The name array and the value array are paired by index. When adding a column, put it
            ' at the same position in both arrays.
            Dim ArrParas_ As Object() = {FA_AssetPlace_ID, RowLevel, FA_AssetPlace_ID_RowLevel, UniqueIdentifierValue}
            Dim ArrValues_ As Object() = {FA_AssetPlace_ID_, RowLevel_, FA_AssetPlace_ID_RowLevel_, UniqueIdentifierValue_}
            Com_ = SQL_Builder.Build_Insert_Command(TableName_, ArrParas_, ArrValues_)
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.ExecuteNonQuery()
            ' The result becomes True whenever ExecuteNonQuery does not throw. The affected-row
            ' count is not checked.
            Ret_ = True
        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            ' The VB error number and the SqlException ErrorCode are stored together in ErrNumber,
            ' separated by a slash.
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
           Com_.Dispose()
        End Try
        Return Ret_
    End Function

    Public Function Delete_(RowID_ As Long) As Boolean
        Dim Ret_ As Boolean = False
        Dim Com_ As New SqlCommand
        Try
            Dim ArrParas_ As Object() = {RowID}
            Dim ArrValues_ As Object() = {RowID_}
            ' Only the RowID column is used to select the row to delete. A RowID that matches
            ' nothing still returns True.
            Com_ = SQL_Builder.Build_Delete_Command(TableName_, ArrParas_, ArrValues_)
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.CommandTimeout = 300
            Com_.ExecuteNonQuery()
            Ret_ = True
        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Com_.Dispose()
        End Try
        Return Ret_
    End Function

    Public Function Select_By_RowID(RowID_ As Long) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        ' This query runs on a separate connection, outside Transaction_.
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Com_ As New SqlCommand
        Try
            Cn_.Open()
            Com_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Com_.Connection = Cn_
            ' Reads get a 2000-second timeout, while inserts and deletes get 300 seconds.
            Com_.CommandTimeout = 2000
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Com_
            Da_.Fill(Ds_)
        Catch Ex As SqlException
            Err_ = New AppErrors
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike Insert_ and Delete_, this method rethrows the error, so callers must handle
            ' it.
            Throw
        Catch Ex As Exception
            Err_ = New AppErrors
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Com_.Dispose()
            Da_.Dispose
            ' The close is guarded because Open may have failed before the connection ever opened.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' If no row has the requested RowID, the returned table is empty.
        Return Ds_.Tables(0)
    End Function

#End Region

End Class
End Namespace
