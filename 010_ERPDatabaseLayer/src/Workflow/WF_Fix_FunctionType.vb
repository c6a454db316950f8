Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Workflow
''' <summary>
''' Read access to WF_Fix_FunctionType through one lookup by RowID; the Transaction and Connection
''' properties are stored, but Select_By_RowID ignores them and opens its own connection from
''' PublicVariables.CnString.
''' </summary>
Public Class WF_Fix_FunctionType
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_Fix_FunctionType."

#Region "CLS INFO"

    ''' <summary>
    ''' Table and column names; only TableName_ is referenced within this class.
    ''' </summary>
    Public Const TableName_ As String = "WF_Fix_FunctionType"
    Public Const RowID As String = "RowID"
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


    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()

            ' The filter text names @RowID, which is added to the command afterwards and must be
            ' present before Fill.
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

End Class
End Namespace
