' Turns a purchase-return invoice or a sales invoice into detail lines of an existing accounting
' document. Each method reads the invoice header row and resolves the counterparty person and
' float account. It then looks up every account it will post to, stopping with a message in Err_
' as soon as a required one is missing. In INSERT mode it appends lines in a fixed order through
' one AC_DocD built on the class's Transaction_ and Connection_: counterparty total, discounts,
' each decrease row, tax, each increase row and finally the item total. A True result means the
' method ran to its end; otherwise the caller reads Err_ for the reason.
Imports ERP_Common
Imports System.Data
Imports ERP_DatabaseLayer.Purchase
Imports ERP_DatabaseLayer.General
Imports WelmeviaLibrary
Imports ERP_DatabaseLayer.Sale
Imports ERP_DatabaseLayer.Stock
Namespace Accounting
Partial Public Class AC_AutoDoc

    ''' <summary>
    ''' Posts the purchase-return invoice PR_InvoiceReturnH_ID_ as lines under the accounting header
    ''' AC_DocH_ID_. The vendor payable total, discounts and decreases go in the first amount
    ''' argument of Insert_, while tax, increases and the goods item total go in the second. When
    ''' the payable total equals items minus discounts and decreases plus tax and increases, the
    ''' columns match: items 1000, discount 100 and tax 90 give payable 990, so 990 + 100 = 1090
    ''' against 90 + 1000 = 1090.
    ''' </summary>
    Public Function PR_InvoiceReturnH_1(ByVal PR_InvoiceReturnH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean

        ' Stays False on every early Exit Function and on any caught exception, so success is
        ' reported only by the assignment after the Select block.
        Dim R As Boolean = False 'valriable of returning value
        Try
            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim FNo_ As Int64 = -1
            Dim FDate_ As String = ""
            Dim FDiscountTot_ As Decimal = 0
            Dim FDiscountItemTot_ As Decimal = 0
            Dim FTaxTot_ As Decimal = 0
            Dim FTaxItemTot_ As Decimal = 0
            Dim FSumItemTot_ As Decimal = 0
            Dim FPayableTot_ As Decimal = 0
            Dim GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 = -1
            Dim GN_Person_ID_Vendor_ As Int64 = -1
            Dim PR_AccDocPatternType_InvoiceReturnH_ID_ As Int64 = -1
            Dim OBJ As New PR_InvoiceReturnH
            ' Only the first row is read. An empty table means the invoice ID was not found, and
            ' the method stops before any account lookup or document write.
            Dim DT As DataTable = OBJ.Select_By_RowID(PR_InvoiceReturnH_ID_)
            If DT.Rows.Count > 0 Then
                ' Null columns fall back to the defaults given to GetNumericValue. A null DocNo
                ' shows as -1 in the description, and null amounts count as zero, which simply
                ' skips the matching line later.
                FNo_ = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("DocNo"), -1))
                FDate_ = WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("FDate"), "")
                FDiscountTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("DiscountTot"), 0)
                FDiscountItemTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumDiscountItemTot"), 0)
                FTaxTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("TaxTot"), 0)
                FTaxItemTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumTaxItemTot"), 0)
                FSumItemTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumItemTot"), 0)
                FPayableTot_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("PayableTot"), 0)
                ' This is a person-type link ID, not the person ID itself; it is turned into the
                ' vendor person just below.
                GN_Person_GN_Fix_PersonType_ID_Vendor_ = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("GN_Person_GN_Fix_PersonType_ID_Vendor"), -1))
                ' The pattern type is the key for the goods return, tax and discount account
                ' lookups.
                PR_AccDocPatternType_InvoiceReturnH_ID_ = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("PR_AccDocPatternType_InvoiceReturnH_ID"), -1))
            Else
                Err_.ErrDesc = "فاکتور برگشت از خرید در پایگاه داده یافت نشد"
                Exit Function
            End If
            Dim OBJ_PERSON As New GN_Person_GN_Fix_PersonType
            ' The vendor person ID feeds both the payable account lookup and the float account
            ' lookup further down.
            GN_Person_ID_Vendor_ = OBJ_PERSON.Get_GN_Person_ID(GN_Person_GN_Fix_PersonType_ID_Vendor_)

            Dim OBJ_ACCOUNTTREE As New AC_AccountTree_ForOtherParts

            ' Each Get_AC_AccountTree_ID call pairs a lookup kind, given by the first number, with
            ' the ID that selects the account, and the code treats -1 as not found. The goods
            ' return account is required whatever the totals are.
            Dim AC_AccountTree_ID_GoodReturn_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(17, PR_AccDocPatternType_InvoiceReturnH_ID_)
            If AC_AccountTree_ID_GoodReturn_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به برگشت از خرید یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_Tax_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(18, PR_AccDocPatternType_InvoiceReturnH_ID_)
            ' Tax and discount accounts may be missing when their combined totals are zero, since
            ' no line would be posted to them. And evaluates both sides, which does no harm here
            ' because both are plain comparisons.
            If AC_AccountTree_ID_Tax_ = -1 And (FTaxTot_ + FTaxItemTot_) > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به مالیات برگشت از خرید یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_Discount_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(19, PR_AccDocPatternType_InvoiceReturnH_ID_)
            If AC_AccountTree_ID_Discount_ = -1 And (FDiscountTot_ + FDiscountItemTot_) > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به تخفیفات برگشت از خرید یافت نشد"
                Exit Function
            End If
            ' The payable account is keyed by the vendor person rather than by the pattern type,
            ' and it is required even when the payable total is zero.
            Dim AC_AccountTree_ID_Vendor_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(4, GN_Person_ID_Vendor_)
            If AC_AccountTree_ID_Vendor_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای پرداختنی اشخاص یا شرکتها یافت نشد"
                Exit Function
            End If
            Dim AC_AccountFloat_ID_ As Int64 = -1
            Dim OBJ_VENDOR As New GN_Person
            ' The float ID is attached only to the vendor line and is passed to Insert_ as
            ' returned.
            AC_AccountFloat_ID_ = OBJ_VENDOR.Get_AC_AccountFloat_ID(GN_Person_ID_Vendor_)


            ' One detail writer handles every insert below, so all lines of this invoice go
            ' through the same transaction and connection pair held by the class.
            Dim OBJ_AC_DocD As New AC_DocD(Transaction_, Connection_)
            ' Row_ starts at zero and is raised before each insert, so lines are numbered in the
            ' order written. With only a payable and an item total present, the vendor line is row
            ' 1 and the goods line is row 2.
            Dim Sort_ As Int64 = 0
            Dim Row_ As Int32 = 0
            Dim UniqueIdentifier As String = ""
            Dim Description_ As String = ""
            '------------------------------------------------------------------------------------
            Description_ += "فاکتور برگشت از خرید شماره " & FNo_ & " به تاریخ " & FDate_
            '------------------------------------------------------------------------------------
            AutoDoc_ = Enums.AC_Fix_AutoDoc.PR_InvoiceReturnH
            ' Every line carries the auto-doc kind and this invoice ID, which ties the document
            ' lines back to the invoice.
            Dim DocHRef_ As Int64 = PR_InvoiceReturnH_ID_
            Select Case AutoDocMode_
                Case Accounting.AC_AutoDoc.AutoDocMode.INSERT


                    '----------------------------(insert vendor debt invoice) 
                    If FPayableTot_ > 0 Then
                        ' Each line gets its own new identifier. Its sort value is fetched right
                        ' before its insert, so it reflects every line already added to
                        ' AC_DocH_ID_.
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' A False from Insert_ ends the method with R still False. Lines written
                        ' earlier are not removed here, so undoing them is left to whoever owns
                        ' the transaction.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Vendor_, AC_AccountFloat_ID_, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, FPayableTot_, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '---------------------------(insert discount)
                    If (FDiscountTot_ + FDiscountItemTot_) > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' Header and item discounts are merged into one line of their sum; for
                        ' example, 60 + 40 posts a single 100.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Discount_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, FDiscountTot_ + FDiscountItemTot_, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '---------------------------(insert factor Decreases)
                    Dim OBJ_FactorDecreases As New PR_InvoiceReturnDecrease
                    ' Decrease rows are loaded for this invoice, and an empty table writes no
                    ' decrease lines.
                    Dim DT_FactorDecreases As DataTable = OBJ_FactorDecreases.Select_All(PR_InvoiceReturnH_ID_, "")
                    For J As Int32 = 0 To DT_FactorDecreases.Rows.Count - 1
                        Dim PR_InvoiceDecreaseType_ID As Int64 = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorDecreases.Rows(J).Item("PR_InvoiceDecreaseType_ID"), -1))
                        Dim DecreaseTot As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorDecreases.Rows(J).Item("DecreaseTot"), 0)
                        ' Each row's account depends on its own decrease type. A missing account
                        ' for any one type aborts the posting, even after earlier rows were
                        ' inserted.
                        Dim AC_AccountTree_ID_PR_InvoiceReturnDecrease_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(21, PR_InvoiceDecreaseType_ID)
                        If AC_AccountTree_ID_PR_InvoiceReturnDecrease_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به کسورات برگشت از خرید یافت نشد"
                            Exit Function
                        End If
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' Unlike the header totals, rows are written without a positive check, so
                        ' a zero DecreaseTot still produces a line.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_PR_InvoiceReturnDecrease_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, DecreaseTot, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    Next

                    '------------------
                    If FTaxTot_ + FTaxItemTot_ > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' Tax goes in the second amount argument, opposite the payable and
                        ' discount lines.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Tax_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, 0, FTaxTot_ + FTaxItemTot_, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '-------------------
                    Dim OBJ_FactorIncreases As New PR_InvoiceReturnIncrease
                    ' Increase rows mirror the decrease loop, with their own lookup kind and their
                    ' totals in the second amount argument.
                    Dim DT_FactorIncreases As DataTable = OBJ_FactorIncreases.Select_All(PR_InvoiceReturnH_ID_, "")
                    For J As Int32 = 0 To DT_FactorIncreases.Rows.Count - 1
                        Dim PR_InvoideIncreaseType_ID As Int64 = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorIncreases.Rows(J).Item("PR_InvoiceIncreaseType_ID"), -1))
                        Dim IncreaseTot As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorIncreases.Rows(J).Item("IncreaseTot"), 0)
                        Dim AC_AccountTree_ID_PR_InvoiceIncrease_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(20, PR_InvoideIncreaseType_ID)
                        If AC_AccountTree_ID_PR_InvoiceIncrease_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به اضافات برگشت از خرید یافت نشد"
                            Exit Function
                        End If
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_PR_InvoiceIncrease_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, 0, IncreaseTot, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    Next
                    '----------------------------(insert Goods Return)
                    If FSumItemTot_ > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' The goods item total is written last, so when it is present it is the
                        ' final line for this invoice.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_GoodReturn_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.PR, 0, FSumItemTot_, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If

                Case Accounting.AC_AutoDoc.AutoDocMode.UPDATE
            End Select
            R = True

        Catch ex As Exception
            ' Err is the Visual Basic error object, which the Catch fills from the exception.
            ' ErrRutine records this method so the caller can tell which posting failed.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.PR_InvoiceReturnH_1"
        End Try

        Return R
    End Function
    ''' <summary>
    ''' Posts the sales invoice SL_InvoiceH_ID_ in the same steps as PR_InvoiceReturnH_1, with the
    ''' customer receivable account in place of the vendor account and the sale account taking the
    ''' item total. Customer, discount and decrease lines use the first amount argument; tax,
    ''' increases and sales use the second. For example, items 500, discount 50, one decrease of 20
    ''' and tax 43 give payable 473, so 473 + 50 + 20 = 543 against 43 + 500 = 543.
    ''' </summary>
    Public Function SL_InvoiceH_1(ByVal SL_InvoiceH_ID_ As Int64, ByVal AC_DocH_ID_ As Int64, ByVal AutoDocMode_ As AutoDocMode) As Boolean

        Dim R As Boolean = False 'valriable of returning value
        Try
            Dim AutoDoc_ As Enums.AC_Fix_AutoDoc = Nothing
            Dim FNo_ As Int64 = -1
            Dim FDate_ As String = ""
            Dim FDiscountTot_ As Decimal = 0
            Dim FDiscountItemTot_ As Decimal = 0
            Dim FTaxTot_ As Decimal = 0
            Dim FTaxItemTot_ As Decimal = 0
            Dim FSumItemTot_ As Decimal = 0
            Dim FPayableTot_ As Decimal = 0
            Dim GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64 = -1
            Dim GN_Person_ID_Customer_ As Int64 = -1
            Dim SL_AccDocPatternType_InvoiceH_ID_ As Int64 = -1
            Dim OBJ As New SL_InvoiceH
            ' As in the purchase-return path, an empty result stops the method before any lookup,
            ' with R left False.
            Dim DT As DataTable = OBJ.Select_By_RowID(SL_InvoiceH_ID_)
            If DT.Rows.Count > 0 Then
                FNo_ = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("DocNo"), -1))
                FDate_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("FDate"), "")
                FDiscountTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("DiscountTot"), 0)
                FDiscountItemTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumDiscountItemTot"), 0)
                FTaxTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("TaxTot"), 0)
                FTaxItemTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumTaxItemTot"), 0)
                FSumItemTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SumItemTot"), 0)
                FPayableTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("PayableTot"), 0)
                ' This is a link ID for the customer's person type; the customer person ID is
                ' resolved from it below.
                GN_Person_GN_Fix_PersonType_ID_Customer_ = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("GN_Person_GN_Fix_PersonType_ID_Customer"), -1))
                SL_AccDocPatternType_InvoiceH_ID_ = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item("SL_AccDocPatternType_InvoiceH_ID"), -1))
            Else
                Err_.ErrDesc = "فاکتور فروش در پایگاه داده یافت نشد"
                Exit Function
            End If
            Dim OBJ_PERSON As New GN_Person_GN_Fix_PersonType
            ' The customer person ID keys both the receivable account lookup and the float account
            ' lookup.
            GN_Person_ID_Customer_ = OBJ_PERSON.Get_GN_Person_ID(GN_Person_GN_Fix_PersonType_ID_Customer_)

            Dim OBJ_ACCOUNTTREE As New AC_AccountTree_ForOtherParts

            ' Sales lookups use their own kind numbers with the sales pattern type. The sale
            ' account is required regardless of the totals because the item line posts to it.
            Dim AC_AccountTree_ID_Sale_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(22, SL_AccDocPatternType_InvoiceH_ID_)
            If AC_AccountTree_ID_Sale_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به فروش یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_Tax_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(23, SL_AccDocPatternType_InvoiceH_ID_)
            ' As with purchases, a missing tax or discount account is tolerated only while the
            ' matching combined total is not positive.
            If AC_AccountTree_ID_Tax_ = -1 And (FTaxTot_ + FTaxItemTot_) > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به مالیات فروش یافت نشد"
                Exit Function
            End If
            Dim AC_AccountTree_ID_Discount_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(24, SL_AccDocPatternType_InvoiceH_ID_)
            If AC_AccountTree_ID_Discount_ = -1 And (FDiscountTot_ + FDiscountItemTot_) > 0 Then
                Err_.ErrDesc = "سر فصل مربوط به تخفیفات فروش یافت نشد"
                Exit Function
            End If
            ' The receivable account is chosen by customer person and must exist even when the
            ' payable total is zero.
            Dim AC_AccountTree_ID_Customer_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(3, GN_Person_ID_Customer_)
            If AC_AccountTree_ID_Customer_ = -1 Then
                Err_.ErrDesc = "سر فصل مربوط به حسابهای دریافتنی اشخاص یا شرکتها یافت نشد"
                Exit Function
            End If
            Dim AC_AccountFloat_ID_ As Int64 = -1
            Dim OBJ_Customer As New GN_Person
            ' Only the customer line receives this float ID; every other line passes -1 in that
            ' position.
            AC_AccountFloat_ID_ = OBJ_Customer.Get_AC_AccountFloat_ID(GN_Person_ID_Customer_)


            ' All sales lines share this one writer and the class's transaction and connection
            ' pair, with rows numbered from 1 in write order.
            Dim OBJ_AC_DocD As New AC_DocD(Transaction_, Connection_)
            Dim Sort_ As Int64 = 0
            Dim Row_ As Int32 = 0
            Dim UniqueIdentifier As String = ""
            Dim Description_ As String = ""
            '------------------------------------------------------------------------------------
            Description_ += "فاکتور فروش شماره " & FNo_ & " به تاریخ " & FDate_
            '------------------------------------------------------------------------------------
            AutoDoc_ = Enums.AC_Fix_AutoDoc.SL_InvoiceH
            Dim DocHRef_ As Int64 = SL_InvoiceH_ID_
            Select Case AutoDocMode_
                Case Accounting.AC_AutoDoc.AutoDocMode.INSERT


                    '----------------------------(insert customer debt invoice) 
                    If FPayableTot_ > 0 Then
                        ' A fresh identifier and a freshly fetched sort value per line keep each
                        ' line distinct within AC_DocH_ID_.
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' A failed insert returns False immediately, and lines already added stay
                        ' in the document for the caller to deal with.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Customer_, AC_AccountFloat_ID_, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, FPayableTot_, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '---------------------------(insert discount)
                    If (FDiscountTot_ + FDiscountItemTot_) > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' One line holds the sum of header and item discounts, placed in the same
                        ' amount column as the customer total.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Discount_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, FDiscountTot_ + FDiscountItemTot_, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '---------------------------(insert factor Decreases)
                    Dim OBJ_FactorDecreases As New SL_InvoiceDecrease
                    ' Each decrease row becomes its own line; none are written when the table is
                    ' empty.
                    Dim DT_FactorDecreases As DataTable = OBJ_FactorDecreases.Select_All(SL_InvoiceH_ID_, "")
                    For J As Int32 = 0 To DT_FactorDecreases.Rows.Count - 1
                        Dim SL_InvoiceDecreaseType_ID As Int64 = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorDecreases.Rows(J).Item("SL_InvoiceDecreaseType_ID"), -1))
                        Dim DecreaseTot As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorDecreases.Rows(J).Item("DecreaseTot"), 0)
                        ' The account comes from the row's decrease type, so one unconfigured type
                        ' stops the whole posting partway through.
                        Dim AC_AccountTree_ID_SL_InvoiceDecrease_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(26, SL_InvoiceDecreaseType_ID)
                        If AC_AccountTree_ID_SL_InvoiceDecrease_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به کسورات فروش یافت نشد"
                            Exit Function
                        End If
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' No positive check is applied here, so zero-valued decrease rows still
                        ' produce lines.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceDecrease_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, DecreaseTot, 0, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    Next

                    '------------------
                    If FTaxTot_ + FTaxItemTot_ > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        ' Tax lands in the second amount argument, balancing against the customer
                        ' line.
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Tax_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, 0, FTaxTot_ + FTaxItemTot_, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If
                    '-------------------
                    Dim OBJ_FactorIncreases As New SL_InvoiceIncrease
                    ' Increase rows follow the same pattern as decreases but post to the second
                    ' amount argument.
                    Dim DT_FactorIncreases As DataTable = OBJ_FactorIncreases.Select_All(SL_InvoiceH_ID_, "")
                    For J As Int32 = 0 To DT_FactorIncreases.Rows.Count - 1
                        Dim SL_InvoiceIncreaseType_ID As Int64 = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorIncreases.Rows(J).Item("SL_InvoiceIncreaseType_ID"), -1))
                        Dim IncreaseTot As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_FactorIncreases.Rows(J).Item("IncreaseTot"), 0)
                        ' A missing account for any increase type aborts with its own message,
                        ' even after earlier lines were written.
                        Dim AC_AccountTree_ID_SL_InvoiceIncrease_ As Int64 = OBJ_ACCOUNTTREE.Get_AC_AccountTree_ID(25, SL_InvoiceIncreaseType_ID)
                        If AC_AccountTree_ID_SL_InvoiceIncrease_ = -1 Then
                            Err_.ErrDesc = "سر فصل مربوط به اضافات فروش یافت نشد"
                            Exit Function
                        End If
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_SL_InvoiceIncrease_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, 0, IncreaseTot, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    Next
                    ' The sale line uses the item total and is written last, so when present it is
                    ' the final line.
                    If FSumItemTot_ > 0 Then
                        UniqueIdentifier = Get_UniqueIdentifier().ToString
                        Sort_ = OBJ_AC_DocD.Get_New_SortInDocH(AC_DocH_ID_)
                        Row_ += 1
                        If OBJ_AC_DocD.Insert_(AC_DocH_ID_, AC_AccountTree_ID_Sale_, -1, -1, -1, ERP_Common.Enums.GN_Fix_Systems.SL, 0, FSumItemTot_, Sort_, AutoDoc_, DocHRef_, Row_, Description_, UniqueIdentifier, True) = False Then Exit Function
                    End If

                Case Accounting.AC_AutoDoc.AutoDocMode.UPDATE
            End Select
            R = True

        Catch ex As Exception
            ' Catch copies the Visual Basic Err details into Err_ and tags the routine name,
            ' leaving R False.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AutoDoc.SL_InvoiceH_1"
        End Try

        Return R
    End Function
End Class

End Namespace
