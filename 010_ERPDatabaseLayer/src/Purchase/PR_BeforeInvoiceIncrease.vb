Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports ERP_Common
Namespace Purchase
''' <summary>
''' Stores the cost increases (extra charges, either a percentage or a fixed amount) attached to a
''' before-invoice header, and reads them back. Insert_ and Delete_ write through the caller's
''' Transaction_ and Connection_, then ask PR_BeforeInvoiceD to recompute the header's totals in
''' that same transaction. The select and lookup methods open their own short-lived connection from
''' CnString instead. Every method records failures in the shared Err_ object. The write methods
''' then return False, the select methods rethrow, and the two scalar lookups return -1.
''' </summary>
Public Class PR_BeforeInvoiceIncrease
    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, so a logged error names the exact
    ''' routine, e.g. "...PR_BeforeInvoiceIncrease.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_BeforeInvoiceIncrease."
    ''' <summary>
    ''' Table and column names used as the Columns arrays handed to the SQL_Builder helpers, so they
    ''' must match the database schema exactly.
    ''' </summary>
    Public Const TableName_ As String = "PR_BeforeInvoiceIncrease"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PR_BeforeInvoiceH_ID As String = "PR_BeforeInvoiceH_ID"
    Public Const PR_InvoiceIncreaseType_ID As String = "PR_InvoiceIncreaseType_ID"
    Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
    Public Const IncreasePercent As String = "IncreasePercent"
    Public Const IncreaseTot As String = "IncreaseTot"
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

    ''' <summary>
    ''' Used only by Insert_ and Delete_; the reading methods ignore both fields and connect on
    ''' their own.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this overload when the write must join an existing transaction. The header-total update
    ''' then commits or rolls back together with the row change.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, so Insert_ and Delete_ only work after both
    ''' properties are assigned; the select methods need neither.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only when the row is inserted and the header totals are recomputed. On any
    ''' exception the details go to Err_ and the result stays False without rethrowing, so callers
    ''' must check the return value and roll back themselves.
    ''' </summary>
    Public Function Insert_(ByVal PR_BeforeInvoiceH_ID_ As Int64, _
                            ByVal PR_InvoiceIncreaseType_ID_ As Int64, ByVal PR_Fix_PercentOrPrice_ID_ As Int32, _
                            ByVal IncreasePercent_ As Decimal, ByVal IncreaseTot_ As Decimal, ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            ' Company, user, Farsi date and time come from shared session state rather than
            ' parameters, so they reflect whoever is logged in when the call runs.
            Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Columns and Values are matched by position; adding a column means inserting its name
            ' and its value at the same index in both arrays.
            Dim Columns() As Object = New Object() {GN_Company_ID, PR_BeforeInvoiceH_ID, PR_InvoiceIncreaseType_ID, PR_Fix_PercentOrPrice_ID _
                                                    , IncreasePercent, IncreaseTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values() As Object = New Object() {GN_Company_ID_, PR_BeforeInvoiceH_ID_, PR_InvoiceIncreaseType_ID_, PR_Fix_PercentOrPrice_ID_ _
                                                   , IncreasePercent_, IncreaseTot_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            Comm_ = Build_Insert_Command(TableName_, Columns, Values)
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            ' Five-minute timeout for the write, shorter than the 2000 seconds the selects allow.
            Comm_.CommandTimeout = 300
            Comm_.ExecuteNonQuery()

            ''update Sum in PR_BeforeInvoiceD
            Dim PRBID As New PR_BeforeInvoiceD(Transaction_, Connection_)
            ' The totals update runs after the insert so the new IncreaseTot is counted. If it
            ' fails, the function exits with False but the inserted row remains pending in the
            ' transaction.
            If PRBID.Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_) = False Then
                Exit Function
            End If

            Return True

        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            ' Combines the VB error number and the SQL error code, e.g. "5/-2146232060", so
            ' ErrNumber is a string in this branch.
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same result and error contract as Insert_: True only after both the delete and the
    ''' header-total refresh succeed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim Columns() As Object = New Object() {RowID}
            Dim Values() As Object = New Object() {RowID_}
            Comm_ = Build_Delete_Command(TableName_, Columns, Values)
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.CommandTimeout = 300

            ' The header ID must be read before ExecuteNonQuery, because afterwards the row no
            ' longer exists to look it up. A -1 result, either no such RowID or a lookup error,
            ' exits before anything is deleted.
            Dim PR_BeforeInvoiceH_ID_ As Int64 = Get_PR_BeforeInvoiceH_ID(RowID_)
            If PR_BeforeInvoiceH_ID_ = -1 Then Exit Function

            Comm_.ExecuteNonQuery()

            ''update Sum in PR_BeforeInvoiceD
            Dim PRBID As New PR_BeforeInvoiceD(Transaction_, Connection_)
            ' Recomputed after the delete so the removed IncreaseTot drops out of the header sums.
            If PRBID.Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_) = False Then
                Exit Function
            End If

            Return True

        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all columns of the single row with this RowID, or an empty table if none matches.
    ''' Errors are rethrown after Err_ is filled, so the final Return only runs after a successful
    ''' fill.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As System.Data.DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try
            Cn_.Open()

            ' The filter is a parameter placeholder, bound two lines below, rather than a literal
            ' value.
            Comm_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Comm_.Connection = Cn_
            Comm_.CommandTimeout = 2000
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)

        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the increases of one header, adding the display names of the increase type and the
    ''' percent-or-price kind as the _N columns. Because both joins are INNER, a row whose type or
    ''' kind ID has no match in its lookup table is left out.
    ''' </summary>
    Public Function Select_All(ByVal PR_BeforeInvoiceH_ID_ As Int64, ByVal Where_ As String) As System.Data.DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try
            Dim Top_ As String = ""
            Dim Select_Body_ As String = ""
            Select_Body_ &= "SELECT A.*" & vbCrLf
            Select_Body_ &= ",IIT.RowName AS PR_InvoiceIncreaseType_ID_N" & vbCrLf
            Select_Body_ &= ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & vbCrLf
            Select_Body_ &= "FROM PR_BeforeInvoiceIncrease A " & vbCrLf
            Select_Body_ &= "INNER JOIN PR_InvoiceIncreaseType IIT ON A.PR_InvoiceIncreaseType_ID = IIT.RowID" & vbCrLf
            Select_Body_ &= "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
            Select_Body_ &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & vbCrLf
            Select_Body_ &= "" & vbCrLf

            Dim SqlStr_ As String = ""

            ' READ UNCOMMITTED lets this read see rows not yet committed by other transactions
            ' instead of waiting on their locks.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= Top_ & vbCrLf
            SqlStr_ &= "SELECT * FROM " & vbCrLf
            ' The base query is wrapped as derived table Q so that Where_ can filter on the joined
            ' _N name columns as well as the table's own columns.
            SqlStr_ &= "(" & Select_Body_ & ")Q" & vbCrLf
            SqlStr_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended verbatim after "WHERE (1=1)", so it must be empty or begin with
            ' AND, e.g. "AND IncreaseTot > 0"; the header filter itself is already applied inside
            ' Q.
            SqlStr_ &= Where_ & vbCrLf
            SqlStr_ &= "" & vbCrLf

            Cn_.Open()

            Comm_.Connection = Cn_
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlStr_
            Comm_.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)

            Da_.SelectCommand = Comm_
            Da_.Fill(Ds_)

        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Comm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the owning header ID of one increase row. The initial -1 stays as the result if the
    ''' query throws, and -1 is also the default handed to GetNumericValue for the scalar. Delete_
    ''' treats -1 as "do not delete".
    ''' </summary>
    Public Function Get_PR_BeforeInvoiceH_ID(ByVal RowID_ As Int64) As Int64
        Get_PR_BeforeInvoiceH_ID = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT PR_BeforeInvoiceH_ID " & vbCrLf
            SqlStr_ &= "FROM PR_BeforeInvoiceIncrease A" & vbCrLf
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            ' This connection is separate from Connection_, so the lookup runs outside any
            ' transaction the caller holds.
            Cn_.Open()
            Comm_.Connection = Cn_
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlStr_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)
            Get_PR_BeforeInvoiceH_ID = Convert.ToInt64(GetNumericValue(Comm_.ExecuteScalar, -1D))
        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PR_BeforeInvoiceH_ID"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PR_BeforeInvoiceH_ID"
        Finally
            Comm_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the total IncreaseTot for one header. ISNULL in the SQL turns a header with no rows
    ''' into 0, while -1 remains only when an exception is caught. This lets callers tell an empty
    ''' header from a failed query.
    ''' </summary>
    Public Function Get_Sum_IncreaseTot(ByVal PR_BeforeInvoiceH_ID_ As Int64) As Decimal
        Get_Sum_IncreaseTot = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT ISNULL(SUM(A.IncreaseTot),0) " & vbCrLf
            SqlStr_ &= "FROM PR_BeforeInvoiceIncrease A" & vbCrLf
            SqlStr_ &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            Cn_.Open()
            Comm_.Connection = Cn_
            ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies,
            ' unlike the 2000 seconds used by the other reads.
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlStr_
            Comm_.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)
            Get_Sum_IncreaseTot = GetNumericValue(Comm_.ExecuteScalar, Decimal.Zero)
        Catch exp As SqlClient.SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
        Finally
            Comm_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
    End Function


End Class
End Namespace
