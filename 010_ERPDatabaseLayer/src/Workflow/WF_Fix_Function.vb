Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Workflow
''' <summary>
''' Read access to WF_Fix_Function. Select_By_RowID returns the matching rows and rethrows errors,
''' while Get_BatchID returns the BatchID text and keeps errors to Err_. Both open their own
''' connection from PublicVariables.CnString rather than using the stored Transaction or Connection.
''' </summary>
Public Class WF_Fix_Function
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_Fix_Function."

#Region "CLS INFO"

    ''' <summary>
    ''' Column names for the table; BatchID, read by Get_BatchID, is written inline there and has no
    ''' constant here.
    ''' </summary>
    Public Const TableName_ As String = "WF_Fix_Function"

    Public Const RowID As String = "RowID"
    Public Const GN_Fix_Systems_ID As String = "GN_Fix_Systems_ID"
    Public Const WF_Fix_FunctionType_ID As String = "WF_Fix_FunctionType_ID"
    Public Const RowName As String = "RowName"
    Public Const RowDesc As String = "RowDesc"

    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "CLS Prop"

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
    Public Sub New()
    End Sub

#End Region

#Region "SELECT"


    ''' <summary>
    ''' Unlike the warehouse version, no CommandTimeout is set, so the SqlCommand default of 30
    ''' seconds applies. Err_.ErrRutine receives only the class prefix, without the method name, and
    ''' the error is rethrown, so the Return runs only on success.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function

#End Region


    ''' <summary>
    ''' Returns the BatchID of the row with RowID_ as a string. ExecuteScalar gives Nothing when no
    ''' row matches, and that goes to Validating.GetStringValue with "" as its default. Any
    ''' exception also returns "" with Err_ filled, so a caller given an empty string must check
    ''' Err_ to tell a failure apart.
    ''' </summary>
    Public Function Get_BatchID(ByVal RowID_ As Int64) As String
        Dim Res_ As String = ""

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim strSql As String = ""
            ' Reads without waiting on locks from open transactions, so the value may come from
            ' uncommitted data.
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT A.BatchID " & vbCrLf
            strSql &= "FROM WF_Fix_Function A" & vbCrLf
            strSql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSql

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = Validating.GetStringValue(cmd.ExecuteScalar(), "")

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_BatchID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_BatchID"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Res_
    End Function


End Class
End Namespace
