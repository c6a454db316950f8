' Builds automatic accounting document lines for four banking events: a withdrawal from a bank
' account, an account-to-account transfer, a loan installment paid into a coffer, and a loan
' installment received through a POS device. Each method loads its source record by ID, resolves
' account-tree headings and floating detail accounts through lookup classes, and stops with False
' and an error text in PublicVariables.Err_ at the first lookup that returns -1. In INSERT mode
' with a positive amount it writes two AC_DocD rows under the given AC_DocH_ID_, holding the same
' amount in opposite amount positions. All writes go through an AC_DocD built on the class-level
' Transaction_ and Connection_ shared across the partial class.
Imports ERP_Common.NotificationsWithReports
Imports ERP_Common
Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.Accounting
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.Project
Imports ERP_DatabaseLayer.Treasury
Imports ERP_DatabaseLayer.HR
Imports ERP_DatabaseLayer.Salary
Imports ERP_DatabaseLayer.Banking
Namespace Accounting
Partial Public Class AC_AutoDoc

    ''' <summary>
    ''' Posts the two document lines for one bank-account transaction read by
    ''' BN_AccountTransaction_ID_. One line carries the bank account's heading and floating account.
    ''' The other carries a heading chosen by a fixed heading and a system value. Returns True when
    ''' every lookup succeeds and no insert fails, which includes the case where the amount is not
    ''' positive and nothing is written.
    ''' </summary>
    Public Function BN_AccountTransaction_10( _
        ByVal BN_AccountTransaction_ID_ As Int64, _
        ByVal AC_DocH_ID_ As Int64, _
        ByVal AutoDocMode_ As AutoDocMode) As Boolean
        ' Stays False unless control reaches the end of the Try block; every early Exit Try and
        ' the Catch leave it False.
        Dim Res_ As Boolean = False
        Try
            Dim Doc_ As Enums.AC_Fix_AutoDoc
            Dim BN_Account_ID_ As Int64 = -1
            Dim BN_Account_Caption_ As String = ""
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim FDate_ As String
            Dim OutPrice_ As Decimal
            OutPrice_ = 0
            Dim DocSerial_ As String = ""
            Dim TR_Coffer_ID_ As Int64
            Dim TR_BankAccount_ID_ As Int64
            Dim PayToBankAccountOrCoffer_ As Integer
            Dim PayToWage1Type_ As Integer
            Dim PayToWage2Type_ As Integer
            Dim PayToBank_ As String
            Dim PayToBranch_ As String
            Dim PayToAccountNo_ As String
            Dim PayToPersonName_ As String
            Dim PayToNo_ As String
            Dim PayToWage1_ As Decimal
            Dim PayToWage2_ As Decimal
            Dim BN_AccountDB As New BN_AccountTransaction()
            ' Only row 0 of the result is read. The account number and account type are fetched by
            ' transaction ID through BN_AccountTransaction, not taken from the row itself.
            Dim BN_AccountDT As DataTable = BN_AccountDB.Select_By_RowID(BN_AccountTransaction_ID_)
            If BN_AccountDT.Rows.Count > 0 Then
                ' -1 is the fallback passed to Validating for ID columns; these values are used as
                ' read by the lookups below, with no separate check here.
                BN_Account_ID_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("BN_Account_ID"), -1)
                BN_Account_Caption_ = BN_AccountDB.Get_AccountNo(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_ID_ = BN_AccountDB.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_Caption_ = BN_AccountDB.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                FDate_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("FDate"), "")
                ' OutPrice_ decides below whether any line is written; its fallback of 0 means a
                ' missing amount writes nothing.
                OutPrice_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("OutPrice"), 0)
                DocSerial_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("DocSerial"), "")
                TR_Coffer_ID_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("TR_Coffer_ID"), -1)
                TR_BankAccount_ID_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("TR_BankAccount_ID"), -1)
                PayToBankAccountOrCoffer_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("PayToBankAccountOrCoffer"), -1)
                PayToWage1Type_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("PayToWage1Type"), -1)
                PayToWage2Type_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("PayToWage2Type"), -1)
                PayToBank_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("PayToBank"), "")
                PayToBranch_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("PayToBranch"), "")
                PayToAccountNo_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("PayToAccountNo"), "")
                PayToPersonName_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("PayToPersonName"), "")
                PayToNo_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("PayToNo"), "")
                PayToWage1_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("PayToWage1"), 0)
                PayToWage2_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("PayToWage2"), 0)
            Else
                ' A missing transaction row sets only ErrDesc, leaving ErrNumber and ErrRutine as
                ' they were, and the method returns False.
                PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_DB As New AC_AccountTree_ForOtherParts()
            Dim AC_AccountTree_ID_1 As Int64 = -1
            ' The first heading is looked up from a fixed heading plus the account's type ID; -1
            ' means that pair has no heading, and posting stops before any insert.
            AC_AccountTree_ID_1 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.سپرده_بانکی__بلند_مدت, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ID_2 As Int64 = -1
            ' This heading does not depend on the transaction. It is keyed by a fixed heading and
            ' a GN_Fix_Systems member, so every transaction handled here credits the same heading.
            AC_AccountTree_ID_2 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.درآمد_اشتراک_آبونمان, Enums.GN_Fix_Systems.پیامک)
            If AC_AccountTree_ID_2 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به درآمد آبونمان پیامک یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_1 As Int64 = -1
            Dim BN_Account_DB As New BN_Account
            ' The floating detail account comes from the bank account, not the transaction, and is
            ' attached only to the first line.
            AC_AccountFloat_ID_1 = BN_Account_DB.Get_AC_AccountFloat_ID(BN_Account_ID_)
            If AC_AccountFloat_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                Exit Try
            End If

            ' The line writer is built on the class-level Transaction_ and Connection_, so both
            ' inserts go through the same transaction object the class holds.
            Dim AC_DocD_DB As New AC_DocD(Transaction_, Connection_)

            ' SortInDocH_ is fetched again from AC_DocD before each insert rather than incremented
            ' locally, so each line asks for a fresh position after the previous one is in place.
            Dim SortInDocH_ As Int64
            SortInDocH_ = 0

            ' The counter starts at 0 and is raised before each insert, so the first line receives
            ' 1 and the second receives 2.
            Dim InDocH_GN_Department_ID_ As Integer
            InDocH_GN_Department_ID_ = 0

            ' This value is replaced with a new unique identifier string before each insert, so
            ' the two lines never share it.
            Dim InDocH_ExtraData_ As String = ""

            Dim InDocH_Comments_ As String = ""
            ' The same comment text is stored on both lines. It combines the account type caption,
            ' the account number and the transaction's document serial.
            InDocH_Comments_ &= "برداشت از حساب " & BN_Fix_AccountType1_Caption_ & " " & BN_Account_Caption_ & " "
            InDocH_Comments_ &= "به شماره سند " & DocSerial_ & " "
            InDocH_Comments_ &= "بابت آبونمان دورۀ پیامک "

            ' Doc_ and ExtraCode_1_ tag both lines with the document kind and the source
            ' transaction ID, linking them back to BN_AccountTransaction_ID_.
            Doc_ = Enums.AC_Fix_AutoDoc.پیام_1_حساب_بانک__برداشت_اشتراک_آبونمان

            Dim ExtraCode_1_ As Int64 = BN_AccountTransaction_ID_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' For example, OutPrice_ = 250000 gives a first line with heading 1, the bank
                    ' float, amounts (250000, 0) and counter 1. The second line gets heading 2,
                    ' float -1, amounts (0, 250000) and counter 2. An OutPrice_ of 0 or less skips
                    ' both lines and still returns True.
                    If OutPrice_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1

                        ' A False from Insert_ ends the method with False, and the second line is
                        ' not attempted.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, CType(AC_AccountFloat_ID_1, Object), -1, -1, Enums.GN_Fix_Systems.بانکذاری, OutPrice_, 0, SortInDocH_, CType(Doc_, Object), CType(ExtraCode_1_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If

                    ' This uses the same amount condition as the block above, so whenever the
                    ' first line is written this one is attempted too.
                    If OutPrice_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        ' Heading 2 goes in with -1 in the float position and the amount in the
                        ' opposite slot, mirroring the first line.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, Enums.GN_Fix_Systems.بانکذاری, 0, OutPrice_, SortInDocH_, CType(Doc_, Object), CType(ExtraCode_1_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If
                Case AutoDocMode.UPDATE

                Case Else

            End Select
            ' Control reaches this point only after every lookup has succeeded and, in INSERT mode
            ' with a positive amount, both inserts have returned True.
            Res_ = True

        Catch ex As Exception
            ' Any exception overwrites Err_ with the VB Err description and number and names this
            ' routine. The method then returns False.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_10"
            End With
        End Try

        Return Res_
    End Function

    ''' <summary>
    ''' Posts a transfer between two bank accounts named on one transaction row. Both lines use the
    ''' same fixed heading, each paired with its own account's type ID, and each line carries that
    ''' account's floating detail account.
    ''' </summary>
    Public Function BN_AccountTransaction_11( _
            ByVal BN_AccountTransaction_ID_ As Int64, _
            ByVal AC_DocH_ID_ As Int64, _
            ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim Res_ As Boolean = False
        Try
            Dim Doc_ As Enums.AC_Fix_AutoDoc
            Dim BN_Account_ID_ As Int64 = -1
            ' Destination fields start at -1 or empty and are filled only when the transaction row
            ' exists.
            Dim BN_Account_ID_Destination_ As Int64 = -1
            Dim BN_Account_Caption_ As String = ""
            Dim BN_Account_Caption_Destination_ As String = ""
            Dim BN_Fix_AccountType1_ID_ As Integer = -1
            Dim BN_Fix_AccountType1_ID_Destination_ As Integer = -1
            Dim BN_Fix_AccountType1_Caption_ As String = ""
            Dim BN_Fix_AccountType1_Caption_Destination_ As String = ""
            Dim FDate_ As String = ""
            Dim OutPrice_ As Decimal
            OutPrice_ = 0
            Dim DocSerial_ As String = ""
            Dim TR_Coffer_ID_ As Int64

            Dim BN_Account_DB As New BN_Account
            Dim BN_AccountDB As New BN_AccountTransaction()
            Dim BN_AccountDT As DataTable = BN_AccountDB.Select_By_RowID(BN_AccountTransaction_ID_)
            If BN_AccountDT.Rows.Count > 0 Then
                BN_Account_ID_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("BN_Account_ID"), -1)
                ' The destination account ID is read straight from the row. Its number, type and
                ' type caption are then looked up through BN_Account by account ID, while the
                ' source side is looked up through BN_AccountTransaction by transaction ID.
                BN_Account_ID_Destination_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("BN_Account_ID_Destination"), -1)
                BN_Account_Caption_ = BN_AccountDB.Get_AccountNo(BN_AccountTransaction_ID_)
                BN_Account_Caption_Destination_ = BN_Account_DB.Get_AccountNo(BN_Account_ID_Destination_)
                BN_Fix_AccountType1_ID_ = BN_AccountDB.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_ID_Destination_ = BN_Account_DB.Get_BN_Fix_AccountType1_ID(BN_Account_ID_Destination_)
                BN_Fix_AccountType1_Caption_ = BN_AccountDB.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
                BN_Fix_AccountType1_Caption_Destination_ = BN_Account_DB.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_Destination_)
                FDate_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("FDate"), "")
                OutPrice_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("OutPrice"), 0)
                DocSerial_ = Validating.GetStringValue(BN_AccountDT.Rows(0).Item("DocSerial"), "")
                TR_Coffer_ID_ = Validating.GetNumericValue(BN_AccountDT.Rows(0).Item("TR_Coffer_ID"), -1)
            Else
                PublicVariables.Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_DB As New AC_AccountTree_ForOtherParts()
            Dim AC_AccountTree_ID_1 As Int64 = -1
            ' Source and destination headings share one fixed heading and differ only by type ID.
            ' If both accounts have the same type, both lines point at the same heading.
            AC_AccountTree_ID_1 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.سپرده_بانکی__بلند_مدت, BN_Fix_AccountType1_ID_)
            If AC_AccountTree_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ID_2 As Int64 = -1
            AC_AccountTree_ID_2 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.سپرده_بانکی__بلند_مدت, BN_Fix_AccountType1_ID_Destination_)
            ' This failure uses the same message as the source heading check, so ErrDesc alone
            ' does not show which side was missing.
            If AC_AccountTree_ID_2 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_1 As Int64 = -1
            AC_AccountFloat_ID_1 = BN_Account_DB.Get_AC_AccountFloat_ID(BN_Account_ID_)
            If AC_AccountFloat_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_2 As Int64 = -1
            ' The destination float is checked separately from the source float but reports the
            ' same text. Either one being -1 stops posting before any line is written.
            AC_AccountFloat_ID_2 = BN_Account_DB.Get_AC_AccountFloat_ID(BN_Account_ID_Destination_)
            If AC_AccountFloat_ID_2 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
                Exit Try
            End If

            ' The same class-level Transaction_ and Connection_ are used here as in the other
            ' methods.
            Dim AC_DocD_DB As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Int64
            SortInDocH_ = 0

            Dim InDocH_GN_Department_ID_ As Integer
            InDocH_GN_Department_ID_ = 0

            Dim InDocH_ExtraData_ As String = ""

            Dim InDocH_Comments_ As String = ""
            ' One comment string names both accounts, giving each one's type caption and number,
            ' adds the document serial, and is stored on both lines.
            InDocH_Comments_ &= "برداشت از حساب، انتقال حساب به حساب، از " & BN_Fix_AccountType1_Caption_ & " " & BN_Account_Caption_ & " به " & BN_Fix_AccountType1_Caption_Destination_ & " " & BN_Account_Caption_Destination_ & " به شماره سند " & DocSerial_

            Doc_ = Enums.AC_Fix_AutoDoc.پیام_1_حساب_بانک__برداشت_حساب_به_حساب

            Dim ExtraCode_1_ As Int64 = BN_AccountTransaction_ID_

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' For example, OutPrice_ = 1000 writes (source heading, source float, 1000, 0)
                    ' and then (destination heading, destination float, 0, 1000). An amount of
                    ' zero or below writes nothing and returns True.
                    If OutPrice_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, CType(AC_AccountFloat_ID_1, Object), -1, -1, Enums.GN_Fix_Systems.بانکذاری, OutPrice_, 0, SortInDocH_, CType(Doc_, Object), CType(ExtraCode_1_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If
                    End If

                    If OutPrice_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        ' Unlike the withdrawal in BN_AccountTransaction_10, this second line
                        ' carries the destination account's float instead of -1.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, CType(AC_AccountFloat_ID_2, Object), -1, -1, Enums.GN_Fix_Systems.بانکذاری, 0, OutPrice_, SortInDocH_, CType(Doc_, Object), CType(ExtraCode_1_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If
                    End If
                Case AutoDocMode.UPDATE

                Case Else

            End Select
            ' Control reaches this point only when all four lookups succeeded and no insert
            ' returned False.
            Res_ = True

        Catch ex As Exception
            ' Any exception records the error under this routine's name and leaves the result
            ' False.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_11"
            End With
        End Try

        Return Res_
    End Function

    ''' <summary>
    ''' Posts one loan installment paid into a coffer. It reads the installment, then its loan, then
    ''' the loan's bank account for the comment text. It writes a coffer line followed by a loan
    ''' line.
    ''' </summary>
    Public Function BN_LoanPayment_1( _
        ByVal BN_LoanPayment_ID_ As Int64, _
        ByVal AC_DocH_ID_ As Int64, _
        ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim Res_ As Boolean = False
        Try
            Dim Doc_ As Enums.AC_Fix_AutoDoc
            Dim BN_Fix_LoanType_ID_ As Integer = -1
            Dim LoanPaymentTot_ As Decimal = 0
            Dim TR_Coffer_ID_ As Int64 = -1
            Dim LoanNo_ As Int64 = -1
            Dim BN_Loan_ID_ As Int64 = -1
            Dim BN_Account_ID_ As Int64 = -1
            Dim BN_Account_Caption_ As String = ""
            Dim BN_Fix_AccountType1_Caption_ As String = ""

            Dim BN_LoanPayment_DB As New BN_LoanPayment()
            ' The installment row supplies the amount, the coffer ID and the loan ID. Its date and
            ' serial are read into variables local to this block.
            Dim BN_LoanPaymentDT As DataTable = BN_LoanPayment_DB.Select_By_RowID(BN_LoanPayment_ID_)
            If BN_LoanPaymentDT.Rows.Count > 0 Then
                Dim FDate_ As String = Validating.GetStringValue(BN_LoanPaymentDT.Rows(0).Item("LoanPaymentFDate"), "")
                LoanPaymentTot_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("LoanPaymentTot"), 0)
                TR_Coffer_ID_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("TR_Coffer_ID"), -1)
                Dim DocSerial_ As String = Validating.GetStringValue(BN_LoanPaymentDT.Rows(0).Item("DocSerial"), "")
                BN_Loan_ID_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("BN_Loan_ID"), -1)
            Else
                ' A missing installment stops posting before the loan is looked up.
                PublicVariables.Err_.ErrDesc = "قسط در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim BN_Loan_DB As New BN_Loan
            Dim BN_Account_DB As New BN_Account
            ' The loan row supplies the loan type used for heading 1 and the loan number used in
            ' the comment text. The account number and type caption come through BN_Account, using
            ' the account ID found from the loan.
            Dim BN_LoanDT As DataTable = BN_Loan_DB.Select_By_RowID(BN_Loan_ID_)
            If BN_LoanDT.Rows.Count > 0 Then
                BN_Fix_LoanType_ID_ = Validating.GetNumericValue(BN_LoanDT.Rows(0).Item("BN_Fix_LoanType_ID"), -1)
                Dim LoanType_ As String = BN_Loan_DB.Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                LoanNo_ = Validating.GetNumericValue(BN_LoanDT.Rows(0).Item("LoanNo"), -1)
                BN_Account_ID_ = BN_Loan_DB.Get_BN_Account_ID(BN_Loan_ID_)
                BN_Account_Caption_ = BN_Account_DB.Get_AccountNo(BN_Account_ID_)
                Dim BN_Fix_AccountType1_ID_ As Integer = BN_Account_DB.Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                BN_Fix_AccountType1_Caption_ = BN_Account_DB.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_)
            Else
                PublicVariables.Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_DB As New AC_AccountTree_ForOtherParts()
            Dim AC_AccountTree_ID_1 As Int64 = -1
            ' Heading 1 pairs a fixed loan heading with the loan type ID; -1 means that loan type
            ' has no heading.
            AC_AccountTree_ID_1 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.وام_بانکی_بلند_مدت, BN_Fix_LoanType_ID_)
            If AC_AccountTree_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ID_2 As Int64 = -1
            ' Heading 2 pairs a fixed heading with the coffer ID from the installment, so this
            ' line's heading depends on which coffer took the payment.
            AC_AccountTree_ID_2 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.صندوق, TR_Coffer_ID_)
            If AC_AccountTree_ID_2 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_1 As Int64 = -1
            ' The float comes from the loan, not the bank account, and is attached only to the
            ' loan line.
            AC_AccountFloat_ID_1 = BN_Loan_DB.Get_AC_AccountFloat_ID(BN_Loan_ID_)
            If AC_AccountFloat_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                Exit Try
            End If

            ' The line writer shares the class-level Transaction_ and Connection_ with the other
            ' methods.
            Dim AC_DocD_DB As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Int64
            SortInDocH_ = 0

            Dim InDocH_GN_Department_ID_ As Integer
            InDocH_GN_Department_ID_ = 0

            Dim InDocH_ExtraData_ As String = ""

            Dim InDocH_Comments_ As String = ""
            InDocH_Comments_ &= "دریافت نقدی قسط "

            ' LoanNo_ is converted with CType, so a loan number read as the -1 fallback would
            ' appear as -1 in the text.
            InDocH_Comments_ &= " مربوط به وام شماره " & CType(LoanNo_, String) & " " & "حساب" & " " & BN_Fix_AccountType1_Caption_ & " " & BN_Account_Caption_

            Doc_ = Enums.AC_Fix_AutoDoc.پیام_1_بانک__پرداخت_قسط

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' The line order differs from the account-transaction methods. The coffer line
                    ' comes first with the amount in the first slot, then the loan line with its
                    ' float and the amount in the second slot. For example, LoanPaymentTot_ =
                    ' 3000000 gives (coffer heading, float -1, 3000000, 0), then (loan heading,
                    ' loan float, 0, 3000000).
                    If LoanPaymentTot_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        ' BN_LoanPayment_ID_ goes directly into the extra-code position, tying
                        ' both lines to the installment.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, Enums.GN_Fix_Systems.بانکذاری, LoanPaymentTot_, 0, SortInDocH_, CType(Doc_, Object), CType(BN_LoanPayment_ID_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If

                    If LoanPaymentTot_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        ' The loan line is attempted only after the coffer line's insert returned
                        ' True.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, CType(AC_AccountFloat_ID_1, Object), -1, -1, Enums.GN_Fix_Systems.بانکذاری, 0, LoanPaymentTot_, SortInDocH_, CType(Doc_, Object), CType(BN_LoanPayment_ID_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If
                Case AutoDocMode.UPDATE

                Case Else

            End Select
            ' Control reaches this point only after all three lookups succeeded and no insert
            ' returned False.
            Res_ = True

        Catch ex As Exception
            ' Any exception records the error under this routine's name and leaves the result
            ' False.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_LoanPayment_1"
            End With
        End Try

        Return Res_
    End Function

    ''' <summary>
    ''' Follows the same flow as BN_LoanPayment_1, but the receiving side is the bank account behind
    ''' the POS device recorded on the installment rather than a coffer.
    ''' </summary>
    Public Function BN_LoanPayment_2( _
        ByVal BN_LoanPayment_ID_ As Int64, _
        ByVal AC_DocH_ID_ As Int64, _
        ByVal AutoDocMode_ As AutoDocMode) As Boolean
        Dim Res_ As Boolean = False
        Try
            Dim Doc_ As Enums.AC_Fix_AutoDoc
            Dim BN_Fix_LoanType_ID_ As Integer = -1
            Dim LoanPaymentTot_ As Decimal = 0
            Dim TR_BankAccountPOS_ID_ As Int64 = -1
            Dim TR_BankAccount_ID_ As Int64 = -1
            Dim LoanNo_ As Int64 = -1
            Dim BN_Loan_ID_ As Int64 = -1
            Dim BN_Account_ID_ As Int64 = -1
            Dim BN_Account_Caption_ As String = ""
            Dim BN_Fix_AccountType1_Caption_ As String = ""

            Dim BN_LoanPayment_DB As New BN_LoanPayment()
            Dim BN_LoanPaymentDT As DataTable = BN_LoanPayment_DB.Select_By_RowID(BN_LoanPayment_ID_)
            If BN_LoanPaymentDT.Rows.Count > 0 Then
                Dim FDate_ As String = Validating.GetStringValue(BN_LoanPaymentDT.Rows(0).Item("LoanPaymentFDate"), "")
                LoanPaymentTot_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("LoanPaymentTot"), 0)
                ' The POS device ID is read here in place of a coffer ID, with -1 as its fallback.
                TR_BankAccountPOS_ID_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("TR_BankAccountPOS_ID"), -1)
                Dim DocSerial_ As String = Validating.GetStringValue(BN_LoanPaymentDT.Rows(0).Item("DocSerial"), "")
                BN_Loan_ID_ = Validating.GetNumericValue(BN_LoanPaymentDT.Rows(0).Item("BN_Loan_ID"), -1)
            Else
                PublicVariables.Err_.ErrDesc = "قسط در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim BN_Loan_DB As New BN_Loan
            Dim BN_Account_DB As New BN_Account
            Dim BN_LoanDT As DataTable = BN_Loan_DB.Select_By_RowID(BN_Loan_ID_)
            If BN_LoanDT.Rows.Count > 0 Then
                BN_Fix_LoanType_ID_ = Validating.GetNumericValue(BN_LoanDT.Rows(0).Item("BN_Fix_LoanType_ID"), -1)
                Dim LoanType_ As String = BN_Loan_DB.Get_BN_Fix_LoanType_Caption(BN_Loan_ID_)
                LoanNo_ = Validating.GetNumericValue(BN_LoanDT.Rows(0).Item("LoanNo"), -1)
                BN_Account_ID_ = BN_Loan_DB.Get_BN_Account_ID(BN_Loan_ID_)
                BN_Account_Caption_ = BN_Account_DB.Get_AccountNo(BN_Account_ID_)
                Dim BN_Fix_AccountType1_ID_ As Integer = BN_Account_DB.Get_BN_Fix_AccountType1_ID(BN_Account_ID_)
                BN_Fix_AccountType1_Caption_ = BN_Account_DB.Get_BN_Fix_AccountType1_Caption(BN_Account_ID_)
            Else
                PublicVariables.Err_.ErrDesc = "وام در پایگاه داده یافت نشد"
                Exit Try
            End If

            Dim TR_BankAccountPOS_DB As New TR_BankAccountPOS
            ' The POS device is resolved to its bank account. This value is not checked for -1
            ' directly; it is only checked through the heading lookup that uses it.
            TR_BankAccount_ID_ = TR_BankAccountPOS_DB.Get_TR_BankAccount_ID(TR_BankAccountPOS_ID_)

            Dim AC_AccountTree_DB As New AC_AccountTree_ForOtherParts()
            Dim AC_AccountTree_ID_1 As Int64 = -1
            AC_AccountTree_ID_1 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.وام_بانکی_بلند_مدت, BN_Fix_LoanType_ID_)
            If AC_AccountTree_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به نوع وام یافت نشد"
                Exit Try
            End If

            Dim AC_AccountTree_ID_2 As Int64 = -1
            ' Heading 2 pairs a fixed heading with the bank account ID found from the POS device.
            AC_AccountTree_ID_2 = AC_AccountTree_DB.Get_AC_AccountTree_ID(Fix_AC_AccountTree.موجودی_حساب_بانکی, TR_BankAccount_ID_)
            If AC_AccountTree_ID_2 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل مربوط به موجودی حساب بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_AccountFloat_ID_1 As Int64 = -1
            ' The float comes from the loan and goes only on the loan line, as in
            ' BN_LoanPayment_1.
            AC_AccountFloat_ID_1 = BN_Loan_DB.Get_AC_AccountFloat_ID(BN_Loan_ID_)
            If AC_AccountFloat_ID_1 = -1 Then
                PublicVariables.Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به وام بانکی یافت نشد"
                Exit Try
            End If

            Dim AC_DocD_DB As New AC_DocD(Transaction_, Connection_)

            Dim SortInDocH_ As Int64
            SortInDocH_ = 0

            Dim InDocH_GN_Department_ID_ As Integer
            InDocH_GN_Department_ID_ = 0

            Dim InDocH_ExtraData_ As String = ""

            Dim InDocH_Comments_ As String = ""
            ' The comment text differs from BN_LoanPayment_1 only in its opening words; the loan
            ' number, account type caption and account number follow in the same pattern.
            InDocH_Comments_ &= "دریافت قسط با پوز بانکی "

            InDocH_Comments_ &= " مربوط به وام شماره " & CType(LoanNo_, String) & " " & "حساب" & " " & BN_Fix_AccountType1_Caption_ & " " & BN_Account_Caption_

            Doc_ = Enums.AC_Fix_AutoDoc.پیام_2_بانک__دریافت_قسط_با_پوز

            Select Case AutoDocMode_
                Case AutoDocMode.INSERT
                    ' For example, LoanPaymentTot_ = 1200000 writes (bank account heading, float
                    ' -1, 1200000, 0) and then (loan heading, loan float, 0, 1200000). A total of
                    ' zero or below writes nothing and returns True.
                    If LoanPaymentTot_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, Enums.GN_Fix_Systems.بانکذاری, LoanPaymentTot_, 0, SortInDocH_, CType(Doc_, Object), CType(BN_LoanPayment_ID_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If

                    If LoanPaymentTot_ > 0 Then
                        InDocH_ExtraData_ = General.Functions.Get_UniqueIdentifier.ToString
                        SortInDocH_ = AC_DocD_DB.Get_New_SortInDocH(AC_DocH_ID_)
                        InDocH_GN_Department_ID_ += 1
                        ' The loan line is attempted only after the bank account line's insert
                        ' returned True.
                        If Not AC_DocD_DB.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, CType(AC_AccountFloat_ID_1, Object), -1, -1, Enums.GN_Fix_Systems.بانکذاری, 0, LoanPaymentTot_, SortInDocH_, CType(Doc_, Object), CType(BN_LoanPayment_ID_, Object), CType(InDocH_GN_Department_ID_, Object), InDocH_Comments_, InDocH_ExtraData_, True) Then
                            Exit Try
                        End If

                    End If
                Case AutoDocMode.UPDATE

                Case Else

            End Select
            ' Control reaches this point only after all three lookups succeeded and no insert
            ' returned False.
            Res_ = True

        Catch ex As Exception
            ' Any exception records the error under this routine's name and leaves the result
            ' False.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_LoanPayment_2"
            End With
        End Try

        Return Res_
    End Function

End Class
End Namespace
