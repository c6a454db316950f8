' Turns treasury and purchase records into accounting document rows (AC_DocD) under an existing
' document header. Each function reads its source record, resolves account tree IDs through
' AC_AccountTree_ForOtherParts, and inserts rows with Bed and Bes amounts through an AC_DocD built
' on the class's shared Transaction_ and Connection_. TR_RecPayH_1 hands each of its detail lines
' to another AC_AutoDoc function. It then replaces the rows stored under its AutoDoc code and
' header ID with one grouped row per account combination. Each function returns True only when it
' reaches the end of its Try block; otherwise it returns False and leaves a reason in
' PublicVariables.Err_. In TR_BankTransaction_2_2 and PR_InvoiceH_1 only AutoDocMode.INSERT writes
' rows, and the other modes return True without writing.
Imports System.Data.SqlClient
Imports ERP_DatabaseLayer.General
Imports WelmeviaLibrary.DateConvertor
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.Treasury
Imports ERP_DatabaseLayer.Purchase
Imports ERP_Common
Imports ERP_Common.Enums
Namespace Accounting
    Partial Public Class AC_AutoDoc

        ''' <summary>
        ''' Adds two balancing rows for one TR_BankTransaction_2 record to document AC_DocH_ID_. The
        ''' first row puts Tot_ in the Bed column of the account mapped from the transaction type.
        ''' The second puts Tot_ in the Bes column of the account mapped from the bank account.
        ''' Every early exit leaves ret_ False, so the caller sees the failure and can read the
        ''' reason from PublicVariables.Err_.
        ''' </summary>
        Public Function TR_BankTransaction_2_2(ByVal TR_BankTransaction_2_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            Dim ret_ As Boolean = False
            Try
                Dim Tot_ As Decimal = 0
                ' Both lookup keys start at -1, so a column missing from the record reaches
                ' Get_AC_AccountTree_ID as -1 rather than a real ID.
                Dim AC_DocD_WaitingLayer_Treasury_CofferAccount_RowID_ As Long = -1
                Dim AC_DocD_CreditLayer_Treasury_BankTransactionType_RowID_ As Long = -1

                Dim TR_BankTransaction_2_No_ As Long = 0
                Dim TR_BankTransaction_2 As New TR_BankTransaction_2
                Dim dt As DataTable
                ' This reader is created without the shared transaction, unlike the AC_DocD writer
                ' further down.
                dt = TR_BankTransaction_2.Select_By_RowID(TR_BankTransaction_2_ID_)
                If dt.Rows.Count > 0 Then
                    ' The record's bank account ID is the key for the Bes-side account, and its
                    ' transaction type ID is the key for the Bed-side account.
                    AC_DocD_WaitingLayer_Treasury_CofferAccount_RowID_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
                    AC_DocD_CreditLayer_Treasury_BankTransactionType_RowID_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("TR_BankTransactionType_ID"), -1))
                    TR_BankTransaction_2_No_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("DocNo"), -1))
                    ' Tot_ is the single amount used on both rows, which is what keeps the two
                    ' rows equal; for example, Tot_ = 500 gives Bed 500 on one row and Bes 500 on
                    ' the other.
                    Tot_ = GetNumericValue(dt.Rows(0)("Tot"), -1)
                Else
                    ' A missing source record sets only the description and leaves Err_.ErrNumber
                    ' untouched; Exit Try skips ret_ = True, so the function returns False.
                    PublicVariables.Err_.ErrDesc = "برگه برداشت از بانک یافت نشد"
                    Exit Try
                End If

                Dim AC_AccountTree_Layer_Treasury_BankTransactionType As New AC_AccountTree_ForOtherParts
                ' Get_AC_AccountTree_ID returns -1 when no mapping exists; first argument 11 with
                ' the transaction type ID yields the account for the Bed row.
                Dim AC_DocD_AccountTree_ID_ As Long = AC_AccountTree_Layer_Treasury_BankTransactionType.Get_AC_AccountTree_ID(11, AC_DocD_CreditLayer_Treasury_BankTransactionType_RowID_)
                If AC_DocD_AccountTree_ID_ = -1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع برداشت یافت نشد"
                    Exit Try
                End If

                ' First argument 1 with the bank account ID yields the account for the Bes row;
                ' both lookups must succeed before any row is written, so a missing mapping never
                ' leaves a half-written pair.
                Dim AC_DocD_WaitingLayer_AccountTree_ID_ As Long = AC_AccountTree_Layer_Treasury_BankTransactionType.Get_AC_AccountTree_ID(1, AC_DocD_WaitingLayer_Treasury_CofferAccount_RowID_)
                If AC_DocD_WaitingLayer_AccountTree_ID_ = -1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                    Exit Try
                End If

                ' Both rows carry this AutoDoc code together with TR_BankTransaction_2_ID_, which
                ' links them back to their source record.
                Dim AC_DocD_AutoDocRowID_ As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_BankTransaction_OUT

                ' Using the class's Transaction_ and Connection_ keeps these inserts inside the
                ' same database transaction as the rest of the document being built.
                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)

                Dim AC_DocD_SortInDocH_ As Long = 0
                Dim AC_DocD_RowNo_ As Integer = 0
                Dim AC_DocD_UniqueIdentifier_ As String = ""
                Dim AC_DocD_Description_ As String = ""

                AC_DocD_Description_ &= "برداشت از بانک به شماره برگه "
                ' The description is the fixed text followed by the record's DocNo; when DocNo is
                ' missing, GetNumericValue supplies -1 and that number appears in the text.
                AC_DocD_Description_ &= TR_BankTransaction_2_No_.ToString & " "

                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT
                        ' Each row gets its own fresh identifier and a new sort position, taken
                        ' immediately before its insert.
                        AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                        ' Get_New_SortInDocH is asked again before each insert, so rows already
                        ' written for this header are taken into account.
                        AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        ' RowNo counts rows within this call only, so this pair is numbered 1 and
                        ' 2 whatever else the header holds.
                        AC_DocD_RowNo_ += 1
                        ' Argument order in Insert_: header, account tree, float, expense centre,
                        ' project (-1 each here), system, Bed, Bes, sort, AutoDoc code, source ID,
                        ' row number, description, identifier and a final flag.
                        If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_AccountTree_ID_, -1, -1, -1, Enums.GN_Fix_Systems.Treasury, Tot_, 0, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, TR_BankTransaction_2_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try

                        AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                        AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        AC_DocD_RowNo_ += 1
                        ' If this second insert fails, the first row has already been written and
                        ' is not removed here.
                        If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_WaitingLayer_AccountTree_ID_, -1, -1, -1, Enums.GN_Fix_Systems.Treasury, 0, Tot_, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, TR_BankTransaction_2_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try

                    ' UPDATE and any other mode fall through with no rows written, and the
                    ' function still returns True.
                    Case AutoDocMode.UPDATE

                    Case Else
                End Select
                ret_ = True
            Catch ex As Exception
                ' Err is the Visual Basic error object, which the Catch fills from the exception;
                ' ErrRutine names this function so the failure can be located.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_BankTransaction_2_2"
            End Try
            Return ret_
        End Function

        ''' <summary>
        ''' Builds the rows for one receive/pay header. It reads the header, then sends each detail
        ''' line to a matching per-record AC_AutoDoc function, passing True and TR_RecPayH_ID_.
        ''' Finally it collapses every row stored under this header's AutoDoc code and ID into one
        ''' row per grouped account combination, all described by Title. AutoDocMode_ is only passed
        ''' through to the per-record functions; the grouping step runs in every mode.
        ''' </summary>
        Public Function TR_RecPayH_1(ByVal TR_RecPayH_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            Dim ret_ As Boolean = False
            Try
                ' The AutoDoc code starts at 0 and is replaced only when TR_Fix_RecPayType_ID is 1
                ' or 2; the grouping step further down uses whatever value it holds.
                Dim AC_DocD_AutoDocRowID_ As Enums.AC_Fix_AutoDoc = 0
                Dim TR_RecPayH_No_ As Long = -1
                Dim TR_Fix_RecPayType_ID_ As Integer = -1
                Dim Title As String = ""
                ' Unlike most of the readers here, the header reader is created with the shared
                ' transaction and connection.
                Dim TR_RecPayH As New TR_RecPayH(Transaction_, Connection_)
                Dim dt As DataTable = TR_RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                Dim TR_Fix_RecPayHType_ID_ As Integer = -1

                ' If the header is not found, the function carries on with DocNo -1 and type -1
                ' instead of exiting.
                If dt.Rows.Count > 0 Then
                    TR_RecPayH_No_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID_ = Convert.ToInt32(GetNumericValue(dt.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID_ = Convert.ToInt32(GetNumericValue(dt.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If

                ' Type 1 and type 2 each get their own Title prefix followed by the DocNo; any
                ' other type leaves Title empty.
                Select Case TR_Fix_RecPayType_ID_
                    Case 1
                        Title = "رسید دریافت شماره " & TR_RecPayH_No_.ToString & " "
                        AC_DocD_AutoDocRowID_ = Enums.AC_Fix_AutoDoc.TR_RecPay_IN
                    Case 2
                        Title = "اعلامیه پرداخت شماره " & TR_RecPayH_No_.ToString & " "
                        AC_DocD_AutoDocRowID_ = Enums.AC_Fix_AutoDoc.TR_RecPay_OUT
                End Select

                Dim TR_RecPayD As New TR_RecPayD
                ' Every detail line of this header is visited in the order Select_All returns
                ' them.
                Dim dtD As DataTable = TR_RecPayD.Select_All(TR_RecPayH_ID_, "")
                For i As Integer = 0 To dtD.Rows.Count - 1
                    Dim TR_Fix_RecPayDType_ID_ As Integer = Convert.ToInt32(GetNumericValue(dtD.Rows(i)("TR_Fix_RecPayDType_ID"), -1))
                    Dim RecordRowID_ As Long = Convert.ToInt64(GetNumericValue(dtD.Rows(i)("RecordRowID"), -1))
                    ' The detail type chooses the function that writes that line's rows; each
                    ' function receives the line's RecordRowID, except for types 1, 21 and 2,
                    ' which pass a header ID instead.
                    Select Case TR_Fix_RecPayDType_ID_
                        Case 6
                            ' The first failing per-line function ends the whole method with
                            ' False, and rows written by earlier lines stay in place.
                            If Not TR_ChequeRecD_5(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 30
                            If Not TR_BankToBank_1(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 31
                            If Not TR_CofferToCoffer_1(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 29
                            If Not TR_BankTransaction_2(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 27
                            If Not TR_ChequeRecD_4(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 20
                            If Not TR_ChequePayD_0(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 4
                            If Not TR_ChequePayD_2(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 1
                            ' For type 1, RecordRowID points at a TR_ChequeRecD row; its
                            ' TR_ChequeRecH_ID is looked up and passed on, and -1 is passed if
                            ' that row is missing.
                            Dim TR_ChequeRecH_ID_ As Long = -1
                            Dim TR_ChequeRecD As New TR_ChequeRecD
                            Dim dtRec As DataTable = TR_ChequeRecD.Select_By_RowID(RecordRowID_)
                            If dtRec.Rows.Count > 0 Then
                                TR_ChequeRecH_ID_ = Convert.ToInt64(GetNumericValue(dtRec.Rows(0)("TR_ChequeRecH_ID"), -1))
                            End If
                            If Not TR_ChequeRecH_1(TR_ChequeRecH_ID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 21
                            ' Types 21 and 2 both turn a TR_SafteD row into its TR_SafteH_ID; they
                            ' differ only in which function they call next, TR_SafteH_2 or
                            ' TR_SafteH_1.
                            Dim TR_SafteH_ID_ As Long = -1
                            Dim TR_SafteD As New TR_SafteD
                            Dim dtSafte As DataTable = TR_SafteD.Select_By_RowID(RecordRowID_)
                            If dtSafte.Rows.Count > 0 Then
                                TR_SafteH_ID_ = Convert.ToInt64(GetNumericValue(dtSafte.Rows(0)("TR_SafteH_ID"), -1))
                            End If
                            If Not TR_SafteH_2(TR_SafteH_ID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 5
                            If Not TR_SafteD_2(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 2
                            Dim TR_SafteH_ID_ As Long = -1
                            Dim TR_SafteD As New TR_SafteD
                            Dim dtSafte As DataTable = TR_SafteD.Select_By_RowID(RecordRowID_)
                            If dtSafte.Rows.Count > 0 Then
                                TR_SafteH_ID_ = Convert.ToInt64(GetNumericValue(dtSafte.Rows(0)("TR_SafteH_ID"), -1))
                            End If
                            If Not TR_SafteH_1(TR_SafteH_ID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 23
                            If Not TR_ChequeRecD_8(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 24
                            If Not TR_SafteD_1(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 28
                            If Not TR_BankTransaction_1(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 25
                            If Not TR_ChequePayD_3(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 26
                            If Not TR_ChequeRecD_3(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 22
                            If Not TR_Cash_2(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        Case 3
                            If Not TR_Cash_1(RecordRowID_, AC_DocH_ID_, AutoDocMode_, True, TR_RecPayH_ID_) Then Exit Try
                        ' Detail types not listed here are skipped without writing rows and
                        ' without failing.
                        Case Else
                    End Select
                Next

                'TRUNCATE ----------------------------------------------------------
                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
                ' The grouped totals must be read before Delete_3 runs, because the delete removes
                ' the very rows this query sums.
                Dim dtT As DataTable = AC_DocD.Select_AutoDoc_Articles_Grouped(AC_DocD_AutoDocRowID_, TR_RecPayH_ID_, "")
                ' Delete_3 removes every row stored under this AutoDoc code and header ID, which
                ' includes the rows the per-line functions just wrote; if it fails, the method
                ' returns False.
                If Not AC_DocD.Delete_3(AC_DocD_AutoDocRowID_, TR_RecPayH_ID_) Then Exit Try
                Dim AC_DocD_UniqueIdentifier_ As String = ""
                Dim AC_DocD_SortInDocH_ As Long = 0
                ' Row numbers restart at 1 for the grouped rows.
                Dim AC_DocD_RowNo_ As Integer = 0
                ' Each grouped result row becomes one new row. For example, two rows on the same
                ' tree, float, expense centre and project with Bed 100 and 250 would return
                ' Sum_BedTot 350 and be written back as a single row.
                For i As Integer = 0 To dtT.Rows.Count - 1
                    Dim AC_AccountTree_ID_ As Long = Convert.ToInt64(GetNumericValue(dtT.Rows(i)("AC_AccountTree_ID"), -1))
                    Dim AC_AccountFloat_ID_ As Long = Convert.ToInt64(GetNumericValue(dtT.Rows(i)("AC_AccountFloat_ID"), -1))
                    Dim AC_ExpenseCenter_ID_ As Long = Convert.ToInt64(GetNumericValue(dtT.Rows(i)("AC_ExpenseCenter_ID"), -1))
                    Dim AC_Project_ID_ As Long = Convert.ToInt64(GetNumericValue(dtT.Rows(i)("AC_Project_ID"), -1))
                    ' A null sum reaches Insert_ as -1, because -1 is the default passed to
                    ' GetNumericValue.
                    Dim Sum_BedTot As Decimal = GetNumericValue(dtT.Rows(i)("Sum_BedTot"), -1)
                    Dim Sum_BesTot As Decimal = GetNumericValue(dtT.Rows(i)("Sum_BesTot"), -1)
                    AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                    AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    AC_DocD_RowNo_ += 1
                    ' Unlike the per-line rows, the grouped rows keep the float, expense centre
                    ' and project from the grouped result.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_, AC_AccountFloat_ID_, AC_ExpenseCenter_ID_, AC_Project_ID_, Enums.GN_Fix_Systems.Treasury, Sum_BedTot, Sum_BesTot, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, TR_RecPayH_ID_, AC_DocD_RowNo_, Title, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                Next

                ' ret_ is set only after every grouped row has been inserted; an empty detail list
                ' still reaches this point.
                ret_ = True
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_RecPayH_1"
            End Try
            Return ret_
        End Function

        ''' <summary>
        ''' Writes the rows for one purchase invoice under AC_DocH_ID_. The Bed side gets the item
        ''' total, the combined tax and each increase line. The Bes side gets the combined discount,
        ''' each decrease line and the payable total, which goes to the vendor's account together
        ''' with the vendor's float. The rows balance only when PayableTot = SumItemTot + taxes +
        ''' increases − discounts − decreases; for example, 1000 + 90 + 10 − 50 − 0 = 1050.
        ''' </summary>
        Public Function PR_InvoiceH_1(ByVal PR_InvoiceH_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
            Dim ret_ As Boolean = False
            Try
                Dim AC_DocD_AutoDocRowID_ As Enums.AC_Fix_AutoDoc = 0
                Dim PR_InvoiceH_DocNo_ As Long = -1
                Dim PR_InvoiceH_FDate_ As String = ""
                Dim PR_InvoiceH_DiscountTot_ As Decimal = 0
                Dim PR_InvoiceH_SumDiscountItemTot_ As Decimal = 0
                Dim PR_InvoiceH_TaxTot_ As Decimal = 0
                Dim PR_InvoiceH_SumTaxItemTot_ As Decimal = 0
                Dim PR_InvoiceH_SumItemTot_ As Decimal = 0
                Dim PR_InvoiceH_PayableTot_ As Decimal = 0
                Dim PR_InvoiceH_GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long = -1
                Dim GN_Person_ID_ As Long = -1
                Dim PR_AccDocPatternType_InvoiceH_ID_ As Long = -1

                Dim PR_InvoiceH As New PR_InvoiceH
                ' The invoice reader is created without the shared transaction; only the AC_DocD
                ' writer below uses it.
                Dim dt As DataTable = PR_InvoiceH.Select_By_RowID(PR_InvoiceH_ID_)
                If dt.Rows.Count > 0 Then
                    PR_InvoiceH_DocNo_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("DocNo"), -1))
                    PR_InvoiceH_FDate_ = GetStringValue(dt.Rows(0)("FDate"), "")
                    ' Amounts default to 0 when null, so an absent discount or tax simply skips
                    ' its row instead of writing a negative amount.
                    PR_InvoiceH_DiscountTot_ = GetNumericValue(dt.Rows(0)("DiscountTot"), 0)
                    PR_InvoiceH_SumDiscountItemTot_ = GetNumericValue(dt.Rows(0)("SumDiscountItemTot"), 0)
                    PR_InvoiceH_TaxTot_ = GetNumericValue(dt.Rows(0)("TaxTot"), 0)
                    PR_InvoiceH_SumTaxItemTot_ = GetNumericValue(dt.Rows(0)("SumTaxItemTot"), 0)
                    PR_InvoiceH_SumItemTot_ = GetNumericValue(dt.Rows(0)("SumItemTot"), 0)
                    PR_InvoiceH_PayableTot_ = GetNumericValue(dt.Rows(0)("PayableTot"), 0)
                    PR_InvoiceH_GN_Person_GN_Fix_PersonType_ID_Vendor_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("GN_Person_GN_Fix_PersonType_ID_Vendor"), -1))
                    PR_AccDocPatternType_InvoiceH_ID_ = Convert.ToInt64(GetNumericValue(dt.Rows(0)("PR_AccDocPatternType_InvoiceH_ID"), -1))
                Else
                    PublicVariables.Err_.ErrDesc = "فاکتور خرید در پایگاه داده یافت نشد"
                    Exit Try
                End If

                Dim GN_Person_GN_Fix_PersonType As New GN_Person_GN_Fix_PersonType
                ' The invoice stores a person-type link ID; Get_GN_Person_ID turns it into the
                ' person ID used for the payable account and float.
                GN_Person_ID_ = GN_Person_GN_Fix_PersonType.Get_GN_Person_ID(PR_InvoiceH_GN_Person_GN_Fix_PersonType_ID_Vendor_)

                Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
                ' All three invoice-level accounts are keyed by the invoice's accounting pattern
                ' type, and the purchase account (first argument 12) is always required.
                Dim AC_DocD_Creditor_Purchase_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(12, PR_AccDocPatternType_InvoiceH_ID_)
                If AC_DocD_Creditor_Purchase_AccountTree_ID = -1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به خرید یافت نشد"
                    Exit Try
                End If

                ' The tax account (first argument 13) is required only when header tax plus item
                ' tax is positive; otherwise a missing mapping is allowed, because no tax row will
                ' be written.
                Dim AC_DocD_Creditor_Tax_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(13, PR_AccDocPatternType_InvoiceH_ID_)
                If AC_DocD_Creditor_Tax_AccountTree_ID = -1 And (PR_InvoiceH_TaxTot_ + PR_InvoiceH_SumTaxItemTot_) > 0 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به مالیات خرید یافت نشد"
                    Exit Try
                End If

                ' The discount account (first argument 14) follows the same rule: it is required
                ' only when the header and item discounts add up to more than zero.
                Dim AC_DocD_Creditor_Dis_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(14, PR_AccDocPatternType_InvoiceH_ID_)
                If AC_DocD_Creditor_Dis_AccountTree_ID = -1 And (PR_InvoiceH_DiscountTot_ + PR_InvoiceH_SumDiscountItemTot_) > 0 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به تخفیفات خرید یافت نشد"
                    Exit Try
                End If

                ' The payable account is keyed by the person ID rather than the pattern type, so
                ' each vendor can map to its own account.
                Dim AC_DocD_Debtor_Creditors_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(4, GN_Person_ID_)
                If AC_DocD_Debtor_Creditors_AccountTree_ID = -1 Then
                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                    Exit Try
                End If
                Dim AC_DocD_Debtor_Creditors_AccountFloat_ID As Long = -1
                Dim GN_Person As New GN_Person
                ' The float is read from GN_Person and attached only to the payable row; its
                ' result is not checked before use.
                AC_DocD_Debtor_Creditors_AccountFloat_ID = GN_Person.Get_AC_AccountFloat_ID(GN_Person_ID_)

                ' Built on the shared transaction and connection, so every invoice row joins the
                ' same transaction as the header.
                Dim AC_DocD As New AC_DocD(Transaction_, Connection_)

                Dim AC_DocD_SortInDocH_ As Long = 0
                Dim AC_DocD_RowNo_ As Integer = 0
                Dim AC_DocD_UniqueIdentifier_ As String = ""

                Dim AC_DocD_Description_ As String = ""
                ' One description, built from DocNo and FDate, is shared by every row of this
                ' invoice.
                AC_DocD_Description_ &= "فاکتور خرید شماره " & PR_InvoiceH_DocNo_ & " به تاریخ " & PR_InvoiceH_FDate_

                AC_DocD_AutoDocRowID_ = Enums.AC_Fix_AutoDoc.PR_InvoiceH_OUT

                Select Case AutoDocMode_
                    Case AutoDocMode.INSERT

                        ' Each header-level row is written only when its amount is positive, so a
                        ' zero or negative total leaves that row out rather than writing a zero
                        ' row.
                        If PR_InvoiceH_SumItemTot_ > 0 Then
                            AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                            AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            AC_DocD_RowNo_ += 1
                            If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Creditor_Purchase_AccountTree_ID, -1, -1, -1, Enums.GN_Fix_Systems.Purchase, PR_InvoiceH_SumItemTot_, 0, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                        End If

                        ' Header tax and item tax go into a single Bed row.
                        If PR_InvoiceH_TaxTot_ + PR_InvoiceH_SumTaxItemTot_ > 0 Then
                            AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                            AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            AC_DocD_RowNo_ += 1
                            If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Creditor_Tax_AccountTree_ID, -1, -1, -1, Enums.GN_Fix_Systems.Purchase, PR_InvoiceH_TaxTot_ + PR_InvoiceH_SumTaxItemTot_, 0, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                        End If

                        ' Each increase line gets its own Bed row on an account looked up by its
                        ' increase type (first argument 15); there is no positivity check, so a
                        ' zero amount still produces a row.
                        Dim PR_InvoiceIncrease As New PR_InvoiceIncrease
                        Dim dtIs = PR_InvoiceIncrease.Select_All(PR_InvoiceH_ID_, "")
                        With dtIs
                            For i As Integer = 0 To dtIs.Rows.Count - 1
                                Dim PR_InvoiceIncreaseType_ID_ As Long = Convert.ToInt64(GetNumericValue(dtIs.Rows(i)("PR_InvoiceIncreaseType_ID"), -1))
                                Dim IncreaseTot_ As Decimal = GetNumericValue(dtIs.Rows(i)("IncreaseTot"), 0)
                                ' A missing mapping for any increase type aborts the method, and
                                ' rows already inserted above it remain.
                                Dim AC_DocD_Creditor_Others_Plus_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(15, PR_InvoiceIncreaseType_ID_)
                                If AC_DocD_Creditor_Others_Plus_AccountTree_ID = -1 Then
                                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به اضافات خرید یافت نشد"
                                    Exit Try
                                End If
                                AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                                AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                                AC_DocD_RowNo_ += 1
                                If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Creditor_Others_Plus_AccountTree_ID, -1, -1, -1, Enums.GN_Fix_Systems.Purchase, IncreaseTot_, 0, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                            Next
                        End With

                        ' Header and item discounts go into a single Bes row, the mirror of the
                        ' tax row.
                        If PR_InvoiceH_DiscountTot_ + PR_InvoiceH_SumDiscountItemTot_ > 0 Then
                            AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                            AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            AC_DocD_RowNo_ += 1
                            If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Creditor_Dis_AccountTree_ID, -1, -1, -1, Enums.GN_Fix_Systems.Purchase, 0, PR_InvoiceH_DiscountTot_ + PR_InvoiceH_SumDiscountItemTot_, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                        End If

                        ' Each decrease line becomes a Bes row on the account mapped from its
                        ' decrease type (first argument 16), following the same per-line rules as
                        ' the increases.
                        Dim PR_InvoiceDecrease As New PR_InvoiceDecrease
                        Dim dtDs = PR_InvoiceDecrease.Select_All(PR_InvoiceH_ID_, "")
                        With dtDs
                            For i As Integer = 0 To dtDs.Rows.Count - 1
                                Dim PR_InvoiceDecreaseType_ID_ As Long = Convert.ToInt64(GetNumericValue(dtDs.Rows(i)("PR_InvoiceDecreaseType_ID"), -1))
                                Dim DecreaseTot_ As Decimal = GetNumericValue(dtDs.Rows(i)("DecreaseTot"), 0)
                                Dim AC_DocD_Creditor_Others_Minus_AccountTree_ID As Long = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(16, PR_InvoiceDecreaseType_ID_)
                                If AC_DocD_Creditor_Others_Minus_AccountTree_ID = -1 Then
                                    PublicVariables.Err_.ErrDesc = "سر فصل مربوط به کسورات خرید یافت نشد"
                                    Exit Try
                                End If
                                AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                                AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                                AC_DocD_RowNo_ += 1
                                If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Creditor_Others_Minus_AccountTree_ID, -1, -1, -1, Enums.GN_Fix_Systems.Purchase, 0, DecreaseTot_, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                            Next
                        End With

                        ' The payable row is written last and is the only row that carries a float
                        ' ID.
                        If PR_InvoiceH_PayableTot_ > 0 Then
                            AC_DocD_UniqueIdentifier_ = Get_UniqueIdentifier.ToString
                            AC_DocD_SortInDocH_ = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                            AC_DocD_RowNo_ += 1
                            If Not AC_DocD.Insert_(AC_DocH_ID_, AC_DocD_Debtor_Creditors_AccountTree_ID, AC_DocD_Debtor_Creditors_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.Purchase, 0, PR_InvoiceH_PayableTot_, AC_DocD_SortInDocH_, AC_DocD_AutoDocRowID_, PR_InvoiceH_ID_, AC_DocD_RowNo_, AC_DocD_Description_, AC_DocD_UniqueIdentifier_, True) Then Exit Try
                        End If

                    ' UPDATE and any other mode skip all inserts and still return True.
                    Case AutoDocMode.UPDATE

                    Case Else
                End Select
                ret_ = True
            Catch ex As Exception
                ' On an exception the error description, number and routine name are copied into
                ' the shared PublicVariables.Err_ and False is returned.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.PR_InvoiceH_1"
            End Try
            Return ret_
        End Function

    End Class
End Namespace
