' Builds the detail lines of an existing accounting document, given by AC_DocH_ID_, from a sales
' invoice return, a warehouse input document, a warehouse output document or a fixed-asset
' operation. The sales and warehouse routines read the source header and rows, resolve accounts
' through AC_AccountTree_ForOtherParts, whose lookups return -1 when nothing is set, and write one
' AC_DocD line per amount over the class's shared Transaction_ and Connection_. In those routines
' only INSERT mode writes lines; UPDATE mode writes nothing and still returns True. Failures
' return False, and the messages set here or the caught error go into the shared Err_. The
' fixed-asset routines hand all their work to AC_DocDForAutoDoc_1.
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaDateTools
Imports ERP_Common.AppErrors
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaConverting
Imports ERP_DatabaseLayer.General_CodingTableNames
Imports ERP_DatabaseLayer.General
Namespace Accounting
Partial Public Class AC_AutoDoc

#Region " Variables "

#End Region

#Region " Public Functions "

#Region " Sales "

    ''' <summary>
    ''' Posts a sales invoice return. The return amount, the tax and each increase row are debited.
    ''' The discount, each decrease row and the payable total are credited, the payable line going
    ''' to the customer's account. The return account and the customer account are always required,
    ''' and the tax and discount accounts only when their totals are positive. All four are resolved
    ''' before anything is written, so a missing one leaves the document untouched.
    ''' </summary>
    Public Function SL_InvoiceReturnH_1(ByVal SL_InvoiceReturnH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Assigning to the function name sets the return value, so every Exit Function before the
        ' last line of the Try reports failure.
        SL_InvoiceReturnH_1 = False
        Try
            Dim AC_Fix_AutoDoc_Nature_ As Enums.AC_Fix_AutoDoc = Nothing

            Dim DocNo_ As Int64 = -1
            Dim FDate_ As String = ""

            ' Nothing for a Decimal is zero, so a total stays 0 if the header row is never read.
            Dim DiscountTot_ As Decimal = Nothing
            Dim SumDiscountItemTot_ As Decimal = Nothing
            Dim TaxTot_ As Decimal = Nothing
            Dim SumTaxItemTot_ As Decimal = Nothing
            Dim SumItemTot_ As Decimal = Nothing
            Dim PayableTot_ As Decimal = Nothing

            Dim GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64 = -1
            Dim GN_Person_ID_Customer_ As Int64 = -1
            Dim SL_AccDocPatternType_InvoiceReturnH_ID_ As Int64 = -1

            '*************************************************
            'Read Data From Table
            '*************************************************
            Dim SL_InvoiceReturnH_ As New Sale.SL_InvoiceReturnH
            ' Only the first returned row is used; an empty table is the not-found case.
            Dim DT_ As DataTable = SL_InvoiceReturnH_.Select_By_RowID(SL_InvoiceReturnH_ID_)
            If DT_.Rows.Count > 0 Then
                ' A null DocNo reads as -1 and then appears as -1 in the line description, the
                ' only place it is used.
                DocNo_ = Validating.GetNumericValue(DT_.Rows(0).Item("DocNo"), -1)
                FDate_ = Validating.GetStringValue(DT_.Rows(0).Item("FDate"), "")

                DiscountTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("DiscountTot"), 0)
                SumDiscountItemTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("SumDiscountItemTot"), 0)
                TaxTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("TaxTot"), 0)
                SumTaxItemTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("SumTaxItemTot"), 0)
                SumItemTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("SumItemTot"), 0)
                PayableTot_ = Validating.GetNumericValue(DT_.Rows(0).Item("PayableTot"), 0)

                ' This is a person-type link ID, not the person ID; it is turned into the
                ' customer's person ID through GN_Person_GN_Fix_PersonType before any customer
                ' lookup.
                GN_Person_GN_Fix_PersonType_ID_Customer_ = Validating.GetNumericValue(DT_.Rows(0).Item("GN_Person_GN_Fix_PersonType_ID_Customer"), -1)
                SL_AccDocPatternType_InvoiceReturnH_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("SL_AccDocPatternType_InvoiceReturnH_ID"), -1)
            Else
                ' Nothing has been written yet, so this failure leaves the accounting document
                ' untouched.
                Err_.ErrDesc = "فاکتور برگشت از فروش در پایگاه داده یافت نشد"
                Exit Function
            End If
            Dim GN_Person_GN_Fix_PersonType_ As New GN_Person_GN_Fix_PersonType
            GN_Person_ID_Customer_ = GN_Person_GN_Fix_PersonType_.Get_GN_Person_ID(GN_Person_GN_Fix_PersonType_ID_Customer_)

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' The return account is keyed by the header's accounting pattern type, and it is
            ' required even when SumItemTot_ is zero and its line will be skipped.
            Dim AC_AccountTree_ID_SL_InvoiceReturnH_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(27, SL_AccDocPatternType_InvoiceReturnH_ID_)
            If AC_AccountTree_ID_SL_InvoiceReturnH_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به برگشت از فروش یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_SL_InvoiceReturnTax_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(28, SL_AccDocPatternType_InvoiceReturnH_ID_)
            ' The tax account may be missing when there is no tax: a header with TaxTot_ 0 and
            ' SumTaxItemTot_ 0 passes with the lookup at -1, and its line is never written.
            If AC_AccountTree_ID_SL_InvoiceReturnTax_ = -1 And TaxTot_ + SumTaxItemTot_ > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به مالیات برگشت از فروش یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_SL_InvoiceReturnDiscount_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(29, SL_AccDocPatternType_InvoiceReturnH_ID_)
            If AC_AccountTree_ID_SL_InvoiceReturnDiscount_ = -1 And DiscountTot_ + SumDiscountItemTot_ > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به تخفیفات برگشت از فروش یافت نشد"
                Exit Function
            End If
            ' The customer account is looked up by person ID and required even when PayableTot_ is
            ' zero.
            Dim AC_AccountTree_ID_Cst_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(3, GN_Person_ID_Customer_) '' اشخاص یا شرکتها
            If AC_AccountTree_ID_Cst_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                Exit Function
            End If

            Dim AC_AccountFloat_ID_Customer_ As Int64 = -1
            Dim GN_Person_ As New GN_Person
            ' This float ID is attached only to the payable line; every other line passes -1 in
            ' that slot.
            AC_AccountFloat_ID_Customer_ = GN_Person_.Get_AC_AccountFloat_ID(GN_Person_ID_Customer_)


            ' Built over the class's transaction and connection, so every line inserted here
            ' shares them with the caller.
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            ' Value_SortInDocH_ is fetched again from the document before each insert, while
            ' Index_SortInDocH_ counts the lines written in this call, starting at 1.
            Dim Value_SortInDocH_ As Int64 = 0
            Dim Index_SortInDocH_ As Integer = 0
            Dim DocIDent_ As String = ""
            Dim DocDescription_ As String = ""

            ' One description is shared by every line of this return, for example a return
            ' numbered 12 with date 1402/05/01 gives the same text on all lines.
            DocDescription_ = DocDescription_ & "فاکتور برگشت از فروش شماره " & DocNo_ & " به تاریخ " & FDate_

            '****************************************************
            'INSERT CODE IS READY... PLEASE CONTROLL IT
            '****************************************************
            AC_Fix_AutoDoc_Nature_ = Enums.AC_Fix_AutoDoc.SL_InvoiceReturnH
            ' The source record ID and the nature value are stored on each line, linking it back
            ' to this return.
            Dim DocH_RefID_ As Int64 = SL_InvoiceReturnH_ID_
            ' Only INSERT writes lines; any other mode falls through to the True result with
            ' nothing written.
            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '			بدهکار سر فصل مربوطه بر اساس سطر و در صورت مفروض بودن طرف حساب، سر فصل و معین طرف حساب در سطر
                    '			بستانکار سر فصل موضوعی اشخاص یا شرکتها بر اساس شناسه شخص یا شرکت
                    If SumItemTot_ > 0 Then '' Begin Inser SumItemTot_
                        ' Each line gets a fresh unique identifier.
                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        ' The first amount argument carries the debit, the second the credit. A
                        ' failed insert returns False with any earlier lines of this call already
                        ' written.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceReturnH_, -1, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, SumItemTot_, 0, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    End If '''''''' End If

                    '			بستانکار سر فصل مالیات فروش
                    '			بدهکار سر فصل مربوطه
                    If TaxTot_ + SumTaxItemTot_ > 0 Then '' Begin Inser TaxTot_ + SumTaxItemTot_
                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceReturnTax_, -1, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, TaxTot_ + SumTaxItemTot_, 0, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    End If '''''''' End If

                    '			بدهکار سر فصل اضافات فروش بر اساس تعریف خود اضافات فروش
                    '			بستانکار سر فصل مربوطه
                    Dim SL_InvoiceReturnIncrease_ As New Sale.SL_InvoiceReturnIncrease
                    ' DT_ is reused; the header row has already been copied into locals.
                    DT_ = SL_InvoiceReturnIncrease_.Select_All(SL_InvoiceReturnH_ID_, "")
                    ' Each increase row resolves its own account from its increase type. A missing
                    ' account stops the routine here, after the item and tax lines have been
                    ' written.
                    For I As Integer = 0 To DT_.Rows.Count - 1
                        Dim SL_InvoiceIncreaseType_ID_ As Int64 = Validating.GetNumericValue(DT_.Rows(I).Item("SL_InvoiceIncreaseType_ID"), -1)
                        Dim IncreaseTot_ As Decimal = Validating.GetNumericValue(DT_.Rows(I).Item("IncreaseTot"), 0)

                        Dim AC_AccountTree_ID_SL_InvoiceShipment_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(30, SL_InvoiceIncreaseType_ID_)
                        If AC_AccountTree_ID_SL_InvoiceShipment_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به اضافات برگشت از فروش یافت نشد"
                            Exit Function
                        End If

                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        ' Unlike the header totals, increase rows are written without any check on
                        ' the amount.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceShipment_, -1, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, IncreaseTot_, 0, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    Next

                    '			بستانکار سر فصل تخفیفات فروش
                    '			بدهکار سر فصل مربوطه
                    If DiscountTot_ + SumDiscountItemTot_ > 0 Then '' Begin Inser DiscountTot_ + SumDiscountItemTot_
                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceReturnDiscount_, -1, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, 0, DiscountTot_ + SumDiscountItemTot_, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    End If '''''''' End If

                    '			بستانکار سر فصل کسورات فروش بر اساس تعریف خود کسورات فروش
                    '			بدهکار سر فصل مربوطه
                    Dim SL_InvoiceReturnDecrease_ As New Sale.SL_InvoiceReturnDecrease
                    ' Decrease rows follow the same per-row account lookup as the increases, but
                    ' their amounts go on the credit side.
                    DT_ = SL_InvoiceReturnDecrease_.Select_All(SL_InvoiceReturnH_ID_, "")
                    For I As Integer = 0 To DT_.Rows.Count - 1
                        Dim SL_InvoiceDecreaseType_ID_ As Int64 = Validating.GetNumericValue(DT_.Rows(I).Item("SL_InvoiceDecreaseType_ID"), -1)
                        Dim DecreaseTot_ As Decimal = Validating.GetNumericValue(DT_.Rows(I).Item("DecreaseTot"), 0)

                        Dim AC_AccountTree_ID_SL_InvoiceShipment_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(31, SL_InvoiceDecreaseType_ID_)
                        If AC_AccountTree_ID_SL_InvoiceShipment_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به کسورات برگشت از فروش یافت نشد"
                            Exit Function
                        End If

                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceShipment_, -1, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, 0, DecreaseTot_, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    Next

                    '			بستانکار سر فصل اشخاص یا شرکتها بر اساس شناسه مشتری در فاکتور
                    '			بدهکار سر فصل مربوطه
                    If PayableTot_ > 0 Then '' Begin Inser tPayableTot_
                        DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                        Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Index_SortInDocH_ += 1
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Cst_, AC_AccountFloat_ID_Customer_, -1, -1, _
                            Enums.GN_Fix_Systems.Sales, 0, PayableTot_, Value_SortInDocH_, _
                            AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                            Exit Function
                        End If
                    End If '''''''' End If
                ' Nothing is posted in UPDATE mode; the block holds only the note above.
                Case AutoDocMode.UPDATE
                    '********************************
                    '* VERY IMPORTANT NOTE *
                    '* DO NOT Change GN_ModuleFA_AutoDocsEnable_ParamValue ANY WHERE
                    '* if ANy Type is not anable autodoc, dont process
                    '********************************

            End Select

            ' Reached only when every required account was found and every insert succeeded.
            SL_InvoiceReturnH_1 = True
        Catch ex As Exception
            ' The VB Err object reflects the caught exception, and the routine name records where
            ' it happened.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.SL_InvoiceReturnH_1"
        End Try '' For Try
    End Function

#End Region '' For Ending " Sales "

#Region " Warehouse "

    ''' <summary>
    ''' Posts a warehouse input document. Each detail row with a positive total debits an inventory
    ''' account with the good's float ID. After the loop, one credit line for the sum of those
    ''' totals goes to the counter account of the document's accounting type.
    ''' </summary>
    Public Function WH_InputDocH_1(ByVal WH_InputDocH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        WH_InputDocH_1 = False
        Try
            Dim AC_Fix_AutoDoc_Nature_ As Enums.AC_Fix_AutoDoc = Nothing

            Dim WH_Fix_InputDocHType_ID_ As Integer = -1
            Dim WH_Warehouse_ID_ As Int64 = -1
            Dim WH_InputDocHTypeAccounting_ID_ As Int64 = -1
            Dim DocNo_ As Int64 = -1
            Dim FDate_ As String = ""


            '*************************************************
            'Read Data From Table
            '*************************************************
            Dim WH_InputDocH_ As New Warehouse.WH_InputDocH
            ' An empty result is the not-found case and fails before anything is written.
            Dim DT_ As DataTable = WH_InputDocH_.Select_By_RowID(WH_InputDocH_ID_)
            If DT_.Rows.Count > 0 Then
                WH_Fix_InputDocHType_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_Fix_InputDocHType_ID"), -1)
                WH_Warehouse_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_Warehouse_ID"), -1)
                ' This accounting-type ID is used only after the loop, to find the counter account
                ' for the credit line.
                WH_InputDocHTypeAccounting_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_InputDocHTypeAccounting_ID"), -1)
                DocNo_ = Validating.GetNumericValue(DT_.Rows(0).Item("DocNo"), -1)
                FDate_ = Validating.GetStringValue(DT_.Rows(0).Item("FDate"), "")
            Else
                Err_.ErrDesc = "رسید انبار در پایگاه داده یافت نشد"
                Exit Function
            End If
            Dim WH_InputDocD_ As New Warehouse.WH_InputDocD
            ' The routine posts only the rows returned by this selection.
            Dim WH_InputDocD_DT_ As DataTable = WH_InputDocD_.Select_All_For_AutoDoc(WH_InputDocH_ID_, "")
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            Dim CM_Good_ As New CommodityManagement.CM_Good

            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim Value_SortInDocH_ As Int64 = 0
            Dim Index_SortInDocH_ As Integer = 0
            Dim DocIDent_ As String = ""
            Dim DocDescription_ As String = ""

            DocDescription_ = DocDescription_ & "رسید انبار شماره " & DocNo_ & " به تاریخ " & FDate_

            '****************************************************
            'INSERT CODE IS READY... PLEASE CONTROLL IT
            '****************************************************
            AC_Fix_AutoDoc_Nature_ = Enums.AC_Fix_AutoDoc.WH_InputDocH
            Dim DocH_RefID_ = WH_InputDocH_ID_
            Dim TotalPrice_Claculated_CostOfGood_Sum As Decimal = 0
            For I As Integer = 0 To WH_InputDocD_DT_.Rows.Count - 1
                Dim CM_Good_ID_ As Int64 = -1
                Dim TotalPrice_Claculated_CostOfGood_ As Decimal = 0
                Dim CM_GoodGroup_ID_ As Int64 = -1
                CM_Good_ID_ = Validating.GetNumericValue(WH_InputDocD_DT_.Rows(I).Item("CM_Good_ID"), -1)
                ' A null TotalPrice reads as -1. Only positive totals are debited below, and only
                ' those are added to the sum credited after the loop, so the credit equals the
                ' debits. For example, lines of 400 and 600
                ' give debits of 400 and 600 and one credit of 1000.
                TotalPrice_Claculated_CostOfGood_ = Validating.GetNumericValue(WH_InputDocD_DT_.Rows(I).Item("TotalPrice"), -1)
                If TotalPrice_Claculated_CostOfGood_ > 0 Then TotalPrice_Claculated_CostOfGood_Sum += TotalPrice_Claculated_CostOfGood_
                ' The group ID serves only as the second fallback in the inventory-account lookup
                ' below.
                CM_GoodGroup_ID_ = CM_Good_.Get_CM_GoodGroup_ID(CM_Good_ID_)

                ' The inventory account is tried by good, then by its group, then by the
                ' warehouse. The first result other than -1 wins. The lookup runs for every row,
                ' including rows with no positive total and in UPDATE mode, so a row with no
                ' account anywhere fails the routine even when it would write nothing.
                Dim AC_AccountTree_ID_Good_ENTRY_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(50, CM_Good_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then AC_AccountTree_ID_Good_ENTRY_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(49, CM_GoodGroup_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then AC_AccountTree_ID_Good_ENTRY_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(48, WH_Warehouse_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی کالا در اطلاعات کالا، گروه کالا و انبار یافت نشد" & vbNewLine & _
                    "حداقل برای یکی از این موارد باید سرفصل موجودی کالا مشخص شده باشد"
                    Exit Function
                End If

                Dim AC_AccountFloat_ID_Good_ As Int64 = -1
                ' The good's float ID goes on its debit line, giving one line per row rather than
                ' one per account.
                AC_AccountFloat_ID_Good_ = CM_Good_.Get_AC_AccountFloat_ID(CM_Good_ID_)
                ' The mode is tested inside the loop, so the account checks above still run for
                ' every row in UPDATE mode.
                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT
                        '       بر اساس نوع رسید انبار از نظر حسابداری
                        '		بدهکار سر فصل موجودی کالا از نظر حسابداری به شناسه تفصیلی کالا
                        '		بستانکار سر فصل حساب مقابل موجودی کالا در  نوع رسید از نظر حسابداری
                        If TotalPrice_Claculated_CostOfGood_ > 0 Then '' Begin Inser TotalPrice_Claculated_CostOfGood_
                            DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                            Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                            Index_SortInDocH_ += 1
                            ' Uses the same per-line pattern as the sales routine: a fresh sort
                            ' value from the document and the next index.
                            If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Good_ENTRY_, AC_AccountFloat_ID_Good_, -1, -1, _
                                Enums.GN_Fix_Systems.Warehouse, TotalPrice_Claculated_CostOfGood_, 0, Value_SortInDocH_, _
                                AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                                Exit Function
                            End If
                        End If '''''''' End If
                    Case AutoDocMode.UPDATE
                        '********************************
                        '* VERY IMPORTANT NOTE *
                        '* DO NOT Change GN_ModuleFA_AutoDocsEnable_ParamValue ANY WHERE
                        '* if ANy Type is not anable autodoc, dont process
                        '********************************


                End Select
            Next
            ' The counter account is looked up only after every debit line is written. A missing
            ' account returns False with those debit lines already inserted. Like the debits,
            ' this credit is written in insert mode only.
            Dim AC_AccountTree_ID_InputDocHTypeAccounting_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(51, WH_InputDocHTypeAccounting_ID_)
            If AC_AccountTree_ID_InputDocHTypeAccounting_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حساب مقابل موجودی کالا در نوع رسید انبار از نظر حسابداری یافت نشد"
                Exit Function
            Else
                ' Rows whose totals are all zero or missing write no lines at all, not even this
                ' credit.
                If TotalPrice_Claculated_CostOfGood_Sum > 0 AndAlso AutoDocMode_ = AutoDocMode.INSERT Then
                    DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                    Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    Index_SortInDocH_ += 1
                    If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_InputDocHTypeAccounting_, -1, -1, -1, _
                        Enums.GN_Fix_Systems.Warehouse, 0, TotalPrice_Claculated_CostOfGood_Sum, Value_SortInDocH_, _
                        AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                        Exit Function
                    End If
                End If '''''''' End If
            End If

            ' True even in UPDATE mode, provided every account was found.
            WH_InputDocH_1 = True

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.WH_InputDocH_1"
        End Try '' For Try
    End Function

    ''' <summary>
    ''' Posts a warehouse output document. Each row with a positive cost total writes two lines with
    ''' the good's float ID: a debit to a cost account and a credit to an inventory account. The
    ''' pair balances per row and no summary line is needed.
    ''' </summary>
    Public Function WH_OutputDocH_1(ByVal WH_OutputDocH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        WH_OutputDocH_1 = False
        Try
            Dim AC_Fix_AutoDoc_Nature_ As Enums.AC_Fix_AutoDoc = Nothing

            Dim WH_Fix_OutputDocHType_ID_ As Integer = -1
            Dim WH_Warehouse_ID_ As Int64 = -1
            Dim DocNo_ As Int64 = -1
            Dim FDate_ As String = ""
            Dim WH_OutputDocHTypeAccounting_ID_ As Int64 = -1

            '*************************************************
            'Read Data From Table
            '*************************************************
            Dim WH_OutputDocH_ As New Warehouse.WH_OutputDocH
            Dim DT_ As DataTable = WH_OutputDocH_.Select_By_RowID(WH_OutputDocH_ID_)
            If DT_.Rows.Count > 0 Then
                WH_Fix_OutputDocHType_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_Fix_OutputDocHType_ID"), -1)
                WH_Warehouse_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_Warehouse_ID"), -1)
                DocNo_ = Validating.GetNumericValue(DT_.Rows(0).Item("DocNo"), -1)
                FDate_ = Validating.GetStringValue(DT_.Rows(0).Item("FDate"), "")
                ' The accounting-type ID is tried first in both account lookups, ahead of the
                ' good, group and warehouse.
                WH_OutputDocHTypeAccounting_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item("WH_OutputDocHTypeAccounting_ID"), -1)
            Else
                Err_.ErrDesc = "حواله انبار در پایگاه داده یافت نشد"
                Exit Function
            End If

            Dim WH_OutputDocD_ As New Warehouse.WH_OutputDocD
            ' The posted amount comes from this selection's TotalPrice_Claculated_CostOfGood
            ' column, not the TotalPrice column read for input documents.
            Dim WH_OutputDocD_DT_ As DataTable = WH_OutputDocD_.Select_All_For_AutoDoc(WH_OutputDocH_ID_, "")
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            Dim CM_Good_ As New CommodityManagement.CM_Good

            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            Dim Value_SortInDocH_ As Int64 = 0
            Dim Index_SortInDocH_ As Integer = 0
            Dim DocIDent_ As String = ""
            Dim DocDescription_ As String = ""

            DocDescription_ = DocDescription_ & "حواله انبار شماره " & DocNo_ & " به تاریخ " & FDate_

            '****************************************************
            'INSERT CODE IS READY... PLEASE CONTROLL IT
            '****************************************************
            AC_Fix_AutoDoc_Nature_ = Enums.AC_Fix_AutoDoc.WH_OutputDocH
            Dim DocH_RefID_ = WH_OutputDocH_ID_
            For I As Integer = 0 To WH_OutputDocD_DT_.Rows.Count - 1
                Dim CM_Good_ID_ As Int64 = -1
                ' Starts at zero and is then overwritten; a null column becomes -1, which the
                ' positive checks below skip.
                Dim TotalPrice_Claculated_CostOfGood_ As Decimal = Nothing
                Dim CM_GoodGroup_ID_ As Int64 = -1
                CM_Good_ID_ = Validating.GetNumericValue(WH_OutputDocD_DT_.Rows(I).Item("CM_Good_ID"), -1)
                TotalPrice_Claculated_CostOfGood_ = Validating.GetNumericValue(WH_OutputDocD_DT_.Rows(I).Item("TotalPrice_Claculated_CostOfGood"), -1)
                CM_GoodGroup_ID_ = CM_Good_.Get_CM_GoodGroup_ID(CM_Good_ID_)

                ' The cost account is tried by accounting type, then good, then group, then
                ' warehouse. Both accounts must resolve for every row, even rows that will write
                ' nothing, or the routine fails after earlier rows' lines are written.
                Dim AC_AccountTree_ID_CostOfService_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(56, WH_OutputDocHTypeAccounting_ID_)
                If AC_AccountTree_ID_CostOfService_ = -1 Then AC_AccountTree_ID_CostOfService_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(54, CM_Good_ID_)
                If AC_AccountTree_ID_CostOfService_ = -1 Then AC_AccountTree_ID_CostOfService_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(53, CM_GoodGroup_ID_)
                If AC_AccountTree_ID_CostOfService_ = -1 Then AC_AccountTree_ID_CostOfService_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(52, WH_Warehouse_ID_)
                If AC_AccountTree_ID_CostOfService_ = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به بهای تمام شده کالای فروش رفته در اطلاعات نوع حواله از نظر حسابداری" & _
                    "، کالا، گروه کالا و انبار یافت نشد" & vbNewLine & _
                    "حداقل برای یکی از این موارد باید سرفصل بهای تمام شده کالای فروش رفته مشخص شده باشد"
                    Exit Function
                End If

                ' After the accounting-type attempt, the good, group and warehouse lookups are the
                ' same as the input routine's inventory lookups. A good received into and issued
                ' from one place therefore hits the same inventory account.
                Dim AC_AccountTree_ID_Good_ENTRY_ As Int64 = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(55, WH_OutputDocHTypeAccounting_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then AC_AccountTree_ID_Good_ENTRY_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(50, CM_Good_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then AC_AccountTree_ID_Good_ENTRY_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(49, CM_GoodGroup_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then AC_AccountTree_ID_Good_ENTRY_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(48, WH_Warehouse_ID_)
                If AC_AccountTree_ID_Good_ENTRY_ = -1 Then
                    Err_.ErrDesc = "سر فصل مربوط به موجودی کالا در اطلاعات نوع حواله از نظر حسابداری" & _
                    "، کالا، گروه کالا و انبار یافت نشد" & vbNewLine & _
                    "حداقل برای یکی از این موارد باید سرفصل موجودی کالا مشخص شده باشد"
                    Exit Function
                End If

                Dim AC_AccountFloat_ID_Good_ As Int64 = -1
                AC_AccountFloat_ID_Good_ = CM_Good_.Get_AC_AccountFloat_ID(CM_Good_ID_)

                ' As in the input routine, the account checks above still run in UPDATE mode,
                ' which then writes nothing.
                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT
                        '		 	بدهکار سر فصل بهای تمام شده کالای فروش رفته در اطلاعات نوع حواله از نظر حسابداری به منضم شناسه تفصیلی کالای کالا
                        '		 	بستانکار سر فصل موجودی کالا در اطلاعات نوع حواله از نظر حسابداری به منضم شناسه تفصیلی کالای کالا
                        If TotalPrice_Claculated_CostOfGood_ > 0 Then '' Begin Inser TotalPrice_Claculated_CostOfGood_
                            DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                            Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                            Index_SortInDocH_ += 1
                            If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_CostOfService_, AC_AccountFloat_ID_Good_, -1, -1, _
                                Enums.GN_Fix_Systems.Warehouse, TotalPrice_Claculated_CostOfGood_, 0, Value_SortInDocH_, _
                                AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                                Exit Function
                            End If
                        End If '''''''' End If

                        ' The test repeats the one above, so the credit line is written only when
                        ' its debit line was.
                        If TotalPrice_Claculated_CostOfGood_ > 0 Then '' Begin Inser TotalPrice_Claculated_CostOfGood_
                            DocIDent_ = Functions.Get_UniqueIdentifier.ToString
                            Value_SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                            Index_SortInDocH_ += 1
                            If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Good_ENTRY_, AC_AccountFloat_ID_Good_, -1, -1, _
                                Enums.GN_Fix_Systems.Warehouse, 0, TotalPrice_Claculated_CostOfGood_, Value_SortInDocH_, _
                                AC_Fix_AutoDoc_Nature_, DocH_RefID_, Index_SortInDocH_, DocDescription_, DocIDent_, True) Then
                                Exit Function
                            End If
                        End If '''''''' End If
                    Case AutoDocMode.UPDATE
                        '********************************
                        '* VERY IMPORTANT NOTE *
                        '* DO NOT Change GN_ModuleFA_AutoDocsEnable_ParamValue ANY WHERE
                        '* if ANy Type is not anable autodoc, dont process
                        '********************************

                End Select
            Next

            ' True even in UPDATE mode, provided every row's two accounts were found.
            WH_OutputDocH_1 = True

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.WH_OutputDocH_1"
        End Try '' For Try
    End Function

#End Region '' For Ending " Warehouse "

#Region " Fixed Assets Right Hand "

    ''' <summary>
    ''' Fixed-asset operation 1 passes its nature value, the operation ID and the document header to
    ''' AC_DocDForAutoDoc_1. AutoDocMode_ is not passed on, so this routine acts the same in every
    ''' mode, and the helper's False is returned without a message being set here.
    ''' </summary>
    Public Function FA_AssetOperation_1(ByVal FA_AssetOperation_ID_ As Int64, _
    ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        FA_AssetOperation_1 = False
        Try
            If Not AC_DocDForAutoDoc_1(Enums.AC_Fix_AutoDoc.FA_AssetOperation_1, FA_AssetOperation_ID_, AC_DocH_ID_) Then
                Exit Function
            End If

            FA_AssetOperation_1 = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_1"
        End Try '' For Try
    End Function

    ''' <summary>
    ''' Like FA_AssetOperation_1, but with the FA_AssetOperation_2 nature value; the mode is ignored
    ''' and the helper's result decides success.
    ''' </summary>
    Public Function FA_AssetOperation_2(ByVal FA_AssetOperation_ID_ As Int64, _
    ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        FA_AssetOperation_2 = False
        Try
            If Not AC_DocDForAutoDoc_1(Enums.AC_Fix_AutoDoc.FA_AssetOperation_2, FA_AssetOperation_ID_, AC_DocH_ID_) Then
                Exit Function
            End If

            FA_AssetOperation_2 = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_2"
        End Try '' For Try
    End Function

    ''' <summary>
    ''' Like FA_AssetOperation_1, but with the FA_AssetOperation_3 nature value; the mode is ignored
    ''' and the helper's result decides success.
    ''' </summary>
    Public Function FA_AssetOperation_3(ByVal FA_AssetOperation_ID_ As Int64, _
    ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        FA_AssetOperation_3 = False
        Try
            If Not AC_DocDForAutoDoc_1(Enums.AC_Fix_AutoDoc.FA_AssetOperation_3, FA_AssetOperation_ID_, AC_DocH_ID_) Then
                Exit Function
            End If

            FA_AssetOperation_3 = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_3"
        End Try '' For Try
    End Function

    ''' <summary>
    ''' Like FA_AssetOperation_1, but with the FA_AssetOperation_4 nature value; the mode is ignored
    ''' and the helper's result decides success.
    ''' </summary>
    Public Function FA_AssetOperation_4(ByVal FA_AssetOperation_ID_ As Int64, _
    ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        FA_AssetOperation_4 = False
        Try
            If Not AC_DocDForAutoDoc_1(Enums.AC_Fix_AutoDoc.FA_AssetOperation_4, FA_AssetOperation_ID_, AC_DocH_ID_) Then
                Exit Function
            End If

            FA_AssetOperation_4 = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_4"
        End Try '' For Try
    End Function

#End Region '' For Ending " Fixed Assets Right Hand "

#End Region '' For Ending " Public Functions "

End Class
End Namespace
