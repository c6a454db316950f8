Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Accounting
Partial Public Class AC_AutoDoc
    ''' <summary>
    ''' Books an installment paid by bank draft as two ledger rows. It returns True once the rows
    ''' are written, or when the amount is not positive. If a record or a mapping is missing, it
    ''' returns False with PublicVariables.Err_.ErrDesc set, and nothing is thrown to the caller.
    ''' </summary>
    Public Function BN_LoanPayment_3(ByVal BN_LoanPayment_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Set first so that every GoTo Label_1 exit skips the True assignment at the end of the
        ' Try and leaves the result False.
        BN_LoanPayment_3 = False
        ' Every step below runs inside this Try, so an exception from any lookup or insert is
        ' caught at the bottom and recorded in Err_ instead of reaching the caller.
        Try
            ' Starts as NULL and is set to the BN_LoanPayment_3 code only just before the Select
            ' Case, so the rows are written with the real code.
            Dim AutoDocDCode_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.NULL
            ' The -1 and empty defaults stay only when a column is absent from its row. The
            ' not-found branches leave through Label_1 before any of them is used.
            Dim BN_Fix_LoanType_ID_ As Integer = -1
            Dim LoanPaymentTot_ As Decimal = 0
            Dim LoanNo_ As Long = -1
            ' Filled from the payment row and used only as the key for mapping category 1, which
            ' gives the ledger account for the bank side.
            Dim TR_BankAccount_ID_ As Long = -1
            ' Taken from the payment row. The loan read, the loan-type mapping and the loan float
            ' lookup all depend on it.
            Dim BN_Loan_ID_ As Long = -1
            Dim BN_Account_ID_ As Long = -1
            Dim DraftNo_ As String = ""
            Dim BankAccountNo_ As String = ""
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            '-----------------------------------------------------------------
            Dim BN_LoanPayment_ As New Banking.BN_LoanPayment
            ' The payment row supplies the amount, the bank account, the loan and the draft number
            ' that the rest of the method uses.
            With BN_LoanPayment_
                ' Only the first returned row is read.
                Dim dt_BN_LoanPayment As DataTable = .Select_By_RowID(BN_LoanPayment_ID_)
                ' An empty table means there is no payment with BN_LoanPayment_ID_. The error text
                ' is set and nothing more is read or written.
                If dt_BN_LoanPayment.Rows.Count > 0 Then
                    Dim LoanPaymentFDate_ As String = Validating.GetStringValue(dt_BN_LoanPayment.Rows(0).Item("LoanPaymentFDate"), "")
                    ' A null amount reads as 0, which the INSERT branch treats as nothing to post.
                    LoanPaymentTot_ = Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("LoanPaymentTot"), 0)
                    TR_BankAccount_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("TR_BankAccount_ID"), -1)
                    Dim DraftSerial_ As String = Validating.GetStringValue(dt_BN_LoanPayment.Rows(0).Item("DocSerial"), "")
                    BN_Loan_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("BN_Loan_ID"), -1)
                    ' The draft number appears in the row description. A missing value gives an
                    ' empty string there.
                    DraftNo_ = Validating.GetStringValue(dt_BN_LoanPayment.Rows(0).Item("DraftNo"), "")
                Else
                    '------------------------------------------------------------
                    PublicVariables.Err_.ErrDesc = "قسط در پایگاه داده یافت نشد"
                    ' Leaving here skips every later block, so no ledger row is written for a
                    ' payment that was not found.
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim BN_Loan_ As New Banking.BN_Loan
            ' BN_Account_ is used only to read the loan's bank account number and type caption for
            ' the row description.
            Dim BN_Account_ As New Banking.BN_Account
            With BN_Loan_
                ' BN_Loan_ID_ is still -1 if the payment row had no loan. If the read for -1
                ' returns no rows, the loan error below is set and the method stops.
                Dim dt_BN_Loan As DataTable = .Select_By_RowID(BN_Loan_ID_)
                If dt_BN_Loan.Rows.Count > 0 Then
                    ' The loan type, read with -1 as its default, is the key for the category 34
                    ' mapping further down. A -1 reaches that lookup unchanged.
                    BN_Fix_LoanType_ID_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("BN_Fix_LoanType_ID"), -1)
                    BN_Loan_.Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                    ' LoanNo_ is used only in the description text.
                    LoanNo_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("LoanNo"), -1)
                    ' The description names the loan's own bank account, found here, and not the
                    ' bank account taken from the payment row.
                    BN_Account_ID_ = .Get_BN_Account_ID(BN_Loan_ID_)
                    BankAccountNo_ = BN_Account_.Get_AccountNo(BN_Account_ID_)
                    BN_Account_.Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                    ' The caption and the account number read here appear together at the end of
                    ' the description.
                    BN_Fix_AccountType1_Caption_ = BN_Account_.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_)
                Else
                    '------------------------------------------------------------
                    ERP_Common.PublicVariables.Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' Each mapping lookup here is checked against -1. That value stops the method with an
            ' error before anything is posted.
            Dim AC_AccountTree_ID_BN_Fix_LoanType_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(34, BN_Fix_LoanType_ID_)
            ' The three loan-payment methods here all use category 34, keyed by loan type, for the
            ' loan-side ledger.
            If AC_AccountTree_ID_BN_Fix_LoanType_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ID_TR_Fix_BankAccountType_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
            ' The bank-side ledger comes from category 1, keyed by the bank account ID from the
            ' payment row. A missing mapping stops the method before any row is written.
            If AC_AccountTree_ID_TR_Fix_BankAccountType_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountFloat_ID_BN_Loan_ID_ As Long = -1
            ' The loan's float account goes on the loan-side row only. The bank-side row passes -1
            ' instead.
            AC_AccountFloat_ID_BN_Loan_ID_ = BN_Loan_.Get_AC_AccountFloat_ID(BN_Loan_ID_)
            If AC_AccountFloat_ID_BN_Loan_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            ' Set from Get_New_SortInDocH just before each insert, so each row gets the position
            ' current when it is written.
            Dim RowIDInDocH_ As Long = 0
            Dim RowNo_ As Integer = 0
            Dim DetailCode_ As String = ""
            ' Starts empty, so the single concatenation below builds the whole description, and
            ' both rows share that text.
            Dim DetailDesc_ As String = ""
            ' LoanNo_ stays -1 when the loan row has no number, and that -1 appears in the text as
            ' is.
            DetailDesc_ = DetailDesc_ & "دریافت قسط با حواله بانکی  مربوط به وام شماره " & LoanNo_ & " شماره حواله " & DraftNo_ & " حساب " & BN_Fix_AccountType1_Caption_ & " " & BankAccountNo_

            ' Stored on each row together with BN_LoanPayment_ID_, so the rows can be traced back
            ' to this payment and this kind of posting.
            AutoDocDCode_ = Enums.AC_Fix_AutoDoc.BN_LoanPayment_3

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' Both rows use the same test, so the pair is written together or not at all.
                    ' A zero, negative or null amount (read as 0) writes no rows and the method
                    ' still returns True.
                    If LoanPaymentTot_ > 0 Then
                        ' A fresh identifier for each row, so the two sides of the pair do not
                        ' share a DetailCode.
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' Counts rows within this call only: 1 for the first side, 2 for the
                        ' second.
                        RowNo_ += 1
                        ' The amount goes in the first amount column here and in the second column
                        ' on the matching row below, which keeps the pair balanced. For example,
                        ' 2,500,000 gives 2,500,000/0 and then 0/2,500,000. The bank side carries
                        ' no float account (-1).
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_TR_Fix_BankAccountType_ID_, -1, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, LoanPaymentTot_, 0, _
                                         RowIDInDocH_, AutoDocDCode_, BN_LoanPayment_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                    '-----------------------------------------------------------------
                    If LoanPaymentTot_ > 0 Then
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' With an amount of 2,500,000, both blocks run and RowNo_ goes from 1 to 2
                        ' here. This block never runs without the first, because both use the same
                        ' test and a failed first insert jumps to Label_1.
                        RowNo_ += 1
                        ' Second side of the pair: the loan-type ledger account with the loan's
                        ' float account, and the same amount as the row above.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_LoanType_ID_, AC_AccountFloat_ID_BN_Loan_ID_, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, 0, LoanPaymentTot_, _
                                         RowIDInDocH_, AutoDocDCode_, BN_LoanPayment_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                Case AutoDocMode.UPDATE
                    '-----------------------------------------------------------------
                Case Else
                    '------------------------------------------------------------
            End Select
            '-----------------------------------------------------------------
            BN_LoanPayment_3 = True
        Catch ex As Exception
            '------------------------------------------------------------
            With PublicVariables.Err_
                ' Err reflects the caught exception. The error is recorded, not rethrown, and the
                ' result stays False.
                .ErrDesc = Err.Description
                ' The not-found exits above set only ErrDesc. ErrNumber and ErrRutine are assigned
                ' only in this Catch.
                .ErrNumber = Err.Number
                ' Must name this method, so keep it in step if the method is renamed.
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_LoanPayment_3"
            End With
        End Try
' Both the failure jumps and the normal end of the Try land here. The result is whatever was last
' assigned to it.
Label_1:
    End Function
    ''' <summary>
    ''' Books a loan installment paid by a received cheque as two ledger rows. The source is the
    ''' cheque header, and its ID, not a loan payment ID, is stored on the rows.
    ''' </summary>
    Public Function BN_LoanPayment_4(ByVal TR_ChequeRecH_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Set first so every early exit returns False.
        BN_LoanPayment_4 = False
        ' As in BN_LoanPayment_3, any exception is recorded in Err_ and the method returns False.
        Try
            Dim AutoDocDCode_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.NULL
            ' Read from the cheque header rather than from a payment record. It is the cheque's
            ' only link to a loan.
            Dim BN_Loan_ID_ As Long = -1
            Dim BN_Account_ID_ As Long = -1
            Dim BankAccountNo_ As String = ""
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim TR_Coffer_ID_ As Long = -1
            ' The cheque total is the amount posted on both rows. A null total reads as 0.
            Dim Tot_ As Decimal = 0
            ' Bank name, branch name and serial come from the cheque and are used only in the row
            ' description.
            Dim BankName_ As String = ""
            Dim ShobeName_ As String = ""
            Dim Serial_ As String = ""
            Dim BN_Fix_LoanType_ID_ As Integer = -1
            Dim LoanNo_ As Long = -1
            '-----------------------------------------------------------------
            Dim TR_ChequeRecH_ As New Treasury.TR_ChequeRecH
            ' The header row supplies the loan link, the amount, the cheque details and the
            ' coffer.
            With TR_ChequeRecH_
                Dim dt_TR_ChequeRecH As DataTable = .Select_By_RowID(TR_ChequeRecH_ID_)
                If dt_TR_ChequeRecH.Rows.Count > 0 Then
                    ' Read from the cheque header. A cheque with no loan gives -1 here.
                    BN_Loan_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0).Item("BN_Loan_ID"), -1)
                    Dim FDate1_ As String = Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0).Item("FDate1"), "")
                    Tot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0).Item("Tot"), 0)
                    BankName_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0).Item("BankName"), "")
                    ShobeName_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0).Item("ShobeName"), "")
                    Dim BankAccountNo1_ As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0).Item("BankAccountNo"), "")
                    Serial_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_TR_ChequeRecH.Rows(0).Item("Serial"), "")
                    ' The coffer holding the cheque decides the ledger account for the receiving
                    ' side.
                    TR_Coffer_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_TR_ChequeRecH.Rows(0).Item("TR_Coffer_ID"), -1)
                Else
                    '------------------------------------------------------------
                    PublicVariables.Err_.ErrDesc = "چک دریافتی در پایگاه داده یافت نشد"
                    ' When no cheque header is found, the loan is not looked up and no rows are
                    ' written.
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim BN_Loan_ As New Banking.BN_Loan
            ' As in BN_LoanPayment_3, BN_Account_ feeds only the description, with the loan's bank
            ' account number and type caption.
            Dim BN_Account_ As New Banking.BN_Account
            With BN_Loan_
                ' A cheque without a loan passes -1 here. If that returns no rows, the loan error
                ' is set and the method stops.
                Dim dt_BN_Loan As DataTable = .Select_By_RowID(BN_Loan_ID_)
                If dt_BN_Loan.Rows.Count > 0 Then
                    ' The loan type is the key for the category 34 lookup below.
                    BN_Fix_LoanType_ID_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("BN_Fix_LoanType_ID"), -1)
                    BN_Loan_.Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                    LoanNo_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("LoanNo"), -1)
                    ' The description names the bank account found through the loan, next to the
                    ' cheque's bank and branch names.
                    BN_Account_ID_ = .Get_BN_Account_ID(BN_Loan_ID_)
                    BankAccountNo_ = BN_Account_.Get_AccountNo(BN_Account_ID_)
                    BN_Account_.Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                    BN_Fix_AccountType1_Caption_ = BN_Account_.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_)
                Else
                    '------------------------------------------------------------
                    ERP_Common.PublicVariables.Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' Category 34 with the loan type gives the ledger for the loan side, the same mapping
            ' the other two loan-payment methods use.
            Dim AC_AccountTree_ID_BN_Fix_LoanType_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(34, BN_Fix_LoanType_ID_)
            If AC_AccountTree_ID_BN_Fix_LoanType_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ID_TR_Fix_CofferType_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(6, TR_Coffer_ID_)
            ' Category 6 is keyed by TR_Coffer_ID_ from the header. A cheque whose coffer is
            ' missing (-1) or has no mapping stops here, before any posting.
            If AC_AccountTree_ID_TR_Fix_CofferType_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountFloat_ID_BN_Loan_ID_ As Long = -1
            ' Only the loan side gets a float account. The coffer row passes -1.
            AC_AccountFloat_ID_BN_Loan_ID_ = BN_Loan_.Get_AC_AccountFloat_ID(BN_Loan_ID_)
            If AC_AccountFloat_ID_BN_Loan_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            ' Row positions come from the header's next sort value, taken separately for each of
            ' the two rows.
            Dim RowIDInDocH_ As Long = 0
            Dim RowNo_ As Integer = 0
            Dim DetailCode_ As String = ""
            Dim DetailDesc_ As String = ""
            ' Built once and shared by both rows: loan number, cheque serial, bank and branch
            ' names, then the account caption and number. A missing loan number shows as -1.
            DetailDesc_ = DetailDesc_ & "دریافت چک وصولی مربوط به قسط وام شماره " & LoanNo_ & " - چک شماره " & Serial_ & " " & BankName_ & " " & ShobeName_ & " حساب " & BN_Fix_AccountType1_Caption_ & " " & BankAccountNo_

            ' Rows are tied back to TR_ChequeRecH_ID_ through this code.
            AutoDocDCode_ = Enums.AC_Fix_AutoDoc.BN_LoanPayment_4

            Select Case AutoDocMode_
                ' This branch has no amount test, so both rows are written whatever the value of
                ' Tot_, including 0.
                Case AutoDocMode.INSERT
                    '-----------------------------------------------------------------
                    DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                    '------------------------------------------------------------
                    RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    ' RowNo_ is 1 for the coffer row here and 2 for the loan row below.
                    RowNo_ += 1
                    ' First side: the coffer ledger with Tot_ in the first amount column. The loan
                    ' row below takes the same Tot_ in the second column.
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_TR_Fix_CofferType_ID_, -1, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, Tot_, 0, _
                                         RowIDInDocH_, AutoDocDCode_, TR_ChequeRecH_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                        '------------------------------------------------------------
                        GoTo Label_1
                    End If
                    '-----------------------------------------------------------------
                    DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                    '------------------------------------------------------------
                    RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    ' Reached only after the coffer row was inserted, since a failed insert jumps
                    ' to Label_1. A failure on this row returns False after the coffer row is
                    ' already written.
                    RowNo_ += 1
                    ' Loan side: loan-type ledger with the loan's float account.
                    If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_LoanType_ID_, AC_AccountFloat_ID_BN_Loan_ID_, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, 0, Tot_, _
                                         RowIDInDocH_, AutoDocDCode_, TR_ChequeRecH_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                        '------------------------------------------------------------
                        GoTo Label_1
                    End If
                Case AutoDocMode.UPDATE
                    '-----------------------------------------------------------------
                Case Else
                    '------------------------------------------------------------
            End Select
            '-----------------------------------------------------------------
            BN_LoanPayment_4 = True
        Catch ex As Exception
            '------------------------------------------------------------
            With PublicVariables.Err_
                ' Overwrites any ErrDesc set earlier in this call with the text of the caught
                ' exception.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                ' Must name this method.
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_LoanPayment_4"
            End With
        End Try
' Also reached from the Catch, with Err_ filled and the result still False.
Label_1:
    End Function
    ''' <summary>
    ''' Books an installment paid by withdrawal from a bank account. The payment's source
    ''' transaction decides which account the withdrawal side is posted to.
    ''' </summary>
    Public Function BN_LoanPayment_5(ByVal BN_LoanPayment_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Set first so every early exit returns False.
        BN_LoanPayment_5 = False
        ' Any exception in the lookups or inserts is recorded in Err_, and the result stays False.
        Try
            Dim AutoDocDCode_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.NULL
            Dim BN_Fix_LoanType_ID_ As Integer = -1
            ' The amount from the payment row, posted on both rows when it is positive.
            Dim LoanPaymentTot_ As Decimal = 0
            Dim LoanNo_ As Long = -1
            Dim BN_Account_ID_ As Long = -1
            Dim BankAccountNo_ As String = ""
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim BN_Loan_ID_ As Long = -1
            ' The account the money was withdrawn from, read from the source transaction. It
            ' decides the float account on the withdrawal row and the account shown in the
            ' description.
            Dim BN_Account_ID_Source_ As Long = -1
            ' The link from the payment to its source transaction. It is -1 when the payment row
            ' has none.
            Dim BN_AccountTransaction_ID_Source_ As Long = -1
            ' Set only from the source transaction and used as the key for the category 32
            ' mapping.
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            '-----------------------------------------------------------------
            Dim BN_LoanPayment_ As New Banking.BN_LoanPayment
            ' This is the first of three reads: the payment, then its source transaction, then the
            ' loan. Each later read uses an ID from an earlier one, so their order cannot change.
            With BN_LoanPayment_
                Dim dt_BN_LoanPayment As DataTable = .Select_By_RowID(BN_LoanPayment_ID_)
                If dt_BN_LoanPayment.Rows.Count > 0 Then
                    Dim LoanPaymentFDate_ As String = Validating.GetStringValue(dt_BN_LoanPayment.Rows(0).Item("LoanPaymentFDate"), "")
                    LoanPaymentTot_ = Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("LoanPaymentTot"), 0)
                    Dim TR_Coffer_ID_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("TR_Coffer_ID"), -1)
                    Dim DraftNo_ As String = Validating.GetStringValue(dt_BN_LoanPayment.Rows(0).Item("DocSerial"), "")
                    BN_Loan_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("BN_Loan_ID"), -1)
                    ' Links the payment to the account transaction the money was taken from. The
                    ' next block needs that transaction row to exist.
                    BN_AccountTransaction_ID_Source_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_LoanPayment.Rows(0).Item("BN_AccountTransaction_ID_Source"), -1)
                Else
                    '------------------------------------------------------------
                    PublicVariables.Err_.ErrDesc = "قسط در پایگاه داده یافت نشد"
                    ' A missing payment stops the method before the transaction lookup.
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim BN_AccountTransaction_ As New Banking.BN_AccountTransaction
            With BN_AccountTransaction_
                ' A payment without a source transaction passes -1. An empty result sets the
                ' transaction error and stops the method.
                Dim dt_BN_AccountTransaction As DataTable = .Select_By_RowID(BN_AccountTransaction_ID_Source_)
                If dt_BN_AccountTransaction.Rows.Count > 0 Then
                    ' The account the money left. Its float account is looked up below, not the
                    ' loan's.
                    BN_Account_ID_Source_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_AccountTransaction.Rows(0).Item("BN_Account_ID"), -1)
                    ' BankAccountNo_ and the caption set here are replaced in the loan block
                    ' below, which reads them again for BN_Account_ID_Source_ through BN_Account_.
                    BankAccountNo_ = BN_AccountTransaction_.Get_AccountNo(BN_AccountTransaction_ID_Source_)
                    ' This is the only assignment of BN_Fix_AccountType1_ID_, so the withdrawal
                    ' ledger follows the type reported for the source transaction.
                    BN_Fix_AccountType1_ID_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_Source_)
                    BN_Fix_AccountType1_Caption_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_Source_)
                Else
                    '------------------------------------------------------------
                    ERP_Common.PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim BN_Loan_ As New Banking.BN_Loan
            Dim BN_Account_ As New Banking.BN_Account
            With BN_Loan_
                ' The loan comes from the payment row, not from the source transaction.
                Dim dt_BN_Loan As DataTable = .Select_By_RowID(BN_Loan_ID_)
                If dt_BN_Loan.Rows.Count > 0 Then
                    BN_Fix_LoanType_ID_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("BN_Fix_LoanType_ID"), -1)
                    BN_Loan_.Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                    LoanNo_ = Validating.GetNumericValue(dt_BN_Loan.Rows(0).Item("LoanNo"), -1)
                    BN_Account_ID_ = .Get_BN_Account_ID(BN_Loan_ID_)
                    ' Keyed by BN_Account_ID_Source_, so the description shows the withdrawn
                    ' account. This overwrites the number read from the transaction.
                    BankAccountNo_ = BN_Account_.Get_AccountNo(BN_Account_ID_Source_)
                    BN_Account_.Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                    ' Also keyed by the source account, so the caption in the description matches
                    ' the account number above.
                    BN_Fix_AccountType1_Caption_ = BN_Account_.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_Source_)
                Else
                    '------------------------------------------------------------
                    ERP_Common.PublicVariables.Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' Category 34 with the loan type gives the loan-side ledger.
            Dim AC_AccountTree_ID_BN_Fix_LoanType_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(34, BN_Fix_LoanType_ID_)
            If AC_AccountTree_ID_BN_Fix_LoanType_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ID_BN_Fix_AccountType1_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
            ' Category 32 with the source account's type gives the withdrawal-side ledger.
            ' BN_AccountTransaction_12 uses the same mapping.
            If AC_AccountTree_ID_BN_Fix_AccountType1_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountFloat_ID_BN_Loan_ID_ As Long = -1
            ' The loan's float account, attached to the loan-side row.
            AC_AccountFloat_ID_BN_Loan_ID_ = BN_Loan_.Get_AC_AccountFloat_ID(BN_Loan_ID_)
            If AC_AccountFloat_ID_BN_Loan_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountFloat_ID_BN_Account_ID_ As Long = -1
            ' Float account of BN_Account_ID_Source_, not of the account linked to the loan.
            AC_AccountFloat_ID_BN_Account_ID_ = BN_Account_.Get_AC_AccountFloat_ID(BN_Account_ID_Source_)
            ' Unlike BN_LoanPayment_3 and BN_LoanPayment_4, both rows here carry a float account,
            ' so both float lookups must succeed before anything is posted.
            If AC_AccountFloat_ID_BN_Account_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            ' Filled from Get_New_SortInDocH before each of the two inserts.
            Dim RowIDInDocH_ As Long = 0
            Dim RowNo_ As Integer = 0
            Dim DetailCode_ As String = ""
            Dim DetailDesc_ As String = ""
            ' Shared by both rows. It names the loan number and the withdrawn account's caption
            ' and number. A missing loan number appears as -1.
            DetailDesc_ = DetailDesc_ & "دریافت قسط با برداشت از حساب " & " مربوط به وام شماره " & LoanNo_ & " حساب " & BN_Fix_AccountType1_Caption_ & " " & BankAccountNo_
            ' Rows are tied back to BN_LoanPayment_ID_ through this code.
            AutoDocDCode_ = Enums.AC_Fix_AutoDoc.BN_LoanPayment_5

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' The pair is written together or not at all. A non-positive amount writes
                    ' nothing and still returns True.
                    If LoanPaymentTot_ > 0 Then
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' RowNo_ is 1 here and 2 on the loan row, since both blocks share the same
                        ' amount test.
                        RowNo_ += 1
                        ' Withdrawal side: the account-type ledger with the source account's float
                        ' and the amount in the first column. The loan row below carries the same
                        ' amount in the second column.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_AccountType1_ID_, AC_AccountFloat_ID_BN_Account_ID_, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, LoanPaymentTot_, 0, _
                                         RowIDInDocH_, AutoDocDCode_, BN_LoanPayment_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                    '-----------------------------------------------------------------
                    If LoanPaymentTot_ > 0 Then
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' With an amount of 800,000, this row is 0/800,000, matching 800,000/0 on
                        ' the withdrawal row.
                        RowNo_ += 1
                        ' Loan side: loan-type ledger with the loan's float account.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_LoanType_ID_, AC_AccountFloat_ID_BN_Loan_ID_, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, 0, LoanPaymentTot_, _
                                         RowIDInDocH_, AutoDocDCode_, BN_LoanPayment_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                Case AutoDocMode.UPDATE
                    '-----------------------------------------------------------------
                Case Else
                    '------------------------------------------------------------
            End Select
            '-----------------------------------------------------------------
            BN_LoanPayment_5 = True
        Catch ex As Exception
            '------------------------------------------------------------
            With PublicVariables.Err_
                ' Replaces any earlier ErrDesc from this call with the exception's text.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                ' Must name this method.
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_LoanPayment_5"
            End With
        End Try
' Also reached from the Catch, with the result still False.
Label_1:
    End Function
    ''' <summary>
    ''' Books a bank fee taken from an account. One row goes against the account-type ledger with
    ''' the account's float, the other against the ledger mapped from the fee type.
    ''' </summary>
    Public Function BN_AccountTransaction_12(ByVal BN_AccountTransaction_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Set first so every early exit returns False.
        BN_AccountTransaction_12 = False
        ' Any exception in the lookups or inserts is recorded in Err_, and the result stays False.
        Try
            Dim AutoDocDCode_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.NULL
            ' The account the fee was taken from. Its float account goes on the account-side row.
            Dim BN_Account_ID_ As Long = -1
            Dim BankAccountNo_ As String = ""
            ' The type of that account, as reported for the transaction, and the key for the
            ' category 32 mapping.
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            ' Only the outgoing amount of the transaction is read and posted.
            Dim OutPrice_ As Decimal = 0
            ' The document serial shown at the end of the description.
            Dim DocSerial_ As String = ""
            ' The fee type from the transaction and the key for the category 57 mapping.
            Dim BN_Fix_AccountTransactionType3_ID_ As Long = -1
            '-----------------------------------------------------------------
            Dim BN_AccountTransaction_ As New Banking.BN_AccountTransaction
            ' There is a single read: everything this method posts comes from the transaction row
            ' and the lookups keyed by its values.
            With BN_AccountTransaction_
                Dim dt_BN_AccountTransaction As DataTable = .Select_By_RowID(BN_AccountTransaction_ID_)
                If dt_BN_AccountTransaction.Rows.Count > 0 Then
                    BN_Account_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_AccountTransaction.Rows(0).Item("BN_Account_ID"), -1)
                    ' The number and caption are looked up through the transaction ID rather than
                    ' through BN_Account_ID_.
                    BankAccountNo_ = BN_AccountTransaction_.Get_AccountNo(BN_AccountTransaction_ID_)
                    BN_Fix_AccountType1_ID_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_)
                    BN_Fix_AccountType1_Caption_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                    Dim FDate_ As String = Validating.GetStringValue(dt_BN_AccountTransaction.Rows(0).Item("FDate"), "")
                    ' Only OutPrice is posted. A null value reads as 0, and then no rows are
                    ' written.
                    OutPrice_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_AccountTransaction.Rows(0).Item("OutPrice"), 0)
                    DocSerial_ = Validating.GetStringValue(dt_BN_AccountTransaction.Rows(0).Item("DocSerial"), "")
                    ' Chooses the fee ledger through the mapping below.
                    BN_Fix_AccountTransactionType3_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_BN_AccountTransaction.Rows(0).Item("BN_Fix_AccountTransactionType3_ID"), -1)
                Else
                    '------------------------------------------------------------
                    PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                    ' If no transaction row is found, nothing else is looked up.
                    GoTo Label_1
                End If
            End With
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts
            ' Category 32 keyed by the account type gives the account-side ledger, as in
            ' BN_LoanPayment_5.
            Dim AC_AccountTree_ID_BN_Fix_AccountType1_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_BN_Fix_AccountType1_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountTree_ID_BN_Fix_AccountTransactionType3_ID_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(57, BN_Fix_AccountTransactionType3_ID_)
            ' Category 57 keyed by the fee type gives the fee-side ledger. An unmapped fee type
            ' stops the method before posting.
            If AC_AccountTree_ID_BN_Fix_AccountTransactionType3_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع کارمزد عملیات بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_AccountFloat_ID_BN_Account_ID_ As Long = -1
            ' Created here only for the float-account lookup.
            Dim BN_Account_ As New Banking.BN_Account
            ' Float account of the account the fee was taken from.
            AC_AccountFloat_ID_BN_Account_ID_ = BN_Account_.Get_AC_AccountFloat_ID(BN_Account_ID_)
            ' The account side needs this float account. The fee side passes -1 instead.
            If AC_AccountFloat_ID_BN_Account_ID_ = -1 Then
                '------------------------------------------------------------
                ERP_Common.PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                GoTo Label_1
            End If
            '-----------------------------------------------------------------
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)
            ' Filled from Get_New_SortInDocH before each of the two inserts.
            Dim RowIDInDocH_ As Long = 0
            Dim RowNo_ As Integer = 0
            Dim DetailCode_ As String = ""
            Dim DetailDesc_ As String = ""
            ' The description is shared by both rows: the account caption and number, followed by
            ' the document serial.
            DetailDesc_ = DetailDesc_ & "برداشت از حساب بابت کارمزد عملیات بانکی " & BN_Fix_AccountType1_Caption_ & " " & BankAccountNo_ & " به شماره سند " & DocSerial_

            ' Rows are tied back to BN_AccountTransaction_ID_ through this code.
            AutoDocDCode_ = Enums.AC_Fix_AutoDoc.BN_AccountTransaction_12

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' Both rows use the same test on OutPrice_, so the pair stays balanced or is
                    ' skipped entirely.
                    If OutPrice_ > 0 Then
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' RowNo_ is 1 for the account row here and 2 for the fee row below.
                        RowNo_ += 1
                        ' Account side: the fee amount goes in the first column. For example, a
                        ' fee of 15,000 gives 15,000/0 here and 0/15,000 on the fee row.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_AccountType1_ID_, AC_AccountFloat_ID_BN_Account_ID_, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, OutPrice_, 0, _
                                         RowIDInDocH_, AutoDocDCode_, BN_AccountTransaction_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                    '-----------------------------------------------------------------
                    If OutPrice_ > 0 Then
                        DetailCode_ = General.Functions.Get_UniqueIdentifier().ToString
                        '------------------------------------------------------------
                        RowIDInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        ' RowNo_ is 2 here. Both blocks share the OutPrice_ test and a failed
                        ' first insert jumps to Label_1, so this row is never written without the
                        ' first.
                        RowNo_ += 1
                        ' Fee side has no float account (-1) and carries the same OutPrice_ in the
                        ' other column.
                        If AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_BN_Fix_AccountTransactionType3_ID_, -1, _
                                         -1, -1, Enums.GN_Fix_Systems.AC, 0, OutPrice_, _
                                         RowIDInDocH_, AutoDocDCode_, BN_AccountTransaction_ID_, _
                                         RowNo_, DetailDesc_, DetailCode_, True) = False Then
                            '------------------------------------------------------------
                            GoTo Label_1
                        End If
                    End If
                Case AutoDocMode.UPDATE
                    '-----------------------------------------------------------------
                Case Else
                    '------------------------------------------------------------
            End Select
            '-----------------------------------------------------------------
            BN_AccountTransaction_12 = True
        Catch ex As Exception
            '------------------------------------------------------------
            With PublicVariables.Err_
                ' Replaces any earlier ErrDesc from this call with the exception's text.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                ' Must name this method.
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_12"
            End With
        End Try
' Also reached from the Catch, with Err_ filled and the result still False.
Label_1:
    End Function
End Class
End Namespace
