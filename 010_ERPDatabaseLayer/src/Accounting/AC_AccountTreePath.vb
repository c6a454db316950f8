' Stores and reads account-tree path rows. Each row ties an AC_AccountTree row to another tree row
' at a numbered level, plus an identifier string. Insert_ and Delete_ build their commands through
' SQL_Builder and run them on the connection and transaction held by the instance, so the caller
' must set both first and decides when to commit or roll back. The two read methods open their own
' connection from CnString instead. SqlException failures are recorded in Err_ rather than thrown,
' except in Select_By_RowID.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Accounting
Public Class AC_AccountTreePath
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AccountTreePath."
    Public Const TableName_ As String = "AC_AccountTreePath"
    Public Const RowID As String = "RowID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const AC_AccountTree_ID_RowLevel As String = "AC_AccountTree_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Only Insert_ and Delete_ use these two fields; the read methods ignore them.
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

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, so the properties must be assigned before
    ''' calling Insert_ or Delete_.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function Insert_(ByVal AC_AccountTree_ID_ As Long, _
                            ByVal RowLevel_ As Integer, _
                            ByVal AC_AccountTree_ID_RowLevel_ As Long, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False if a SqlException is caught, with its message left in Err_.ErrDesc; other
        ' exception types propagate to the caller.
        Insert_ = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim FieldsName() As Object = {AC_AccountTree_ID, _
                                          RowLevel, _
                                          AC_AccountTree_ID_RowLevel, _
                                          UniqueIdentifierValue}
            Dim FieldsValue() As Object = {AC_AccountTree_ID_, _
                                           RowLevel_, _
                                           AC_AccountTree_ID_RowLevel_, _
                                           UniqueIdentifierValue_}

            cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName, FieldsValue)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected-row count, and the implicit Integer-to-Boolean
            ' conversion treats any nonzero count as success.
            If (cmd.ExecuteNonQuery()) Then
                Insert_ = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
        Finally
            cmd.Dispose()
        End Try
    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim FieldsName() As Object = {RowID}
            Dim FieldsValue() As Object = {RowID_}
            cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' A RowID that matches nothing affects 0 rows, so the method returns False without
            ' raising an error.
            If cmd.ExecuteNonQuery() > 0 Then
                Delete_ = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table filled from the query, which is empty when no row has this RowID; a
    ''' SqlException is rethrown after Finally closes the private connection.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da_.SelectCommand = cmd
            da_.Fill(DS_)
        Catch ex As SqlException
            Throw

        Finally
            cmd.Dispose()
            da_.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns -1 when no level-1 path row exists or when any error is caught; the details of an
    ''' error go to Err_.
    ''' </summary>
    Public Function Get_AC_Fix_AccountType_ID(ByVal AC_AccountTree_ID_ As Long) As Long
        Dim ResultValue As Long = -1
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL As String
            SQL = ""
            ' Lets the query read rows that other transactions have not yet committed, because it
            ' runs on its own connection outside Transaction_.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT AG.AC_Fix_AccountType_ID" & vbCrLf
            SQL &= "FROM AC_AccountTreePath A" & vbCrLf
            ' Both joins are LEFT joins, so a missing tree row or group still returns a row, with
            ' a NULL type ID.
            SQL &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            SQL &= "LEFT JOIN AC_AccountGroup AG ON AT.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            SQL &= "WHERE (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
            SQL &= "AND (A.RowLevel = 1)" & vbCrLf
            SQL &= "" & vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. GetNumericValue receives -1 as its fallback before the value is converted
            ' to Long.
            ResultValue = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar(), -1D))
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Joins the VB Err.Number and the SqlException error code with a slash, for
                ' example "5/-2146232060".
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_AC_Fix_AccountType_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_AC_Fix_AccountType_ID"
            End With
        Finally
            cmd = Nothing
            ' The connection is closed only if Open succeeded, so a failure to open does not raise
            ' a second error here.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ResultValue
    End Function

End Class
End Namespace
