' Generates automatic accounting documents for transactions from other systems such as cheques,
' promissory notes, cash, bank, loans, invoices, fixed assets and warehouse documents.
' Create_AutoDoc validates the date and lock state, then finds or creates an AC_DocH header,
' deletes detail lines already generated for the source row, and calls the routine that writes
' that kind's lines. A setting decides whether a header is shared by one system and date
' (Get_Ac_DocH_ID_IN_AutomaticMode) or belongs to one source row. Failures are reported through
' the shared Err_ object together with a False or -1 return. The remaining classes are plain
' property holders used for copy and paste of account tree, document line, expense center and
' project rows.
Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports ERP_Common.Enums.Accounting
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General

Namespace Accounting
    Partial Public Class AC_AutoDoc

        ''' <summary>
        ''' Mode value passed to every line-writing routine called from Create_AutoDoc. This file
        ''' only ever passes INSERT, because existing lines are deleted first and then rebuilt.
        ''' </summary>
        Enum AutoDocMode
            INSERT = 1
            UPDATE = 2
        End Enum

        ''' <summary>
        ''' Builds the accounting document for one source row. RowID_ is the row in the source
        ''' system, and AC_Fix_AutoDoc_ selects which routine writes its lines. Returns True only
        ''' when every step succeeds. Each step that reports False exits at once, leaving Result
        ''' False and Err_ as that step set it. Steps already written in the shared transaction are
        ''' not undone here.
        ''' </summary>
        Public Function Create_AutoDoc(ByVal RowID_ As Long, ByVal FDate_ As String, ByVal AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc, ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems) As Boolean
            Dim Result As Boolean = False
            Try
                ' Cleared first so that an error left over from an earlier call cannot be read as
                ' the cause of this call's outcome.
                Err_.ClearErr()

                ' These helpers share the class's Transaction_ and Connection_, so their header
                ' and detail changes join whatever transaction the caller opened.
                Dim GN_AppSetting_ As New GN_AppSetting(Transaction_, Connection_)
                Dim AC_DocH_ As New AC_DocH(Transaction_, Connection_)
                Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
                ' The setting is read on every call. It chooses how the header is resolved below.
                ' A value that matches neither Automatic nor Manual leaves Ac_DocH_ID at -1 for
                ' the later steps.
                Dim AC_AutoDocCreateinMode As Integer = GN_AppSetting_.Get_AC_AutoDocCreateinMode

                ' Runs before any header is created or changed, so a date outside the financial
                ' year or a locked header causes no writes.
                If Not Validating_Create_AutoDoc(FDate_, GN_Fix_Systems_ID_) Then Exit Function

                Dim Ac_DocH_ID As Long = -1
                Select Case AC_AutoDocCreateinMode
                    Case ERP_Common.Enums.AC_AutoDocCreateinMode.Automatic
                        ' In automatic mode one header is shared by all transactions of this
                        ' system on this date. A return of -1 means the header could not be found
                        ' or created, and Err_ already holds the reason.
                        Ac_DocH_ID = Get_Ac_DocH_ID_IN_AutomaticMode(FDate_, GN_Fix_Systems_ID_)
                        If Ac_DocH_ID = -1 Then Exit Function

                    Case ERP_Common.Enums.AC_AutoDocCreateinMode.Manual
                        ' In manual mode the header belongs to this source row. It is looked up
                        ' first through detail lines already generated for the row, then through a
                        ' header tagged with this kind and row id. Rerunning for the same
                        ' transaction therefore reuses its header instead of adding another.
                        Ac_DocH_ID = AC_DocD_.Get_AC_DocH_ID(AC_Fix_AutoDoc_, RowID_)
                        If Ac_DocH_ID = -1 Then Ac_DocH_ID = AC_DocH_.Get_RowID_By_AC_Fix_AutoDoc_ID(AC_Fix_AutoDoc_, RowID_)

                        If Ac_DocH_ID = -1 Then
                            ' A new document number is taken only when no header exists for this
                            ' row.
                            Dim DocNo_ As Long = AC_DocH_.Get_New_DocNo
                            Dim RowDesc_ As String = ""
                            ' Insert_ returns only success or failure, so a fresh unique
                            ' identifier is stored with the new row and used afterwards to read
                            ' back its RowID.
                            Dim __UniqueIdentifier As String = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
                            If Not AC_DocH_.Insert_(TableName_:="AC_DocH", DocNo_:=DocNo_, FDate_:=FDate_, AC_Fix_DocHType_ID_:=ERP_Common.Enums.AC_Fix_DocHType.Auto, _
                                     GN_Fix_Systems_ID_:=GN_Fix_Systems_ID_, AC_Fix_AutoDoc_ID_:=AC_Fix_AutoDoc_, AutoDocID_:=RowID_, RowDesc_:=RowDesc_, UniqueIdentifierValue_:=__UniqueIdentifier) Then Exit Function
                            ' Reads back the id of the header just inserted, using the identifier
                            ' generated above.
                            Ac_DocH_ID = ERP_DatabaseLayer.General.Functions.Get_RowID_By_UniqueIdentifier("AC_DocH", __UniqueIdentifier)
                        Else
                            ' A header that already exists gets the transaction's current date, so
                            ' changing a transaction's date moves its document with it.
                            If Not AC_DocH_.Update_FDate(Ac_DocH_ID, FDate_) Then Exit Function
                        End If

                        'حذف سیستمی شماره سند که اگر یک تراکنش(از سیستم های مختلف) قابلیت ثبت سند حسابداری چند سطری را داشت. مثلا چک های پرداختی سطری
                End Select

                ' Removes the detail lines previously generated for this kind and source row. The
                ' dispatch below then rebuilds them rather than adding duplicates, so this call
                ' must come before it.
                If Not AC_DocD_.Delete_3(AC_Fix_AutoDoc_, RowID_) Then Exit Function
                ' Stays empty when the kind matches no case below. In manual mode the header
                ' description is then written as empty.
                Dim RowDesc As String = ""

                ' Each case writes the detail lines for its kind into header Ac_DocH_ID and sets a
                ' fixed description. A kind with no case writes no lines, yet the call still
                ' returns True. Where a routine takes extra arguments, this method always passes
                ' False and -1.
                Select Case AC_Fix_AutoDoc_
                    Case ERP_Common.Enums.AC_Fix_AutoDoc.ChequePayRec
                        ' Every line-writing routine returns False on failure, which ends
                        ' Create_AutoDoc with False.
                        If Not TR_ChequePayD_0(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "چک پرداختی"
                    Case Enums.AC_Fix_AutoDoc.ChequePayD
                        If Not TR_ChequePayD_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "پاس کردن چک پرداختی"
                    Case Enums.AC_Fix_AutoDoc.ChequePayReturnD
                        If Not TR_ChequePayD_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "استرداد چک پرداختی"
                    Case Enums.AC_Fix_AutoDoc.ChequePayTransfer
                        If Not TR_ChequePayD_3(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "واگذاری چک پرداختی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecH
                        If Not TR_ChequeRecH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "ثبت چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecD
                        If Not TR_ChequeRecD_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "وصول کردن چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecAcceptD
                        If Not TR_ChequeRecD_3(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "واگذار کردن چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecTransfarD
                        If Not TR_ChequeRecD_4(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "به حساب خواباندن چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecReturnD
                        If Not TR_ChequeRecD_5(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "استرداد چک دریافتی واگذار شده"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecRetD
                        If Not TR_ChequeRecD_6(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برگشت زدن چک دریافتی به حساب خوابانده شده"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecCollectD
                        If Not TR_ChequeRecD_7(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "وصول کردن چک دریافتی به حساب خوابانده شده"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecRerD
                        If Not TR_ChequeRecD_8(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "عودت دادن چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.ChequeRecDamageD
                        If Not TR_ChequeRecD_9(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "سوخت شده چک دریافتی"
                    Case Enums.AC_Fix_AutoDoc.SafteH
                        If Not TR_SafteH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "دریافت سفته"
                    Case Enums.AC_Fix_AutoDoc.SafteD
                        If Not TR_SafteH_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "پرداخت سفته"
                    Case Enums.AC_Fix_AutoDoc.SafteRerD
                        If Not TR_SafteD_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "عودت دادن سفته دریافتی"
                    Case Enums.AC_Fix_AutoDoc.SafteReturnD
                        If Not TR_SafteD_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "استرداد سفته پرداختی"
                    Case Enums.AC_Fix_AutoDoc.CashDRec
                        If Not TR_Cash_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "دریافت وجه نقد"
                    Case Enums.AC_Fix_AutoDoc.CashDPay
                        If Not TR_Cash_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "پرداخت وجه نقد"
                    Case Enums.AC_Fix_AutoDoc.BankTransactionD
                        If Not TR_BankTransaction_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "واریز به حساب بانکی از صندوق"
                    Case Enums.AC_Fix_AutoDoc.BankTransactionReturnD
                        If Not TR_BankTransaction_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "برداشت از حساب بانکی به صندوق"
                    Case Enums.AC_Fix_AutoDoc.BankToBankH_1
                        If Not TR_BankToBank_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "انتقال وجه بین حسابهای بانکی"
                    Case Enums.AC_Fix_AutoDoc.CofferToCofferH_1
                        If Not TR_CofferToCoffer_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT, False, -1) Then Exit Function
                        RowDesc = "انتقال وجه بین صندوق ها"
                    Case Enums.AC_Fix_AutoDoc.DraftD
                        If Not TR_Draft_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "حواله های واریزی به بانک"
                    Case Enums.AC_Fix_AutoDoc.BankTransactionD_1
                        If Not TR_BankTransaction_2_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز به بانک"
                    Case Enums.AC_Fix_AutoDoc.BankTransactionD_2
                        If Not TR_BankTransaction_2_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برداشت از بانک"
                    ' DebtorInform and RecPayH_1 call the same routine, TR_RecPayH_1. Only the
                    ' header description differs between them.
                    Case Enums.AC_Fix_AutoDoc.DebtorInform
                        If Not TR_RecPayH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "اعلامیه بدهکار"
                    Case Enums.AC_Fix_AutoDoc.RecPayH_1
                        If Not TR_RecPayH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "رسید دریافت"
                    Case Enums.AC_Fix_AutoDoc.PurchaseInvoiceH
                        ' Purchase, sales, bank, loan, asset and warehouse kinds use routines with
                        ' only three parameters, so no extra arguments are passed.
                        If Not PR_InvoiceH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "فاکتور خرید"
                    Case Enums.AC_Fix_AutoDoc.PurchaseInvoiceReturnH
                        If Not PR_InvoiceReturnH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "فاکتور برگشت از خرید"
                    Case Enums.AC_Fix_AutoDoc.SaleInvoiceH
                        If Not SL_InvoiceH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "فاکتور فروش"
                    Case Enums.AC_Fix_AutoDoc.SaleInvoiceReturnH
                        If Not SL_InvoiceReturnH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "فاکتور برگشت از فروش"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Cash
                        ' Each bank transaction kind maps to its own numbered routine. The numbers
                        ' do not follow the case order; for example, the transfer kind calls
                        ' BN_AccountTransaction_11.
                        If Not BN_AccountTransaction_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز نقدی به حساب بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_POS
                        If Not BN_AccountTransaction_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز از طریق پوز به حساب بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Draft
                        If Not BN_AccountTransaction_3(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز از طریق حواله به حساب بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Draft_Cash
                        If Not BN_AccountTransaction_4(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برداشت نقدی از حساب بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Draft_Cheque
                        If Not BN_AccountTransaction_5(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برداشت از حساب بانکی، پرداخت چک"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Draft_Transfer
                        If Not BN_AccountTransaction_11(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برداشت از حساب بانکی، انتقال از حساب به حساب"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Bank_To_Account_Operation_Fee
                        If Not BN_AccountTransaction_12(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت کارمزد عملیات بانکی، برداشت از حساب"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Cheque
                        If Not BN_AccountTransaction_6(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز به حساب بانکی، دریافت چک"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_PayDraft
                        If Not BN_AccountTransaction_7(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "ثبت نهایی حواله های پرداختی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Loan
                        If Not BN_AccountTransaction_8(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز مبلغ وام به حساب بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Deposit_Profit
                        If Not BN_AccountTransaction_9(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "واریز سود سپرده به حساب بانکی"

                    Case Enums.AC_Fix_AutoDoc.BN_AccountTransaction_Monthly_SMS_Fee
                        If Not BN_AccountTransaction_10(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "برداشت از حساب بانکی بابت آبونمان دورۀ پیامک"

                    Case Enums.AC_Fix_AutoDoc.BN_LoanPayment_Cash
                        If Not BN_LoanPayment_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت قسط نقدی"
                    Case Enums.AC_Fix_AutoDoc.BN_LoanPayment_POS
                        If Not BN_LoanPayment_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت قسط پوز بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_LoanPayment_Draft
                        If Not BN_LoanPayment_3(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت قسط حواله بانکی"
                    Case Enums.AC_Fix_AutoDoc.BN_LoanPayment_Cheque
                        If Not BN_LoanPayment_4(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت قسط، دریافت چک"
                    Case Enums.AC_Fix_AutoDoc.BN_LoanPayment_Transfer
                        If Not BN_LoanPayment_5(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "دریافت قسط، برداشت از حساب"
                    ' Asset operation kinds map one to one onto FA_AssetOperation_1 through
                    ' FA_AssetOperation_9, with the same number on both sides.
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_1
                        If Not FA_AssetOperation_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "ثبت اولیۀ دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_2
                        If Not FA_AssetOperation_2(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "تعمیر اساسی دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_3
                        If Not FA_AssetOperation_3(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "افزایش قیمت دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_4
                        If Not FA_AssetOperation_4(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "کاهش قیمت دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_5
                        If Not FA_AssetOperation_5(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "کنار گذاری دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_6
                        If Not FA_AssetOperation_6(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "فروش دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_7
                        If Not FA_AssetOperation_7(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "اهداء دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_8
                        If Not FA_AssetOperation_8(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "اسقاط دارایی"
                    Case Enums.AC_Fix_AutoDoc.AssetOperation_9
                        If Not FA_AssetOperation_9(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "محاسبه استهلاک دارایی"

                    Case Enums.AC_Fix_AutoDoc.WarehouseInputDoc
                        If Not WH_InputDocH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "رسید انبار"
                    Case Enums.AC_Fix_AutoDoc.WarehouseOutputDoc
                        If Not WH_OutputDocH_1(RowID_, Ac_DocH_ID, AutoDocMode.INSERT) Then Exit Function
                        RowDesc = "حواله انبار"

                End Select

                ' The description is written only in manual mode. In automatic mode the header is
                ' shared by every transaction of that system and date, so no single transaction's
                ' description is written to it.
                If AC_AutoDocCreateinMode = ERP_Common.Enums.AC_AutoDocCreateinMode.Manual Then
                    If Not AC_DocH_.Update_RowDesc(Ac_DocH_ID, RowDesc) Then Exit Function
                End If

                ' Reached only when validation, header resolution, line deletion, line writing
                ' and, in manual mode, the description update have all succeeded.
                Result = True
            Catch ex As Exception
                ' The exception is recorded through VB's Err object, which is filled when the
                ' exception is caught. Result stays False.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.Create_AutoDoc"
                End With
            End Try
Exit_Label:
            Return Result
        End Function

        ''' <summary>
        ''' Returns False with a message in Err_ when the document date is outside the current
        ''' financial year, or when the system-and-date header is locked. Otherwise it returns True.
        ''' It reads data but writes nothing.
        ''' </summary>
        Private Function Validating_Create_AutoDoc(ByVal FDate_ As String, ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems) As Boolean
            Dim AC_DocD_ As New AC_DocD
            ' Dates are compared as strings, so the range check is correct only when the dates
            ' share one fixed-width, most-significant-first format. Both ends of the range are
            ' inclusive, so the first and last days of the year pass.
            If FDate_ < CurrentFinancialYearInfo_.FDateStart Or FDate_ > CurrentFinancialYearInfo_.FDateEnd Then
                Err_.ErrDesc = "تاریخ سند در محدوده تاریخ دوره مالی نمی باشد"
                Return False
            End If

            Dim AC_DocH_ As New AC_DocH
            Dim DocH_ID As Long = -1
            ' Looks up the header shared by this system and date, the same lookup used in
            ' automatic mode. It runs in manual mode too, so the lock check always concerns that
            ' header and not the row's own header. When no such header exists, DocH_ID stays -1.
            DocH_ID = AC_DocH_.Get_RowID_By_GN_Fix_Systems_ID(GN_Fix_Systems_ID_, FDate_)
            ' Refuses to continue while that header is held for editing, so generated lines are
            ' not written under a document someone else has open.
            If IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, DocH_ID, False) Then
                Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Finds the header for this system and date, creating it when absent. Returns -1 when the
        ''' insert fails or an exception is raised; the exception is recorded in Err_.
        ''' </summary>
        Private Function Get_Ac_DocH_ID_IN_AutomaticMode(ByVal FDate_ As String, ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems) As Long
            Dim Result As Long = -1
            Try

                ' Uses the shared transaction and connection, so a header created here belongs to
                ' the same unit of work as the lines written afterwards.
                Dim AC_DocH_ As New AC_DocH(Transaction_, Connection_)

                ' A header that already exists for this system and date is reused, so every
                ' transaction of that system on that day adds lines to one document.
                Result = AC_DocH_.Get_RowID_By_GN_Fix_Systems_ID(GN_Fix_Systems_ID_, FDate_)

                If Result = -1 Then
                    Dim DocNo_ As Long = AC_DocH_.Get_New_DocNo
                    Dim RowDesc_ As String = ""
                    Dim __UniqueIdentifier As String = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
                    ' The shared header is created with AC_Fix_AutoDoc_ID_ and AutoDocID_ set to
                    ' -1 because it is not tied to any single source row. If the insert fails, the
                    ' jump returns with Result still -1.
                    If Not AC_DocH_.Insert_(TableName_:="AC_DocH", DocNo_:=DocNo_, FDate_:=FDate_, AC_Fix_DocHType_ID_:=ERP_Common.Enums.AC_Fix_DocHType.Auto, _
                             GN_Fix_Systems_ID_:=GN_Fix_Systems_ID_, AC_Fix_AutoDoc_ID_:=-1, AutoDocID_:=-1, RowDesc_:=RowDesc_, UniqueIdentifierValue_:=__UniqueIdentifier) Then GoTo Exit_Label
                    ' Reads back the new header's id through the unique identifier stored with it,
                    ' because Insert_ does not return the id.
                    Result = ERP_DatabaseLayer.General.Functions.Get_RowID_By_UniqueIdentifier("AC_DocH", __UniqueIdentifier)
                End If
            Catch ex As Exception
                ' Set again so that an exception raised after a partial assignment still returns
                ' -1, which is the failure value Create_AutoDoc tests for.
                Result = -1
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.Get_Ac_DocH_ID_IN_AutomaticMode"
                End With
            End Try
Exit_Label:
            Return Result
        End Function
    End Class
    ''' <summary>
    ''' Carries only the RowID of an account tree row. It has no behavior beyond getting and setting
    ''' it.
    ''' </summary>
    Public Class AC_Copy_Paste_AccountTree
#Region "Class Instance"

#End Region

#Region "Class Variables"
        Private RowID_ As Long
#End Region

#Region "Class Properties"
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property
#End Region

    End Class
    ''' <summary>
    ''' Carries the values of one accounting document detail line: the account tree, float account,
    ''' expense center and project ids, three amounts and a description. The class only stores these
    ''' values and performs no validation or database work.
    ''' </summary>
    Public Class AC_Copy_Paste_DocD
#Region "Class Instance"

#End Region

#Region "Class Variables"
        Private RowID_ As Long
        Private AC_AccountTree_ID_ As Long
        Private AC_AccountFloat_ID_ As Long
        Private AC_ExpenseCenter_ID_ As Long
        Private AC_Project_ID_ As Long
        ''' <summary>
        ''' Tot_, BedTot_ and BesTot_ are separate fields with no rule linking them in this class.
        ''' Any relationship between them has to be kept by the code that fills them.
        ''' </summary>
        Private Tot_ As Decimal
        Private BedTot_ As Decimal
        Private BesTot_ As Decimal
        ''' <summary>
        ''' May be Nothing until it is set, because no initial value is assigned.
        ''' </summary>
        Private RowDesc_ As String
#End Region

#Region "Class Properties"
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property

        Public Property AC_AccountTree_ID() As Long
            Get
                Return AC_AccountTree_ID_
            End Get
            Set(ByVal Value As Long)
                AC_AccountTree_ID_ = Value
            End Set
        End Property

        Public Property AC_AccountFloat_ID() As Long
            Get
                Return AC_AccountFloat_ID_
            End Get
            Set(ByVal Value As Long)
                AC_AccountFloat_ID_ = Value
            End Set
        End Property

        Public Property AC_ExpenseCenter_ID() As Long
            Get
                Return AC_ExpenseCenter_ID_
            End Get
            Set(ByVal Value As Long)
                AC_ExpenseCenter_ID_ = Value
            End Set
        End Property

        Public Property AC_Project_ID() As Long
            Get
                Return AC_Project_ID_
            End Get
            Set(ByVal Value As Long)
                AC_Project_ID_ = Value
            End Set
        End Property

        Public Property Tot() As Decimal
            Get
                Return Tot_
            End Get
            Set(ByVal Value As Decimal)
                Tot_ = Value
            End Set
        End Property

        Public Property BedTot() As Decimal
            Get
                Return BedTot_
            End Get
            Set(ByVal Value As Decimal)
                BedTot_ = Value
            End Set
        End Property

        Public Property BesTot() As Decimal
            Get
                Return BesTot_
            End Get
            Set(ByVal Value As Decimal)
                BesTot_ = Value
            End Set
        End Property

        Public Property RowDesc() As String
            Get
                Return RowDesc_
            End Get
            Set(ByVal Value As String)
                RowDesc_ = Value
            End Set
        End Property
#End Region

    End Class
    ''' <summary>
    ''' Carries only the RowID of an expense center row. It has no behavior beyond getting and
    ''' setting it.
    ''' </summary>
    Public Class AC_Copy_Paste_ExpenseCenter
#Region "Class Instance"

#End Region

#Region "Class Variables"
        Private RowID_ As Long
#End Region

#Region "Class Properties"
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property
#End Region

    End Class
    ''' <summary>
    ''' Carries only the RowID of a project row. It has no behavior beyond getting and setting it.
    ''' </summary>
    Public Class AC_Copy_Paste_Project
#Region "Class Instance"

#End Region

#Region "Class Variables"
        Private RowID_ As Long
#End Region

#Region "Class Properties"
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
