' Generates the paired accounting detail rows behind treasury records: a bank transaction against
' a coffer, transfers between bank accounts and between coffers, a draft paid into a bank account
' for a person, and a bank transaction classed by its type. Each method reads one header row by ID
' and resolves the ledger accounts through AC_AccountTree_ForOtherParts. In INSERT mode it then
' appends two AC_DocD rows of equal amount to an existing document header, one in each amount
' slot, so the two rows offset. On failure the error text goes to the shared Err_ object and the
' method returns False, so callers must check the result.
Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace Accounting
Partial Public Class AC_AutoDoc
#Region "Treasury"
    ''' <summary>
    ''' Posts a bank transaction that links a bank account and a coffer. The coffer's cash account
    ''' takes the amount in the first amount slot and the bank account's ledger account takes it in
    ''' the second. When TR_RecPayH_Mode is True, both rows are tied to the receipt/payment header
    ''' TR_RecPayH_ID_ and take its kind; otherwise TR_RecPayH_ID_ is not read. Returns False as
    ''' soon as a lookup or an insert fails.
    ''' </summary>
    Public Function TR_BankTransaction_2(ByVal TR_BankTransaction_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        Dim Res As Boolean = False
        Try
            Dim TR_BankTransaction_Tot As Decimal = 0
            Dim GN_BankAccount_ID As Long = -1
            Dim TR_Coffer_ID As Long = -1
            Dim DocNo As Long = 0

            'Selecting TR_BankTransaction header Info
            Dim TRBT As New Treasury.TR_BankTransaction()
            ' Reads the header through Treasury.TR_BankTransaction by row ID; only the first
            ' returned row is used.
            Dim dt As DataTable = TRBT.Select_By_RowID(TR_BankTransaction_ID_)
            If dt.Rows.Count > 0 Then
                ' Each column is read with -1 as the fallback passed in, so a missing bank account
                ' or coffer reaches the account lookups below as -1.
                GN_BankAccount_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
                TR_Coffer_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID"), -1))
                DocNo = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("DocNo"), -1))
                ' Tot is kept as Decimal and becomes the amount of both detail rows.
                TR_BankTransaction_Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), -1)
            Else
                ' No header row: record the message and jump past the Catch to TheErr, leaving Res
                ' False so nothing is inserted.
                Err_.ErrDesc = "برگه واریز به حساب بانکی یافت نشد"
                GoTo TheErr
            End If

            'Checking Main Accounts for Every Recycled Tables
            Dim ACATFOP As New AC_AccountTree_ForOtherParts()
            ' Resolves the ledger account mapped to this coffer, with -1 as the not-found value.
            ' Both lookups finish before the first insert, so a missing mapping writes no rows.
            Dim AC_AccountTree_ID_CashFunds As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.CashFounds, TR_Coffer_ID)
            If AC_AccountTree_ID_CashFunds = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                GoTo TheErr
            End If
            ' Same lookup for the bank account; the order of the two checks only decides which
            ' message is reported when both are missing.
            Dim AC_AccountTree_ID_Bank As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.Banks, GN_BankAccount_ID)
            If AC_AccountTree_ID_Bank = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo TheErr
            End If

            ' Starts at 0 and is set below, either from the receipt/payment type or to this
            ' method's own kind.
            Dim AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
            ' Receipt/payment mode reads the linked TR_RecPayH header so the rows are classed
            ' under that document rather than under the bank transaction.
            If TR_RecPayH_Mode = True Then
                Dim Descr As String = ""
                Dim TR_RecPayH_No As Long = -1
                Dim TR_Fix_RecPayType_ID As Integer = -1
                Dim TR_Fix_RecPayHType_ID As Integer = -1
                Dim RecPayH As New Treasury.TR_RecPayH()
                Dim dtRecPayH As DataTable = RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                ' If the header is not found, the type stays -1, no Case matches, and
                ' AC_Fix_AutoDoc keeps 0 in this mode.
                If dtRecPayH.Rows.Count > 0 Then
                    TR_RecPayH_No = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                ' Receipt maps to TR_RecPayH_Receipt and Payment maps to TR_RecPayH_Payment; any
                ' other type leaves the kind at 0.
                Select Case TR_Fix_RecPayType_ID
                    Case Enums.TR_Fix_RecPayType.Receipt
                        Descr = "رسید دریافت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Receipt

                    Case Enums.TR_Fix_RecPayType.Payment
                        Descr = "اعلامیه پرداخت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Payment

                End Select
            End If

            ' Built on the class's Transaction_ and Connection_ so both inserts run on the
            ' caller's connection and transaction. The header and account readers above are
            ' created without them.
            Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim AC_DocD_ID As Long = 0
            Dim SortInDocH As Integer = 0
            ' Outside receipt/payment mode the rows are always classed as TR_BankTransaction_2.
            If TR_RecPayH_Mode = False Then
                AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_BankTransaction_2
            End If
            Dim RowGUID As String = ""
            Dim Description As String = ""

            Description &= "برداشت از حساب بانکی به شماره برگه " & DocNo.ToString & " "

            ' FK_ID links each row back to its source: the receipt/payment header in that mode,
            ' otherwise the bank transaction itself.
            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                FK_ID = TR_BankTransaction_ID_
            End If
            ' Only INSERT writes rows; any other mode falls through to Res = True without touching
            ' AC_DocD.
            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    'Write to AC_DocD
                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    ' The value from Get_New_SortInDocH for this header is fetched again before
                    ' each insert and passed as the row's AC_DocD_ID argument.
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    ' SortInDocH is a local counter starting at 0, so the two rows get 1 and 2
                    ' whatever rows the header already holds.
                    SortInDocH += 1
                    ' First row is the coffer cash account with the amount in the first amount
                    ' slot. For example, Tot = 250000 gives (250000, 0) here and (0, 250000) on
                    ' the bank row.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_CashFunds, -1, -1, -1, Enums.GN_Fix_Systems.DOING, TR_BankTransaction_Tot, 0, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If

                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Second row mirrors the first on the bank account. If this insert fails, the
                    ' first row has already been written and the method returns False.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Bank, -1, -1, -1, Enums.GN_Fix_Systems.DOING, 0, TR_BankTransaction_Tot, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If
                Case AutoDocMode.UPDATE
            End Select

            ' Reached only when every step above succeeded, or when the mode wrote no rows.
            Res = True
        Catch ex As Exception
            ' Any exception records the Err description and number plus this routine's name; Res
            ' stays False.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_BankTransaction_2"
        End Try
' Shared exit for both the GoTo failures and normal completion.
TheErr:
        Return Res
    End Function
    ''' <summary>
    ''' Posts a transfer between two bank accounts. The destination account gets the amount in the
    ''' first amount slot and the source account gets it in the second. Receipt/payment mode works
    ''' as in TR_BankTransaction_2 and relinks both rows to TR_RecPayH_ID_.
    ''' </summary>
    Public Function TR_BankToBank_1(ByVal TR_BankToBank_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        Dim Res As Boolean = False
        Try
            Dim TR_BankToBank_Tot As Decimal = 0
            Dim TR_BankAccount_ID_From As Long = -1
            Dim TR_BankAccount_ID_To As Long = -1
            Dim DocNo As Long = 0

            'Selecting TR_BankToBank header Info
            Dim TRBT As New Treasury.TR_BankToBank()
            Dim dt As DataTable = TRBT.Select_By_RowID(TR_BankToBank_ID_)
            If dt.Rows.Count > 0 Then
                ' Both ends are read with -1 as the fallback and resolved separately below.
                TR_BankAccount_ID_From = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID_From"), -1))
                TR_BankAccount_ID_To = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID_To"), -1))
                DocNo = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("DocNo"), -1))
                TR_BankToBank_Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), -1)
            Else
                ' A missing transfer header stops here with Res False and no rows written.
                Err_.ErrDesc = "برگه انتقال بین حسابهای بانکی یافت نشد"
                GoTo TheErr
            End If

            'Checking Main Accounts for Every Recycled Tables
            Dim ACATFOP As New AC_AccountTree_ForOtherParts()
            ' Both ends are looked up as Banks and share one message, so the error does not say
            ' which end lacks an account. If both map to the same ledger account, the two rows
            ' land on it and cancel out.
            Dim AC_AccountTree_ID_Bank_From As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.Banks, TR_BankAccount_ID_From)
            If AC_AccountTree_ID_Bank_From = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo TheErr
            End If
            Dim AC_AccountTree_ID_Bank_To As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.Banks, TR_BankAccount_ID_To)
            If AC_AccountTree_ID_Bank_To = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo TheErr
            End If

            ' Defaults to 0 until it is chosen from the receipt/payment type or set to
            ' TR_BankToBank_1.
            Dim AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
            If TR_RecPayH_Mode = True Then
                Dim Descr As String = ""
                Dim TR_RecPayH_No As Long = -1
                Dim TR_Fix_RecPayType_ID As Integer = -1
                Dim TR_Fix_RecPayHType_ID As Integer = -1
                Dim RecPayH As New Treasury.TR_RecPayH()
                Dim dtRecPayH As DataTable = RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                If dtRecPayH.Rows.Count > 0 Then
                    TR_RecPayH_No = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                ' Classing by receipt/payment type; a missing header, or a type other than Receipt
                ' or Payment, keeps the kind at 0.
                Select Case TR_Fix_RecPayType_ID
                    Case Enums.TR_Fix_RecPayType.Receipt
                        Descr = "رسید دریافت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Receipt

                    Case Enums.TR_Fix_RecPayType.Payment
                        Descr = "اعلامیه پرداخت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Payment

                End Select
            End If

            ' The detail writer shares the class's connection and transaction, as in the other
            ' methods here.
            Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim AC_DocD_ID As Long = 0
            Dim SortInDocH As Integer = 0
            If TR_RecPayH_Mode = False Then
                AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_BankToBank_1
            End If
            Dim RowGUID As String = ""
            Dim Description As String = ""

            Description &= "انتقال وجه بین حسابهای بانکی به شماره برگه " & DocNo.ToString & " "

            ' Link target is the receipt/payment header in that mode, otherwise the transfer
            ' record.
            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                FK_ID = TR_BankToBank_ID_
            End If
            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    'Write to AC_DocD
                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' First row goes to the destination bank account. For example, Tot = 1000
                    ' posts (1000, 0) here and (0, 1000) on the source.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Bank_To, -1, -1, -1, Enums.GN_Fix_Systems.DOING, TR_BankToBank_Tot, 0, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If

                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Second row is the source bank account with the amount in the second slot.
                    ' The order 1 then 2 comes from the local SortInDocH.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Bank_From, -1, -1, -1, Enums.GN_Fix_Systems.DOING, 0, TR_BankToBank_Tot, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If
                Case AutoDocMode.UPDATE
            End Select

            ' Success is reported only after both inserts, or when the mode is not INSERT.
            Res = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_BankToBank_1"
        End Try
TheErr:
        Return Res
    End Function
    ''' <summary>
    ''' Posts a transfer between two coffers the same way as TR_BankToBank_1, with both ends
    ''' resolved as CashFounds accounts. The destination coffer takes the first amount slot and the
    ''' source coffer takes the second.
    ''' </summary>
    Public Function TR_CofferToCoffer_1(ByVal TR_CofferToCoffer_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode, ByVal TR_RecPayH_Mode As Boolean, ByVal TR_RecPayH_ID_ As Long) As Boolean
        Dim Res As Boolean = False
        Try
            Dim TR_CofferToCoffer_Tot As Decimal = 0
            Dim TR_Coffer_ID_From As Long = -1
            Dim TR_Coffer_ID_To As Long = -1
            Dim DocNo As Long = 0

            'Selecting TR_CofferToCoffer header Info
            Dim TRBT As New Treasury.TR_CofferToCoffer()
            Dim dt As DataTable = TRBT.Select_By_RowID(TR_CofferToCoffer_ID_)
            If dt.Rows.Count > 0 Then
                ' Source and destination coffers are read with -1 as the fallback passed in.
                TR_Coffer_ID_From = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID_From"), -1))
                TR_Coffer_ID_To = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID_To"), -1))
                DocNo = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("DocNo"), -1))
                TR_CofferToCoffer_Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), -1)
            Else
                Err_.ErrDesc = "برگه انتقال بین صندوقها یافت نشد"
                GoTo TheErr
            End If

            'Checking Main Accounts for Every Recycled Tables
            Dim ACATFOP As New AC_AccountTree_ForOtherParts()
            ' The source coffer mapping is checked first, then the destination; either one
            ' returning -1 stops the method before any insert.
            Dim AC_AccountTree_ID_CashFunds_From As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.CashFounds, TR_Coffer_ID_From)
            If AC_AccountTree_ID_CashFunds_From = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                GoTo TheErr
            End If
            Dim AC_AccountTree_ID_CashFunds_To As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.CashFounds, TR_Coffer_ID_To)
            If AC_AccountTree_ID_CashFunds_To = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                GoTo TheErr
            End If

            ' Same classing rule as the other transfer methods: 0 until set from the
            ' receipt/payment type or to TR_CofferToCoffer_1.
            Dim AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = 0
            If TR_RecPayH_Mode = True Then
                Dim Descr As String = ""
                Dim TR_RecPayH_No As Long = -1
                Dim TR_Fix_RecPayType_ID As Integer = -1
                Dim TR_Fix_RecPayHType_ID As Integer = -1
                Dim RecPayH As New Treasury.TR_RecPayH()
                Dim dtRecPayH As DataTable = RecPayH.Select_By_RowID(TR_RecPayH_ID_)
                If dtRecPayH.Rows.Count > 0 Then
                    TR_RecPayH_No = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("DocNo"), -1))
                    TR_Fix_RecPayType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayType_ID"), -1))
                    TR_Fix_RecPayHType_ID = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtRecPayH.Rows(0)("TR_Fix_RecPayHType_ID"), -1))
                End If
                Select Case TR_Fix_RecPayType_ID
                    Case Enums.TR_Fix_RecPayType.Receipt
                        Descr = "رسید دریافت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Receipt

                    Case Enums.TR_Fix_RecPayType.Payment
                        Descr = "اعلامیه پرداخت شماره " & TR_RecPayH_No.ToString & " "

                        AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_RecPayH_Payment

                End Select
            End If

            Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim AC_DocD_ID As Long = 0
            Dim SortInDocH As Integer = 0
            If TR_RecPayH_Mode = False Then
                ' Without receipt/payment mode the rows are classed as TR_CofferToCoffer_1 and
                ' linked to the transfer ID.
                AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_CofferToCoffer_1
            End If
            Dim RowGUID As String = ""
            Dim Description As String = ""

            Description &= "انتقال وجه بین صندوقها به شماره برگه " & DocNo.ToString & " "

            Dim FK_ID As Long = -1
            If TR_RecPayH_Mode = True Then
                FK_ID = TR_RecPayH_ID_
            Else
                FK_ID = TR_CofferToCoffer_ID_
            End If
            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    'Write to AC_DocD
                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Destination coffer row. AC_DocD_ID is fetched fresh from Get_New_SortInDocH
                    ' before each insert.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_CashFunds_To, -1, -1, -1, Enums.GN_Fix_Systems.DOING, TR_CofferToCoffer_Tot, 0, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If

                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Source coffer row with the same Tot in the opposite slot, so the pair
                    ' balances.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_CashFunds_From, -1, -1, -1, Enums.GN_Fix_Systems.DOING, 0, TR_CofferToCoffer_Tot, AC_DocD_ID, AC_Fix_AutoDoc, FK_ID, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If
                Case AutoDocMode.UPDATE
            End Select

            Res = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_CofferToCoffer_1"
        End Try
TheErr:
        Return Res
    End Function

    ''' <summary>
    ''' Posts a draft paid into a bank account for a person. The bank's ledger account takes the
    ''' amount in the first slot, and the person's receivable account, with the person's floating
    ''' account, takes it in the second. There is no receipt/payment mode; both rows link to
    ''' TR_Draft_ID_ and are classed as TR_Draft_1.
    ''' </summary>
    Public Function TR_Draft_1(ByVal TR_Draft_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim Res As Boolean = False
        Try
            Dim Tot As Decimal = 0
            Dim GN_BankAccount_ID As Long = -1
            Dim GN_Person_ID As Long = -1
            Dim Serial As String = ""

            'Selecting Treasury_Draft header Info
            Dim Treasury_Draft As New Treasury.TR_Draft()
            Dim dt As DataTable = Treasury_Draft.Select_By_RowID(TR_Draft_ID_)
            If dt.Rows.Count > 0 Then
                GN_BankAccount_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
                GN_Person_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("GN_Person_ID"), -1))
                ' The serial is read as text with an empty fallback and is used only in the row
                ' description.
                Serial = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("Serial"), "")

                ' Tot is read with -1 as the fallback passed in and used for both rows.
                Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), -1)
            Else
                Err_.ErrDesc = "حواله واریزی یافت نشد"
                GoTo TheErr
            End If

            'Checking Main Accounts for Every Recycled Tables
            Dim ACATFOP As New AC_AccountTree_ForOtherParts()

            ' A bank mapping returning -1 stops the method before the person lookups.
            Dim AC_AccountTree_ID_Banks As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.Banks, GN_BankAccount_ID)
            If AC_AccountTree_ID_Banks = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo TheErr
            End If

            ' The receivable account is resolved per person; a missing mapping stops the method
            ' before any insert.
            Dim AC_AccountTree_ID_ReceivableFromCustomers As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.ReceivableFromCustomers, GN_Person_ID)
            If AC_AccountTree_ID_ReceivableFromCustomers = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص/شرکتها یافت نشد"
                GoTo TheErr
            End If

            ' The floating account comes from the person's own row with -1 as the fallback. If the
            ' person row is missing it stays -1 and is still passed to the insert.
            Dim AC_AccountFloat_ID As Long = -1
            Dim GN_Person As New General.GN_Person()
            Dim dtPerson As DataTable = GN_Person.Select_By_RowID(GN_Person_ID)
            If dtPerson.Rows.Count > 0 Then
                AC_AccountFloat_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dtPerson.Rows(0)("AC_AccountFloat_ID"), -1))
            End If

            Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim AC_DocD_ID As Long = 0
            Dim SortInDocH As Integer = 0

            Dim AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_Draft_1
            Dim RowGUID As String = ""
            Dim Description As String = ""

            ' The description carries the draft's serial rather than a document number.
            Description &= "حواله واریزی به حساب بانکی به شماره " & Serial & " "

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    'Write to AC_DocD
                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Bank row first; for example, Tot = 800 gives (800, 0) with no floating
                    ' account.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Banks, -1, -1, -1, Enums.GN_Fix_Systems.DOING, Tot, 0, AC_DocD_ID, AC_Fix_AutoDoc, TR_Draft_ID_, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If

                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' The receivable row passes AC_AccountFloat_ID as the third argument, where
                    ' every other insert in this class passes -1.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_ReceivableFromCustomers, AC_AccountFloat_ID, -1, -1, Enums.GN_Fix_Systems.DOING, 0, Tot, AC_DocD_ID, AC_Fix_AutoDoc, TR_Draft_ID_, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If
                Case AutoDocMode.UPDATE
            End Select

            Res = True
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_Draft_1"
        End Try
TheErr:
        Return Res
    End Function

    ''' <summary>
    ''' Posts a bank transaction whose counter-account comes from its transaction type. The bank
    ''' account takes the amount in the first slot and the account mapped to
    ''' TR_BankTransactionType_ID takes it in the second. There is no receipt/payment mode; the rows
    ''' link to TR_BankTransaction_2_ID_ and are classed as TR_BankTransaction_2_1.
    ''' </summary>
    Public Function TR_BankTransaction_2_1(ByVal TR_BankTransaction_2_ID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim Res As Boolean = False
        Try
            Dim Tot As Decimal = 0
            Dim GN_BankAccount_ID As Long = -1
            Dim TR_BankTransactionType_ID As Long = -1
            Dim DocNo As Long = 0

            'Selecting Treasury_BankTransaction_2 header Info
            Dim Treasury_BankTransaction As New Treasury.TR_BankTransaction_2()
            ' Unlike TR_BankTransaction_2, this method reads through
            ' Treasury.TR_BankTransaction_2.
            Dim dt As DataTable = Treasury_BankTransaction.Select_By_RowID(TR_BankTransaction_2_ID_)
            If dt.Rows.Count > 0 Then
                GN_BankAccount_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankAccount_ID"), -1))
                ' The type ID decides which ledger account balances the bank row.
                TR_BankTransactionType_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_BankTransactionType_ID"), -1))
                DocNo = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("DocNo"), -1))

                Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), -1)
            Else
                Err_.ErrDesc = "برگه واریز به بانک یافت نشد"
                GoTo TheErr
            End If

            'Checking Main Accounts for Every Recycled Tables
            Dim ACATFOP As New AC_AccountTree_ForOtherParts()

            ' The type mapping is checked before the bank mapping, so it is the one reported when
            ' both are missing.
            Dim AC_AccountTree_ID_TR_BankTransactionType As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.TR_BankTransactionType, TR_BankTransactionType_ID)
            If AC_AccountTree_ID_TR_BankTransactionType = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به نوع واریز یافت نشد"
                GoTo TheErr
            End If
            Dim AC_AccountTree_ID_Banks As Long = ACATFOP.Get_AC_AccountTree_ID(Enums.GN_Fix_AccountPartType.Banks, GN_BankAccount_ID)
            If AC_AccountTree_ID_Banks = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                GoTo TheErr
            End If

            ' The kind is fixed here because no receipt/payment header can override it.
            Dim AC_Fix_AutoDoc As Enums.AC_Fix_AutoDoc = Enums.AC_Fix_AutoDoc.TR_BankTransaction_2_1

            Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim AC_DocD_ID As Long = 0
            Dim SortInDocH As Integer = 0

            Dim RowGUID As String = ""
            Dim Description As String = ""

            Description &= "واریز به بانک به شماره برگه " & DocNo.ToString & " "

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    'Write to AC_DocD
                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Bank row first; for example, Tot = 1200 gives (1200, 0) here and (0, 1200)
                    ' on the type's account.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Banks, -1, -1, -1, Enums.GN_Fix_Systems.DOING, Tot, 0, AC_DocD_ID, AC_Fix_AutoDoc, TR_BankTransaction_2_ID_, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If

                    RowGUID = General.Functions.Get_UniqueIdentifier.ToString
                    AC_DocD_ID = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                    SortInDocH += 1
                    ' Type account row in the second slot; a failure here leaves the bank row
                    ' already written and returns False.
                    If Not AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_TR_BankTransactionType, -1, -1, -1, Enums.GN_Fix_Systems.DOING, 0, Tot, AC_DocD_ID, AC_Fix_AutoDoc, TR_BankTransaction_2_ID_, SortInDocH, Description, RowGUID, True) Then
                        GoTo TheErr
                    End If
                Case AutoDocMode.UPDATE
            End Select

            Res = True
        Catch ex As Exception
            ' Exceptions are recorded on Err_ under this routine's name, and the method returns
            ' False.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.TR_BankTransaction_2_1"
        End Try
TheErr:
        Return Res
    End Function

#End Region

End Class
End Namespace
