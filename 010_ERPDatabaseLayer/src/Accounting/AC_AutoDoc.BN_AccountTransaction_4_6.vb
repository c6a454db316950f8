' Three functions add automatic accounting rows to an existing document header, each for one kind
' of bank or cheque event. Each reads its source record (a bank-account transaction or a
' received-cheque header) and resolves two account-tree heads through
' AC_AccountTree_ForOtherParts. It also resolves the bank account's floating detail account, and
' only then inserts two mirrored AC_DocD rows. All writes go through AC_DocD built on the class's
' shared Transaction_ and Connection_, so committing or rolling back belongs to the caller.
' Failures return False, and lookup and exception failures also fill the shared Err_ object.
Imports ERP_Common.PublicVariables

Namespace Accounting

  Partial Public Class AC_AutoDoc

#Region "Fields"
#End Region

#Region "Functions"

    ''' <summary>
    ''' Adds rows for a bank transaction whose counterpart head comes from the transaction's
    ''' TR_Coffer_ID with key 5. The bank-side head comes from the account type with key 32. Returns
    ''' True on success, including when OutPrice is zero or negative and nothing is written.
    ''' </summary>
    Public Function BN_AccountTransaction_4(ByVal BN_AccountTransaction_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
      Dim ret As Boolean = False
      Try
        Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc

        '-------------------------------------
        Dim BN_Account_ID As Int64 = -1, BN_Account_No As String = "", BN_Fix_AccountType1_ID As Int32 = -1, BN_Fix_AccountType1_Caption As String = "", FDate1 As String = "", OutPrice As Decimal = 0, DocSerial As String = ""
        Dim TR_Coffer_ID As Int64 = -1

        Dim BN_AccountTransaction As New Banking.BN_AccountTransaction
        ' The transaction row supplies account, amount, serial and coffer, with -1, 0 or an empty
        ' string passed as defaults to the validation helpers. Account number, type and caption
        ' come from separate calls keyed by the same transaction ID rather than from this row.
        Dim dt As DataTable = BN_AccountTransaction.Select_By_RowID(BN_AccountTransaction_ID_)
        If dt.Rows.Count > 0 Then
          BN_Account_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1)
          BN_Account_No = BN_AccountTransaction.Get_AccountNo(BN_AccountTransaction_ID_)
          BN_Fix_AccountType1_ID = BN_AccountTransaction.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_)
          BN_Fix_AccountType1_Caption = BN_AccountTransaction.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
          FDate1 = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("FDate"), "")
          OutPrice = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("OutPrice"), 0)
          DocSerial = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("DocSerial"), "")
          TR_Coffer_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID"), -1)
        Else
          ' An absent transaction stops the method before any lookup. Only ErrDesc is set, so
          ' ErrNumber and ErrRutine keep whatever values they already had.
          Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
          Return ret
        End If

        Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
        ' Each head lookup is checked against -1 before any row is written, so a missing mapping
        ' leaves the document untouched. The first argument 32 is the same in all three functions
        ' for the bank-side head, while the counterpart head uses a different key in each function
        ' (5, 2, 6).
        Dim AC_AccountTree_ID_1 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID)
        If AC_AccountTree_ID_1 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
          Return ret
        End If
        Dim AC_AccountTree_ID_2 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(5, TR_Coffer_ID)
        If AC_AccountTree_ID_2 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به موجودی صندوق یافت نشد"
          Return ret
        End If

        Dim AC_AccountFloat_ID As Int64 = -1
        Dim BN_Account As New Banking.BN_Account
        ' The floating detail account is attached only to the bank-side row; the counterpart row
        ' passes -1 in that position.
        AC_AccountFloat_ID = BN_Account.Get_AC_AccountFloat_ID(BN_Account_ID)
        If AC_AccountFloat_ID = -1 Then
          Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
          Return ret
        End If
        '-------------------------------------

        Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
        Dim Acc_No As String = "", SortInDocH As Int64 = 0, RowIndex As Int32 = 0, GUID_TempCode As String = "", Dsc As String = "", Dsc1 As String = "", Dsc2 As String = ""
        Dsc = "" : Dsc1 = "" : Dsc2 = ""
        ' Both rows store this same description, built from the type caption, account number and
        ' DocSerial; empty values simply leave gaps in the text.
        Dsc &= "برداشت نقدی از حساب " & BN_Fix_AccountType1_Caption & " " & BN_Account_No & " به شماره سند " & DocSerial
        AC_Fix_AutoDoc_ = ERP_Common.Enums.AC_Fix_AutoDoc.BN_AccountTransaction_4
        ' RefID1 ties both rows back to the source transaction, and AC_Fix_AutoDoc_ records which
        ' automatic rule produced them.
        Dim RefID1 As Int64 = BN_AccountTransaction_ID_
        Select Case AutoDocMode_
          Case AutoDocMode.INSERT
            ' The two OutPrice checks are identical, so both rows are written or neither is. With
            ' OutPrice 0 no row is inserted, yet the method still returns True.
            If OutPrice > 0 Then
              ' A new identifier is requested for each row rather than reused between the two
              ' rows.
              GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
              ' SortInDocH is fetched again right before each insert instead of being incremented
              ' locally. RowIndex counts 1 then 2 within this call only.
              SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
              RowIndex += 1
              ' Bank-side row: OutPrice goes in the first amount slot and 0 in the second, and the
              ' counterpart row below swaps them. For example, OutPrice 1500 gives 1500/0 here and
              ' 0/1500 next. On a failed insert the function exits returning False without setting
              ' Err_ here.
              If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, AC_AccountFloat_ID, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, OutPrice, 0, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
            End If
            If OutPrice > 0 Then
              GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
              SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
              RowIndex += 1
              ' If this second insert fails, the first row has already been written into the
              ' shared transaction.
              If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, 0, OutPrice, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
            End If
          Case AutoDocMode.UPDATE
            '------------
        End Select

        ' Reached when every lookup succeeded and no attempted insert failed.
        ret = True
      Catch ex As Exception
        ' Exceptions are caught here and copied from VB's Err object together with the routine
        ' name, so callers see False with details in Err_.
        Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_4"
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Same flow as BN_AccountTransaction_4, but the counterpart head is resolved from the
    ''' cheque-payment detail linked on the transaction. TR_ChequePayD_ID leads to a
    ''' TR_BankAccount_ID, which is looked up with key 2.
    ''' </summary>
    Public Function BN_AccountTransaction_5(ByVal BN_AccountTransaction_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
      Dim ret As Boolean = False
      Try
        Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc

        '-------------------------------------
        Dim BN_Account_ID As Int64 = -1, BN_Account_No As String = "", BN_Fix_AccountType1_ID As Int32 = -1, BN_Fix_AccountType1_Caption As String = "", FDate1 As String = "", OutPrice As Decimal = 0, DocSerial As String = ""
        Dim TR_ChequePayD_ID As Int64 = -1

        Dim BN_AccountTransaction As New Banking.BN_AccountTransaction
        Dim dt As DataTable = BN_AccountTransaction.Select_By_RowID(BN_AccountTransaction_ID_)
        If dt.Rows.Count > 0 Then
          BN_Account_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1)
          BN_Account_No = BN_AccountTransaction.Get_AccountNo(BN_AccountTransaction_ID_)
          BN_Fix_AccountType1_ID = BN_AccountTransaction.Get_BN_Fix_AccountType1_ID(BN_AccountTransaction_ID_)
          BN_Fix_AccountType1_Caption = BN_AccountTransaction.Get_BN_Fix_AccountType1_Caption(BN_AccountTransaction_ID_)
          FDate1 = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("FDate"), "")
          OutPrice = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("OutPrice"), 0)
          DocSerial = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("DocSerial"), "")
          TR_ChequePayD_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_ChequePayD_ID"), -1)
        Else
          Err_.ErrDesc = "تراکنش حساب بانکی در پایگاه داده یافت نشد"
          Return ret
        End If

        Dim TR_ChequePayD As New ERP_DatabaseLayer.Treasury.TR_ChequePayD
        Dim TR_BankAccount_ID As Int64 = -1
        ' This result is not checked itself; only the head lookup that uses it below is checked
        ' against -1.
        TR_BankAccount_ID = TR_ChequePayD.Get_TR_BankAccount_ID(TR_ChequePayD_ID)

        Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
        Dim AC_AccountTree_ID_1 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID)
        If AC_AccountTree_ID_1 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
          Return ret
        End If
        Dim AC_AccountTree_ID_2 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(2, TR_BankAccount_ID)
        If AC_AccountTree_ID_2 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به اسناد پرداختنی حساب بانکی یافت نشد"
          Return ret
        End If

        Dim AC_AccountFloat_ID As Int64 = -1
        Dim BN_Account As New Banking.BN_Account
        AC_AccountFloat_ID = BN_Account.Get_AC_AccountFloat_ID(BN_Account_ID)
        If AC_AccountFloat_ID = -1 Then
          Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
          Return ret
        End If
        '-------------------------------------

        Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
        Dim Acc_No As String = "", SortInDocH As Int64 = 0, RowIndex As Int32 = 0, GUID_TempCode As String = "", Dsc As String = "", Dsc1 As String = "", Dsc2 As String = ""
        Dsc = "" : Dsc1 = "" : Dsc2 = ""
        Dsc &= "برداشت با پرداخت چک، از حساب " & BN_Fix_AccountType1_Caption & " " & BN_Account_No & " به شماره سند " & DocSerial
        AC_Fix_AutoDoc_ = ERP_Common.Enums.AC_Fix_AutoDoc.BN_AccountTransaction_5
        Dim RefID1 As Int64 = BN_AccountTransaction_ID_
        Select Case AutoDocMode_
          Case AutoDocMode.INSERT
            If OutPrice > 0 Then
              GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
              SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
              RowIndex += 1
              ' Row order and amount placement match BN_AccountTransaction_4: bank side with the
              ' floating account first, counterpart second with the amounts swapped.
              If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, AC_AccountFloat_ID, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, OutPrice, 0, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
            End If
            If OutPrice > 0 Then
              GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
              SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
              RowIndex += 1
              If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, 0, OutPrice, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
            End If
          Case AutoDocMode.UPDATE
            '------------
        End Select

        ret = True
      Catch ex As Exception
        Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_5"
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Works from a received-cheque header instead of a bank transaction, so RefID1 is the cheque
    ''' header ID and the amount is its Tot. The row order is reversed relative to the other two
    ''' functions. The counterpart head (key 6, from the header's TR_Coffer_ID) takes the first
    ''' amount slot, and the bank side takes the second.
    ''' </summary>
    Public Function BN_AccountTransaction_6(ByVal TR_ChequeRecH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean
      Dim ret As Boolean = False
      Try
        Dim AC_Fix_AutoDoc_ As ERP_Common.Enums.AC_Fix_AutoDoc

        '-------------------------------------
        Dim BN_Account_ID As Int64 = -1, BN_Account_No As String = "", BN_Fix_AccountType1_ID As Int32 = -1, BN_Fix_AccountType1_Caption As String = "", TR_Coffer_ID As Int64 = -1
        Dim FDate1 As String = "", Tot As Decimal = 0, BankName As String = "", ShobeName As String = "", BankAccountNo As String = "", Serial As String = ""

        Dim TR_ChequeRecH As New Treasury.TR_ChequeRecH
        ' The header row holds the values directly, including cheque serial, bank and branch names
        ' that feed only the description.
        Dim dt As DataTable = TR_ChequeRecH.Select_By_RowID(TR_ChequeRecH_ID_)
        If dt.Rows.Count > 0 Then
          BN_Account_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("BN_Account_ID"), -1)
          FDate1 = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("FDate1"), "")
          Tot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("Tot"), 0)
          BankName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("BankName"), "")
          ShobeName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("ShobeName"), "")
          BankAccountNo = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("BankAccountNo"), "")
          Serial = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("Serial"), "")
          TR_Coffer_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("TR_Coffer_ID"), -1)
        Else
          Err_.ErrDesc = "چک دریافتی در پایگاه داده یافت نشد"
          Return ret
        End If

        Dim BN_Account As New Banking.BN_Account
        ' dt is reused for the account row. If no account row is found nothing is reported:
        ' number, type and caption keep their defaults, and BN_Fix_AccountType1_ID stays -1 for
        ' the lookup below.
        dt = BN_Account.Select_By_RowID(BN_Account_ID)
        If dt.Rows.Count > 0 Then
          BN_Account_No = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0)("AccountNo"), "")
          BN_Fix_AccountType1_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0)("BN_Fix_AccountType1_ID"), -1)
          BN_Fix_AccountType1_Caption = BN_Account.Get_BN_Fix_AccountType1_Caption(BN_Account_ID)
        End If

        Dim AC_AccountTree_ForOtherParts As New AC_AccountTree_ForOtherParts
        Dim AC_AccountTree_ID_1 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(32, BN_Fix_AccountType1_ID)
        If AC_AccountTree_ID_1 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به نوع حساب بانکی یافت نشد"
          Return ret
        End If
        Dim AC_AccountTree_ID_2 As Int64 = AC_AccountTree_ForOtherParts.Get_AC_AccountTree_ID(6, TR_Coffer_ID)
        If AC_AccountTree_ID_2 = -1 Then
          Err_.ErrDesc = "سر فصل مربوط به اسناد دریافتنی تزد صندوق یافت نشد"
          Return ret
        End If

        Dim AC_AccountFloat_ID As Int64 = -1
        ' The BN_Account instance created above is reused for the floating account lookup.
        AC_AccountFloat_ID = BN_Account.Get_AC_AccountFloat_ID(BN_Account_ID)
        If AC_AccountFloat_ID = -1 Then
          Err_.ErrDesc = "سر فصل تفصیلی شناور مربوط به حساب بانکی یافت نشد"
          Return ret
        End If
        '-------------------------------------

        Dim AC_DocD As New AC_DocD(Transaction_, Connection_)
        Dim Acc_No As String = "", SortInDocH As Int64 = 0, RowIndex As Int32 = 0, GUID_TempCode As String = "", Dsc As String = "", Dsc1 As String = "", Dsc2 As String = ""
        Dsc = "" : Dsc1 = "" : Dsc2 = ""
        Dsc &= "دریافت چک وصولی مربوط به حساب " & BN_Fix_AccountType1_Caption & " " & BN_Account_No & " - چک شماره " & Serial & " " & BankName & " " & ShobeName
        AC_Fix_AutoDoc_ = ERP_Common.Enums.AC_Fix_AutoDoc.BN_AccountTransaction_6
        Dim RefID1 As Int64 = TR_ChequeRecH_ID_
        Select Case AutoDocMode_
          ' Unlike the other two functions there is no amount check, so with Tot 0 both rows are
          ' still inserted with zero amounts.
          Case AutoDocMode.INSERT
            GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
            RowIndex += 1
            ' Counterpart row first: Tot goes in the first amount slot with no floating account.
            ' For example, Tot 2000 yields 2000/0 here and 0/2000 on the bank row.
            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_2, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, Tot, 0, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
            '--------------------------
            GUID_TempCode = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier.ToString
            SortInDocH = AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
            RowIndex += 1
            ' Bank-side row second, carrying the floating account. A failure here returns False
            ' after the first row has already been written in the shared transaction.
            If AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_1, AC_AccountFloat_ID, -1, -1, ERP_Common.Enums.GN_Fix_Systems.Decimal_, 0, Tot, SortInDocH, AC_Fix_AutoDoc_, RefID1, RowIndex, Dsc, GUID_TempCode, True) = False Then Exit Function
          Case AutoDocMode.UPDATE
            '------------
        End Select

        ret = True
      Catch ex As Exception
        Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.BN_AccountTransaction_6"
      End Try
      Return ret
    End Function

#End Region

  End Class

End Namespace
