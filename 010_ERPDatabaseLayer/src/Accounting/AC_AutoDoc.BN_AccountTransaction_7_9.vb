' Turns banking events into accounting-document detail rows, with one function for each event
' kind. Each function reads its source record (a bank account transaction or a loan), resolves the
' ledger ids and the floating detail ids the rows need, and then, in INSERT mode, appends rows
' under the caller's document header through AC_DocD. A missing record or ledger sets Err_.ErrDesc
' and returns False before any row is written. If an insert fails, the function returns False, and
' rows already written by that call are left as inserted. Exceptions are copied into Err_ together
' with a routine name.
Imports System.Data.SqlClient

Imports WelmeviaLibrary.WelmeviaValidation

Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums

Imports ERP_DatabaseLayer.Banking
Imports ERP_DatabaseLayer.General.Functions


Namespace Accounting

Partial Public Class AC_AutoDoc
#Region "Variables"
#End Region

    ''' <summary>
    ''' Posts an account-to-account transfer read from one BN_AccountTransaction row: the
    ''' withdrawal, the destination (coffer or bank account), and up to two fee movements. Returns
    ''' True only when every required lookup resolves and every attempted insert succeeds. Exit
    ''' Function in this Boolean function returns False.
    ''' </summary>
    Public Function BN_AccountTransaction_7(ByVal BN_AccountTransaction_ID_ As Long, _
                                            ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Try
            ' Stays Nothing until the AC_DocD block sets it just before any row is inserted.
            Dim AC_Fix_AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing


            ' The -1 and empty defaults only matter if a later lookup keys on them; when the row
            ' is not found, the function exits before any of them is used.
            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""

            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""

            Dim FDate_ As String = ""
            Dim OutPrice_ As Decimal = 0 : Dim DocSerial_ As String = ""
            Dim TR_Coffer_ID_ As Long = -1 : Dim TR_BankAccount_ID_ As Long = -1
            Dim PayToBankAccountOrCoffer_ As Integer = -1
            Dim PayToWage1Type_ As Integer = -1 : Dim PayToWage2Type_ As Integer = -1
            Dim PayToBank_ As String = "" : Dim PayToBranch_ As String = "" : Dim PayToAccountNo_ As String = ""
            Dim PayToPersonName_ As String = "" : Dim PayToNo_ As String = "" : Dim PayToWage1_ As Decimal = 0
            Dim PayToWage2_ As Decimal = 0

            ' Only the first returned row is read. The account number, type id and caption come
            ' from helper calls keyed by the transaction id, not from dt.
            With New BN_AccountTransaction
                Dim dt As DataTable = .Select_By_RowID(BN_AccountTransaction_ID_)

                If dt.Rows.Count > 0 Then
                    BN_Account_ID_ = CLng(Validating.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1))
                    AccountNo_ = .Get_AccountNo(BN_AccountTransaction_ID_)
                    BN_Fix_AccountType1_ID_ = CInt(.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_))
                    BN_Fix_AccountType1_Caption_ = .Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)

                    FDate_ = Validating.GetStringValue(dt.Rows(0)("FDate"), "")
                    OutPrice_ = Validating.GetNumericValue(dt.Rows(0)("OutPrice"))
                    DocSerial_ = Validating.GetStringValue(dt.Rows(0)("DocSerial"))
                    ' Each id read with a -1 fallback stays -1 for a null column, and the ledger
                    ' lookups below then treat -1 like any other key.
                    TR_Coffer_ID_ = CLng(Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID"), -1))
                    TR_BankAccount_ID_ = CLng(Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
                    ' Compared below only against 0 (coffer) and 1 (bank account). Any other
                    ' value, including the -1 fallback, skips the destination row entirely.
                    PayToBankAccountOrCoffer_ = CInt(Validating.GetNumericValue(dt.Rows(0)("PayToBankAccountOrCoffer"), -1))
                    PayToWage1Type_ = CInt(Validating.GetNumericValue(dt.Rows(0)("PayToWage1Type"), -1))
                    PayToWage2Type_ = CInt(Validating.GetNumericValue(dt.Rows(0)("PayToWage2Type"), -1))
                    PayToBank_ = Validating.GetStringValue(dt.Rows(0)("PayToBank"))
                    PayToBranch_ = Validating.GetStringValue(dt.Rows(0)("PayToBranch"))
                    PayToAccountNo_ = Validating.GetStringValue(dt.Rows(0)("PayToAccountNo"))
                    PayToPersonName_ = Validating.GetStringValue(dt.Rows(0)("PayToPersonName"))
                    PayToNo_ = Validating.GetStringValue(dt.Rows(0)("PayToNo"))
                    PayToWage1_ = Validating.GetNumericValue(dt.Rows(0)("PayToWage1"))
                    PayToWage2_ = Validating.GetNumericValue(dt.Rows(0)("PayToWage2"))
                Else
                    ' Leaves the result False without touching the document.
                    Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                    Exit Function
                End If

            End With

            ' Every ledger is resolved before the first insert, so a missing ledger aborts the
            ' function with no rows written. Each single-line If runs both the error assignment
            ' and Exit Function only when its condition holds.
            With New AC_AccountTree_ForOtherParts
                ' The bank-account-type ledger is keyed by code 32 and the account's type id. It
                ' is required in every case because the withdrawal row always uses it.
                Dim AC_AccountTree_ID_BNAccountType_ As Long = .Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
                If AC_AccountTree_ID_BNAccountType_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد" : Exit Function

                ' The coffer ledger is required unconditionally, even when the destination is a
                ' bank account and there are no fees.
                Dim AC_AccountTree_ID_Coffer_ As Long = .Get_AC_AccountTree_ID(5, TR_Coffer_ID_)
                If AC_AccountTree_ID_Coffer_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد" : Exit Function

                Dim AC_AccountTree_ID_BNAccount_ As Long = .Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
                ' The destination bank-account ledger is required only when
                ' PayToBankAccountOrCoffer_ is 1, or when a paid fee above zero has type 1.
                ' Otherwise it may stay -1.
                If AC_AccountTree_ID_BNAccount_ = -1 And (PayToBankAccountOrCoffer_ = 1 Or (PayToWage2_ > 0 And PayToWage2Type_ = 1)) Then Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد" : Exit Function

                ' The two fee ledgers are fixed lookups under code 33. Each is mandatory only when
                ' its own fee is above zero, so a zero fee never blocks posting.
                Dim AC_AccountTree_ID_CostPaid_Wage1_ As Long = .Get_AC_AccountTree_ID(33, 1)
                If AC_AccountTree_ID_CostPaid_Wage1_ = -1 And PayToWage1_ > 0 Then Err_.ErrDesc = "سر فصل مربوط به درآمد کارمزد دریافتی یافت نشد" : Exit Function

                Dim AC_AccountTree_ID_CostPaid_Wage2_ As Long = .Get_AC_AccountTree_ID(33, 2)
                If AC_AccountTree_ID_CostPaid_Wage2_ = -1 And PayToWage2_ > 0 Then Err_.ErrDesc = "سر فصل مربوط به هزینه کارمزد پرداختی یافت نشد" : Exit Function


                ' The floating detail id of the source bank account is attached to every row
                ' posted against the account-type ledger.
                Dim AC_AccountTree_ID_BNAccountFloat_ As Long = -1
                With New BN_Account
                    AC_AccountTree_ID_BNAccountFloat_ = .Get_AC_AccountFloat_ID(BN_Account_ID_)
                End With

                If AC_AccountTree_ID_BNAccountFloat_ = -1 Then Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد" : Exit Function

                ' Detail rows are written through the class's Transaction_ and Connection_, unlike
                ' the lookups above, which use freshly constructed objects.
                With New AC_DocD(Transaction_, Connection_)
                    ' Sort_ is a per-call counter that is incremented before each insert, so the
                    ' first row gets 1. SortInDocH_ is fetched anew before every insert instead of
                    ' being counted locally.
                    Dim SortInDocH_ As Long = 0 : Dim Sort_ As Integer = 0
                    Dim GCRecord_ As String = ""

                    Dim Des_ As String = ""

                    ' One description is shared by the principal rows. The fee rows prefix it with
                    ' their own label.
                    Des_ &= "برداشت از حساب " & BN_Fix_AccountType1_Caption_ & " " & AccountNo_ & " به شماره سند " & DocSerial_ & " "
                    Des_ &= "و انتقال به حساب " & PayToBank_ & " " & PayToBranch_ & " " & PayToAccountNo_ & " بنام " & PayToPersonName_ & " بشماره حواله " & PayToNo_

                    AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.Banking_INTernal_TRN ' 40
                    ' Each row records this transaction id along with AC_Fix_AutoDoc_, tying the
                    ' row to its source record.
                    Dim GN_Fix_TransactionType_ID_AccCode_ As Long = BN_AccountTransaction_ID_

                    ' Only INSERT produces rows. Any other mode falls through and the function
                    ' still returns True.
                    Select Case AutoDocMode_
                        Case AutoDocMode.INSERT
                            ' Each movement is written as a pair that puts the same amount in the
                            ' first amount slot of one row and the second amount slot of another,
                            ' so every pair balances. Example: OutPrice 500 to a coffer with fee1
                            ' 10 of type 1 and fee2 5 of type 0 gives 8 rows with Sort 1..8: type
                            ' ledger 500 / coffer 500, coffer 10 / fee1 ledger 10, type ledger 10
                            ' / coffer 10, fee2 ledger 5 / coffer 5.
                            If OutPrice_ > 0 Then
                                ' Every row gets its own new identifier, so GCRecord_ is
                                ' regenerated before each insert.
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' Withdrawal side: the account-type ledger with the account's
                                ' floating detail, amount in the first slot.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccountType_, _
                                        AC_AccountTree_ID_BNAccountFloat_, -1, -1, _
                                        GN_Fix_Systems.Banking, OutPrice_, 0, _
                                        SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                            ' The destination side is written only for 0 or 1. With an OutPrice
                            ' above zero and any other value, the withdrawal row stands alone.
                            If PayToBankAccountOrCoffer_ = 0 Then
                                If OutPrice_ > 0 Then
                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_Coffer_, -1, -1, -1, _
                                            GN_Fix_Systems.Banking, 0, OutPrice_, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If
                                End If
                            ElseIf PayToBankAccountOrCoffer_ = 1 Then
                                If OutPrice_ > 0 Then
                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    ' This ledger id was only checked for -1 when the destination
                                    ' is 1 or the fee2 rule applies, and that covers this branch.
                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccount_, -1, -1, -1, _
                                            GN_Fix_Systems.Banking, 0, OutPrice_, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If
                                End If
                            End If

                            ' Fee1 always moves between the coffer and the fee1 ledger. Type 0
                            ' adds nothing more, and type 1 adds a second pair against the bank
                            ' account type.
                            If PayToWage1_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The coffer takes the fee in the first slot and the fee1 ledger
                                ' takes it in the second.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_Coffer_, -1, -1, -1, _
                                        GN_Fix_Systems.Banking, PayToWage1_, 0, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد دریافتی - " & Des_, GCRecord_, True) Then
                                    Exit Function
                                End If

                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_CostPaid_Wage1_, -1, -1, -1, _
                                        GN_Fix_Systems.Banking, 0, PayToWage1_, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد دریافتی - " & Des_, GCRecord_, True) Then
                                    Exit Function
                                End If

                                If PayToWage1Type_ = 0 Then

                                ElseIf PayToWage1Type_ = 1 Then
                                    ' For type 1, the fee is additionally charged from the bank
                                    ' account type (first slot) back to the coffer (second slot),
                                    ' which offsets the coffer row above.
                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccountType_, AC_AccountTree_ID_BNAccountFloat_, -1, -1, _
                                            GN_Fix_Systems.Banking, PayToWage1_, 0, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد دریافتی - " & Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If

                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_Coffer_, -1, -1, -1, _
                                            GN_Fix_Systems.Banking, 0, PayToWage1_, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد دریافتی - " & Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If

                                End If
                            End If

                            ' The fee2 ledger always takes the fee in the first slot. The
                            ' offsetting second-slot row goes to the coffer for type 0 or to the
                            ' bank-account ledger for type 1.
                            If PayToWage2_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' With a type other than 0 or 1, only this single row is written
                                ' for fee2, and no offsetting row follows.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_CostPaid_Wage2_, -1, -1, -1, _
                                        GN_Fix_Systems.Banking, PayToWage2_, 0, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد پرداختی - " & Des_, GCRecord_, True) Then
                                    Exit Function
                                End If

                                If PayToWage2Type_ = 0 Then
                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_Coffer_, -1, -1, -1, _
                                            GN_Fix_Systems.Banking, 0, PayToWage2_, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد پرداختی - " & Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If

                                ElseIf PayToWage2Type_ = 1 Then
                                    GCRecord_ = Get_UniqueIdentifier.ToString

                                    SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                    Sort_ += 1

                                    ' This relies on the earlier guard that refuses a -1
                                    ' bank-account ledger when fee2 is above zero with type 1.
                                    If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccount_, -1, -1, -1, _
                                            GN_Fix_Systems.Banking, 0, PayToWage2_, SortInDocH_, _
                                            AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, "کارمزد پرداختی - " & Des_, GCRecord_, True) Then
                                        Exit Function
                                    End If

                                End If
                            End If

                        Case AutoDocMode.UPDATE


                    End Select
                End With

            End With

            ' Reached for every mode once all lookups succeed, including modes that insert
            ' nothing.
            Return True
        Catch ex As Exception
            ' Err.Description and Err.Number reflect the caught exception, and the function
            ' returns False.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_7"
            End With
        End Try
    End Function

    ''' <summary>
    ''' Posts the allocation of a loan to its bank account. The loan's due total goes to the
    ''' loan-type ledger, and the paid and fee totals go to the account-type and fee-income ledgers.
    ''' The parameter is a loan id, not a transaction id.
    ''' </summary>
    Public Function BN_AccountTransaction_8(ByVal BN_Loan_ID_ As Long, _
                                            ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Try
            Dim AC_Fix_AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing


            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""

            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""

            Dim BN_Fix_LoanType_ID_ As Integer = -1
            Dim BN_Fix_LoanType_Caption_ As String = ""

            Dim PaidTot_ As Decimal = 0 : Dim DueTot_ As Decimal = 0 : Dim WageTot_ As Decimal = 0
            Dim BN_Fix_LoanWageType_ID_ As Integer = -1

            Dim LoanNo_ As Long = -1

            ' These two instances are kept in variables so they can be reused for both the detail
            ' reads and the floating-id lookups further down.
            Dim BN_Loan_ As New BN_Loan
            Dim BN_Account_ As New BN_Account

            With BN_Loan_
                Dim dt As DataTable = .Select_By_RowID(BN_Loan_ID_)

                If dt.Rows.Count > 0 Then
                    ' The bank account is taken from the loan, and the account number, type id and
                    ' caption are then read by account id rather than by transaction id.
                    BN_Account_ID_ = .Get_BN_Account_ID(BN_Loan_ID_)

                    With BN_Account_
                        AccountNo_ = .Get_AccountNo(BN_Account_ID_)
                        BN_Fix_AccountType1_ID_ = .Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                        BN_Fix_AccountType1_Caption_ = .Get_BN_Fix_AccountType1_Caption(BN_Account_ID_)
                    End With

                    Dim FDate_ As String = Validating.GetStringValue(dt.Rows(0)("PaidFDate"), "")
                    PaidTot_ = Validating.GetNumericValue(dt.Rows(0)("PaidTot"), 0)
                    DueTot_ = Validating.GetNumericValue(dt.Rows(0)("DueTot"), 0)
                    WageTot_ = Validating.GetNumericValue(dt.Rows(0)("WageTot"), 0)

                    ' The loan type id drives two ledger lookups below, one under code 34 and one
                    ' under code 35. A null column leaves it -1.
                    BN_Fix_LoanType_ID_ = CInt(Validating.GetNumericValue(dt.Rows(0)("BN_Fix_LoanType_ID"), -1))
                    BN_Fix_LoanType_Caption_ = .Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                    LoanNo_ = CLng(Validating.GetNumericValue(dt.Rows(0)("LoanNo"), -1))

                    BN_Fix_LoanWageType_ID_ = CInt(Validating.GetNumericValue(dt.Rows(0)("BN_Fix_LoanWageType_ID"), -1))

                Else
                    Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                    Exit Function
                End If

            End With

            ' All five ids must resolve before any row is written. Unlike the transfer, nothing
            ' here is optional.
            With New AC_AccountTree_ForOtherParts
                Dim AC_AccountTree_ID_BNAccountType_ As Long = .Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
                If AC_AccountTree_ID_BNAccountType_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد" : Exit Function

                Dim AC_AccountTree_ID_BNLoanType_ As Long = .Get_AC_AccountTree_ID(34, BN_Fix_LoanType_ID_)
                If AC_AccountTree_ID_BNLoanType_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد" : Exit Function

                Dim AC_AccountTree_ID_EntryWage_ As Long = .Get_AC_AccountTree_ID(35, BN_Fix_LoanType_ID_)
                If AC_AccountTree_ID_EntryWage_ = -1 Then Err_.ErrDesc = "سر فصل درآمد کارمزد مربوط به نوع وام یافت نشد" : Exit Function


                Dim AC_AccountTree_ID_BNAccountFloat_ As Long = -1
                With BN_Account_
                    AC_AccountTree_ID_BNAccountFloat_ = .Get_AC_AccountFloat_ID(BN_Account_ID_)
                End With
                If AC_AccountTree_ID_BNAccountFloat_ = -1 Then Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد" : Exit Function


                ' The loan's own floating detail id goes on the loan-type row, and the bank
                ' account's floating detail id goes on the account-type row.
                Dim AC_AccountTree_ID_BNLoanFloat_ As Long = -1
                With BN_Loan_
                    AC_AccountTree_ID_BNLoanFloat_ = .Get_AC_AccountFloat_ID(BN_Loan_ID_)
                End With
                If AC_AccountTree_ID_BNLoanFloat_ = -1 Then Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد" : Exit Function

                With New AC_DocD(Transaction_, Connection_)
                    Dim SortInDocH_ As Long = 0 : Dim Sort_ As Integer = 0
                    Dim GCRecord_ As String = ""

                    Dim Des_ As String = ""

                    ' One description is shared by all three rows, identifying the target account
                    ' and the loan number.
                    Des_ &= "واریز مبلغ وام به حساب " & BN_Fix_AccountType1_Caption_ & " " & AccountNo_ & " مربوط به شماره وام " & LoanNo_

                    AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.Banking_Loan_BNAllocatePayment ' 41
                    ' Rows are tagged with the loan id rather than an account transaction id.
                    Dim GN_Fix_TransactionType_ID_AccCode_ As Long = BN_Loan_ID_

                    Select Case AutoDocMode_
                        Case AutoDocMode.INSERT
                            ' DueTot goes in the first slot, and PaidTot and WageTot go in the
                            ' second slot. The rows balance when DueTot equals PaidTot plus
                            ' WageTot. Example: due 1000, paid 950 and fee 50 give 1000 against
                            ' 950 + 50. Each row is skipped when its amount is not above zero.
                            If DueTot_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The loan-type ledger carries the loan's floating detail id, so
                                ' the due amount is tracked per loan.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNLoanType_, AC_AccountTree_ID_BNLoanFloat_, -1, -1, _
                                        GN_Fix_Systems.Banking, DueTot_, 0, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                            If PaidTot_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The amount actually paid into the account is posted to the
                                ' account-type ledger with the account's floating detail id.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccountType_, AC_AccountTree_ID_BNAccountFloat_, -1, -1, _
                                        GN_Fix_Systems.Banking, 0, PaidTot_, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                            If WageTot_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The fee row has no floating detail and goes to the ledger
                                ' resolved under code 35 for this loan type.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_EntryWage_, -1, -1, -1, _
                                        GN_Fix_Systems.Banking, 0, WageTot_, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                        Case AutoDocMode.UPDATE


                    End Select
                End With

            End With

            ' As in the other functions, True is returned for any mode once the lookups succeed.
            Return True
        Catch ex As Exception
            ' The routine name recorded here is the string set on the next lines, not this
            ' function's own name.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_1"
            End With
        End Try
    End Function

    ''' <summary>
    ''' Posts deposit interest credited to a bank account: one pair of rows moving InPrice between
    ''' the interest-expense ledger and the account-type ledger.
    ''' </summary>
    Public Function BN_AccountTransaction_9(ByVal BN_AccountTransaction_ID_ As Long, _
                                            ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Try
            Dim AC_Fix_AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing


            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""

            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""

            Dim InPrice_ As Decimal = 0

            ' Only InPrice and the account identifiers affect the rows posted. The other columns
            ' read here are not used later.
            With New BN_AccountTransaction
                Dim dt As DataTable = .Select_By_RowID(BN_AccountTransaction_ID_)

                ' A missing transaction sets the error and exits with False before any lookup.
                If dt.Rows.Count > 0 Then
                    BN_Account_ID_ = CLng(Validating.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1))
                    AccountNo_ = .Get_AccountNo(BN_AccountTransaction_ID_)
                    BN_Fix_AccountType1_ID_ = CInt(.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_))
                    BN_Fix_AccountType1_Caption_ = .Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)

                    Dim FDate_ As String = Validating.GetStringValue(dt.Rows(0)("FDate"), "")
                    InPrice_ = Validating.GetNumericValue(dt.Rows(0)("InPrice"))
                    Dim DocSerial_ As String = Validating.GetStringValue(dt.Rows(0)("DocSerial"), "")
                Else
                    Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                    Exit Function
                End If

            End With

            ' Both ledgers and the floating id are mandatory. Any -1 stops the function before the
            ' AC_DocD block.
            With New AC_AccountTree_ForOtherParts
                Dim AC_AccountTree_ID_BNAccountType_ As Long = .Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
                If AC_AccountTree_ID_BNAccountType_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد" : Exit Function

                Dim AC_AccountTree_ID_CostPaid_Wage_ As Long = .Get_AC_AccountTree_ID(33, 3) ' OtherParts : AC_Fix_OtherPartsAC_ID_ 3 = هزینه سودهای پرداختی به سپرده ها
                If AC_AccountTree_ID_CostPaid_Wage_ = -1 Then Err_.ErrDesc = "سر فصل مربوط به هزینه سودهای پرداختی به سپرده ها یافت نشد" : Exit Function


                Dim AC_AccountTree_ID_BNAccountFloat_ As Long = -1
                With New BN_Account
                    AC_AccountTree_ID_BNAccountFloat_ = .Get_AC_AccountFloat_ID(BN_Account_ID_)
                End With
                If AC_AccountTree_ID_BNAccountFloat_ = -1 Then Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد" : Exit Function

                With New AC_DocD(Transaction_, Connection_)
                    Dim SortInDocH_ As Long = 0 : Dim Sort_ As Integer = 0
                    Dim GCRecord_ As String = ""

                    Dim Des_ As String = ""

                    ' The description names only the account type caption and account number.
                    Des_ &= "واریز سود سپرده به حساب " & BN_Fix_AccountType1_Caption_ & " " & AccountNo_

                    AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.Banking_PayWage ' 46
                    Dim GN_Fix_TransactionType_ID_AccCode_ As Long = BN_AccountTransaction_ID_

                    ' INSERT writes the pair. Other modes write nothing but still reach Return
                    ' True.
                    Select Case AutoDocMode_
                        Case AutoDocMode.INSERT
                            ' Both rows share the same InPrice guard, so they are written together
                            ' or not at all. Example: InPrice 200 gives expense ledger 200 in the
                            ' first slot and account-type ledger 200 in the second, with Sort 1
                            ' and 2.
                            If InPrice_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The interest-expense row carries no floating detail.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_CostPaid_Wage_, -1, -1, -1, _
                                        GN_Fix_Systems.Banking, InPrice_, 0, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                            If InPrice_ > 0 Then
                                GCRecord_ = Get_UniqueIdentifier.ToString

                                SortInDocH_ = .Get_New_SortInDocH(AC_DocH_ID_)

                                Sort_ += 1

                                ' The credit to the account is posted against the account-type
                                ' ledger with the account's floating detail id, mirroring the
                                ' expense row above.
                                If Not .Insert_(AC_DocH_ID_, AC_AccountTree_ID_BNAccountType_, AC_AccountTree_ID_BNAccountFloat_, -1, -1, _
                                        GN_Fix_Systems.Banking, 0, InPrice_, SortInDocH_, _
                                        AC_Fix_AutoDoc_, GN_Fix_TransactionType_ID_AccCode_, Sort_, Des_, GCRecord_, True) Then
                                    Exit Function
                                End If
                            End If

                        Case AutoDocMode.UPDATE


                    End Select
                End With

            End With

            Return True
        Catch ex As Exception
            ' Exceptions from any lookup or insert end up here, and the function returns False
            ' with Err_ filled in.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_9"
            End With
        End Try
    End Function


End Class

End Namespace
