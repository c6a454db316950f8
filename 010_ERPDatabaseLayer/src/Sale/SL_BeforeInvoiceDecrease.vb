Imports System.Data.SqlClient
Imports System.Text
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Sale
''' <summary>
''' Stores, removes and reads the decrease rows (type, fixed percent or price, percent, total,
''' description) that belong to one SL_BeforeInvoiceH header in the SL_BeforeInvoiceDecrease table.
''' Insert_ and Delete_ run on the caller's Connection_ and Transaction_, and after each write they
''' call SL_BeforeInvoiceD.Update_SummurizeInHeader for the affected header. The read methods each
''' open their own connection from PublicVariables.CnString and close it in Finally. Errors are
''' recorded in PublicVariables.Err_. The writers and the two Get_ methods swallow them and report
''' through their return value, while Select_By_RowID and Select_All rethrow.
''' </summary>
Public Class SL_BeforeInvoiceDecrease
    ''' <summary>
    ''' Prefix for ErrRutine, so a logged error names both the class and the method that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_BeforeInvoiceDecrease."

#Region "----- Table Fields -----"
    ''' <summary>
    ''' SQL_Builder uses this constant, but the hand-written queries in Select_All,
    ''' Get_SL_BeforeInvoiceH_ID and Get_Sum_DecreaseTot repeat the table name literally, so
    ''' renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "SL_BeforeInvoiceDecrease"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_BeforeInvoiceH_ID As String = "SL_BeforeInvoiceH_ID"
    Public Const SL_InvoiceDecreaseType_ID As String = "SL_InvoiceDecreaseType_ID"
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID"
    Public Const DecreasePercent As String = "DecreasePercent"
    Public Const DecreaseTot As String = "DecreaseTot"
    Public Const RowDesc As String = "RowDesc"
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
#End Region

    ''' <summary>
    ''' The caller supplies and owns these. Nothing in this class opens, closes, commits or rolls
    ''' them back.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

#Region "----- Properties -----"
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Use this constructor before Insert_ or Delete_, because those commands run on Connection_
    ''' and inside Transaction_.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing. Only the read methods work until the
    ''' properties are set, since they open their own connections.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when both the insert and the header re-summary succeed. On any failure it
    ''' returns False and leaves the details in PublicVariables.Err_, so the caller decides whether
    ''' to roll back.
    ''' </summary>
    Public Function Insert_(ByVal SL_BeforeInvoiceH_ID_ As Long, ByVal SL_InvoiceDecreaseType_ID_ As Long, ByVal SL_Fix_PercentOrPrice_ID_ As Integer, ByVal DecreasePercent_ As Decimal, ByVal DecreaseTot_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Ret As Boolean = False
        Dim cmd As New SqlCommand

        Try
            ' Company, user, date and time are taken from the session rather than from parameters,
            ' so callers cannot set GN_Company_ID, InsertedBy or the insert stamps.
            Dim CurrentCompanyID As Integer = CType(PublicVariables.CurrentCompanyInfo_.RowID, Integer)
            Dim CurrentUserID As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim CurrentFDate As String = FarsiDate.strFarsiDate
            Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' FieldsName_ and FiledsValue_ are paired by position. Adding or moving a field means
            ' editing both arrays at the same index.
            Dim FieldsName_() As Object = {GN_Company_ID, SL_BeforeInvoiceH_ID, SL_InvoiceDecreaseType_ID, SL_Fix_PercentOrPrice_ID, DecreasePercent, DecreaseTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim FiledsValue_() As Object = {CurrentCompanyID, SL_BeforeInvoiceH_ID_, SL_InvoiceDecreaseType_ID_, SL_Fix_PercentOrPrice_ID_, DecreasePercent_, DecreaseTot_, RowDesc_, CurrentUserID, CurrentFDate, CurrentFTime, UniqueIdentifierValue_}

            cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName_, FiledsValue_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            ' The header totals are refreshed inside the same transaction, so the new decrease row
            ' is visible to that update. A False result exits with Ret still False.
            Dim o As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If o.Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) = False Then Exit Try

            Ret = True

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Deletes one decrease row by RowID, then refreshes its header's totals. It has the same
    ''' True/False contract as Insert_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Ret As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim WhereFields_() As Object = {RowID}
            Dim WhereValues_() As Object = {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, WhereFields_, WhereValues_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300

            ' The header ID must be read before the DELETE runs, because afterwards the row no
            ' longer exists to look up. Note that this lookup uses its own connection, not
            ' Transaction_.
            Dim SL_BeforeInvoiceH_ID_ As Long = Get_SL_BeforeInvoiceH_ID(RowID_)
            ' -1 means the lookup found nothing or failed. In that case nothing is deleted and the
            ' method returns False.
            If SL_BeforeInvoiceH_ID_ = -1 Then Exit Try

            cmd.ExecuteNonQuery()

            Dim oHeader As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If oHeader.Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) = False Then Exit Try

            Ret = True

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Returns every column of the single row with this RowID, or an empty table when none matches.
    ''' Failures are logged and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Fill always adds one table for a SELECT, so Tables(0) exists even when no rows came
        ' back.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the decrease rows of one header, each joined to the display names of its decrease
    ''' type and its fixed percent-or-price choice. The INNER JOINs drop any row whose referenced
    ''' type or choice has no match.
    ''' </summary>
    Public Function Select_All(ByVal SL_BeforeInvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim Top_ As String = ""
            Dim Select_ As String = ""

            Dim SelectBuilder As New StringBuilder

            ' The joined query is wrapped as derived table Q (below), so the filter in Where_ can
            ' refer to the alias columns SL_InvoiceDecreaseType_ID_N and
            ' SL_Fix_PercentOrPrice_ID_N.
            Select_ += "SELECT A.*" + ControlChars.NewLine
            Select_ += ",IDT.RowName AS SL_InvoiceDecreaseType_ID_N" + ControlChars.NewLine
            Select_ += ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" + ControlChars.NewLine
            Select_ += "FROM SL_BeforeInvoiceDecrease A " + ControlChars.NewLine
            Select_ += "INNER JOIN SL_InvoiceDecreaseType IDT ON A.SL_InvoiceDecreaseType_ID = IDT.RowID" + ControlChars.NewLine
            Select_ += "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" + ControlChars.NewLine
            Select_ += "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" + ControlChars.NewLine
            Select_ += "" + ControlChars.NewLine

            ' READ UNCOMMITTED lets this read see rows that other open transactions have not
            ' committed yet.
            SelectBuilder.Append(" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine)

            ' Top_ is always empty here, so this only adds a blank line.
            SelectBuilder.Append(Top_ + ControlChars.NewLine)

            SelectBuilder.Append("SELECT * FROM " + ControlChars.NewLine)
            SelectBuilder.Append("(" + Select_ + ")Q" + ControlChars.NewLine)

            ' Where_ is appended after (1=1), so it must be empty or start with a connective. For
            ' example, "AND DecreaseTot > 0" yields WHERE (1=1) AND DecreaseTot > 0.
            SelectBuilder.Append("WHERE (1=1) " + ControlChars.NewLine)
            SelectBuilder.Append(Where_ + ControlChars.NewLine)

            SelectBuilder.Append("" + ControlChars.NewLine)

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SelectBuilder.ToString
            ' Only the header ID is passed as a parameter. Where_ is inserted as text.
            cmd.Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()

            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the header ID owning the decrease row, or -1 when no row matches or the query fails.
    ''' Errors are logged, not rethrown.
    ''' </summary>
    Public Function Get_SL_BeforeInvoiceH_ID(ByVal RowID_ As Long) As Long
        Dim Ret_ As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            Select_ += "SELECT SL_BeforeInvoiceH_ID " + ControlChars.NewLine
            Select_ += "FROM SL_BeforeInvoiceDecrease A" + ControlChars.NewLine
            Select_ += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            Select_ += "" + ControlChars.NewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Decimal.MinusOne is passed as the fallback value. Delete_ relies on the resulting -1
            ' to mean there is no owning header.
            Ret_ = CType(Validating.GetNumericValue(cmd.ExecuteScalar, Decimal.MinusOne), Long)

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Get_SL_BeforeInvoiceH_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Get_SL_BeforeInvoiceH_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Totals DecreaseTot over all decrease rows of one header. For example, rows of 1500 and 250
    ''' give 1750.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal SL_BeforeInvoiceH_ID_ As Long) As Decimal
        ' A value of -1 survives only when an exception is caught, which lets callers tell a
        ' failure apart from a header that has no rows.
        Dim Ret_ As Decimal = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim Select_ As String = ""
            Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            ' ISNULL turns the NULL that SUM returns over zero rows into 0, so a header with no
            ' decreases yields 0.
            Select_ += "SELECT ISNULL(SUM(A.DecreaseTot),0) " + ControlChars.NewLine
            Select_ += "FROM SL_BeforeInvoiceDecrease A" + ControlChars.NewLine
            Select_ += "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" + ControlChars.NewLine
            Select_ += "" + ControlChars.NewLine

            cn.Open()
            cmd.Connection = cn
            ' No CommandTimeout is set here, unlike the other queries, so the SqlCommand default
            ' applies.
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_
            cmd.Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)

            Ret_ = Validating.GetNumericValue(cmd.ExecuteScalar, Decimal.Zero)

        Catch s As SqlException
            With PublicVariables.Err_
                .ErrDesc = s.Message
                .ErrNumber = Err.Number.ToString + "/" + s.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Get_Sum_DecreaseTot"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Get_Sum_DecreaseTot"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ret_
    End Function
End Class
End Namespace
