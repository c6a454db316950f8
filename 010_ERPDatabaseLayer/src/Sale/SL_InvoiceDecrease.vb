Imports System.Data.SqlClient
Imports ERP_Common.GlobalVariables
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL.TransactionManager
Imports ERP_Common.PublicVariables


Namespace Sale
''' <summary>
''' Stores and reads the invoice decreases in the SL_InvoiceDecrease table, each row holding a type,
''' a percent-or-price choice, a percent and a total for one invoice header. Insert_ and Delete_ run
''' on the connection and transaction the caller supplies, then pass both to
''' SL_InvoiceD.Update_SummurizeInHeader so the header totals are rebuilt in the same transaction.
''' Transaction and Connection must therefore be set before either write is called. The select and
''' lookup methods open their own connection from CnString, outside the caller's transaction, and
''' read with READ UNCOMMITTED isolation. Errors are recorded in the shared Err_ object: the writes
''' and scalar lookups return a failure value, while the two table selects rethrow.
''' </summary>
Public Class SL_InvoiceDecrease

    '***********************************************************
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceDecrease."
    ''' <summary>
    ''' These column-name constants are passed as field arrays to SQL_Builder, so each must match a
    ''' column name in the table exactly.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceDecrease"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_InvoiceH_ID As String = "SL_InvoiceH_ID"
    Public Const SL_InvoiceDecreaseType_ID As String = "SL_InvoiceDecreaseType_ID"
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID"
    Public Const DecreasePercent As String = "DecreasePercent"
    Public Const DecreaseTot As String = "DecreaseTot"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Of these audit columns, Insert_ fills only InsertedBy, FDateInsert and FTimeInsert, plus
    ''' UniqueIdentifierValue from the caller.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '***********************************************************

    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Insert_ and Delete_ put this transaction on their commands and hand it to SL_InvoiceD, so
    ''' the row change and the header recalculation commit or roll back together.
    ''' </summary>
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
    ''' Use this constructor before calling Insert_ or Delete_, which need an open connection and,
    ''' where used, its transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub


    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, which is enough for the select and lookup
    ''' methods because they open their own connection.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Function Insert_(ByVal SL_InvoiceH_ID_ As Long, ByVal SL_InvoiceDecreaseType_ID_ As Long, ByVal SL_Fix_PercentOrPrice_ID_ As Integer _
    , ByVal DecreasePercent_ As Decimal, ByVal DecreaseTot_ As Decimal _
    , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String _
    ) As Boolean

        Dim RetVal As Boolean = False

        Dim cmd As New SqlClient.SqlCommand

        Try

            ' The company and user come from the current global session info rather than from
            ' parameters.
            Dim CompanyID As Integer = CurrentCompanyInfo_.RowID
            Dim UserID As Integer = CurrentUserInfo_.RowID

            ' Fields and Param are matched by position, so a new column needs its value at the
            ' same index in Param; for example index 4 pairs DecreasePercent with
            ' DecreasePercent_.
            Dim Fields As Object() = {GN_Company_ID, SL_InvoiceH_ID, SL_InvoiceDecreaseType_ID, SL_Fix_PercentOrPrice_ID, DecreasePercent _
            , DecreaseTot, RowDesc _
            , InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim Param As Object() = {CompanyID, SL_InvoiceH_ID_, SL_InvoiceDecreaseType_ID_, SL_Fix_PercentOrPrice_ID_, DecreasePercent_ _
            , DecreaseTot_, RowDesc_ _
            , UserID, FarsiDate.strFarsiDate, Common.MyFormatTime(), UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the empty one created above.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields, Param)

            cmd.Connection = Connection
            cmd.Transaction = Transaction
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            Dim ObjSL_InvoiceD As New SL_InvoiceD(Transaction, Connection)

            ' After the insert, the invoice header summary is recomputed. On failure the method
            ' returns False without rolling back, so the inserted row stays in the caller's
            ' transaction for the caller to commit or roll back.
            If ObjSL_InvoiceD.Update_SummurizeInHeader(SL_InvoiceH_ID_) = False Then
                GoTo Tx
            End If

            RetVal = True

        Catch ex As SqlException

            ' SQL errors are stored rather than thrown. ErrNumber joins the VB error number and
            ' the SqlException ErrorCode with a slash.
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
' The GoTo jumps out of the Try block, so Finally still disposes the command before False is
' returned.
Tx:
        Return RetVal

    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False

        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Fields As Object() = {RowID}
            Dim Param As Object() = {RowID_}


            ' The delete targets a single row by its RowID.
            cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields, Param)

            cmd.Connection = Connection
            cmd.Transaction = Transaction
            cmd.CommandTimeout = 300

            ' The header ID must be read before the delete runs, because afterwards the row is
            ' gone. The lookup uses a separate connection at READ UNCOMMITTED, so it can also see
            ' rows the caller's transaction has written but not yet committed. A result of -1
            ' means not found or a failed lookup; in that case nothing is deleted and False is
            ' returned.
            Dim SL_InvoiceH_ID_ As Long = Get_SL_InvoiceH_ID(RowID_)
            If SL_InvoiceH_ID_ = -1 Then GoTo Tx

            cmd.ExecuteNonQuery()

            Dim ObjSL_InvoiceD As New SL_InvoiceD(Transaction, Connection)

            ' The header is recomputed from the decreases that remain after the delete.
            If ObjSL_InvoiceD.Update_SummurizeInHeader(SL_InvoiceH_ID_) = False Then
                GoTo Tx
            End If

            RetVal = True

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

Tx:

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns the matching row, or an empty table when the RowID does not exist. Errors are
    ''' recorded in Err_ and then rethrown, unlike the write methods.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cn.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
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
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Fill creates one result table for the single SELECT, so Tables(0) is that table.
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Where_ is added as raw SQL after WHERE (1=1), so it must be empty or start with AND. It can
    ''' refer to any column of the inner query Q, including the SL_InvoiceDecreaseType_ID_N and
    ''' SL_Fix_PercentOrPrice_ID_N name columns. Because of the inner joins, a decrease whose type
    ''' or percent-or-price row is absent is left out of the result.
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            ' SelectTop is empty, so it only adds a blank line before the outer SELECT.
            Dim SelectTop As String = ""
            Dim SqlStr As String = ""
            SqlStr &= "SELECT A.*" & vbCrLf
            SqlStr &= ",IDT.RowName AS SL_InvoiceDecreaseType_ID_N" & vbCrLf
            SqlStr &= ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" & vbCrLf
            SqlStr &= "FROM SL_InvoiceDecrease A " & vbCrLf
            SqlStr &= "INNER JOIN SL_InvoiceDecreaseType IDT ON A.SL_InvoiceDecreaseType_ID = IDT.RowID" & vbCrLf
            SqlStr &= "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
            SqlStr &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Dim Str_ As String = ""
            ' The isolation level applies to this session's statements, so the read neither waits
            ' on locks held by open write transactions nor is limited to committed rows.
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= SelectTop & vbCrLf
            Str_ &= "SELECT * FROM " & vbCrLf
            Str_ &= "(" & SqlStr & ")Q" & vbCrLf
            Str_ &= "WHERE (1=1) " & vbCrLf
            Str_ &= Where_ & vbCrLf
            Str_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_

            cmd.Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)
            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw


        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the invoice header ID of a decrease row. It returns -1 when the query fails, and -1
    ''' is also the fallback passed to GetNumericValue when no row matches. Errors are stored in
    ''' Err_ and not rethrown, so callers must check for -1.
    ''' </summary>
    Public Function Get_SL_InvoiceH_ID(ByVal RowID_ As Long) As Long

        Dim RetVal As Long = -1

        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Str_ As String = ""
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= "SELECT SL_InvoiceH_ID " & vbCrLf
            Str_ &= "FROM SL_InvoiceDecrease A" & vbCrLf
            Str_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            RetVal = WelmeviaValidation.GetNumericValue(cmd.ExecuteScalar(), -1)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"


        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Sums DecreaseTot over one invoice. For example, rows of 100 and 250 return 350.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal SL_InvoiceH_ID_ As Long) As Decimal

        Dim RetVal As Decimal = -1

        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Str_ As String = ""
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL from SUM over no rows into 0, so an invoice with no decreases
            ' returns 0.
            Str_ &= "SELECT ISNULL(SUM(A.DecreaseTot),0) " & vbCrLf
            Str_ &= "FROM SL_InvoiceDecrease A" & vbCrLf
            Str_ &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            Str_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_

            cmd.Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)

            ' A result of -1 remains only when the query throws; the error is then recorded in
            ' Err_. No CommandTimeout is set here, so the SqlCommand default applies.
            RetVal = WelmeviaValidation.GetNumericValue(cmd.ExecuteScalar(), 0)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"


        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return RetVal

    End Function


End Class
End Namespace
