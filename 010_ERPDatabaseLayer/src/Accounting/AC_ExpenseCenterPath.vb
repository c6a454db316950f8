Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaEntities
Namespace Accounting

	''' <summary>
	''' This class add Table of for `AC_ExpenseCenterPath`
	''' Created for you at 10/10/2011 3:53:21 PM
	''' </summary>
	Public Class AC_ExpenseCenterPath
    'Class Members
    Public Const TableName_ As String = "AC_ExpenseCenterPath"
    ''' <summary>
    ''' Each column-name constant is passed to SQL_Builder as a column name, so it must match the
    ''' table's column spelling exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const AC_ExpenseCenter_ID As String = "AC_ExpenseCenter_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const AC_ExpenseCenter_ID_RowLevel As String = "AC_ExpenseCenter_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Insert_ and Delete_ run on this connection and transaction. Both stay Nothing after the
    ''' parameterless constructor, so set them through the properties before calling either method.
    ''' Select_By_RowID does not use them.
    ''' </summary>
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
    'Constractores
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub

    Public Function Insert_( _
    ByVal AC_ExpenseCenter_ID_ As Int64, _
    ByVal RowLevel_ As Integer, _
    ByVal AC_ExpenseCenter_ID_RowLevel_ As Int64, _
    ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        Dim Res As Boolean = False
        Dim Command As New SqlClient.SqlCommand
        Try
            ' ColumnNames and Parameters are paired by position: the value at index i is written
            ' to the column at index i. Reorder both arrays together or values land in the wrong
            ' columns.
            Dim ColumnNames() As Object = {AC_ExpenseCenter_ID, RowLevel, AC_ExpenseCenter_ID_RowLevel, UniqueIdentifierValue}
            Dim Parameters() As Object = {AC_ExpenseCenter_ID_, RowLevel_, AC_ExpenseCenter_ID_RowLevel_, UniqueIdentifierValue_}
            Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, Parameters)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' ExecuteNonQuery returns an affected-row count that VB converts to Boolean here: 1
            ' gives True and 0 gives False.
            If Command.ExecuteNonQuery Then
                Res = True
            End If
        Catch Ex As SqlException
            ' Only SqlException is caught. It is reported through Msg and swallowed, so the caller
            ' sees False. Other exception types propagate after Finally disposes the command.
            Msg.ErrSql(Msg.GetFarsiException(Ex))
        Finally
            Command.Dispose()
        End Try
        Return Res
    End Function
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Res As Boolean = False
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim ColumnNames() As Object = {RowID}
            Dim Parameters() As Object = {RowID_}
            Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, Parameters)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            If Command.ExecuteNonQuery > 0 Then
                Res = True
            End If
        Catch Ex As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Ex))
        Finally
            Command.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Opens its own connection from PublicVariables.CnString, so this read runs outside
    ''' Transaction_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Cn.Open()
            Cm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cm.Connection = Cn
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cm
            Da.Fill(Ds)
        Catch Ex As SqlException
            ' Unlike the write methods, SQL errors are rethrown here after Finally has disposed
            ' the command and adapter and closed the connection.
            Throw
        Finally
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' When Fill succeeds, the DataSet holds the result table even if no row matches, so
        ' Tables(0) exists and may simply be empty.
        Return Ds.Tables(0)
    End Function
End Class

End Namespace
