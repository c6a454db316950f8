Option Explicit On
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.Accounting
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Namespace Sale
''' <summary>
''' Data access for the SL_InvoiceReturnH table. Insert_, the Update_ methods and Delete_ run on the
''' Connection and Transaction held by the instance, so several calls share one transaction that the
''' caller controls, and so do the detail and appendix calls they make. The read methods open their
''' own connection from PublicVariables.CnString and close it in Finally, so they run outside that
''' transaction. Failures are recorded in PublicVariables.Err_. The write and scalar-read methods
''' then return a fallback value, while the four DataTable selects rethrow.
''' </summary>
Public Class SL_InvoiceReturnH

    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine, so a recorded failure names the
    ''' routine it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceReturnH."

#Region "Columns of 'SL_InvoiceReturnH' Table"
    Public Const TableName_ As String = "SL_InvoiceReturnH"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Customer As String = "GN_Person_GN_Fix_PersonType_ID_Customer"
    Public Const GN_Person_GN_Fix_PersonType_ID_Marketer As String = "GN_Person_GN_Fix_PersonType_ID_Marketer"
    Public Const SL_SaleCenter_ID As String = "SL_SaleCenter_ID"
    Public Const SL_DeliveryPlace_ID As String = "SL_DeliveryPlace_ID"
    Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount"
    Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax"
    Public Const SL_InvoiceH_ID As String = "SL_InvoiceH_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const SL_AccDocPatternType_InvoiceReturnH_ID As String = "SL_AccDocPatternType_InvoiceReturnH_ID"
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

    ''' <summary>
    ''' Transaction that every write command in this class is enlisted in. When set it must belong
    ''' to Connection. It may be Nothing when the connection has no open transaction. The read
    ''' methods never use it.
    ''' </summary>
    Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    ''' <summary>
    ''' Connection used by the write methods. It must already be open, because none of them opens
    ''' it. With the parameterless constructor it stays Nothing until assigned, and a write then
    ''' fails inside its Try and returns False.
    ''' </summary>
    Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Binds the instance to a caller's transaction and connection. Insert_, the updates and
    ''' Delete_ then take part in that transaction and are committed or rolled back with it.
    ''' Delete_, Update_Discount and Update_Tax pass the same pair on to the helper objects they
    ''' create.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction unset. That is enough for the read methods, which open
    ''' their own connections, but the write methods need both properties assigned first.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts a new header row for the current company. Returns True on success, or False after
    ''' recording the error in Err_. Only the header fields come from the caller; the company and
    ''' the inserting user come from PublicVariables, and the totals are written as zero. No new
    ''' RowID is read back, so a caller that needs it has to find the row again.
    ''' </summary>
    Public Function Insert_(ByVal SL_AccDocPatternType_InvoiceReturnH_ID_ As Long, _
                       ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
                       ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, _
                       ByVal SL_SaleCenter_ID_ As Object, _
                       ByVal SL_DeliveryPlace_ID_ As Object, _
                       ByVal DocNo_ As Long, _
                       ByVal FDate_ As String, _
                       ByVal Conditions_ As String, _
                       ByVal RowDesc_ As String, _
                       ByVal UniqueIdentifierValue_ As String) As Boolean

        ' False is the result on every path that does not reach the end of the Try, including the
        ' exceptions caught below.
        Insert_ = False
        Dim cmdSQL_ As New SqlCommand

        Try

            ' -1 is the "none" value for these three optional references and becomes DBNull, so
            ' the column is stored as NULL; any other value is written unchanged. For example, a
            ' marketer of -1 writes NULL, while 57 writes 57. The customer and the document
            ' pattern are Long and get no such mapping.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value

            ' Company and user are read from the session-wide PublicVariables at call time, so the
            ' row is stamped with whichever company and user are current then, not with values
            ' passed in.
            Dim CurrentCompanyInfo_RowID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are produced on the client as strings by FarsiDate.strFarsiDate
            ' and MyFormatTime. InsertServerDateTime is not in the field list, so that column is
            ' left to whatever the table supplies.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' A new header starts with no discount, no tax, no detail count, zero sums and a zero
            ' payable amount. Of these, only the discount and tax columns are written by other
            ' methods here, Update_Discount and Update_Tax, which also call
            ' SL_InvoiceReturnD.Update_SummurizeInHeader.
            Dim DiscountPercent_ As Decimal = 0
            Dim DiscountTot_ As Decimal = 0
            Dim TaxPercent_ As Decimal = 0
            Dim TaxTot_ As Decimal = 0
            Dim CountDetail_ As Integer = 0
            Dim SumItemTot_ As Decimal = 0
            Dim SumDiscountItemTot_ As Decimal = 0
            Dim SumTaxItemTot_ As Decimal = 0
            Dim SumInvoiceIncreaseTot_ As Decimal = 0
            Dim SumInvoiceDecreaseTot_ As Decimal = 0
            Dim PayableTot_ As Decimal = 0
            ' No discount or tax mode is set yet, so both mode columns are NULL. Update_Discount
            ' and Update_Tax choose Percent or Price later from the amounts they receive.
            Dim SL_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
            Dim SL_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value

            ' Names and values are two parallel arrays of 27 entries that pair by index. A column
            ' added to one must be added to the other at the same position, or the names and
            ' values no longer match up. RowID, the update audit columns and the two link IDs are
            ' absent. In this class the link IDs are written only by Update_SL_InvoiceH_ID and
            ' Update_TR_RecPayH_ID.
            Dim FieldsName_() As Object = _
                        {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID_Customer, GN_Person_GN_Fix_PersonType_ID_Marketer, SL_SaleCenter_ID, SL_DeliveryPlace_ID, _
                         SL_Fix_PercentOrPrice_ID_Discount, SL_Fix_PercentOrPrice_ID_Tax, DocNo, FDate, Conditions, _
                         SL_AccDocPatternType_InvoiceReturnH_ID, DiscountPercent, DiscountTot, TaxPercent, TaxTot, _
                         CountDetail, SumItemTot, SumDiscountItemTot, SumTaxItemTot, SumInvoiceIncreaseTot, _
                         SumInvoiceDecreaseTot, PayableTot, RowDesc, _
                         InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FieldsValue_() As Object = _
                        {CurrentCompanyInfo_RowID, GN_Person_GN_Fix_PersonType_ID_Customer_, GN_Person_GN_Fix_PersonType_ID_Marketer_, SL_SaleCenter_ID_, SL_DeliveryPlace_ID_, _
                         SL_Fix_PercentOrPrice_ID_Discount_, SL_Fix_PercentOrPrice_ID_Tax_, DocNo_, FDate_, Conditions_, _
                         SL_AccDocPatternType_InvoiceReturnH_ID_, DiscountPercent_, DiscountTot_, TaxPercent_, TaxTot_, _
                         CountDetail_, SumItemTot_, SumDiscountItemTot_, SumTaxItemTot_, SumInvoiceIncreaseTot_, _
                         SumInvoiceDecreaseTot_, PayableTot_, RowDesc_, _
                         CurrentUserID, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}


            ' SQL_Builder returns a new command object that replaces the one created above.
            ' Connection, transaction and timeout are therefore set on the returned command, after
            ' it is built.
            cmdSQL_ = SQL_Builder.Build_Insert_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_)


            ' Setting Transaction is required: on a connection with a pending local transaction,
            ' SqlCommand refuses to execute unless the command carries that transaction.
            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            ' Fixed 300-second timeout. The DataTable selects take theirs from PublicVariables,
            ' and the scalar reads use 2000 seconds.
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.ExecuteNonQuery()

            ' Reached only when ExecuteNonQuery raised nothing. The affected row count is not
            ' examined.
            Insert_ = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes whatever command cmdSQL_ holds at this point, on success and on failure
            ' alike.
            cmdSQL_.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable header fields of the row whose RowID equals RowID_ and stamps the
    ''' update audit columns. The company, totals, discount and tax columns and both link IDs are
    ''' left as they are. Success depends only on ExecuteNonQuery not throwing, so a RowID that
    ''' matches no row still returns True.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                       ByVal SL_AccDocPatternType_InvoiceReturnH_ID_ As Long, _
                       ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
                       ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, _
                       ByVal SL_SaleCenter_ID_ As Object, _
                       ByVal SL_DeliveryPlace_ID_ As Object, _
                       ByVal DocNo_ As Long, _
                       ByVal FDate_ As String, _
                       ByVal Conditions_ As String, _
                       ByVal RowDesc_ As String) As Boolean

        Update_ = False
        Dim cmdSQL_ As New SqlCommand

        Try
            ' Same -1 to NULL mapping as Insert_, so passing -1 clears the marketer, sale center
            ' or delivery place reference.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value


            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry a "<<Sql_Keyword>>" marker followed by SQL expression text
            ' instead of a plain value. GETDATE() yields the server's current time, and
            ' (RowUpdateVersion + 1) steps the version from its stored value, so 4 becomes 5. They
            ' travel in the value array like any other field.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Fourteen names paired by index with the fourteen values below; keep both arrays in
            ' the same order when changing either.
            Dim FieldsName_() As Object = _
                        {GN_Person_GN_Fix_PersonType_ID_Customer, GN_Person_GN_Fix_PersonType_ID_Marketer, SL_SaleCenter_ID, SL_DeliveryPlace_ID, DocNo, FDate, Conditions, SL_AccDocPatternType_InvoiceReturnH_ID, _
                         RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = _
                        {GN_Person_GN_Fix_PersonType_ID_Customer_, GN_Person_GN_Fix_PersonType_ID_Marketer_, SL_SaleCenter_ID_, SL_DeliveryPlace_ID_, DocNo_, FDate_, Conditions_, SL_AccDocPatternType_InvoiceReturnH_ID_, _
                         RowDesc_, CurrentUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


            ' The WHERE text names the RowID column and the "@RowID" parameter. The parameter
            ' itself is added to the returned command afterwards and must be present before
            ' ExecuteNonQuery. RowUpdateVersion is incremented but not compared, so the update
            ' applies whatever version the row currently holds.
            cmdSQL_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_, _
                                                           "(" & RowID & " = " & "@" & RowID & ")")

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)
            cmdSQL_.ExecuteNonQuery()

            Update_ = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Stores the header's discount percent and total and derives the discount mode from them. It
    ''' then asks SL_InvoiceReturnD.Update_SummurizeInHeader to process this RowID on the same
    ''' transaction. True needs both steps to succeed.
    ''' </summary>
    Public Function Update_Discount(ByVal RowID_ As Long, _
                                    ByVal DiscountPercent_ As Decimal, _
                                    ByVal DiscountTot_ As Decimal) As Boolean

        Update_Discount = False
        Dim cmdSQL_ As New SqlCommand

        Try
            Dim SL_Fix_PercentOrPrice_ID_Discount_ As Object
            SL_Fix_PercentOrPrice_ID_Discount_ = DBNull.Value

            ' Mode choice: a positive percent means Percent, and a zero percent with a positive
            ' total means Price; anything else leaves NULL. For example, (10, 0) and (10, 2500)
            ' give Percent, (0, 2500) gives Price, and (0, 0) or a negative percent such as (-5,
            ' 100) gives NULL.
            If DiscountPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Discount_ = Enums.SL_Fix_PercentOrPrice.Percent
            ElseIf DiscountPercent_ = 0 And DiscountTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Discount_ = Enums.SL_Fix_PercentOrPrice.Price
            End If

            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eight names paired by index with the eight values below. Only the discount columns
            ' and the update audit columns change.
            Dim FieldsName_() As Object = _
                        {DiscountPercent, DiscountTot, SL_Fix_PercentOrPrice_ID_Discount, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = _
                        {DiscountPercent_, DiscountTot_, SL_Fix_PercentOrPrice_ID_Discount_, CurrentUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            cmdSQL_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_, _
                                                           "(" & RowID & " = " & "@" & RowID & ")")

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)
            cmdSQL_.ExecuteNonQuery()

            ' Runs after the header update, on the same transaction and connection, so it sees the
            ' discount values just written. If it returns False the method exits with False, but
            ' the header update has already run inside the caller's transaction. Undoing it is
            ' left to the caller's rollback.
            Dim SL_InvoiceReturnD_ As New SL_InvoiceReturnD(Transaction_, Connection_)
            If Not SL_InvoiceReturnD_.Update_SummurizeInHeader(RowID_) Then Exit Function


            Update_Discount = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Tax counterpart of Update_Discount. Stores the tax percent and total, derives the tax mode
    ''' by the same rule, then calls SL_InvoiceReturnD.Update_SummurizeInHeader for this RowID on
    ''' the same transaction.
    ''' </summary>
    Public Function Update_Tax(ByVal RowID_ As Long, _
                               ByVal TaxPercent_ As Decimal, _
                               ByVal TaxTot_ As Decimal) As Boolean

        Update_Tax = False
        Dim cmdSQL_ As New SqlCommand

        Try
            Dim SL_Fix_PercentOrPrice_ID_Tax_ As Object
            SL_Fix_PercentOrPrice_ID_Tax_ = DBNull.Value

            ' A positive percent gives Percent, and a zero percent with a positive total gives
            ' Price; otherwise the mode is NULL. For example, (9, 0) gives Percent, (0, 1800)
            ' gives Price and (0, 0) gives NULL.
            If TaxPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Tax_ = Enums.SL_Fix_PercentOrPrice.Percent
            ElseIf TaxPercent_ = 0 And TaxTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Tax_ = Enums.SL_Fix_PercentOrPrice.Price
            End If

            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Only the tax columns and the update audit columns are written; the eight names pair
            ' by index with the eight values below.
            Dim FieldsName_() As Object = _
                        {TaxPercent, TaxTot, SL_Fix_PercentOrPrice_ID_Tax, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = _
                        {TaxPercent_, TaxTot_, SL_Fix_PercentOrPrice_ID_Tax_, CurrentUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            cmdSQL_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_, _
                                                           "(" & RowID & " = " & "@" & RowID & ")")

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)
            cmdSQL_.ExecuteNonQuery()

            ' Same order and failure rule as Update_Discount. The helper sees the tax values just
            ' written in this transaction, and a False from it leaves that write pending for the
            ' caller to commit or roll back.
            Dim SL_InvoiceReturnD_ As New SL_InvoiceReturnD(Transaction_, Connection_)
            If Not SL_InvoiceReturnD_.Update_SummurizeInHeader(RowID_) Then Exit Function

            Update_Tax = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Sets or clears the SL_InvoiceH_ID link of one header and stamps the update audit columns.
    ''' Insert_ and Update_ never write this column.
    ''' </summary>
    Public Function Update_SL_InvoiceH_ID(ByVal RowID_ As Long, _
                                          ByVal SL_InvoiceH_ID_ As Object) As Boolean

        Update_SL_InvoiceH_ID = False
        Dim cmdSQL_ As New SqlCommand

        Try

            ' -1 becomes DBNull, so passing -1 stores NULL. That matches the -1 fallback
            ' Get_SL_InvoiceH_ID hands to GetNumericValue, so a value read by the getter can be
            ' passed back unchanged.
            If SL_InvoiceH_ID_ = -1 Then SL_InvoiceH_ID_ = DBNull.Value

            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsName_() As Object = _
                        {SL_InvoiceH_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = _
                        {SL_InvoiceH_ID_, CurrentUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


            cmdSQL_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_, _
                                                           "(" & RowID & " = " & "@" & RowID & ")")

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)
            cmdSQL_.ExecuteNonQuery()

            Update_SL_InvoiceH_ID = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_SL_InvoiceH_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_SL_InvoiceH_ID"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Sets or clears the TR_RecPayH_ID link of one header and stamps the update audit columns.
    ''' Select_All and the other selects join on this column to show RPH_DocNo.
    ''' </summary>
    Public Function Update_TR_RecPayH_ID(ByVal RowID_ As Long, _
                                         ByVal TR_RecPayH_ID_ As Object) As Boolean

        Update_TR_RecPayH_ID = False
        Dim cmdSQL_ As New SqlCommand

        Try

            ' -1 clears the link to NULL. Get_TR_RecPayH_ID uses -1 as its initial and fallback
            ' result, so its value can be passed straight back here.
            If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = DBNull.Value

            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsName_() As Object = _
                        {TR_RecPayH_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = _
                        {TR_RecPayH_ID_, CurrentUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


            cmdSQL_ = SQL_Builder.Build_Update_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_, _
                                                           "(" & RowID & " = " & "@" & RowID & ")")

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)
            cmdSQL_.ExecuteNonQuery()

            Update_TR_RecPayH_ID = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_TR_RecPayH_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_TR_RecPayH_ID"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Deletes the header together with its dependents, all on the instance's transaction. Appendix
    ''' rows under the SL_InvoiceReturnH appendix type go first, then detail rows through
    ''' SL_InvoiceReturnD.Delete_4, then the header. CanDelete is not called here.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False
        Dim cmdSQL_ As New SqlCommand

        Try

            ' If the appendix step or the detail step returns False, the method exits with False
            ' before the header delete. Work an earlier step already did remains pending in
            ' Transaction_, so the caller's rollback is what restores it.
            Dim GN_Appendix_ As New GN_Appendix(Transaction_, Connection_)
            If Not GN_Appendix_.Delete_(Enums.GN_Fix_AppendixType.SL_InvoiceReturnH, RowID_) Then Exit Function

            Dim SL_InvoiceReturnD_ As New SL_InvoiceReturnD(Transaction_, Connection_)
            If Not SL_InvoiceReturnD_.Delete_4(RowID_) Then Exit Function

            Dim FieldsName_() As Object = _
                        {RowID}

            Dim FieldsValue_() As Object = _
                        {RowID_}


            ' The delete condition comes from the RowID name/value pair given to SQL_Builder, so
            ' unlike the updates no parameter is added here. Whether a row was actually removed is
            ' not checked.
            cmdSQL_ = SQL_Builder.Build_Delete_Command(TableName_, _
                                                           FieldsName_, _
                                                           FieldsValue_)

            cmdSQL_.Connection = Connection_
            cmdSQL_.Transaction = Transaction_
            cmdSQL_.CommandTimeout = 300
            cmdSQL_.ExecuteNonQuery()

            Delete_ = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmdSQL_.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Returns all columns of the rows whose RowID equals RowID_, or an empty table when none
    ''' match. It uses its own connection and, unlike the write methods, rethrows after recording
    ''' the error. Callers such as CanEdit and CanDelete therefore receive the exception rather than
    ''' an empty table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ErrNumber As Long
        Dim Ds_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmdSQL_ As New SqlCommand

        Try

            cn_.Open()

            cmdSQL_ = SQL_Builder.Build_SelectAll_Command(TableName_, "(" & RowID & " = " & "@" & RowID & ")")
            cmdSQL_.Connection = cn_
            ' Timeout comes from PublicVariables.CommandTimeOut_S. Unlike the other selects, this
            ' one sets no isolation level, so it runs at the connection's default.
            cmdSQL_.CommandTimeout = PublicVariables.CommandTimeOut_S
            cmdSQL_.Parameters.AddWithValue("@" & RowID, RowID_)

            DataAdapter_.SelectCommand = cmdSQL_
            ' Fill builds Tables(0) from the result set even when no row matches, which is why the
            ' Return below gives an empty table instead of failing.
            DataAdapter_.Fill(Ds_)


        Catch ex As SqlException
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Catch ex As Exception
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally

            cmdSQL_.Dispose()
            DataAdapter_.Dispose()
            ' The connection is closed on both success and failure. The DataSet stays usable
            ' afterwards because Fill has already copied the rows into it.
            If cn_.State = ConnectionState.Open Then cn_.Close()

        End Try

        ' Reached only when nothing was rethrown above.
        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's headers with codes and names from related tables. Results can be
    ''' filtered by optional IDs, by a date or document-number range chosen by SearchDocs_, and by
    ''' extra conditions in Where_. The query runs on its own connection at READ UNCOMMITTED, and
    ''' errors are recorded and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
                               ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, _
                               ByVal SL_SaleCenter_ID_ As Long, _
                               ByVal SL_DeliveryPlace_ID_ As Long, _
                               ByVal FDate_1_ As String, _
                               ByVal FDate_2_ As String, _
                               ByVal DocNo_1_ As Long, _
                               ByVal DocNo_2_ As Long, _
                               ByVal SearchDocs_ As Enums.SearchDocs, _
                               ByVal Where_ As String) As DataTable

        Dim ErrNumber As Long
        Dim Ds_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmdSQL_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            ' Next to A.*, the inner query adds display columns under aliases such as
            ' GN_Person_ID_Customer_N, SL_SaleCenter_ID_C and RPH_DocNo. These aliases are the
            ' column names callers see and the names Where_ can filter on.
            Str_SQL_ += "SELECT A.*" & vbNewLine

            Str_SQL_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbNewLine
            Str_SQL_ += ",P_1.RowName AS GN_Person_ID_Customer_N" & vbNewLine

            Str_SQL_ += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbNewLine
            Str_SQL_ += ",P_2.RowName AS GN_Person_ID_Marketer_N" & vbNewLine

            Str_SQL_ += ",SC.RowCode AS SL_SaleCenter_ID_C" & vbNewLine
            Str_SQL_ += ",SC.RowName AS SL_SaleCenter_ID_N" & vbNewLine

            Str_SQL_ += ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbNewLine

            Str_SQL_ += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            ' A newline-only line has no effect on the SQL; the select list continues with a
            ' leading comma on the next line.
            Str_SQL_ += vbNewLine

            ' Accounting columns come from the AC_DocD, AC_DocH and AC_FinancialYear joins below
            ' and are NULL for a header with no matching accounting detail row.
            Str_SQL_ += ",DD.AC_DocH_ID " & vbNewLine
            Str_SQL_ += ",DH.DocNo AS DocH_DocNo" & vbNewLine
            Str_SQL_ += ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
            Str_SQL_ += ",DH.AC_FinancialYear_ID" & vbNewLine


            Str_SQL_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
            Str_SQL_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            Str_SQL_ += "FROM SL_InvoiceReturnH A " & vbNewLine

            ' Every join is LEFT, so a header whose references are NULL or point to no row still
            ' appears, with NULL in the related display columns. Customer and marketer names are
            ' reached in two steps, from the person-type row to GN_Person.
            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine


            Str_SQL_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            ' The accounting detail is matched by AutoDocID equal to the header RowID, limited by
            ' the fixed AC_Fix_AutoDoc_ID and AutoDoc_Recognition values in the join. A header
            ' that matches more than one detail row appears once per match.
            Str_SQL_ += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 33 AND DD.AutoDoc_Recognition = 1" & vbNewLine
            Str_SQL_ += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine


            ' The company filter is always applied. Each of the four ID filters is added only when
            ' its argument is not -1, so -1 means "any".
            Str_SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then Str_SQL_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbNewLine
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then Str_SQL_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbNewLine
            If SL_SaleCenter_ID_ <> -1 Then Str_SQL_ += "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbNewLine
            If SL_DeliveryPlace_ID_ <> -1 Then Str_SQL_ += "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbNewLine

            ' SearchByFDate adds an inclusive FDate range and SearchByDocNo an inclusive DocNo
            ' range. SearchByAll adds nothing, and then the range arguments have no effect. For
            ' example, DocNo_1_ = 5 and DocNo_2_ = 9 select numbers 5 through 9.
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByFDate
                    Str_SQL_ += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case Enums.SearchDocs.SearchByDocNo
                    Str_SQL_ += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case Enums.SearchDocs.SearchByAll
            End Select


            Str_SQL_ += vbNewLine

            'Where
            '******
            Dim Str_Where_ As String = ""
            ' The inner query is wrapped as derived table Q so that Where_ works on the final
            ' aliased columns. Where_ follows WHERE (1=1), so it must be empty or start with AND
            ' or OR, e.g. "AND (PayableTot > 0)". READ UNCOMMITTED lets this session read without
            ' waiting on locks, and it may return rows other transactions have not committed.
            Str_Where_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Str_Where_ += "SELECT * FROM " & vbNewLine
            Str_Where_ += "(" & Str_SQL_ & ")Q" & vbNewLine
            Str_Where_ += "WHERE (1=1) " & vbNewLine
            Str_Where_ += Where_ & vbNewLine

            Str_Where_ += vbNewLine

            cn_.Open()

            With cmdSQL_
                .Connection = cn_
                ' Long-running lists use PublicVariables.CommandTimeOut_L.
                .CommandTimeout = PublicVariables.CommandTimeOut_L
                .CommandType = CommandType.Text
                .CommandText = Str_Where_

                ' All parameters are added whether or not their condition was appended above. SQL
                ' Server accepts parameters the text does not use, so one fixed list serves every
                ' filter combination.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DataAdapter_.SelectCommand = cmdSQL_
            DataAdapter_.Fill(Ds_)


        Catch ex As SqlException
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ex As Exception
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally

            cmdSQL_.Dispose()
            DataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()

        End Try

        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Tells whether DocNo_ is free in the current company, ignoring row RowID_ so that an edited
    ''' record does not clash with itself. For example, if DocNo 120 belongs only to row 7, (120, 7)
    ''' counts 0 and returns True, while (120, 8) counts 1 and returns False. For an unsaved record,
    ''' a RowID that matches no row makes every existing row with that number count.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean

        IsUnique_DocNo = False

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            ' Runs on its own connection at READ UNCOMMITTED, outside the caller's transaction.
            ' Rows inserted by other transactions that have not committed are counted as well.
            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT COUNT(*) " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Str_SQL_ += "AND (A.DocNo = @DocNo)" & vbNewLine
            Str_SQL_ += "AND (A.RowID <> @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)

                ' A count of 0 means the number is free; anything above 0 means it is taken. On an
                ' exception the initial False remains, so a failed check reads as "not unique".
                Dim Temp As Long = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)

                If Temp = 0 Then
                    IsUnique_DocNo = True
                Else
                    IsUnique_DocNo = False
                End If

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Finally
            ' Only the command reference is dropped; the connection is closed here if it was
            ' opened.
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Proposes the next document number for the current company as the highest existing DocNo plus
    ''' one. ISNULL turns the MAX of an empty set into 0, giving 1 for a company with no rows. With
    ''' numbers 1, 2 and 41 it returns 42. The initial -1 remains when the query fails.
    ''' </summary>
    Public Function Get_New_DocNo() As Long

        Get_New_DocNo = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            ' The number is only read, not reserved. Two callers that read before either inserts
            ' receive the same value. IsUnique_DocNo is the method here that compares a number
            ' against saved rows.
            Str_SQL_ += "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                ' 1 is the fallback given to GetNumericValue if the scalar cannot be read as a
                ' number.
                Get_New_DocNo = Validating.GetNumericValue(.ExecuteScalar, 1)
            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads SumItemTot of one header by RowID, with no company filter. 0 is both the initial
    ''' result kept when the query fails and the fallback given to GetNumericValue, so a 0 does not
    ''' by itself prove a zero total.
    ''' </summary>
    Public Function Get_SumItemTot(ByVal RowID_ As Long) As Decimal

        Get_SumItemTot = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT SumItemTot " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)
                Get_SumItemTot = Validating.GetNumericValue(.ExecuteScalar, 0)

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_SumItemTot"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_SumItemTot"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the customer reference of one header by RowID, with no company filter. -1 is both the
    ''' initial result kept on failure and the fallback given to GetNumericValue, so -1 signals that
    ''' no usable value was obtained.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Customer(ByVal RowID_ As Long) As Long

        Get_GN_Person_GN_Fix_PersonType_ID_Customer = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT GN_Person_GN_Fix_PersonType_ID_Customer " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                ' Like the other scalar reads, this runs at READ UNCOMMITTED on a separate
                ' session. It can therefore see writes still pending in a caller's open
                ' transaction, including ones made through this class.
                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_GN_Person_GN_Fix_PersonType_ID_Customer = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Customer"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Customer"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the marketer reference of one header by RowID. The -1 it gives on failure or fallback
    ''' is the same value Insert_ and Update_ turn into NULL, so it can be passed back to them
    ''' unchanged.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Marketer(ByVal RowID_ As Long) As Long

        Get_GN_Person_GN_Fix_PersonType_ID_Marketer = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT GN_Person_GN_Fix_PersonType_ID_Marketer " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_GN_Person_GN_Fix_PersonType_ID_Marketer = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Marketer"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Marketer"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function


    ''' <summary>
    ''' Reads the TR_RecPayH_ID link of one header by RowID. -1 is the result on failure or
    ''' fallback, and Update_TR_RecPayH_ID stores -1 as NULL.
    ''' </summary>
    Public Function Get_TR_RecPayH_ID(ByVal RowID_ As Long) As Long

        Get_TR_RecPayH_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT TR_RecPayH_ID " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_TR_RecPayH_ID = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_TR_RecPayH_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_TR_RecPayH_ID"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the sale center reference of one header by RowID. -1 on failure or fallback matches
    ''' the "none" value Insert_ and Update_ accept for this field.
    ''' </summary>
    Public Function Get_SL_SaleCenter_ID(ByVal RowID_ As Long) As Long

        Get_SL_SaleCenter_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT SL_SaleCenter_ID " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_SL_SaleCenter_ID = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_SL_SaleCenter_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_SL_SaleCenter_ID"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reads the delivery place reference of one header by RowID. -1 on failure or fallback matches
    ''' the "none" value the write methods store as NULL.
    ''' </summary>
    Public Function Get_SL_DeliveryPlace_ID(ByVal RowID_ As Long) As Long

        Get_SL_DeliveryPlace_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT SL_DeliveryPlace_ID " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_SL_DeliveryPlace_ID = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_SL_DeliveryPlace_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_SL_DeliveryPlace_ID"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the SL_InvoiceH_ID link of one header by RowID. -1 is the initial result and fallback,
    ''' and Update_SL_InvoiceH_ID treats -1 as "clear the link".
    ''' </summary>
    Public Function Get_SL_InvoiceH_ID(ByVal RowID_ As Long) As Long

        Get_SL_InvoiceH_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT SL_InvoiceH_ID " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Dim Temp_ As Long = Validating.GetNumericValue(.ExecuteScalar, -1)
                Get_SL_InvoiceH_ID = Temp_

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads FDate of one header by RowID as a string. The empty string set first is what remains
    ''' when the query fails.
    ''' </summary>
    Public Function Get_FDate(ByVal RowID_ As Long) As String

        Get_FDate = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            Str_SQL_ += "SELECT FDate " & vbNewLine
            Str_SQL_ += "FROM SL_InvoiceReturnH A" & vbNewLine
            Str_SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine

            Str_SQL_ += vbNewLine


            cn_.Open()

            With cmd_
                .Connection = cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_SQL_

                .Parameters.AddWithValue("@RowID", RowID_)

                Get_FDate = Validating.GetStringValue(.ExecuteScalar, 0)

            End With


        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_FDate"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_FDate"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns the current company's headers that have no accounting detail row matching the
    ''' AC_DocD join, with the same columns as Select_All, narrowed further by Where_. Errors are
    ''' recorded and rethrown.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
        Dim ErrNumber As Long
        Dim Ds_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmdSQL_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += "SELECT A.*" & vbNewLine

            Str_SQL_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbNewLine
            Str_SQL_ += ",P_1.RowName AS GN_Person_ID_Customer_N" & vbNewLine

            Str_SQL_ += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbNewLine
            Str_SQL_ += ",P_2.RowName AS GN_Person_ID_Marketer_N" & vbNewLine

            Str_SQL_ += ",SC.RowCode AS SL_SaleCenter_ID_C" & vbNewLine
            Str_SQL_ += ",SC.RowName AS SL_SaleCenter_ID_N" & vbNewLine

            Str_SQL_ += ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbNewLine

            Str_SQL_ += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            Str_SQL_ += vbNewLine

            Str_SQL_ += ",DD.AC_DocH_ID " & vbNewLine
            Str_SQL_ += ",DH.DocNo AS DocH_DocNo" & vbNewLine
            Str_SQL_ += ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
            Str_SQL_ += ",DH.AC_FinancialYear_ID" & vbNewLine


            Str_SQL_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
            Str_SQL_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            Str_SQL_ += "FROM SL_InvoiceReturnH A " & vbNewLine

            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine


            Str_SQL_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 33 AND DD.AutoDoc_Recognition = 1" & vbNewLine
            Str_SQL_ += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine


            ' A LEFT JOIN followed by IS NULL on the joined key keeps only headers for which no
            ' AC_DocD row met the join condition. The fixed values in that condition decide which
            ' detail rows count. The accounting columns in the select list are therefore always
            ' NULL here.
            Str_SQL_ += "WHERE (DD.RowID IS NULL)" & vbNewLine
            Str_SQL_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine


            Str_SQL_ += vbNewLine

            'Where
            '******
            Dim Str_Where_ As String = ""
            ' Same wrapping as Select_All: Where_ applies to the aliased columns of Q and must be
            ' empty or begin with AND or OR. Only @GN_Company_ID is added because the inner query
            ' uses no other parameter.
            Str_Where_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Str_Where_ += "SELECT * FROM " & vbNewLine
            Str_Where_ += "(" & Str_SQL_ & ")Q" & vbNewLine
            Str_Where_ += "WHERE (1=1) " & vbNewLine
            Str_Where_ += Where_ & vbNewLine

            Str_Where_ += vbNewLine

            cn_.Open()

            With cmdSQL_
                .Connection = cn_
                .CommandTimeout = PublicVariables.CommandTimeOut_L
                .CommandType = CommandType.Text
                .CommandText = Str_Where_

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DataAdapter_.SelectCommand = cmdSQL_
            DataAdapter_.Fill(Ds_)


        Catch ex As SqlException
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ex As Exception
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally

            cmdSQL_.Dispose()
            DataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()

        End Try

        Return Ds_.Tables(0)

    End Function


    ''' <summary>
    ''' Decides whether the header may be edited. The row must exist, and if an accounting header is
    ''' linked to it, that header must not be locked and must belong to the current financial year.
    ''' The first failing check writes its message into Err_ and jumps to ExitPart. A header with no
    ''' linked accounting document passes once it exists.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanEdit = False

        ' Cleared first so that a message from an earlier call is not shown for this check.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID rethrows on failure and nothing here catches it, so a database error
        ' escapes CanEdit instead of producing False.
        Dim Dt_ = Select_By_RowID(RowID_)
        If Dt_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitPart
        End If

        Dim AC_DocD_ As New Accounting.AC_DocD
        Dim AC_DocH_ As New Accounting.AC_DocH
        ' A result of -1 skips the lock and year checks; any other ID leads to loading that
        ' accounting header.
        Dim AC_DocHID As Long = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.SL_InvoiceReturnH, RowID_)
        If AC_DocHID <> -1 Then
            Dim Dt1_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocHID)
            ' If the accounting header row cannot be loaded, the year stays -1. That differs from
            ' the current year's RowID unless that RowID is itself -1, so the edit is refused.
            Dim AC_FinancialYear_ID As Long = -1
            If Dt1_.Rows.Count > 0 Then AC_FinancialYear_ID = Validating.GetNumericValue(Dt1_.Rows(0).Item("AC_FinancialYear_ID"), -1)

            ' The lock check comes before the year check, so a locked document reports the lock
            ' message even when it is also from another year.
            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocHID, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitPart
            ElseIf AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo ExitPart
            End If
        End If

        CanEdit = True

ExitPart:

        ' The message is shown only on failure and only when the caller asks. Otherwise it stays
        ' in Err_ for the caller to read.
        If CanEdit = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function
    ''' <summary>
    ''' Runs CanEdit's checks plus one more, in this order. The row must exist, no WH_InputDocH row
    ''' may be registered for it under the SL_InvoiceReturnH input type, and a linked accounting
    ''' header must be unlocked and in the current financial year. Delete_ does not call this
    ''' method. Select_By_RowID errors escape here as they do in CanEdit.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete = False

        PublicVariables.Err_.ClearErr()

        Dim Dt_ = Select_By_RowID(RowID_)
        If Dt_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitPart
        End If

        Dim WH_InputDocH_ As New Warehouse.WH_InputDocH
        ' Any result other than -1 means a warehouse input document exists. Deletion is then
        ' refused before the accounting checks run.
        Dim InputDocH_ID_ As Long = WH_InputDocH_.Get_RowID(Enums.WH_Fix_InputDocHType.SL_InvoiceReturnH, RowID_, False)
        If InputDocH_ID_ <> -1 Then
            PublicVariables.Err_.ErrDesc = "برای این فاکتور رسید انبار ثبت شده است، امکان حذف وجود ندارد"
            GoTo ExitPart
        End If

        Dim AC_DocD_ As New Accounting.AC_DocD
        Dim AC_DocH_ As New Accounting.AC_DocH
        Dim AC_DocHID As Long = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.SL_InvoiceReturnH, RowID_)
        If AC_DocHID <> -1 Then
            Dim Dt1_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocHID)
            Dim AC_FinancialYear_ID As Long = -1
            If Dt1_.Rows.Count > 0 Then AC_FinancialYear_ID = Validating.GetNumericValue(Dt1_.Rows(0).Item("AC_FinancialYear_ID"), -1)

            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocHID, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitPart
            ElseIf AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo ExitPart
            End If
        End If

        CanDelete = True

ExitPart:

        If CanDelete = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function

    ''' <summary>
    ''' Takes the same filters and arguments as Select_All but returns only headers with no matching
    ''' WH_InputDocH row. It leaves out the accounting joins and columns. Errors are recorded and
    ''' rethrown.
    ''' </summary>
    Public Function Select_For_WH_InputDocH(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
                                            ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, _
                                            ByVal SL_SaleCenter_ID_ As Long, _
                                            ByVal SL_DeliveryPlace_ID_ As Long, _
                                            ByVal FDate_1_ As String, _
                                            ByVal FDate_2_ As String, _
                                            ByVal DocNo_1_ As Long, _
                                            ByVal DocNo_2_ As Long, _
                                            ByVal SearchDocs_ As Enums.SearchDocs, _
                                            ByVal Where_ As String) As DataTable

        Dim ErrNumber As Long
        Dim Ds_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmdSQL_ As New SqlCommand

        Try

            Dim Str_SQL_ As String = ""

            Str_SQL_ += "SELECT A.*" & vbNewLine

            Str_SQL_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbNewLine
            Str_SQL_ += ",P_1.RowName AS GN_Person_ID_Customer_N" & vbNewLine

            Str_SQL_ += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbNewLine
            Str_SQL_ += ",P_2.RowName AS GN_Person_ID_Marketer_N" & vbNewLine

            Str_SQL_ += ",SC.RowCode AS SL_SaleCenter_ID_C" & vbNewLine
            Str_SQL_ += ",SC.RowName AS SL_SaleCenter_ID_N" & vbNewLine

            Str_SQL_ += ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbNewLine

            Str_SQL_ += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            Str_SQL_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
            Str_SQL_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            Str_SQL_ += "FROM SL_InvoiceReturnH A " & vbNewLine

            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" & vbNewLine

            Str_SQL_ += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine

            ' The warehouse join matches AutoDocID to the header RowID with a fixed
            ' WH_Fix_InputDocHType_ID. Together with the WIDH.RowID IS NULL filter below, it keeps
            ' only headers without such an input document, so a header with several matches is
            ' dropped rather than repeated.
            Str_SQL_ += "LEFT JOIN WH_InputDocH WIDH ON A.RowID = WIDH.AutoDocID AND WIDH.WH_Fix_InputDocHType_ID = 10" & vbNewLine

            Str_SQL_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Str_SQL_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            Str_SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Str_SQL_ += "AND (WIDH.RowID IS NULL)" & vbNewLine

            ' -1 again turns each ID filter off, and SearchDocs_ picks the date range, the number
            ' range or no range, exactly as in Select_All.
            If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then Str_SQL_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbNewLine
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then Str_SQL_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbNewLine
            If SL_SaleCenter_ID_ <> -1 Then Str_SQL_ += "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbNewLine
            If SL_DeliveryPlace_ID_ <> -1 Then Str_SQL_ += "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbNewLine

            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByFDate
                    Str_SQL_ += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case Enums.SearchDocs.SearchByDocNo
                    Str_SQL_ += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case Enums.SearchDocs.SearchByAll
            End Select


            Str_SQL_ += vbNewLine

            'Where
            '******
            Dim Str_Where_ As String = ""
            ' Wrapped as Q at READ UNCOMMITTED, as in Select_All. Where_ follows WHERE (1=1) and
            ' must be empty or start with AND or OR.
            Str_Where_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Str_Where_ += "SELECT * FROM " & vbNewLine
            Str_Where_ += "(" & Str_SQL_ & ")Q" & vbNewLine
            Str_Where_ += "WHERE (1=1) " & vbNewLine
            Str_Where_ += Where_ & vbNewLine

            Str_Where_ += vbNewLine

            cn_.Open()

            With cmdSQL_
                .Connection = cn_
                .CommandTimeout = PublicVariables.CommandTimeOut_L
                .CommandType = CommandType.Text
                .CommandText = Str_Where_

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DataAdapter_.SelectCommand = cmdSQL_
            DataAdapter_.Fill(Ds_)


        Catch ex As SqlException
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
            End With
            Throw

        Catch ex As Exception
            ErrNumber = Err.Number
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
            End With
            Throw
        Finally

            cmdSQL_.Dispose()
            DataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()

        End Try

        ' Returns the filled table. A query with no matching headers still yields a table with the
        ' projected columns and no rows.
        Return Ds_.Tables(0)

    End Function


End Class
End Namespace
