' Generates automatic accounting document lines (AC_DocD rows) for fixed-asset operations and bank
' account transactions, as part of the partial AC_AutoDoc class. Each public function takes a
' source row ID, the target document header ID and an AutoDocMode. It returns True on success, or
' False after recording an error description in PublicVariables.Err_. FA_AssetOperation_5 to _8
' forward a fixed auto-document code to AC_DocDForAutoDoc_1. FA_AssetOperation_9 and the three
' BN_AccountTransaction functions read the source row, resolve two account-tree IDs through
' AC_AccountTree_ForOtherParts, and insert a pair of lines with the same amount on opposite sides.
' Those pairs are written only in INSERT mode and only when the amount passes its check.
Option Strict On
Imports WelmeviaLibrary
Imports ERP_Common
Imports ERP_DatabaseLayer.General

Namespace Accounting
Partial Public Class AC_AutoDoc

#Region "FixedAssets"
    '-------------------------------------------------------------------------------------------FA_AssetOperation
    Public Function FA_AssetOperation_5(ByVal FA_AssetOperation_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        ' RetVal starts False and becomes True only once every step completes, so each early GoTo
        ' localReturn and each caught exception reports failure to the caller.
        Dim RetVal As Boolean = False
        Try

            ' All line generation is handed to AC_DocDForAutoDoc_1 with the fixed code
            ' _51_FixedAssets_BuyPre. AutoDocMode_ is not consulted, so the same call happens in
            ' any mode, and a False from the helper is passed straight back.
            If Not AC_DocDForAutoDoc_1(ERP_Common.Enums.AC_Fix_AutoDoc._51_FixedAssets_BuyPre, _
                                       FA_AssetOperation_ID_, _
                                       AC_DocH_ID_) Then GoTo localReturn

            RetVal = True
        Catch ex As Exception
            ' Inside a Catch block the VB Err object reflects the caught exception, so its
            ' description and number are copied into the shared error record together with this
            ' routine's name for the caller to report.
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_5"
            End With
        End Try
' Single exit point: the success path and every GoTo on failure both land here and return RetVal.
localReturn:
        Return RetVal
    End Function
    Public Function FA_AssetOperation_6(ByVal FA_AssetOperation_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            ' Same delegation as FA_AssetOperation_5, differing only in the fixed code
            ' _52_FixedAssets_BuyTax.
            If Not AC_DocDForAutoDoc_1(ERP_Common.Enums.AC_Fix_AutoDoc._52_FixedAssets_BuyTax, _
                                       FA_AssetOperation_ID_, _
                                       AC_DocH_ID_) Then GoTo localReturn

            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_6"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
    Public Function FA_AssetOperation_7(ByVal FA_AssetOperation_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            ' Same delegation pattern, using the fixed code _53_FixedAssets_SellSecurityIncome.
            If Not AC_DocDForAutoDoc_1(ERP_Common.Enums.AC_Fix_AutoDoc._53_FixedAssets_SellSecurityIncome, _
                                       FA_AssetOperation_ID_, _
                                       AC_DocH_ID_) Then GoTo localReturn

            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_7"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
    Public Function FA_AssetOperation_8(ByVal FA_AssetOperation_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            ' Same delegation pattern, using the fixed code _54_FixedAssets_SellSecurityLoss.
            If Not AC_DocDForAutoDoc_1(ERP_Common.Enums.AC_Fix_AutoDoc._54_FixedAssets_SellSecurityLoss, _
                                       FA_AssetOperation_ID_, _
                                       AC_DocH_ID_) Then GoTo localReturn

            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_8"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
    Public Function FA_AssetOperation_9(ByVal FA_AssetOperation_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                       ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim RetVal As Boolean = False
        Try

            ' Each read below passes a fallback (-1, 0 or empty string) as the second argument to
            ' the Welmevia helpers. That keeps these starting values unless the column yields
            ' something else.
            Dim FA_AssetGroup_ID_ As Long = -1, FA_Asset_ID_ As Long = -1, Price1_ As Decimal = 0
            Dim RowCode_ As String = "", RowName_ As String = ""

            Dim FA_AssetOperation_ As New FixedAssets.FA_AssetOperation
            ' Only the first row of the result is used. An empty result sets an error description
            ' and exits with False before any account lookup.
            Dim dt As DataTable = FA_AssetOperation_.Select_By_RowID(FA_AssetOperation_ID_)
            If dt.Rows.Count > 0 Then
                FA_AssetGroup_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("FA_AssetGroup_ID"), -1))
                FA_Asset_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("FA_Asset_ID"), -1))
                Price1_ = WelmeviaValidation.GetNumericValue(dt.Rows(0)("Price1"), 0)
                RowCode_ = WelmeviaValidation.GetStringValue(dt.Rows(0)("RowCode"), "")
                RowName_ = WelmeviaValidation.GetStringValue(dt.Rows(0)("RowName"), "")
            Else
                PublicVariables.Err_.ErrDesc = "عملیات دارایی یافت نشد"
                GoTo localReturn
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts

            ' The account lookup is two-tier: code 41 keyed by the individual asset is tried
            ' first, and code 38 keyed by the asset group is tried only if that returns -1.
            ' Example: an asset with no mapping of its own whose group maps to account 700
            ' resolves to 700.
            Dim AC_AccountTree_ID_1_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(41, FA_Asset_ID_)
            If AC_AccountTree_ID_1_ = -1 Then AC_AccountTree_ID_1_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(38, FA_AssetGroup_ID_)
            If AC_AccountTree_ID_1_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به هزینه استهلاک دارایی و یا گروه دارایی یافت نشد"
                GoTo localReturn
            End If

            ' The counter-account uses the same asset-then-group fallback with codes 42 and 39.
            ' Either account ending at -1 aborts before anything is inserted, so a missing mapping
            ' never leaves a one-sided entry.
            Dim AC_AccountTree_ID_2_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(42, FA_Asset_ID_)
            If AC_AccountTree_ID_2_ = -1 Then AC_AccountTree_ID_2_ = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(39, FA_AssetGroup_ID_)
            If AC_AccountTree_ID_2_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به استهلاک انباشته دارایی و یا گروه دارایی یافت نشد"
                GoTo localReturn
            End If

            '''''''''''Init AC_DocD
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)

            ' SortInDocH_ is re-fetched before each insert, while Sort_ counts 1 and 2 within this
            ' call, so the pair keeps its own order even when the header already holds rows.
            Dim SortInDocH_ As Long = 0, Sort_ As Integer = 0
            Dim Fix_AutoDocNo_ As ERP_Common.Enums.AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc._55_FixedAssets_DeprecCost
            Dim GUID_ As String = "", Description_ As String = ""
            ' The description combines the asset name and code from the operation row, and both
            ' inserted rows share it.
            Description_ += "محاسبه استهلاک دارایی " + RowName_ + " به پلاک " + RowCode_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '''''''''''insert AC_DocD
                    If Price1_ <> 0 Then
                    ' Rows are written only for a non-zero Price1_, so a zero amount ends with
                    ' True and no lines. Each row gets a fresh identifier from
                    ' Get_UniqueIdentifier.
                    GUID_ = Get_UniqueIdentifier().ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    Sort_ += 1
                    ' The first row goes to account 1, with Price1_ in the first amount position
                    ' and 0 in the second. It is tagged with _9_Fix_Accounting, the _55 auto-doc
                    ' code and the operation ID as its source row. Example: Price1_ = 1,250 gives
                    ' (1,250, 0) here and (0, 1,250) on the next row.
                    If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1_, -1, -1, -1, _
                                            ERP_Common.Enums.GN_Fix_Systems._9_Fix_Accounting, Price1_, 0, SortInDocH_, _
                                            Fix_AutoDocNo_, FA_AssetOperation_ID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    GUID_ = Get_UniqueIdentifier().ToString
                    SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                    Sort_ += 1
                    ' The second row mirrors the first on account 2. If this insert fails after
                    ' the first succeeded, the function returns False while the first row has
                    ' already been sent through Transaction_.
                    If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2_, -1, -1, -1, _
                                            ERP_Common.Enums.GN_Fix_Systems._9_Fix_Accounting, 0, Price1_, SortInDocH_, _
                                            Fix_AutoDocNo_, FA_AssetOperation_ID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If
                Case AutoDocMode.UPDATE
            End Select
            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.FA_AssetOperation_9"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
#End Region

#Region "Banking"

    '-------------------------------------------------------------------------------------------BN_AccountTransaction
    Public Function BN_AccountTransaction_1(ByVal BN_AccountTransaction_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                         ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            ' Fix_AutoDocNo_ starts as _0_Null and is set to the cash-deposit code just before the
            ' inserts.
            Dim Fix_AutoDocNo_ As ERP_Common.Enums.AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc._0_Null
            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim InPrice_ As Decimal = 0
            Dim DocSerial_ As String = ""
            Dim TR_Coffer_ID_ As Long = -1

            Dim BN_AccountTransaction_ As New Banking.BN_AccountTransaction
            ' The transaction row supplies BN_Account_ID, InPrice, DocSerial and TR_Coffer_ID. The
            ' account number, account-type ID and caption come from separate BN_AccountTransaction
            ' calls keyed by the same transaction ID.
            Dim dt As DataTable = BN_AccountTransaction_.Select_By_RowID(BN_AccountTransaction_ID_)
            If dt.Rows.Count > 0 Then
                BN_Account_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1))
                AccountNo_ = BN_AccountTransaction_.Get_AccountNo(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_ID_ = CInt(BN_AccountTransaction_.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_))
                BN_Fix_AccountType1_Caption_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                Dim FDate_ As String = WelmeviaValidation.GetStringValue(dt.Rows(0)("FDate"), "")
                InPrice_ = WelmeviaValidation.GetNumericValue(dt.Rows(0)("InPrice"), 0)
                DocSerial_ = WelmeviaValidation.GetStringValue(dt.Rows(0)("DocSerial"), "")
                ' TR_Coffer_ID is the key for the code-5 lookup that picks the first row's
                ' account.
                TR_Coffer_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("TR_Coffer_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                GoTo localReturn
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts

            ' Three lookups must all succeed before any row is written. Code 32 keyed by the
            ' account type gives the second row's account, and code 5 keyed by the coffer gives
            ' the first row's account. The bank account's float ID is also needed, and any -1
            ' stops with an error description and False.
            Dim AC_AccountTree_ID_1_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_1_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                GoTo localReturn
            End If
            Dim AC_AccountTree_ID_2_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(5, TR_Coffer_ID_)
            If AC_AccountTree_ID_2_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                GoTo localReturn
            End If

            Dim BN_Account_ As New Banking.BN_Account
            ' The float account comes from the bank account rather than the transaction, and it is
            ' attached only to the second row.
            Dim AC_AccountFloat_ID_ As Long = BN_Account_.Get_AC_AccountFloat_ID(BN_Account_ID_)
            If AC_AccountFloat_ID_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                GoTo localReturn
            End If

            '''''''''''Init AC_DocD
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Long = 0, Sort_ As Integer = 0
            Dim GUID_ As String = "", Description_ As String = ""
            ' The description joins the account-type caption, the account number and the document
            ' serial; both rows share it.
            Description_ += "واریز نقدی به حساب " + BN_Fix_AccountType1_Caption_ + " " + AccountNo_ + " به شماره سند " + DocSerial_
            Fix_AutoDocNo_ = ERP_Common.Enums.AC_Fix_AutoDoc._34_Bank_Transaction_CashDeposit
            ' RowID_ links each inserted line back to this bank transaction.
            Dim RowID_ As Long = BN_AccountTransaction_ID_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '''''''''''insert AC_DocD
                    If InPrice_ > 0 Then
                        ' Both inserts test InPrice_ > 0, so a zero or negative amount writes
                        ' nothing and the function still returns True. Otherwise both rows are
                        ' attempted in order.
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The coffer-based account is written first, with InPrice_ in the first
                        ' amount position, no float account, and the _6_Fix_Treasury tag. Example:
                        ' InPrice_ = 3,000,000 yields (3,000,000, 0) here and (0, 3,000,000) on
                        ' the account-type row below.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2_, -1, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, InPrice_, 0, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If

                    If InPrice_ > 0 Then
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The account-type row carries the float account and the mirrored amount.
                        ' Sort_ is 2 here because the first insert already advanced it.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1_, AC_AccountFloat_ID_, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, 0, InPrice_, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If
                Case AutoDocMode.UPDATE
            End Select
            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_1"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
    Public Function BN_AccountTransaction_2(ByVal BN_AccountTransaction_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            Dim Fix_AutoDocNo_ As ERP_Common.Enums.AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc._0_Null
            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim InPrice_ As Decimal = 0
            Dim DocSerial_ As String = ""
            ' Same flow as BN_AccountTransaction_1, except that the first row's account is found
            ' through a POS terminal record instead of a coffer.
            Dim TR_BankAccountPOS_ID_ As Long = -1

            Dim BN_AccountTransaction_ As New Banking.BN_AccountTransaction
            Dim dt As DataTable = BN_AccountTransaction_.Select_By_RowID(BN_AccountTransaction_ID_)
            If dt.Rows.Count > 0 Then
                BN_Account_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1))
                AccountNo_ = BN_AccountTransaction_.Get_AccountNo(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_ID_ = CInt(BN_AccountTransaction_.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_))
                BN_Fix_AccountType1_Caption_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                Dim FDate_ As String = WelmeviaValidation.GetStringValue(dt.Rows(0)("FDate"), "")
                InPrice_ = WelmeviaValidation.GetNumericValue(dt.Rows(0)("InPrice"), 0)
                DocSerial_ = WelmeviaValidation.GetStringValue(dt.Rows(0)("DocSerial"), "")
                TR_BankAccountPOS_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("TR_BankAccountPOS_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                GoTo localReturn
            End If

            Dim TR_BankAccountPOS_ As New Treasury.TR_BankAccountPOS
            Dim TR_BankAccount_ID_ As Long = -1

            ' The treasury bank account is resolved from the POS record rather than read from the
            ' transaction row. It is not checked here; the only guard is the code-1 lookup below
            ' returning -1.
            TR_BankAccount_ID_ = TR_BankAccountPOS_.Get_TR_BankAccount_ID(TR_BankAccountPOS_ID_)

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts

            Dim AC_AccountTree_ID_1_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_1_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                GoTo localReturn
            End If
            ' Code 1 keyed by the treasury bank account gives the account that receives the amount
            ' in the first row.
            Dim AC_AccountTree_ID_2_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
            If AC_AccountTree_ID_2_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo localReturn
            End If

            Dim BN_Account_ As New Banking.BN_Account
            Dim AC_AccountFloat_ID_ As Long = BN_Account_.Get_AC_AccountFloat_ID(BN_Account_ID_)
            If AC_AccountFloat_ID_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                GoTo localReturn
            End If

            '''''''''''Init AC_DocD
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Long = 0, Sort_ As Integer = 0
            Dim GUID_ As String = "", Description_ As String = ""
            Description_ += "واریز از طریق پوز به حساب " + BN_Fix_AccountType1_Caption_ + " " + AccountNo_ + " به شماره سند " + DocSerial_
            ' _35_Bank_Transaction_POSDeposit tags both inserted lines as POS deposits, and RowID_
            ' ties them to the transaction.
            Fix_AutoDocNo_ = ERP_Common.Enums.AC_Fix_AutoDoc._35_Bank_Transaction_POSDeposit
            Dim RowID_ As Long = BN_AccountTransaction_ID_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '''''''''''insert AC_DocD
                    If InPrice_ > 0 Then
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The bank-balance row comes first and has no float account; the amount
                        ' layout matches the cash-deposit variant.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2_, -1, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, InPrice_, 0, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If

                    If InPrice_ > 0 Then
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The account-type row with the bank account's float ID receives the
                        ' amount in the second position.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1_, AC_AccountFloat_ID_, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, 0, InPrice_, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If
                Case AutoDocMode.UPDATE
            End Select
            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_2"
            End With
        End Try
localReturn:
        Return RetVal
    End Function
    Public Function BN_AccountTransaction_3(ByVal BN_AccountTransaction_ID_ As Long, ByVal AC_DocH_ID_ As Long, _
                                        ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim RetVal As Boolean = False
        Try

            Dim Fix_AutoDocNo_ As ERP_Common.Enums.AC_Fix_AutoDoc = ERP_Common.Enums.AC_Fix_AutoDoc._0_Null
            Dim BN_Account_ID_ As Long = -1
            Dim AccountNo_ As String = ""
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim InPrice_ As Decimal = 0
            Dim DocSerial_ As String = ""
            ' In this variant the treasury bank account ID comes straight from the transaction
            ' row's TR_BankAccount_ID column.
            Dim TR_BankAccount_ID_ As Long = -1

            Dim BN_AccountTransaction_ As New Banking.BN_AccountTransaction
            Dim dt As DataTable = BN_AccountTransaction_.Select_By_RowID(BN_AccountTransaction_ID_)
            If dt.Rows.Count > 0 Then
                BN_Account_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1))
                AccountNo_ = BN_AccountTransaction_.Get_AccountNo(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_ID_ = CInt(BN_AccountTransaction_.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_))
                BN_Fix_AccountType1_Caption_ = BN_AccountTransaction_.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                Dim FDate_ As String = WelmeviaValidation.GetStringValue(dt.Rows(0)("FDate"), "")
                InPrice_ = WelmeviaValidation.GetNumericValue(dt.Rows(0)("InPrice"), 0)
                DocSerial_ = WelmeviaValidation.GetStringValue(dt.Rows(0)("DocSerial"), "")
                TR_BankAccount_ID_ = CLng(WelmeviaValidation.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
            Else
                PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                GoTo localReturn
            End If

            Dim AC_AccountTree_ForOtherParts_ As New AC_AccountTree_ForOtherParts

            Dim AC_AccountTree_ID_1_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_1_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                GoTo localReturn
            End If
            ' The same code-1 lookup as the POS variant, keyed by the bank account taken directly
            ' from the row.
            Dim AC_AccountTree_ID_2_ As Long = AC_AccountTree_ForOtherParts_.Get_AC_AccountTree_ID(1, TR_BankAccount_ID_)
            If AC_AccountTree_ID_2_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo localReturn
            End If

            Dim BN_Account_ As New Banking.BN_Account
            Dim AC_AccountFloat_ID_ As Long = BN_Account_.Get_AC_AccountFloat_ID(BN_Account_ID_)
            If AC_AccountFloat_ID_ = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                GoTo localReturn
            End If

            '''''''''''Init AC_DocD
            Dim AC_DocD_ As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Long = 0, Sort_ As Integer = 0
            Dim GUID_ As String = "", Description_ As String = ""
            Description_ += "واریز از طریق حواله به حساب " + BN_Fix_AccountType1_Caption_ + " " + AccountNo_ + " به شماره سند " + DocSerial_
            ' _36_Bank_Transaction_RavaneDeposit is the only tag and description difference from
            ' the other two bank variants.
            Fix_AutoDocNo_ = ERP_Common.Enums.AC_Fix_AutoDoc._36_Bank_Transaction_RavaneDeposit
            Dim RowID_ As Long = BN_AccountTransaction_ID_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    '''''''''''insert AC_DocD
                    If InPrice_ > 0 Then
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The bank-balance row is written first with InPrice_ in the first amount
                        ' position.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2_, -1, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, InPrice_, 0, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If

                    If InPrice_ > 0 Then
                        GUID_ = Get_UniqueIdentifier().ToString
                        SortInDocH_ = AC_DocD_.Get_New_SortInDocH(AC_DocH_ID_)
                        Sort_ += 1
                        ' The mirrored row on the account-type account carries the float account.
                        ' A failure here returns False after the first row was already inserted.
                        If Not AC_DocD_.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1_, AC_AccountFloat_ID_, -1, -1, _
                                                ERP_Common.Enums.GN_Fix_Systems._6_Fix_Treasury, 0, InPrice_, SortInDocH_, _
                                                Fix_AutoDocNo_, RowID_, Sort_, Description_, GUID_, True) Then GoTo localReturn
                    End If
                Case AutoDocMode.UPDATE
            End Select
            RetVal = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description : .ErrNumber = CStr(Err.Number) : .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_3"
            End With
        End Try
localReturn:
        Return RetVal
    End Function

#End Region

End Class
End Namespace
