#Region "Imports"
Imports ERP_Common.PublicVariables


Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
#End Region

Namespace Warehouse
#Region "class"
''' <summary>
''' Gives read-only access to the WH_Fix_InputDocHType table. Both query methods open and close
''' their own connection built from CnString, so they do not use the Transaction and Connection held
''' here.
''' </summary>
Public Class WH_Fix_InputDocHType
#Region "Members"
    ''' <summary>
    ''' This prefix is joined with the method name to form Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Warehouse.WH_Fix_InputDocHType.Select_All".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Fix_InputDocHType."
#End Region
#Region "Fields"
    ''' <summary>
    ''' Select_By_RowID passes this name to SQL_Builder, while Select_All writes the same table name
    ''' literally into its SQL, so a rename must change both.
    ''' </summary>
    Public Const TableName_ As String = "WH_Fix_InputDocHType"
#Region "Field Memebers"
    ''' <summary>
    ''' Callers can use these column-name constants to read DataTable columns, e.g.
    ''' row(WH_Fix_InputDocHType.Caption).
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
#End Region
#Region "Properties"
    ''' <summary>
    ''' ترنزکش ام اس اس کیو ال
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' اتصال ام اس اس کیو ال
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' The value is only stored; no method in this class reads it or attaches it to a command.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
        Get
            Return Connection_
        End Get
    End Property
#End Region
#Region "Sub/Functions"
    ''' <summary>
    ''' Keeps the caller's transaction and connection. Nothing in this class opens, commits or
    ''' closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
        ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' بازیابی اطلاعات یک سطر از روی شماره شناسایی سطر
    ''' </summary>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New Data.DataSet
        Dim DataAdap As New SqlClient.SqlDataAdapter
        ' A new connection is made on every call, so the read runs outside any transaction given
        ' to the constructor.
        Dim Cnn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Cnn.Open()
            ' The @RowID placeholder in this filter is bound by the parameter added below, so the
            ' two names must match.
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = Cnn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DataAdap.SelectCommand = cmd
            ' Fill adds one table to the DataSet. An unknown RowID gives an empty table, not
            ' Nothing.
            DataAdap.Fill(ds)
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                ' The VB Err.Number and the SqlException ErrorCode are joined with a slash.
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' The exception is rethrown after Err_ is filled. Finally still runs, so the
            ' connection is closed on failure too.
            Throw
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            DataAdap.Dispose()
            ' The check avoids closing a connection that never opened because Open itself failed.
            If Cnn.State = Data.ConnectionState.Open Then Cnn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Where_ is appended as it stands after "WHERE (1=1)", so it must start with a connective,
    ''' e.g. "AND Q.RowID = 3". An empty string returns every row.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim ds As New Data.DataSet
        Dim DataAdap As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try


            Dim SqlTxt As String = ""
            SqlTxt += "SELECT A.*" & vbCrLf
            SqlTxt += "FROM WH_Fix_InputDocHType A " & vbCrLf
            SqlTxt += "WHERE (1 = 1)" & vbCrLf
            SqlTxt &= vbCrLf

            Dim SqlText_ As String = ""
            ' READ UNCOMMITTED lets this read see uncommitted rows and not wait on locks held by
            ' other transactions.
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ += "SELECT * FROM " & vbCrLf
            ' The inner SELECT is wrapped as the derived table Q, and Where_ filters Q's columns.
            SqlText_ &= "(" & SqlTxt & ")Q" & vbCrLf
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            SqlText_ &= " " & Where_ & vbCrLf
            SqlText_ &= vbCrLf
            Cnn.Open()
            cmd.Connection = Cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlText_
            DataAdap.SelectCommand = cmd
            DataAdap.Fill(ds)
        Catch SQL_EXP As SqlClient.SqlException
            With Err_
                .ErrDesc = SQL_EXP.Message
                .ErrNumber = Err.Number & "/" & SQL_EXP.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch EXP As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            cmd.Dispose()
            DataAdap.Dispose()
            If Cnn.State = Data.ConnectionState.Open Then Cnn.Close()
        End Try
        Return ds.Tables(0)
    End Function

#End Region
End Class
#End Region
End Namespace
