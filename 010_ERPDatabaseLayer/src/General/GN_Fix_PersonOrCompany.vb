Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL

Namespace General
Public Class GN_Fix_PersonOrCompany
    ''' <summary>
    ''' Prefixed to the method name to fill ErrRutine, so an error logged from Select_All reads
    ''' "ERP_DatabaseLayer.General.GN_Fix_PersonOrCompany.Select_All".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Fix_PersonOrCompany."
    Public Const TableName_ As String = "GN_Fix_PersonOrCompany"

    'Columns
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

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

    ''' <summary>
    ''' Returns the row whose RowID matches as a one-table result. An unknown id gives an empty
    ''' table that still has the columns, not an error. Each call opens its own connection from
    ''' PublicVariables.CnString and closes it in Finally, so the read runs outside any transaction
    ''' the caller holds.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Tmp As New SqlCommand
        Try
            Dim Str_Err As String = ""
            Cn_Temp.Open()
            ' The library builds a select-all command for TableName_ with the filter text "RowID =
            ' @RowID", and this command replaces the one created above. The parameter added below
            ' must use that same placeholder name.
            Cm_Tmp = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Cm_Tmp.Connection = Cn_Temp
            Cm_Tmp.Parameters.AddWithValue("@RowID", RowID_)
            Da_Temp.SelectCommand = Cm_Tmp
            Da_Temp.Fill(Ds_Temp)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cm_Tmp.Dispose()
            Da_Temp.Dispose()
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try
        Return Ds_Temp.Tables(0)
    End Function
    ''' <summary>
    ''' Where_ is appended as raw text after the outer "WHERE (1=1)". It must therefore be empty or
    ''' begin with a connector, for example "AND Q.IsActive = 1". An empty string returns every row.
    ''' Columns are reached through the alias Q.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Tmp As New SqlCommand
        Try
            Dim Str_ As String = ""
            Str_ &= "SELECT A.*" & vbNewLine
            Str_ &= "FROM GN_Fix_PersonOrCompany A " & vbNewLine
            Str_ &= "WHERE (1=1)" & vbNewLine
            Str_ &= "" & vbNewLine
            Dim Str_Query As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on locks held by other
            ' sessions, but rows changed by transactions that have not committed can be returned.
            Str_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Str_Query &= "SELECT * FROM " & vbNewLine
            Str_Query &= "(" & Str_ & ")Q" & vbNewLine
            Str_Query &= "WHERE (1=1) " & vbNewLine
            Str_Query &= Where_ & vbNewLine
            Str_Query &= "" & vbNewLine
            Cn_Temp.Open()
            Cm_Tmp.Connection = Cn_Temp
            Cm_Tmp.CommandType = CommandType.Text
            Cm_Tmp.CommandText = Str_Query
            Da_Temp.SelectCommand = Cm_Tmp
            Da_Temp.Fill(Ds_Temp)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cm_Tmp.Dispose()
            Da_Temp.Dispose()
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try
        Return Ds_Temp.Tables(0)
    End Function

End Class
End Namespace
