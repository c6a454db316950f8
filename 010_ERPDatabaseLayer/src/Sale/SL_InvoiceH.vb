Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaBox
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General
Namespace Sale
''' <summary>
''' SL_InvoiceH reads and writes rows of the SL_InvoiceH sales-invoice header table. Write methods
''' run on the Connection and Transaction held by the instance and report failure by returning
''' False, with the details in Err_. Read methods open their own connection from CnString and ignore
''' the held transaction. Table queries rethrow errors, while scalar lookups return a fallback
''' value. CanEdit and CanDelete combine these reads with accounting and warehouse lookups to decide
''' whether a header may be changed.
''' </summary>
Public Class SL_InvoiceH
    ''' <summary>
    ''' Prefix joined to each method's own name to form MethodName. The Catch blocks store
    ''' MethodName in Err_.ErrRutine, so a logged error names the routine it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceH."
#Region "Declaration"
    ''' <summary>
    ''' Table name handed to SQL_Builder by the insert, update, delete and select-by-key methods.
    ''' The hand-written queries further down spell the table name out literally, so renaming the
    ''' table means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceH"
    ''' <summary>
    ''' Each constant below equals its column name in SL_InvoiceH, and the write methods put these
    ''' constants into their LI arrays. A renamed column therefore needs its constant changed, and
    ''' the literal SQL text in the query methods must change as well.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Customer As String = "GN_Person_GN_Fix_PersonType_ID_Customer"
    Public Const GN_Person_GN_Fix_PersonType_ID_Marketer As String = "GN_Person_GN_Fix_PersonType_ID_Marketer"
    Public Const SL_SaleCenter_ID As String = "SL_SaleCenter_ID"
    Public Const SL_DeliveryPlace_ID As String = "SL_DeliveryPlace_ID"
    Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount"
    Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax"
    Public Const SL_BeforeInvoiceH_ID As String = "SL_BeforeInvoiceH_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const SL_AccDocPatternType_InvoiceH_ID As String = "SL_AccDocPatternType_InvoiceH_ID"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const Conditions As String = "Conditions"
    Public Const DiscountPercent As String = "DiscountPercent"
    Public Const DiscountTot As String = "DiscountTot"
    Public Const TaxPercent As String = "TaxPercent"
    Public Const TaxTot As String = "TaxTot"
    Public Const CountDetail As String = "CountDetail"
    Public Const SumItemTot As String = "SumItemTot"
    Public Const SumDiscountItemTot As String = "SumDiscountItemTot"
    Public Const SumTaxItemTot As String = "SumTaxItemTot"
    Public Const SumInvoiceIncreaseTot As String = "SumInvoiceIncreaseTot"
    Public Const SumInvoiceDecreaseTot As String = "SumInvoiceDecreaseTot"
    Public Const PayableTot As String = "PayableTot"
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
#Region "Details"
    ''' <summary>
    ''' Shared by every write method and by the SL_InvoiceD and GN_Appendix helpers they create. All
    ''' commands issued in one call therefore belong to this same transaction, and whoever supplied
    ''' it decides on commit or rollback.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Connection used by the write methods only. Read methods open a separate connection from
    ''' CnString and never use this field.
    ''' </summary>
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
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Use this constructor before any write call. Every command of a multi-step operation then
    ''' runs inside the caller's transaction, for example Delete_, which also removes appendix and
    ''' detail rows.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, which is enough for the read methods and for
    ''' CanEdit and CanDelete. A write method called in this state fails when ExecuteNonQuery finds
    ''' no connection, and that exception is caught and turned into a False result.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
#Region "Insert"
    ''' <summary>
    ''' Inserts one new header for the current company, with only identifying and descriptive fields
    ''' taken from the caller. All totals start at zero and the discount and tax kinds start as
    ''' NULL; Update_Discount, Update_Tax and the summary in SL_InvoiceD fill them later. Marketer,
    ''' sale center and delivery place are typed Object so that -1 can be swapped for DBNull.
    ''' Nothing here reads back or returns the new RowID.
    ''' </summary>
    Public Function Insert_(ByVal SL_AccDocPatternType_InvoiceH_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, ByVal SL_SaleCenter_ID_ As Object, ByVal SL_DeliveryPlace_ID_ As Object, ByVal DocNo_ As Long, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        Const MethodName As String = ClassFullName_ & "Insert_"
        ' Set first so that every path leaving through a Catch block returns False. Only the
        ' Return after ExecuteNonQuery yields True.
        Insert_ = False
        Dim SqlCmd As New SqlCommand
        Try
            ' -1 marks "none" for the three optional links and becomes DBNull, so the column is
            ' stored as NULL instead of the number -1. For example, a marketer of -1 leaves
            ' GN_Person_GN_Fix_PersonType_ID_Marketer NULL, while 15 is stored as 15. The Get_
            ' lookups below use -1 as their fallback, which matches this convention.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value
            ' Company and inserting user are not parameters; they come from the current session
            ' objects. An invoice is therefore always written under the company and user active at
            ' the time of the call.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            ' The insert date and time are produced on the client by FarsiDate.strFarsiDate and
            ' Common.MyFormatTime and stored as strings.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' A header is created empty, with no detail rows counted and every sum at zero.
            ' PayableTot stays 0 until the detail summary recomputes it.
            Dim CountDetail_ As Integer = 0
            Dim SumItemTot_ As Decimal = 0D
            Dim SumDiscountItemTot_ As Decimal = 0D
            Dim SumTaxItemTot_ As Decimal = 0D
            Dim SumInvoiceIncreaseTot_ As Decimal = 0D
            Dim SumInvoiceDecreaseTot_ As Decimal = 0D
            Dim PayableTot_ As Decimal = 0D
            ' Discount and tax kinds start as NULL. This is the same value Update_Discount and
            ' Update_Tax write when neither a percent nor an amount above zero is given.
            Dim SL_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
            Dim SL_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value
            Dim DiscountPercent_ As Decimal = 0D
            Dim DiscountTot_ As Decimal = 0D
            Dim TaxPercent_ As Decimal = 0D
            Dim TaxTot_ As Decimal = 0D

            ' Column names in the exact order of the values in LV, since the two arrays are handed
            ' to SQL_Builder side by side. An entry added, removed or moved here must be matched
            ' at the same position in LV, or values land in the wrong columns.
            Dim LI() As Object = {GN_Company_ID, _
                                  GN_Person_GN_Fix_PersonType_ID_Customer, _
                                  GN_Person_GN_Fix_PersonType_ID_Marketer, _
                                  SL_SaleCenter_ID, _
                                  SL_DeliveryPlace_ID, _
                                  SL_Fix_PercentOrPrice_ID_Discount, _
                                  SL_Fix_PercentOrPrice_ID_Tax, _
                                  DocNo, _
                                  FDate, _
                                  Conditions, _
                                  SL_AccDocPatternType_InvoiceH_ID, _
                                  DiscountPercent, _
                                  DiscountTot, _
                                  TaxPercent, _
                                  TaxTot, _
                                  CountDetail, _
                                  SumItemTot, _
                                  SumDiscountItemTot, _
                                  SumTaxItemTot, _
                                  SumInvoiceIncreaseTot, _
                                  SumInvoiceDecreaseTot, _
                                  PayableTot, _
                                  RowDesc, _
                                  InsertedBy, _
                                  FDateInsert, _
                                  FTimeInsert, _
                                  UniqueIdentifierValue}
            ' Values that match LI position by position. For example, the 8th entry, DocNo_,
            ' belongs to the 8th column, DocNo. The 11th, SL_AccDocPatternType_InvoiceH_ID_, sits
            ' out of its declaration order in both lists and must stay paired that way.
            Dim LV() As Object = {GN_Company_ID_, _
                                  GN_Person_GN_Fix_PersonType_ID_Customer_, _
                                  GN_Person_GN_Fix_PersonType_ID_Marketer_, _
                                  SL_SaleCenter_ID_, _
                                  SL_DeliveryPlace_ID_, _
                                  SL_Fix_PercentOrPrice_ID_Discount_, _
                                  SL_Fix_PercentOrPrice_ID_Tax_, _
                                  DocNo_, _
                                  FDate_, _
                                  Conditions_, _
                                  SL_AccDocPatternType_InvoiceH_ID_, _
                                  DiscountPercent_, _
                                  DiscountTot_, _
                                  TaxPercent_, _
                                  TaxTot_, _
                                  CountDetail_, _
                                  SumItemTot_, _
                                  SumDiscountItemTot_, _
                                  SumTaxItemTot_, _
                                  SumInvoiceIncreaseTot_, _
                                  SumInvoiceDecreaseTot_, _
                                  PayableTot_, _
                                  RowDesc_, _
                                  InsertedBy_, _
                                  FDateInsert_, _
                                  FTimeInsert_, _
                                  UniqueIdentifierValue_}
            ' The command text and its parameters come from SQL_Builder. This method then attaches
            ' the instance's connection and transaction, which ties the insert to the caller's
            ' unit of work.
            SqlCmd = SQL_Builder.Build_Insert_Command(TableName_, LI, LV)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            ' Write commands get 300 seconds, while the read methods in this class allow 2000.
            SqlCmd.CommandTimeout = 300

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()
            ' Returned only after ExecuteNonQuery finishes without an exception; the number of
            ' affected rows is not examined.
            Return True
        Catch ex As SqlException
            ' Errors are not rethrown here. The SqlException branch stores the server message and
            ' a combined "Err.Number/ErrorCode" string in Err_, and the general branch stores
            ' Err.Description. Either way the function ends with its False result, so callers must
            ' test the Boolean and read Err_ for the reason. The other write methods and lookups
            ' follow the same pattern.
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            ' Runs on every exit path, including the Catch branches. It disposes whatever SqlCmd
            ' points to at that moment, which after the builder call is the built command rather
            ' than the one created at declaration.
            SqlCmd.Dispose()
        End Try
    End Function
#End Region
#Region "Update"
    ''' <summary>
    ''' Rewrites the editable header fields of one row, chosen by RowID. Company, insert audit
    ''' fields, discount, tax, totals and the before-invoice and payment links are absent from the
    ''' column list, so they keep their stored values. Those columns change only through their own
    ''' Update_ methods or the detail summary. As in Insert_, -1 for the three optional links clears
    ''' them to NULL.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal SL_AccDocPatternType_InvoiceH_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, ByVal SL_SaleCenter_ID_ As Object, ByVal SL_DeliveryPlace_ID_ As Object, ByVal DocNo_ As Long, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_"
        Update_ = False
        Dim SqlCmd As New SqlCommand
        Try
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value
            ' Update audit values come from the same client-side sources as in Insert_, recording
            ' the current user, date and time on every update.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' Carries GETDATE() behind the <<Sql_Keyword>> marker instead of a client time, so
            ' UpdateServerDateTime is given as an expression for the server's clock. Every update
            ' in this class uses the same marker text.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' The expression (RowUpdateVersion + 1) is sent behind the same marker, so each
            ' successful update raises the stored version by one from its current value. For
            ' example, 4 becomes 5, whatever value the client last read.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Only these columns appear in the SET list. Entries must stay aligned with LV exactly
            ' as in Insert_.
            Dim LI() As Object = {GN_Person_GN_Fix_PersonType_ID_Customer, _
                                  GN_Person_GN_Fix_PersonType_ID_Marketer, _
                                  SL_SaleCenter_ID, _
                                  SL_DeliveryPlace_ID, _
                                  DocNo, _
                                  FDate, _
                                  Conditions, _
                                  SL_AccDocPatternType_InvoiceH_ID, _
                                  RowDesc, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion}
            Dim LV() As Object = {GN_Person_GN_Fix_PersonType_ID_Customer_, _
                                  GN_Person_GN_Fix_PersonType_ID_Marketer_, _
                                  SL_SaleCenter_ID_, _
                                  SL_DeliveryPlace_ID_, _
                                  DocNo_, _
                                  FDate_, _
                                  Conditions_, _
                                  SL_AccDocPatternType_InvoiceH_ID_, _
                                  RowDesc_, _
                                  UpdatedBy_, _
                                  FDateUpdate_, _
                                  FTimeUpdate_, _
                                  UpdateServerDateTime_, _
                                  RowUpdateVersion_}
            ' The filter text names @RowID, and that parameter is added separately below. Renaming
            ' either side alone leaves the placeholder without a value.
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, LI, LV, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            ' Supplies the @RowID named in the filter. The filter is the key alone; the version
            ' column is only incremented, never compared.
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()
            ' Also True when no row has the given RowID, because the affected-row count from
            ' ExecuteNonQuery is ignored.
            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    '-----------------------------------------------------------
    Public Function Update_Discount(ByVal RowID_ As Long, ByVal DiscountPercent_ As Decimal, ByVal DiscountTot_ As Decimal) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_"
        ' Sets the header discount and its kind, then has SL_InvoiceD recompute the header summary
        ' so the stored totals reflect the new discount. Both steps share the instance's
        ' transaction. If either step returns False, the caller decides whether to roll back.
        Update_Discount = False
        Dim SqlCmd As New SqlCommand
        Try
            ' The kind is chosen from the two inputs. Percent 10 with amount 500 gives Percent,
            ' because a positive percent wins. Percent 0 with amount 500 gives Price. Percent 0
            ' with amount 0 gives NULL, and a negative percent also leaves NULL because neither
            ' branch matches. And does not short-circuit here, but both operands are plain
            ' comparisons without side effects.
            Dim SL_Fix_PercentOrPrice_ID As Object = DBNull.Value
            If DiscountPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID = ERP_Common.Enums.SL_Fix_PercentOrPrice.Percent
            ElseIf DiscountPercent_ = 0 And DiscountTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID = ERP_Common.Enums.SL_Fix_PercentOrPrice.Price
            End If
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Only the discount columns, their kind and the update audit columns change. Tax and
            ' totals are left to the summary step below.
            Dim LI() As Object = {DiscountPercent, _
                                  DiscountTot, _
                                  SL_Fix_PercentOrPrice_ID_Discount, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion}
            Dim LV() As Object = {DiscountPercent_, _
                                  DiscountTot_, _
                                  SL_Fix_PercentOrPrice_ID, _
                                  UpdatedBy_, _
                                  FDateUpdate_, _
                                  FTimeUpdate_, _
                                  UpdateServerDateTime_, _
                                  RowUpdateVersion_}
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, LI, LV, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()

            'محاسبه مجدد هزینه و تخفیفات سربار  و سپس هزینه هر آیتم (هزینه دخیره شده نتیجه تخفیفات سربار می باشد)
            Dim InvoiceD As New SL_InvoiceD(Transaction_, Connection_)
            ' Runs after the header UPDATE on the same connection and transaction, so the summary
            ' sees the discount just written. If it returns False, the method exits with False.
            ' The header change has already executed and stays pending in the transaction until
            ' the caller commits or rolls back.
            If Not InvoiceD.Update_SummurizeInHeader(RowID_) Then Exit Function

            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
    '-----------------------------------------------------------
    Public Function Update_Tax(ByVal RowID_ As Long, ByVal TaxPercent_ As Decimal, ByVal TaxTot_ As Decimal) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_"
        ' Same flow as Update_Discount, applied to the tax columns: write the percent, amount and
        ' kind, then recompute the header summary through SL_InvoiceD.
        Update_Tax = False
        Dim SqlCmd As New SqlCommand
        Try
            ' Same selection as for discount. Tax percent 9 gives Percent whatever the amount, and
            ' percent 0 with amount 1200 gives Price. Zero or negative inputs leave the kind NULL.
            Dim SL_Fix_PercentOrPrice_ID As Object = DBNull.Value
            If TaxPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID = ERP_Common.Enums.SL_Fix_PercentOrPrice.Percent
            ElseIf TaxPercent_ = 0 And TaxTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID = ERP_Common.Enums.SL_Fix_PercentOrPrice.Price
            End If
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim LI() As Object = {TaxPercent, _
                                  TaxTot, _
                                  SL_Fix_PercentOrPrice_ID_Tax, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion}
            Dim LV() As Object = {TaxPercent_, _
                                  TaxTot_, _
                                  SL_Fix_PercentOrPrice_ID, _
                                  UpdatedBy_, _
                                  FDateUpdate_, _
                                  FTimeUpdate_, _
                                  UpdateServerDateTime_, _
                                  RowUpdateVersion_}
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, LI, LV, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()

            'محاسبه مجدد هزینه و تخفیفات سربار  و سپس هزینه هر آیتم (هزینه دخیره شده نتیجه تخفیفات سربار می باشد)
            Dim InvoiceD As New SL_InvoiceD(Transaction_, Connection_)
            ' Same ordering as for discount: the tax values must already be in the row, within
            ' this transaction, when the summary is recalculated. A failure returns False without
            ' rethrowing.
            If Not InvoiceD.Update_SummurizeInHeader(RowID_) Then Exit Function

            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
#End Region

#Region "Update SL_BeforeInvoiceH_ID"
    Public Function Update_SL_BeforeInvoiceH_ID(ByVal RowID_ As Long, ByVal SL_BeforeInvoiceH_ID_ As Object) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_SL_BeforeInvoiceH_ID"
        ' Links the header to another header row through SL_BeforeInvoiceH_ID, or clears the link
        ' when -1 is passed. Only that column and the update audit columns change, and no summary
        ' recalculation follows.
        Update_SL_BeforeInvoiceH_ID = False
        Dim SqlCmd As New SqlCommand
        Try
            ' The parameter is Object so the -1 sentinel can be replaced by DBNull, which stores
            ' NULL. Any other value is written as given.
            If SL_BeforeInvoiceH_ID_ = -1 Then SL_BeforeInvoiceH_ID_ = DBNull.Value
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim LI() As Object = {SL_BeforeInvoiceH_ID, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion}
            Dim LV() As Object = {SL_BeforeInvoiceH_ID_, _
                                  UpdatedBy_, _
                                  FDateUpdate_, _
                                  FTimeUpdate_, _
                                  UpdateServerDateTime_, _
                                  RowUpdateVersion_}
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, LI, LV, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
#End Region
#Region "Update TR_RecPayH_ID"
    Public Function Update_TR_RecPayH_ID(ByVal RowID_ As Long, ByVal TR_RecPayH_ID_ As Object) As Boolean
        Const MethodName As String = ClassFullName_ & "Update_TR_RecPayH_ID"
        ' Sets the TR_RecPayH_ID link, or clears it when -1 is passed. The searches join
        ' TR_RecPayH through this column to show RPH_DocNo, which is NULL when the link is NULL.
        Update_TR_RecPayH_ID = False
        Dim SqlCmd As New SqlCommand
        Try
            ' -1 becomes DBNull, so the LEFT JOIN to TR_RecPayH finds no match and the search
            ' results show the header as unlinked.
            If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = DBNull.Value
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim LI() As Object = {TR_RecPayH_ID, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion}
            Dim LV() As Object = {TR_RecPayH_ID_, _
                                  UpdatedBy_, _
                                  FDateUpdate_, _
                                  FTimeUpdate_, _
                                  UpdateServerDateTime_, _
                                  RowUpdateVersion_}
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, LI, LV, "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
#End Region
#Region "Delete"
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Const MethodName As String = ClassFullName_ & "Delete_"
        ' Removes one header together with its dependent rows, in a fixed order on the instance's
        ' transaction: appendix rows first, then detail rows, then the header. A failed step
        ' returns False at once, leaving earlier deletions pending in the transaction for the
        ' caller to roll back. Delete_ itself makes none of the checks that CanDelete makes.
        Delete_ = False
        Dim SqlCmd As New SqlCommand
        Try
            ' Appendix rows are addressed by appendix type SL_InvoiceH together with this header's
            ' RowID.
            Dim GN_AppendixDetails As New General.GN_Appendix(Transaction_, Connection_)
            If Not GN_AppendixDetails.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.SL_InvoiceH, RowID_) Then Exit Function
            ' Detail rows go before the header row they belong to. If the database enforces a
            ' reference from details to header, deleting the header first would fail.
            Dim InvoiceD As New SL_InvoiceD(Transaction_, Connection_)
            If Not InvoiceD.Delete_4(RowID_) Then Exit Function

            ' A single-column key: the builder gets RowID paired with the given value, so only the
            ' row with that key is targeted.
            Dim LI() As Object = {RowID}
            Dim LV() As Object = {RowID_}
            SqlCmd = SQL_Builder.Build_Delete_Command(TableName_, LI, LV)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            ' Execute the query.
            SqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function
#End Region
#Region "Select"
#Region "By Primary Key"
    ''' <summary>
    ''' Returns every column of one header row, or an empty table when the key matches nothing.
    ''' CanEdit and CanDelete test that case with Rows.Count.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Const MethodName As String = ClassFullName_ & "Select_By_RowID"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        ' A fresh connection from CnString rather than Connection_, so the read runs outside any
        ' transaction held by the instance.
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            CN.Open()
            SqlCmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = SqlCmd
            ' Fill creates the table in DS even when no row matches, so the DS.Tables(0) read
            ' after the Try exists for an empty result.
            DA.Fill(DS)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            ' Unlike the write methods, the select methods record the error in Err_ and then
            ' rethrow it. The caller receives the exception and no table is returned.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            ' Closes the connection only if Open succeeded; if Open itself threw, there is nothing
            ' to close.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
        Return DS.Tables(0)
    End Function
#End Region
#Region "Search"
    ''' <summary>
    ''' Searches the current company's headers with optional filters and returns them with display
    ''' columns from joined tables. Customer, marketer, sale center and delivery place each filter
    ''' only when not -1. SearchDocs picks a date range, a number range or no range. The result is
    ''' wrapped so that a caller's extra condition can refer to the joined column names.
    ''' </summary>
    Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        Const MethodName As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            '--------------------------
            Dim Qry_Main As String = ""
            ' Every join is LEFT, so a header with a missing or NULL reference still appears, with
            ' NULL display columns. The AC_DocD join matches on AutoDocID and keeps only rows with
            ' AC_Fix_AutoDoc_ID 32 and AutoDoc_Recognition 1. DH and FY hang off that row, so
            ' AC_DocH_ID, DocH_DocNo and the financial-year columns are NULL for an invoice
            ' without such an entry.
            Qry_Main = Qry_Main _
                       & "SELECT A.*" + ControlChars.NewLine _
                       & ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" + ControlChars.NewLine _
                       & ",P_1.RowName AS GN_Person_ID_Customer_N" + ControlChars.NewLine _
                       & ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" + ControlChars.NewLine _
                       & ",P_2.RowName AS GN_Person_ID_Marketer_N" + ControlChars.NewLine _
                       & ",SC.RowCode AS SL_SaleCenter_ID_C" + ControlChars.NewLine _
                       & ",SC.RowName AS SL_SaleCenter_ID_N" + ControlChars.NewLine _
                       & ",DP.RowName AS SL_DeliveryPlace_ID_N" + ControlChars.NewLine _
                       & ",RPH.DocNo AS RPH_DocNo" + ControlChars.NewLine _
                       & ",INTY.Caption AS TP_Fix_inty_ID_N" + ControlChars.NewLine _
                       & ",INP.Caption AS TP_Fix_inp_ID_N" + ControlChars.NewLine _
                       & ",INS.Caption AS TP_Fix_ins_ID_N" + ControlChars.NewLine _
                       & ",TPFSS.Caption AS TP_Fix_SendStatus_ID_N" + ControlChars.NewLine _
                       & "" + ControlChars.NewLine _
                       & ",DD.AC_DocH_ID " + ControlChars.NewLine _
                       & ",DH.DocNo AS DocH_DocNo" + ControlChars.NewLine _
                       & ",FY.RowName AS AC_FinancialYear_ID_N" + ControlChars.NewLine _
                       & ",DH.AC_FinancialYear_ID" + ControlChars.NewLine _
                       & ",U1.RowName AS InsertedBy_N" + ControlChars.NewLine _
                       & ",U2.RowName AS UpdatedBy_N" + ControlChars.NewLine _
                       & "FROM SL_InvoiceH A " + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 32 AND DD.AutoDoc_Recognition = 1" + ControlChars.NewLine _
                       & "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TP_Fix_inty INTY ON A.TP_Fix_inty_ID = INTY.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TP_Fix_inp INP ON A.TP_Fix_inp_ID = INP.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TP_Fix_ins INS ON A.TP_Fix_ins_ID = INS.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TP_Fix_SendStatus TPFSS ON A.TP_Fix_SendStatus_ID = TPFSS.RowID" + ControlChars.NewLine _
                       & "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine
            ' -1 means "any". For customer 25, the equality test on the customer column is
            ' appended; for -1 nothing is added and all customers pass.
            If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" + ControlChars.NewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" + ControlChars.NewLine
            End If
            If SL_SaleCenter_ID_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" + ControlChars.NewLine
            End If
            If SL_DeliveryPlace_ID_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" + ControlChars.NewLine
            End If
            ' DocDateInterval adds an inclusive FDate range, and DocNoInterval an inclusive DocNo
            ' range. For DocNo 100 to 120 both ends are kept, which allows up to 21 numbers.
            ' CurrentFinancialYearDocs and any other value add no range here, so any year
            ' restriction has to come through Where_.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.DocDateInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" + ControlChars.NewLine
                Case ERP_Common.Enums.SearchDocs.DocNoInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + ControlChars.NewLine
                Case ERP_Common.Enums.SearchDocs.CurrentFinancialYearDocs
            End Select
            Qry_Main = Qry_Main _
                                & "" + ControlChars.NewLine

            Dim Qry1 As String = ""
            ' The main query becomes derived table Q, so Where_ filters on output names such as
            ' GN_Person_ID_Customer_N or DocH_DocNo, not on base-table aliases. WHERE (1=1) lets
            ' Where_ be empty or begin with AND, and its text is inserted into the command
            ' verbatim. READ UNCOMMITTED is set for the batch, so rows changed by transactions not
            ' yet committed can be returned.
            Qry1 = Qry1 _
                   & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                   & "SELECT * FROM " + ControlChars.NewLine _
                   & "(" & Qry_Main & ")Q" + ControlChars.NewLine _
                   & "WHERE (1=1) " + ControlChars.NewLine _
                   & Where_ & ControlChars.NewLine _
                   & "" + ControlChars.NewLine

            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            With SqlCmd
                ' All nine parameters are added whatever filters were appended. Those the final
                ' text does not reference go unused, so the unused ranges and IDs can hold any
                ' value.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
        ' A search with no match returns an empty table that still carries the full column set.
        Return DS.Tables(0)
    End Function
#End Region
#Region "Record Existence Control"
    ''' <summary>
    ''' True when no other header of the current company uses DocNo_. The row being edited is
    ''' excluded by RowID_, so an existing invoice may keep its own number. For a new invoice, a
    ''' RowID that matches no row, such as -1, makes every existing row count.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean
        Const MethodName As String = ClassFullName_ & "IsUnique_DocNo"
        IsUnique_DocNo = False
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Dim count As Long
        Try
            Dim Qry1 As String = ""
            ' Counts rows rather than fetching them. The company filter makes numbers unique per
            ' company, so the same DocNo in another company does not count.
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT COUNT(*) " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine _
                            & "AND (A.DocNo = @DocNo)" + ControlChars.NewLine _
                            & "AND (A.RowID <> @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' Example: DocNo 57 is held by row 12 only. Checking (57, 12) counts 0 and returns
            ' True, while checking (57, -1) counts 1 and returns False. If the query fails, the
            ' initial False stays, so an error reads as "not unique".
            count = CLng(GetNumericValue(SqlCmd.ExecuteScalar, 0))

            If count = 0 Then
                IsUnique_DocNo = True
            Else
                IsUnique_DocNo = False
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            ' Only drops the reference; the command is not disposed. The connection is closed if
            ' it was opened.
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Proposes the next document number for the current company as the highest existing DocNo plus
    ''' one. The number is only computed, not written; it is taken only once Insert_ stores it.
    ''' </summary>
    Public Function Get_New_DocNo() As Long
        Const MethodName As String = ClassFullName_ & "Get_New_DocNo"
        Get_New_DocNo = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            ' ISNULL turns the empty-company case into 0, so the first invoice gets 1, and a
            ' highest DocNo of 41 yields 42. Gaps left by deleted invoices are not reused, because
            ' only MAX is consulted.
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT ISNULL(MAX(A.DocNo),0) + 1" + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' 1 is the fallback handed to GetNumericValue. When the query itself fails, the method
            ' returns the initial -1 instead.
            Get_New_DocNo = CLng(GetNumericValue(SqlCmd.ExecuteScalar, 1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
#Region "Get"
    ''' <summary>
    ''' Reads the stored SumItemTot of one header, as last written by the detail summary, rather
    ''' than summing detail rows itself.
    ''' </summary>
    Public Function Get_SumItemTot(ByVal RowID_ As Long) As Decimal
        Const MethodName As String = ClassFullName_ & "Get_SumItemTot"
        Get_SumItemTot = 0D
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT SumItemTot " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' 0 is the fallback handed to GetNumericValue. On error the initial 0 is returned, the
            ' same value as an invoice with no item total.
            Get_SumItemTot = GetNumericValue(SqlCmd.ExecuteScalar, 0)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Customer(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Customer"
        ' Customer link of one header. -1 is both the value returned on error and the fallback
        ' handed to GetNumericValue, matching the -1 "none" convention that the write methods map
        ' to NULL.
        Get_GN_Person_GN_Fix_PersonType_ID_Customer = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT GN_Person_GN_Fix_PersonType_ID_Customer " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            ' CLng converts the numeric result to the Long return type.
            Get_GN_Person_GN_Fix_PersonType_ID_Customer = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Marketer(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Marketer"
        ' Same lookup for the marketer column, which Insert_ and Update_ store as NULL when given
        ' -1. Here -1 is the error value and the fallback.
        Get_GN_Person_GN_Fix_PersonType_ID_Marketer = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT GN_Person_GN_Fix_PersonType_ID_Marketer " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_GN_Person_GN_Fix_PersonType_ID_Marketer = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_TR_RecPayH_ID(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_TR_RecPayH_ID"
        ' Same pattern for the payment link set by Update_TR_RecPayH_ID, with -1 for error and as
        ' fallback.
        Get_TR_RecPayH_ID = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT TR_RecPayH_ID " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_TR_RecPayH_ID = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_SL_SaleCenter_ID(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_SL_SaleCenter_ID"
        ' Sale-center lookup with -1 for error and as fallback.
        Get_SL_SaleCenter_ID = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT SL_SaleCenter_ID " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_SL_SaleCenter_ID = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_SL_DeliveryPlace_ID(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_SL_DeliveryPlace_ID"
        ' Delivery-place lookup with -1 for error and as fallback.
        Get_SL_DeliveryPlace_ID = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT SL_DeliveryPlace_ID " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_SL_DeliveryPlace_ID = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_SL_BeforeInvoiceH_ID(ByVal RowID_ As Long) As Long
        Const MethodName As String = ClassFullName_ & "Get_SL_BeforeInvoiceH_ID"
        ' Returns the link set by Update_SL_BeforeInvoiceH_ID, or -1 on error or as fallback.
        Get_SL_BeforeInvoiceH_ID = -1
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT SL_BeforeInvoiceH_ID " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_SL_BeforeInvoiceH_ID = CLng(GetNumericValue(SqlCmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    '----------------------------------
    Public Function Get_FDate(ByVal RowID_ As Long) As String
        Const MethodName As String = ClassFullName_ & "Get_FDate"
        ' Document date as stored. The empty string is both the error value and the fallback
        ' handed to GetStringValue.
        Get_FDate = ""
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                            & "SELECT FDate " + ControlChars.NewLine _
                            & "FROM SL_InvoiceH A" + ControlChars.NewLine _
                            & "WHERE (A.RowID = @RowID)" + ControlChars.NewLine _
                            & "" + ControlChars.NewLine
            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_FDate = GetStringValue(SqlCmd.ExecuteScalar, "")
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
        Finally
            SqlCmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
#End Region
#End Region
#Region "Functions"
    ''' <summary>
    ''' Lists current-company headers that no SL_InvoiceReturnH row points at. Customer and sale
    ''' center are always filtered. Marketer and delivery place follow the -1 "any" rule, and
    ''' SearchDocs and Where_ work as in Select_All.
    ''' </summary>
    Public Function Select_For_SL_InvoiceReturnH(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        Const MethodName As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            '--------------------------
            Dim Qry_Main As String = ""
            ' The LEFT JOIN to SL_InvoiceReturnH, together with IRH.RowID IS NULL, keeps only
            ' invoices without a return header. As soon as a return header references an invoice,
            ' that invoice drops out. The AC_DocD, AC_DocH, AC_FinancialYear and TP_ joins of
            ' Select_All are absent, so those columns are not in this result.
            Qry_Main = Qry_Main _
                       & "SELECT A.*" + ControlChars.NewLine _
                       & ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" + ControlChars.NewLine _
                       & ",P_1.RowName AS GN_Person_ID_Customer_N" + ControlChars.NewLine _
                       & ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" + ControlChars.NewLine _
                       & ",P_2.RowName AS GN_Person_ID_Marketer_N" + ControlChars.NewLine _
                       & ",SC.RowCode AS SL_SaleCenter_ID_C" + ControlChars.NewLine _
                       & ",SC.RowName AS SL_SaleCenter_ID_N" + ControlChars.NewLine _
                       & ",DP.RowName AS SL_DeliveryPlace_ID_N" + ControlChars.NewLine _
                       & ",RPH.DocNo AS RPH_DocNo" + ControlChars.NewLine _
                       & ",U1.RowName AS InsertedBy_N" + ControlChars.NewLine _
                       & ",U2.RowName AS UpdatedBy_N" + ControlChars.NewLine _
                       & "FROM SL_InvoiceH A " + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_InvoiceReturnH IRH ON A.RowID = IRH.SL_InvoiceH_ID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.NewLine _
                       & "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine _
                       & "AND (IRH.RowID IS NULL)" + ControlChars.NewLine _
                       & "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" + ControlChars.NewLine
            ' Marketer follows the -1 "any" rule here, and so does delivery place below.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" + ControlChars.NewLine
            End If
            ' Appended without a -1 test, so the sale-center filter always applies, as the
            ' customer condition above does. Passing -1 matches only rows whose SL_SaleCenter_ID
            ' equals -1.
            Qry_Main = Qry_Main _
                       & "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" + ControlChars.NewLine
            If SL_DeliveryPlace_ID_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" + ControlChars.NewLine
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.DocDateInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" + ControlChars.NewLine
                Case ERP_Common.Enums.SearchDocs.DocNoInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + ControlChars.NewLine
                ' As in Select_All, this value adds no range; any year restriction must be
                ' supplied through Where_.
                Case ERP_Common.Enums.SearchDocs.CurrentFinancialYearDocs
            End Select
            Qry_Main = Qry_Main _
                                & "" + ControlChars.NewLine

            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                   & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                   & "SELECT * FROM " + ControlChars.NewLine _
                   & "(" & Qry_Main & ")Q" + ControlChars.NewLine _
                   & "WHERE (1=1) " + ControlChars.NewLine _
                   & Where_ & ControlChars.NewLine _
                   & "" + ControlChars.NewLine

            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
        Return DS.Tables(0)
    End Function
    '----------------------------------
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
        ' Lists current-company headers that have no AC_DocD row of the kind matched by the join.
        ' @GN_Company_ID is the only parameter bound, and Where_ is the only extra filter.
        Const MethodName As String = ClassFullName_ & "Select_For_AutoDoc"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            '--------------------------
            Dim Qry_Main As String = ""
            ' The AC_DocD join uses the same conditions as Select_All, and WHERE (DD.RowID IS
            ' NULL) keeps only headers where it found no match. As a result, AC_DocH_ID,
            ' DocH_DocNo and the financial-year columns are always NULL in this result.
            Qry_Main = Qry_Main _
                       & "SELECT A.*" + ControlChars.NewLine _
                       & ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" + ControlChars.NewLine _
                       & ",P_1.RowName AS GN_Person_ID_Customer_N" + ControlChars.NewLine _
                       & ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" + ControlChars.NewLine _
                       & ",P_2.RowName AS GN_Person_ID_Marketer_N" + ControlChars.NewLine _
                       & ",SC.RowCode AS SL_SaleCenter_ID_C" + ControlChars.NewLine _
                       & ",SC.RowName AS SL_SaleCenter_ID_N" + ControlChars.NewLine _
                       & ",DP.RowName AS SL_DeliveryPlace_ID_N" + ControlChars.NewLine _
                       & ",RPH.DocNo AS RPH_DocNo" + ControlChars.NewLine _
                       & "" + ControlChars.NewLine _
                       & ",DD.AC_DocH_ID " + ControlChars.NewLine _
                       & ",DH.DocNo AS DocH_DocNo" + ControlChars.NewLine _
                       & ",FY.RowName AS AC_FinancialYear_ID_N" + ControlChars.NewLine _
                       & ",DH.AC_FinancialYear_ID" + ControlChars.NewLine _
                       & ",U1.RowName AS InsertedBy_N" + ControlChars.NewLine _
                       & ",U2.RowName AS UpdatedBy_N" + ControlChars.NewLine _
                       & "FROM SL_InvoiceH A " + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 32 AND DD.AutoDoc_Recognition = 1" + ControlChars.NewLine _
                       & "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" + ControlChars.NewLine _
                       & "WHERE (DD.RowID IS NULL)" + ControlChars.NewLine _
                       & "AND (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine _
                       & "" + ControlChars.NewLine

            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                   & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                   & "SELECT * FROM " + ControlChars.NewLine _
                   & "(" & Qry_Main & ")Q" + ControlChars.NewLine _
                   & "WHERE (1=1) " + ControlChars.NewLine _
                   & Where_ & ControlChars.NewLine _
                   & "" + ControlChars.NewLine

            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            ' Only the company parameter exists, so Where_ must carry any values it needs as
            ' literal text.
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            DA.SelectCommand = SqlCmd
            DA.Fill(DS)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
        Return DS.Tables(0)
    End Function
    '----------------------------------
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Decides whether a header may be edited. It refuses when the row is missing, or when the
        ' header's accounting document is locked or belongs to a financial year other than the
        ' current one. A header with no accounting document passes as soon as its row exists.
        CanEdit = False
        ' Cleared first, so that when the method returns False, Err_ carries only the reason set
        ' by this check.
        Err_.ClearErr()
        ' Select_By_RowID rethrows on failure and CanEdit has no Try, so a database error reaches
        ' the caller as an exception rather than as False.
        Dim DBTable As DataTable = Me.Select_By_RowID(RowID_)
        If DBTable.Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Exit_Function
        End If
        Dim AC_DocD As New Accounting.AC_DocD
        Dim AC_DocH As New Accounting.AC_DocH
        ' -1 from Get_AC_DocH_ID is taken as "no accounting document", which skips the lock and
        ' year checks entirely.
        Dim AC_DocH_ID_ As Long = AC_DocD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.SL_InvoiceH, RowID_)
        If AC_DocH_ID_ <> -1 Then
            Dim DT_AC_DocH As DataTable = AC_DocH.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID As Long = -1
            ' If the document header row is not found, AC_FinancialYear_ID stays -1. That differs
            ' from any current year RowID other than -1, so the year test below refuses the edit.
            If DT_AC_DocH.Rows.Count > 0 Then
                AC_FinancialYear_ID = GetNumericValue(DT_AC_DocH.Rows(0)(Accounting.AC_DocH.AC_FinancialYear_ID), -1)
            End If
            ' The lock test comes before the year test, so a locked document in a past year
            ' reports the lock message.
            If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo Exit_Function
            End If
            ' Example: a document in year 7 while CurrentFinancialYearInfo_.RowID is 8 refuses the
            ' edit. If both are 8, the edit is allowed, provided the lock test passed.
            If AC_FinancialYear_ID <> CurrentFinancialYearInfo_.RowID Then
                Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo Exit_Function
            End If
        End If

        CanEdit = True
Exit_Function:
        ' Single exit point, reached by every GoTo and by normal flow. Err_.MsgErr is called only
        ' for a refusal with IsShowErrMsg_ True, never on success.
        If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
    End Function
    '--------------------
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Applies CanEdit's checks plus a warehouse check that runs before the accounting document
        ' is examined. Like CanEdit, it clears Err_, lets exceptions from Select_By_RowID through,
        ' and calls Err_.MsgErr only when refusing with IsShowErrMsg_ True.
        CanDelete = False
        Err_.ClearErr()
        Dim DBTable As DataTable = Me.Select_By_RowID(RowID_)
        If DBTable.Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo Exit_Function
        End If
        ' WH_OutputDocH.Get_RowID is asked with type SL_InvoiceH and this RowID. Any result other
        ' than -1 means an output document exists, and deletion is refused with that message.
        Dim WH_OutputDocH As New ERP_DatabaseLayer.Warehouse.WH_OutputDocH
        If WH_OutputDocH.Get_RowID(ERP_Common.Enums.WH_Fix_OutputDocHType.SL_InvoiceH, RowID_, False) <> -1 Then
            Err_.ErrDesc = "برای این فاکتور حواله انبار ثبت شده است، امکان حذف وجود ندارد"
            GoTo Exit_Function
        End If
        Dim AC_DocD As New Accounting.AC_DocD
        Dim AC_DocH As New Accounting.AC_DocH
        ' From here the accounting checks repeat CanEdit's, with delete wording in the year
        ' message. No document passes; a locked document, a missing document row or another year
        ' refuses.
        Dim AC_DocH_ID_ As Long = AC_DocD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.SL_InvoiceH, RowID_)
        If AC_DocH_ID_ <> -1 Then
            Dim DT_AC_DocH As DataTable = AC_DocH.Select_By_RowID(AC_DocH_ID_)
            Dim AC_FinancialYear_ID As Long = -1
            If DT_AC_DocH.Rows.Count > 0 Then
                AC_FinancialYear_ID = GetNumericValue(DT_AC_DocH.Rows(0)(Accounting.AC_DocH.AC_FinancialYear_ID), -1)
            End If
            If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo Exit_Function
            End If
            If AC_FinancialYear_ID <> CurrentFinancialYearInfo_.RowID Then
                Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo Exit_Function
            End If
        End If

        CanDelete = True
Exit_Function:
        If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
    End Function
    '---------------------------------
    Public Function Select_For_WH_OutputDocH(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        ' Lists current-company headers that no WH_OutputDocH row with WH_Fix_OutputDocHType_ID 13
        ' points at through AutoDocID. It uses the same -1 filters, SearchDocs ranges and Where_
        ' wrapping as Select_All.
        Const MethodName As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New SqlConnection(CnString)
        Dim SqlCmd As New SqlCommand
        Try
            '--------------------------
            Dim Qry_Main As String = ""
            ' WODH.RowID IS NULL after the LEFT JOIN removes every invoice that already has a
            ' matching output document. Once such a document is stored the invoice leaves this
            ' list, and deleting that document brings it back.
            Qry_Main = Qry_Main _
                       & "SELECT A.*" + ControlChars.NewLine _
                       & ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" + ControlChars.NewLine _
                       & ",P_1.RowName AS GN_Person_ID_Customer_N" + ControlChars.NewLine _
                       & ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" + ControlChars.NewLine _
                       & ",P_2.RowName AS GN_Person_ID_Marketer_N" + ControlChars.NewLine _
                       & ",SC.RowCode AS SL_SaleCenter_ID_C" + ControlChars.NewLine _
                       & ",SC.RowName AS SL_SaleCenter_ID_N" + ControlChars.NewLine _
                       & ",DP.RowName AS SL_DeliveryPlace_ID_N" + ControlChars.NewLine _
                       & ",RPH.DocNo AS RPH_DocNo" + ControlChars.NewLine _
                       & ",U1.RowName AS InsertedBy_N" + ControlChars.NewLine _
                       & ",U2.RowName AS UpdatedBy_N" + ControlChars.NewLine _
                       & "FROM SL_InvoiceH A " + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN WH_OutputDocH WODH ON A.RowID = WODH.AutoDocID AND WODH.WH_Fix_OutputDocHType_ID = 13" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.NewLine _
                       & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.NewLine _
                       & "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.NewLine _
                       & "AND (WODH.RowID IS NULL)" + ControlChars.NewLine
            ' All four ID filters here follow the -1 "any" rule, unlike the return-invoice search,
            ' where customer and sale center always apply.
            If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" + ControlChars.NewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" + ControlChars.NewLine
            End If
            If SL_SaleCenter_ID_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" + ControlChars.NewLine
            End If
            If SL_DeliveryPlace_ID_ <> -1 Then
                Qry_Main = Qry_Main _
                           & "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" + ControlChars.NewLine
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.DocDateInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" + ControlChars.NewLine
                Case ERP_Common.Enums.SearchDocs.DocNoInterval
                    Qry_Main = Qry_Main _
                               & "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + ControlChars.NewLine
                Case ERP_Common.Enums.SearchDocs.CurrentFinancialYearDocs
            End Select
            Qry_Main = Qry_Main _
                                & "" + ControlChars.NewLine

            Dim Qry1 As String = ""
            Qry1 = Qry1 _
                   & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine _
                   & "SELECT * FROM " + ControlChars.NewLine _
                   & "(" & Qry_Main & ")Q" + ControlChars.NewLine _
                   & "WHERE (1=1) " + ControlChars.NewLine _
                   & Where_ & ControlChars.NewLine _
                   & "" + ControlChars.NewLine

            CN.Open()
            SqlCmd.Connection = CN
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = Qry1
            ' The parameter set is identical to Select_All's, and only the company parameter is
            ' referenced in every case.
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
        Return DS.Tables(0)
    End Function
#End Region
End Class
End Namespace
