' Wraps the AC_ProjectPath table by passing its column-name constants and caller values to
' SQL_Builder, which builds the insert, delete and select commands. Insert_ and Delete_ run on the
' Connection and Transaction held by this object, so the caller supplies an open connection and
' lets its transaction decide commit or rollback. They catch SqlException, store its message in
' the shared error description and return False. Select_By_RowID ignores those members, opening
' its own connection from the shared connection string and rethrowing failures.
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Accounting
Public Class AC_ProjectPath

    Public Const TableName_ As String = "AC_ProjectPath"

    ''' <summary>
    ''' These names serve as column names for SQL_Builder and, prefixed with "@", as parameter names
    ''' in Select_By_RowID.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const AC_Project_ID As String = "AC_Project_ID"
    Public Const RowLevel As String = "RowLevel"
    Public Const AC_Project_ID_RowLevel As String = "AC_Project_ID_RowLevel"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Dim Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Dim Connection_ As SqlConnection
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
    ''' Leaves Connection and Transaction as Nothing, so set both properties before calling Insert_
    ''' or Delete_.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Function Insert_(ByVal AC_Project_ID_ As Int64, ByVal RowLevel_ As Integer, ByVal AC_Project_ID_RowLevel_ As Int64, ByVal UniqueIdentifierValue_ As String) As Boolean


        Dim Result_ As Boolean = False
        Dim com_ As New SqlCommand()
        Try
            Dim Listof_Field_() As Object = {AC_Project_ID, RowLevel, AC_Project_ID_RowLevel, UniqueIdentifierValue}
            Dim ListOf_values_() As Object = {AC_Project_ID_, RowLevel_, AC_Project_ID_RowLevel_, UniqueIdentifierValue_}
            com_ = SQL_Builder.Build_Insert_Command(TableName_, Listof_Field_, ListOf_values_)
            com_.Connection = Connection_
            com_.Transaction = Transaction_
            ' The affected-row count converts to Boolean, so any nonzero count, normally 1, gives
            ' True.
            If com_.ExecuteNonQuery() Then
                Result_ = True
            End If
        Catch ex As SqlException
            ' Only SqlException is caught here; any other exception reaches the caller.
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
        Finally
            ' Disposes whichever command com_ holds at this point, normally the one SQL_Builder
            ' returned.
            com_.Dispose()
        End Try
        Return Result_
    End Function

    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Result_ As Boolean = False
        Dim com_ As New SqlCommand()
        Try
            Dim ListOf_Field_() As Object = {RowID}
            Dim ListOf_values_() As Object = {RowID_}
            com_ = SQL_Builder.Build_Delete_Command(TableName_, ListOf_Field_, ListOf_values_)
            com_.Connection = Connection_
            com_.Transaction = Transaction_
            ' A RowID that matches no row affects 0 rows and returns False without raising an
            ' error.
            If (com_.ExecuteNonQuery() > 0) Then
                Result_ = True
            End If
        Catch ex As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
        Finally
            com_.Dispose()
        End Try
        Return Result_
    End Function

    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim constr As String = ERP_Common.PublicVariables.CnString
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim con As New SqlConnection(constr)
        Dim da_com As New SqlCommand
        Try
            con.Open()
            ' The "@RowID" placeholder in the filter must match the parameter name added below.
            da_com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @" & RowID)
            da_com.Connection = con
            da_com.Parameters.AddWithValue("@" & RowID, RowID_)
            da.SelectCommand = da_com
            da.Fill(ds)
        Catch ex As SqlException
            Throw
        Finally
            da_com.Dispose()
            da.Dispose()
            ' If Open failed there is nothing to close, so the state is checked first.
            If (con.State = ConnectionState.Open) Then
                con.Close()
            End If
        End Try
        ' A failed query has already been rethrown above, so ds holds the result table here.
        Return ds.Tables(0)
    End Function

End Class
End Namespace
