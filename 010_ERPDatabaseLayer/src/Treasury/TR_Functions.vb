' Computes running balances from the treasury tables in SQL Server: one method for a single bank
' account, one for a single coffer and one for a single person, each counting only rows dated
' before a given date. Each method builds one T-SQL batch as a string. The batch declares Bed_
' variables that are added and Bes_ variables that are subtracted, fills each with a SUM over one
' transaction table, adds an opening balance read from the master row, and selects the net figure
' as one value. Optional Boolean arguments decide whether some SUM blocks are appended to the
' batch at all. The connection string, the current company's RowID and the Err_ error holder are
' shared values read or written here rather than passed in; Err_ is how a caller learns of a
' failure, since each method catches its exceptions and returns 0.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Treasury
''' <summary>
''' Holds no instance state; each method creates, opens and closes its own connection and command,
''' so calls do not depend on one another or on call order.
''' </summary>
Public Class TR_Functions
    ''' <summary>
    ''' Prefixed to the method name when a failure is recorded in Err_.ErrRutine, so the stored
    ''' routine reads as namespace, class and method in one string.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Functions."

#Region " Balance Functions "
    ''' <summary>
    ''' Returns the debit balance of one bank account for the current company from rows dated before
    ''' FDate_. The result is the opening balance plus seven Bed_ sums minus five Bes_ sums.
    ''' Show_ChequeRec_DarJarianVosol_ adds the TR_ChequeRecD action 5 sum to the Bed_ side and
    ''' Show_ChequePay_DarJarianVosol_ adds the TR_ChequePayD action 1 and 5 sum to the Bes_ side;
    ''' when a flag is False that block is not sent and its variable stays 0. A negative result
    ''' means the Bes_ side is larger.
    ''' </summary>
    Public Function MondehBedehkarBank_For_One_BankAccount( _
        ByVal TR_BankAccount_ID_ As Long, _
        ByVal FDate_ As String, _
        ByVal Show_ChequePay_DarJarianVosol_ As Boolean, _
        ByVal Show_ChequeRec_DarJarianVosol_ As Boolean) As Decimal
        ' Stays 0 if anything in the Try block throws, so a zero return alone does not tell a true
        ' zero balance from a failure; check Err_ as well.
        Dim Res_ As Decimal = 0

        ' Created before the Try so the Finally block can test its State; it is opened only after
        ' the SQL text is complete.
        Dim Cn As New SqlConnection(CnString)
        ' Disposed in Finally whether or not the query ran.
        Dim Cmd As New SqlCommand

        Try
            ' Collects the whole batch as one string; lines starting with -- are SQL comments and
            ' the database ignores them. The commented DECLAREs only record the parameter types,
            ' because the real @FDate, @TR_BankAccount_ID and @GN_Company_ID values are bound as
            ' command parameters further down.
            Dim SqlStr_ As String = ""

            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--پارامترهای فانکشن" & vbCrLf
            SqlStr_ &= "--DECLARE @FDate AS CHAR(10) --تاریخی که محاسبه تا آن تاریخ انجام خواهد شده" & vbCrLf
            SqlStr_ &= "--DECLARE @TR_BankAccount_ID AS BIGINT " & vbCrLf
            SqlStr_ &= "--DECLARE @GN_Company_ID AS SMALLINT" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی حساب بانکی" & vbCrLf
            ' Each Bed_ variable holds one source of money into the account and each Bes_ variable
            ' one source of money out; the final formula adds all Bed_ and subtracts all Bes_, so
            ' a new source needs a DECLARE, a default, a NULL reset and a place in that formula.
            SqlStr_ &= "DECLARE @Bed_1 AS MONEY --انتقال وجه از صندوق به بانک" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_2 AS MONEY --واریز به بانک" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_3 AS MONEY --اعلام وصول چک دریافتی به حساب خوابانده شده" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_4 AS MONEY --انتقال وجه از سایر حسابهای بانکی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_5 AS MONEY --حواله های واریزی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_7 AS MONEY --واریز از طریق پوز بانکی" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی حساب بانکی در آینده نزدیک" & vbCrLf
            ' Declared even when its SELECT is left out of the batch, so the final formula can
            ' refer to it without a conditional.
            SqlStr_ &= "DECLARE @Bed_6 AS MONEY --چکهای دریافتی در جریان وصول" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--عوامل کاهش موجودی حساب بانکی" & vbCrLf
            ' The same split as the Bed_ group: Bes_1 to Bes_4 are always filled, Bes_5 only when
            ' Show_ChequePay_DarJarianVosol_ is True.
            SqlStr_ &= "DECLARE @Bes_1 AS MONEY --انتقال وجه از بانک به صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_2 AS MONEY --انتقال وجه به سایر حسابهای بانکی" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_3 AS MONEY --برداشت از بانک" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_4 AS MONEY --پاس کردن چک پرداختی" & vbCrLf
            SqlStr_ &= "--عوامل کاهش موجودی حساب بانکی در آینده نزدیک" & vbCrLf
            ' Like Bed_6, declared unconditionally so the fixed formula still parses when its
            ' SELECT is omitted.
            SqlStr_ &= "DECLARE @Bes_5 AS MONEY --چکهای پرداختی وصول نشده" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--مقادیر پیش فرض متغیرها" & vbCrLf
            ' These zero defaults only matter for the optional blocks: a SELECT @x = SUM(...) that
            ' does run overwrites the variable, and with no matching rows it writes NULL, which is
            ' why the NULL resets before the formula are still needed.
            SqlStr_ &= "SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_4 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_5 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_6 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_7 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_3 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_4 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_5 = 0" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            ' From here every SELECT filters on GN_Company_ID, so rows of other companies that
            ' happen to point at the same account id are not counted.
            SqlStr_ &= "--مقدار دهی متغیرها از روی اطلاعات سیستم خزانه داری" & ControlChars.NewLine
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی حساب بانکی" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه از صندوق به بانک" & vbCrLf
            ' Bed_1 sums TR_BankTransaction rows of type 1 that name this account; the coffer
            ' method subtracts the very same type 1 rows as its Bes_2, so one transfer moves the
            ' amount from the coffer into the bank.
            SqlStr_ &= "SELECT @Bed_1 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            ' The comparison is strict, so rows dated exactly on FDate are left out and the result
            ' is the balance at the start of that day. FDate is compared as text, so the stored
            ' dates and the argument must share one fixed-width, zero-padded format for the
            ' ordering to hold.
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--واریز به بانک" & vbCrLf
            ' Bed_2 reads TR_BankTransaction_2, whose own row carries no fixed type; the type code
            ' is on the joined TR_BankTransactionType row, and the same join with code 2 feeds
            ' Bes_3.
            SqlStr_ &= "SELECT @Bed_2 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction_2 A" & vbCrLf
            ' Although written as LEFT JOIN, the WHERE test on BTT drops any row without a
            ' matching type row, so the join behaves as an inner join here.
            SqlStr_ &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (BTT.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--اعلام وصول چک دریافتی به حساب خوابانده شده" & vbCrLf
            ' Bed_3 sums CRH.Tot, the header total, once per qualifying detail row, not a detail
            ' amount. Example: if two detail rows of one header with Tot 500 both pass the
            ' filters, Bed_3 receives 1000.
            SqlStr_ &= "SELECT @Bed_3 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Only detail rows of action 7 count here; the account is taken from the detail row,
            ' not from the header.
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 7)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' Excludes any detail row whose RowID is named by another detail row of the same
            ' header through TR_ChequeRecD_ID, so a row that a later row points back to is not
            ' counted. ISNULL(...,-1) matters: a NULL in a NOT IN list makes the test unknown for
            ' every row, which would drop all rows from the SUM.
            SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه از سایر حسابهای بانکی" & vbCrLf
            ' Bed_4 counts TR_BankToBank rows on their receiving side; Bes_2 counts the same table
            ' on the sending side, so a transfer between two accounts raises one balance and
            ' lowers the other by the same Tot.
            SqlStr_ &= "SELECT @Bed_4 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankToBank A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID_To = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--حواله های واریزی" & vbCrLf
            ' Bed_5 filters TR_Draft on FDate1, not FDate; the person method uses the same column
            ' for its Bes_4, so both sides of a draft use one date.
            SqlStr_ &= "SELECT @Bed_5 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Draft A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate1 < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--واریز از طریق پوز بانکی" & vbCrLf
            ' TR_POSTransaction rows have no account column of their own, so the account is found
            ' through the TR_BankAccountPOS row they reference.
            SqlStr_ &= "SELECT @Bed_7 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_POSTransaction A" & vbCrLf
            SqlStr_ &= "LEFT JOIN dbo.TR_BankAccountPOS BAP ON A.TR_BankAccountPOS_ID = BAP.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A POS transaction whose TR_BankAccountPOS row is missing gets a NULL account here
            ' and is dropped by this filter.
            SqlStr_ &= "AND (BAP.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            ' When the flag is False this block is not appended at all, so Bed_6 keeps its default
            ' 0 and the formula is unchanged.
            If Show_ChequeRec_DarJarianVosol_ = True Then
                SqlStr_ &= "--عوامل افزایش موجودی حساب بانکی در آینده نزدیک" & vbCrLf
                SqlStr_ &= "--------------------------" & vbCrLf
                SqlStr_ &= "--چکهای دریافتی در جریان وصول" & vbCrLf
                ' Again sums the header total per detail row, as in Bed_3.
                SqlStr_ &= "SELECT @Bed_6 = SUM(CRH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
                ' Action 5 rows are counted instead of action 7, with the same NOT IN exclusion.
                SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 5)" & vbCrLf
                ' This block tests the header date FDate2 rather than the detail FDate, so the
                ' cut-off for these rows follows the header's second date.
                SqlStr_ &= "AND (CRH.FDate2 < @FDate)" & vbCrLf
                ' Same self-reference exclusion as in Bed_3; removing ISNULL here would empty the
                ' sum as soon as one detail row has a NULL TR_ChequeRecD_ID.
                SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
                SqlStr_ &= "--------------------------" & vbCrLf
            End If
            ' The decreasing sources follow; all of them must keep the same company and date
            ' filters as the Bed_ blocks for the two sides to cover the same period.
            SqlStr_ &= "--عوامل کاهش موجودی حساب بانکی" & ControlChars.NewLine
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه از بانک به صندوق" & vbCrLf
            ' Bes_1 uses TR_BankTransaction type 2, the rows the coffer method adds as its Bed_3,
            ' so a type 2 transaction moves money from this account into a coffer.
            SqlStr_ &= "SELECT @Bes_1 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه به سایر حسابهای بانکی" & vbCrLf
            ' Sending side of TR_BankToBank, paired with Bed_4 above.
            SqlStr_ &= "SELECT @Bes_2 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankToBank A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Filters on TR_BankAccount_ID_From; a transfer from an account to itself would appear
            ' in both Bed_4 and Bes_2 and cancel out.
            SqlStr_ &= "AND (A.TR_BankAccount_ID_From = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--برداشت از بانک" & vbCrLf
            ' Same table and join as Bed_2 but with fixed type 2, so each TR_BankTransaction_2 row
            ' lands on one side only, decided by its type row.
            SqlStr_ &= "SELECT @Bes_3 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr_ &= "AND (BTT.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--پاس کردن چک پرداختی" & vbCrLf
            ' Bes_4 sums the detail Tot of TR_ChequePayD, unlike the received-cheque blocks that
            ' sum the header total.
            SqlStr_ &= "SELECT @Bes_4 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            ' TR_ChequePayD has no account column used here; the account is reached through
            ' header, cheque book page and cheque book, so a break anywhere in that chain yields a
            ' NULL account and the row is not counted.
            SqlStr_ &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Actions 2 and 3 are the ones counted as already taken from the account by the detail
            ' FDate.
            SqlStr_ &= "AND (A.TR_Fix_ChequePayAction_ID IN(2,3))" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' The same self-reference exclusion, applied to TR_ChequePayD through TR_ChequePayD_ID
            ' within one TR_ChequePayH header.
            SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CPD.TR_ChequePayD_ID,-1) FROM TR_ChequePayD CPD WHERE (CPD.TR_ChequePayH_ID = A.TR_ChequePayH_ID) ))" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            ' When False, Bes_5 stays 0 and payable cheques of actions 1 and 5 have no effect on
            ' the balance.
            If Show_ChequePay_DarJarianVosol_ = True Then
                SqlStr_ &= "--عوامل کاهش موجودی حساب بانکی در آینده نزدیک" & ControlChars.NewLine
                SqlStr_ &= "--------------------------" & vbCrLf
                SqlStr_ &= "--چکهای پرداختی وصول نشده" & vbCrLf
                ' Uses the same join chain as Bes_4 to tie the cheque to the bank account.
                SqlStr_ &= "SELECT @Bes_5 = SUM(A.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_ChequePayD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
                ' Actions 1 and 5 here versus 2 and 3 in Bes_4, so no action is counted twice on
                ' the Bes_ side.
                SqlStr_ &= "AND (A.TR_Fix_ChequePayAction_ID IN(1,5))" & vbCrLf
                ' Dated by the header FDate2 rather than the detail FDate, mirroring the Bed_6
                ' block.
                SqlStr_ &= "AND (CPH.FDate2 < @FDate)" & vbCrLf
                SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CPD.TR_ChequePayD_ID,-1) FROM TR_ChequePayD CPD WHERE (CPD.TR_ChequePayH_ID = A.TR_ChequePayH_ID) ))" & vbCrLf
                SqlStr_ &= "----------------------------------------------------" & vbCrLf
            End If
            ' Everything above covers movements; the opening balance stored on the TR_BankAccount
            ' row is added last.
            SqlStr_ &= "--مانده بدهکار اول دوره حساب بانکی" & vbCrLf
            ' @MonBed_AvalDore is left NULL unless one of the three IF tests below sets it.
            SqlStr_ &= "DECLARE @MonBed_AvalDore AS MONEY --مانده بدهکار اول دوره بانک" & vbCrLf
            SqlStr_ &= "DECLARE @RemainedTot AS MONEY --مانده اول دوره بانک" & vbCrLf
            SqlStr_ &= "DECLARE @AC_Fix_RemainedType_ID AS TINYINT --نوع مانده اول دوره بانک" & vbCrLf
            ' Reads the master row by RowID only, without the company filter. If no row matches,
            ' both variables stay NULL, @MonBed_AvalDore is never set, and the final sum becomes
            ' NULL.
            SqlStr_ &= "SELECT @RemainedTot = ISNULL(A.RemainedTot,0)" & vbCrLf
            SqlStr_ &= ",@AC_Fix_RemainedType_ID = A.AC_Fix_RemainedType_ID " & ControlChars.NewLine
            SqlStr_ &= "FROM TR_BankAccount A" & vbCrLf
            ' RowID is the account key passed by the caller, so exactly one row is expected here.
            SqlStr_ &= "WHERE (A.RowID = @TR_BankAccount_ID)" & vbCrLf
            ' Types 1 and 2 take RemainedTot as stored and type 3 takes its negative. Example:
            ' RemainedTot 100 with type 3 gives -100. Any other type code leaves @MonBed_AvalDore
            ' NULL.
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 1 --بدون مانده" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 2 --بدهکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            ' The negation makes a stored credit opening count against the debit balance, in line
            ' with the sign of the final result.
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 3 --بستانکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            ' RemainedTot is already ISNULL'd to 0, so a NULL stored amount with type 3 gives 0,
            ' not NULL.
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = -(@RemainedTot)" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "--محاسبه مانده بدهکار بانک" & vbCrLf
            SqlStr_ &= "DECLARE @MonBed AS MONEY" & vbCrLf
            SqlStr_ &= "SET @MonBed = 0" & vbCrLf
            ' Needed because each SELECT @x = SUM(...) that ran assigns NULL when no rows matched,
            ' overwriting the earlier 0; without these resets one empty category would turn the
            ' whole balance NULL.
            SqlStr_ &= "IF @Bed_1 IS NULL SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_2 IS NULL SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_3 IS NULL SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_4 IS NULL SET @Bed_4 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_5 IS NULL SET @Bed_5 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_6 IS NULL SET @Bed_6 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_7 IS NULL SET @Bed_7 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_1 IS NULL SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_2 IS NULL SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_3 IS NULL SET @Bes_3 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_4 IS NULL SET @Bes_4 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_5 IS NULL SET @Bes_5 = 0" & vbCrLf
            ' Example: opening 1000 debit, Bed_2 300, Bed_4 200 and Bes_3 150 with every other sum
            ' 0 give (1000 + 300 + 200) - 150 = 1350. If @MonBed_AvalDore is NULL the result is
            ' NULL, since any arithmetic with NULL yields NULL.
            SqlStr_ &= "SET @MonBed = (@MonBed_AvalDore + @Bed_1 + @Bed_2 + @Bed_3 + @Bed_4 + @Bed_5 + @Bed_6 + @Bed_7) - (@Bes_1 + @Bes_2 + @Bes_3 + @Bes_4 + @Bes_5)" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--نمایش مانده بدهکار بانک" & vbCrLf
            SqlStr_ &= "--اگر مقدار منفی باشد یعنی بستانکار است" & vbCrLf
            ' The only result set of the batch; ExecuteScalar takes its first column of the first
            ' row.
            SqlStr_ &= "SELECT @MonBed AS MonBed" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            ' Wraps the batch with a session setting before it is sent.
            Dim Str_ As String = ""
            ' Runs every SELECT of the batch at READ UNCOMMITTED, so rows from transactions not
            ' yet committed can be included in the sums.
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= SqlStr_ & ControlChars.NewLine
            Str_ &= "" & vbCrLf

            ' Opened inside Try, so a failed open is recorded in Err_ like any query error.
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Str_
                ' Two thousand seconds, far above the default, since the batch runs many aggregate
                ' queries in one round trip.
                .CommandTimeout = 2000
                ' Every name bound here is referenced by the SQL text, and names used in the text
                ' must be bound here, or SQL Server reports an undeclared variable.
                With .Parameters
                    ' The company comes from the shared CurrentCompanyInfo_, not from an argument,
                    ' so the result depends on which company is current when the call is made.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With

                ' GetNumericValue is given the scalar and 0 as its default argument; the converted
                ' value becomes the return value.
                Res_ = GetNumericValue(.ExecuteScalar, 0)
            End With
        Catch Sqlexp As SqlClient.SqlException
            ' This handler must stay before the general Exception handler, or SQL errors would be
            ' caught by the general one and their ErrorCode would not be recorded.
            With Err_
                .ErrDesc = Sqlexp.Message
                ' Joins the VB Err.Number and the provider ErrorCode with a slash into one text
                ' value.
                .ErrNumber = Err.Number & "/" & Sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "MondehBedehkarBank_For_One_BankAccount"
            End With
        Catch Ex As Exception
            ' Any other failure is recorded through the VB Err object instead of the caught
            ' exception's properties.
            With Err_
                ' Err.Description is read from the VB Err object, which the runtime fills in when
                ' an exception is caught.
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "MondehBedehkarBank_For_One_BankAccount"
            End With
        Finally
            ' Runs after either handler or a normal return, so the command is released in every
            ' path.
            Cmd.Dispose()

            ' The State test avoids calling Close on a connection that never opened because Open
            ' itself threw.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' The exception is not rethrown; the caller gets Res_, which is 0 after any failure.
        Return Res_
    End Function

    ''' <summary>
    ''' Returns the debit balance of one coffer for the current company from rows dated before
    ''' FDate_, as opening balance plus Bed_1 to Bed_6 minus Bes_1 to Bes_3.
    ''' Show_ChequeRec_VosolNashode_ adds received cheques of actions 1 and 6 and
    ''' Show_ChequeRec_Bargashti_ adds those of actions 3 and 8, both dated by the header FDate2;
    ''' without the flags those two sums stay 0. Error handling, isolation level and the
    ''' return-0-on-failure rule match the bank method.
    ''' </summary>
    Public Function MondehBedehkarCoffer_For_One_Coffer( _
        ByVal TR_Coffer_ID_ As Long, _
        ByVal FDate_ As String, _
        ByVal Show_ChequeRec_VosolNashode_ As Boolean, _
        ByVal Show_ChequeRec_Bargashti_ As Boolean) As Decimal
        ' 0 is returned unchanged when the query fails.
        Dim Res_ As Decimal = 0

        ' Uses the same shared connection string as the other methods and is opened only after the
        ' batch text is built.
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            ' The batch mirrors the bank method: declare, default to 0, fill each variable by a
            ' SUM, reset NULLs, apply the formula, select one value.
            Dim SqlStr_ As String = ""

            ' A leading blank line only separates this batch from the isolation prefix when read
            ' as text.
            SqlStr_ &= "" & vbCrLf
            SqlStr_ &= "--مانده بدهکار صندوق" & ControlChars.NewLine
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--پارامترهای فانکشن" & vbCrLf
            SqlStr_ &= "--DECLARE @FDate AS CHAR(10)= '1392/12/29' --تاریخی که محاسبه تا آن تاریخ انجام خواهد شده" & vbCrLf
            SqlStr_ &= "--DECLARE @TR_Coffer_ID AS BIGINT = 1" & vbCrLf
            SqlStr_ &= "--DECLARE @GN_Company_ID AS SMALLINT = 1" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی صندوق" & vbCrLf
            ' Bed_1 to Bed_4 are always filled; Bed_5 and Bed_6 only when their flags are True.
            SqlStr_ &= "DECLARE @Bed_1 AS MONEY --وصول کردن چکهای دریافتی - نقد کردن" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_2 AS MONEY --دریافت نقدی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_3 AS MONEY --انتقال وجه از حساب بانکی - بانک به صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_4 AS MONEY --انتقال وجه از سایر صندوقها - صندوق به صندوق" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی صندوق در آینده نزدیک" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_5 AS MONEY --چکهای دریافتی وصول نشده" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_6 AS MONEY --چکهای دریافتی برگشتی" & vbCrLf
            SqlStr_ &= "---------------------------------------------------" & vbCrLf
            SqlStr_ &= "---عوامل کاهش موجودی صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_1 AS MONEY --پرداخت نقدی" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_2 AS MONEY --انتقال وجه به حساب بانکی - صندوق به بانک" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_3 AS MONEY --انتقال وجه به سایر صندوقها - صندوق به صندوق" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--مقادیر پیش فرض متغیرها" & vbCrLf
            ' As in the bank method, these defaults survive only for blocks that are left out; a
            ' SELECT that runs writes NULL when nothing matches.
            SqlStr_ &= "SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_4 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_5 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_6 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_3 = 0" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--مقدار دهی متغیرها از روی اطلاعات سیستم خزانه داری" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--عوامل افزایش موجودی صندوق" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--وصول کردن چکهای دریافتی - نقد کردن" & vbCrLf
            ' Sums the header total CRH.Tot once per qualifying detail row, so several qualifying
            ' rows of one header multiply that total.
            SqlStr_ &= "SELECT @Bed_1 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            ' This join also requires the header's action to equal the detail's action; when they
            ' differ the header columns are NULL, CRH.Tot is NULL, and SUM skips that row.
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID AND A.TR_Fix_ChequeRecAction_ID = CRH.TR_Fix_ChequeRecAction_ID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' Drops detail rows that another row of the same header refers to through
            ' TR_ChequeRecD_ID; ISNULL keeps a NULL reference from emptying the whole NOT IN test.
            SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--دریافت نقدی" & vbCrLf
            ' TR_Cash rows of type 1 raise the coffer; type 2 rows of the same table lower it as
            ' Bes_1, so the type decides the side.
            SqlStr_ &= "SELECT @Bed_2 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Cash A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_CashType_ID = 1)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه از حساب بانکی - بانک به صندوق" & vbCrLf
            ' TR_BankTransaction type 2 is the bank method's Bes_1, so the amount leaves the
            ' account and arrives here.
            SqlStr_ &= "SELECT @Bed_3 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه از سایر صندوقها - صندوق به صندوق" & vbCrLf
            ' Receiving side of TR_CofferToCoffer; Bes_3 reads the same table on the sending side.
            SqlStr_ &= "SELECT @Bed_4 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_CofferToCoffer A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID_To = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "--------------------------" & ControlChars.NewLine
            SqlStr_ &= "--عوامل افزایش موجودی صندوق در آینده نزدیک" & vbCrLf
            ' When the flag is False nothing is appended and Bed_5 stays 0.
            If Show_ChequeRec_VosolNashode_ = True Then
                SqlStr_ &= "--------------------------" & vbCrLf
                SqlStr_ &= "--چکهای دریافتی وصول نشده" & vbCrLf
                ' Again the header total per detail row.
                SqlStr_ &= "SELECT @Bed_5 = SUM(CRH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Here the coffer is taken from the header (CRH.TR_Coffer_ID), whereas Bed_1 uses
                ' the detail's TR_Coffer_ID.
                SqlStr_ &= "AND (CRH.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
                ' Actions 1 and 6 belong only to this optional block, so they do not overlap with
                ' the action 2 rows of Bed_1.
                SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID IN(1,6))" & vbCrLf
                ' The header date FDate2 is the cut-off for this block, not the detail FDate.
                SqlStr_ &= "AND (CRH.FDate2 < @FDate) --تاریخ سررسید چک لحاظ شده است" & vbCrLf
                SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
                SqlStr_ &= "--------------------------" & vbCrLf
            End If
            ' Independent of the previous flag; each block is appended or omitted on its own.
            If Show_ChequeRec_Bargashti_ = True Then
                SqlStr_ &= "--چکهای دریافتی برگشتی" & vbCrLf
                SqlStr_ &= "SELECT @Bed_6 = SUM(CRH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (CRH.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
                ' Actions 3 and 8 are counted here on the Bed_ side with the same header coffer
                ' and FDate2 filters as Bed_5.
                SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID IN(3,8))" & vbCrLf
                SqlStr_ &= "AND (CRH.FDate2 < @FDate) --تاریخ سررسید چک لحاظ شده است" & vbCrLf
                SqlStr_ &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
                SqlStr_ &= "--------------------------" & vbCrLf
            End If
            ' The Bes_ blocks below have no flags and are part of every batch.
            SqlStr_ &= "--عوامل کاهش موجودی حساب بانکی" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--پرداخت نقدی" & vbCrLf
            ' Type 2 of TR_Cash, the counterpart of Bed_2.
            SqlStr_ &= "SELECT @Bes_1 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Cash A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_CashType_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)  " & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه به حساب بانکی - صندوق به بانک" & vbCrLf
            ' TR_BankTransaction type 1 here is the bank method's Bed_1, so the amount leaves this
            ' coffer and enters the account.
            SqlStr_ &= "SELECT @Bes_2 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)  " & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--انتقال وجه به سایر صندوقها - صندوق به صندوق" & vbCrLf
            ' Sending side of TR_CofferToCoffer, paired with Bed_4.
            SqlStr_ &= "SELECT @Bes_3 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_CofferToCoffer A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Coffer_ID_From = @TR_Coffer_ID)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)  " & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            ' The opening balance comes from the TR_Coffer row, not from any transaction table.
            SqlStr_ &= "--مانده بدهکار اول دوره صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @MonBed_AvalDore AS MONEY --مانده بدهکار اول دوره صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @RemainedTot AS MONEY --مانده اول دوره صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @AC_Fix_RemainedType_ID AS TINYINT --نوع مانده اول دوره صندوق" & vbCrLf
            ' Read by RowID alone; a missing coffer row leaves both variables NULL and the final
            ' result NULL.
            SqlStr_ &= "SELECT @RemainedTot = ISNULL(A.RemainedTot,0)" & vbCrLf
            SqlStr_ &= ",@AC_Fix_RemainedType_ID = A.AC_Fix_RemainedType_ID " & ControlChars.NewLine
            SqlStr_ &= "FROM TR_Coffer A" & vbCrLf
            ' No company filter is applied to the master row, only to the transaction sums.
            SqlStr_ &= "WHERE (A.RowID = @TR_Coffer_ID)" & ControlChars.NewLine
            ' Same mapping as for bank accounts: types 1 and 2 keep RemainedTot, type 3 negates
            ' it, any other code leaves @MonBed_AvalDore NULL.
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 1 --بدون مانده" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 2 --بدهکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 3 --بستانکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = -(@RemainedTot)" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "--------------------------" & vbCrLf
            SqlStr_ &= "--محاسبه مانده بدهکار صندوق" & vbCrLf
            SqlStr_ &= "DECLARE @MonBed AS MONEY" & vbCrLf
            SqlStr_ &= "SET @MonBed = 0" & vbCrLf
            ' Required because any SUM over no rows assigned NULL; one NULL left here would make
            ' @MonBed NULL.
            SqlStr_ &= "IF @Bed_1 IS NULL SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_2 IS NULL SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_3 IS NULL SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_4 IS NULL SET @Bed_4 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_5 IS NULL SET @Bed_5 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_6 IS NULL SET @Bed_6 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_1 IS NULL SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_2 IS NULL SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_3 IS NULL SET @Bes_3 = 0" & vbCrLf
            ' Example: opening type 2 with RemainedTot 500, Bed_2 1200 and Bes_1 900, others 0,
            ' gives (500 + 1200) - 900 = 800.
            SqlStr_ &= "SET @MonBed = (@MonBed_AvalDore + @Bed_1 + @Bed_2 + @Bed_3 + @Bed_4 + @Bed_5 + @Bed_6) - (@Bes_1 + @Bes_2 + @Bes_3 )" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "--نمایش مانده بدهکار صندوق" & ControlChars.NewLine
            SqlStr_ &= "--اگر مقدار منفی باشد یعنی بستانکار است" & ControlChars.NewLine
            ' The single value returned to ExecuteScalar; a negative value means more went out
            ' than came in.
            SqlStr_ &= "SELECT @MonBed AS MonBed" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            ' Same wrapping as in the bank method.
            Dim Str_ As String = ""
            ' Uncommitted rows are visible to these sums as well.
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= SqlStr_ & ControlChars.NewLine
            Str_ &= "" & vbCrLf

            ' Opened inside Try so a connection failure ends up in Err_.
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Str_
                ' Same long timeout as the other balance queries.
                .CommandTimeout = 2000
                With .Parameters
                    ' The batch refers to exactly these three names; @TR_Coffer_ID replaces the
                    ' account parameter of the bank method.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@TR_Coffer_ID", TR_Coffer_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With

                ' The scalar is passed to GetNumericValue with 0 as the default argument.
                Res_ = GetNumericValue(.ExecuteScalar, 0)
            End With
        Catch Sqlexp As SqlClient.SqlException
            ' Kept before the general handler for the same reason as in the bank method.
            With Err_
                .ErrDesc = Sqlexp.Message
                .ErrNumber = Err.Number & "/" & Sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "MondehBedehkarCoffer_For_One_Coffer"
            End With
        Catch Ex As Exception
            ' Records failures that are not SqlException through the VB Err object.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "MondehBedehkarCoffer_For_One_Coffer"
            End With
        Finally
            ' Releases the command in every path.
            Cmd.Dispose()

            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' 0 after a failure; Err_ tells the caller whether the value is real.
        Return Res_
    End Function

    ''' <summary>
    ''' Returns the debit balance of one person for the current company from rows dated before
    ''' FDate_. The result is the opening balance plus Bed_1 to Bed_7 minus Bes_1 to Bes_7, where
    ''' Bed_ collects what was paid or handed to the person and Bes_ what was received from or
    ''' returned by them. Show_ChequeTazmini_ = False restricts every cheque block to
    ''' TR_Fix_ChequeType_ID = 1; Show_Safteh_ = True adds the four TR_SafteD blocks, which
    ''' otherwise stay 0.
    ''' </summary>
    Public Function MondehBedehkarPerson_For_One_Person( _
        ByVal GN_Person_ID_ As Long, _
        ByVal FDate_ As String, _
        ByVal Show_ChequeTazmini_ As Boolean, _
        ByVal Show_Safteh_ As Boolean) As Decimal
        ' As in the other methods, 0 also stands for failure.
        Dim Res_ As Decimal = 0

        ' Same shared connection string and the same open-late, close-in-Finally pattern.
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            ' Here the Bes_ group is declared first, but the order of declarations does not change
            ' the formula.
            Dim SqlStr_ As String = ""

            SqlStr_ &= "--مانده حساب بدهکار یک شخص تا تاریخ مشخص" & ControlChars.NewLine
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--DECLARE @FDate AS CHAR(10)= '1392/12/29' --تاریخی که محاسبه تا آن تاریخ انجام خواهد شده"" & vbCrLf"
            SqlStr_ &= "--DECLARE @GN_Person_ID AS BIGINT = 13" & vbCrLf
            SqlStr_ &= "--DECLARE @GN_Company_ID AS SMALLINT = 1" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--بابت دریافتها شخص بستانکار می شود" & vbCrLf
            ' Bes_1 to Bes_7 are subtracted: money or paper that came from the person lowers what
            ' they owe.
            SqlStr_ &= "DECLARE @Bes_1 AS MONEY --دریافت نقدی" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_2 AS MONEY --دریافت چک" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_3 AS MONEY --دریافت سفته" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_4 AS MONEY --حواله واریزی به بانک" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_5 AS MONEY --استرداد چک پرداختی" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_6 AS MONEY --استرداد چک دریافتی واگذار شده" & vbCrLf
            SqlStr_ &= "DECLARE @Bes_7 AS MONEY --استرداد سفته پرداختی" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--بابت پرداختها شخص بدهکار می شود" & vbCrLf
            ' Bed_1 to Bed_7 are added: money or paper given to the person raises what they owe.
            SqlStr_ &= "DECLARE @Bed_1 AS MONEY --پرداخت نقدی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_2 AS MONEY --پرداخت چک" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_3 AS MONEY --پرداخت سفته" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_4 AS MONEY --واگذاری چک دریافتی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_5 AS MONEY --واگذاری چک پرداختی استرداد شده" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_6 AS MONEY --عودت دادن چک دریافتی" & vbCrLf
            SqlStr_ &= "DECLARE @Bed_7 AS MONEY --عودت دادن سفته دریافتی" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf

            SqlStr_ &= "--مقادیر پیش فرض متغیرها" & ControlChars.NewLine
            ' Defaults matter for the Safteh blocks that may be omitted; the other variables are
            ' overwritten by their SELECT.
            SqlStr_ &= "SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_3 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_4 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_5 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_6 = 0" & vbCrLf
            SqlStr_ &= "SET @Bes_7 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "SET @Bed_4 = 0" & ControlChars.NewLine
            SqlStr_ &= "SET @Bed_5 = 0" & ControlChars.NewLine
            SqlStr_ &= "SET @Bed_6 = 0" & ControlChars.NewLine
            SqlStr_ &= "SET @Bed_7 = 0" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--مقدار دهی متغیرها از روی اطلاعات سیستم خزانه داری" & ControlChars.NewLine
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--دریافت نقدی" & vbCrLf
            ' Cash received from the person is TR_Cash type 1, the same type the coffer method
            ' adds as Bed_2.
            SqlStr_ &= "SELECT @Bes_1 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Cash A" & ControlChars.NewLine
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_CashType_ID = 1)" & vbCrLf
            ' Rows with a BN_AccountTransaction_ID are left out of this sum; the same test is
            ' applied to Bed_1 and Bes_4.
            SqlStr_ &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--دریافت چک" & vbCrLf
            ' The person is taken from the header (CRH.GN_Person_ID) and the header total is
            ' summed per detail row of action 1.
            SqlStr_ &= "SELECT @Bes_2 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (CRH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 1)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' With the flag False each cheque block gets this extra filter, so only cheques whose
            ' TR_Fix_ChequeType_ID is 1 are counted; True removes the restriction.
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            ' All four TR_SafteD blocks use this same flag and are appended only when it is True.
            If Show_Safteh_ = True Then
                SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
                SqlStr_ &= "--دریافت سفته" & ControlChars.NewLine
                ' Sums the header total SH.Tot per detail row, the person taken from the header.
                SqlStr_ &= "SELECT @Bes_3 = SUM(SH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_SafteD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                SqlStr_ &= "AND (A.TR_Fix_SafteAction_ID = 1)" & vbCrLf
                SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
                SqlStr_ &= "----------------------------------------------------" & vbCrLf
            End If
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--حواله واریزی به بانک" & vbCrLf
            ' Drafts are matched to the person by the draft row itself and dated by FDate1, as in
            ' the bank method.
            SqlStr_ &= "SELECT @Bes_4 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Draft A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStr_ &= "AND (A.FDate1 < @FDate)" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--استرداد چک پرداختی" & vbCrLf
            ' Action 4 of TR_ChequePayD, filtered by the person on the detail row and summing the
            ' detail Tot.
            SqlStr_ &= "SELECT @Bes_5 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequePayAction_ID = 4)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' The same cheque-type restriction as for received cheques.
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--استرداد چک دریافتی واگذار شده" & vbCrLf
            ' Unlike Bes_2, this block takes the person from the detail row (A.GN_Person_ID), so
            ' it counts cheques whose action 6 row names this person.
            SqlStr_ &= "SELECT @Bes_6 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 6)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' Cheque-type restriction applied when Show_ChequeTazmini_ is False.
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            ' Omitted along with the other Safteh blocks when Show_Safteh_ is False.
            If Show_Safteh_ = True Then
                SqlStr_ &= "--دریافت از طرف حساب" & ControlChars.NewLine
                SqlStr_ &= "--استرداد سفته پرداختی" & vbCrLf
                ' Action 4 of TR_SafteD on the Bes_ side, person from the header.
                SqlStr_ &= "SELECT @Bes_7 = SUM(SH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_SafteD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                SqlStr_ &= "AND (A.TR_Fix_SafteAction_ID = 4)" & vbCrLf
                SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
                SqlStr_ &= "----------------------------------------------------" & vbCrLf
            End If

            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت نقدی" & vbCrLf
            ' Type 2 of TR_Cash, the coffer method's Bes_1, with the same BN_AccountTransaction_ID
            ' exclusion as Bes_1 here.
            SqlStr_ &= "SELECT @Bed_1 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_Cash A" & ControlChars.NewLine
            ' The joined TR_Fix_CashType row is not used in any filter or sum; the type test reads
            ' A.TR_Fix_CashType_ID directly.
            SqlStr_ &= "LEFT JOIN TR_Fix_CashType CT ON A.TR_Fix_CashType_ID = CT.RowID" & ControlChars.NewLine
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_CashType_ID = 2)" & vbCrLf
            SqlStr_ &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت چک" & vbCrLf
            ' Actions 1 and 3 of TR_ChequePayD, the person taken from the detail row.
            SqlStr_ &= "SELECT @Bed_2 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequePayAction_ID IN(1,3))" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            ' Cheque-type restriction, as in every cheque block.
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            ' Third of the four Safteh blocks.
            If Show_Safteh_ = True Then
                SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
                SqlStr_ &= "--پرداخت سفته" & vbCrLf
                ' Action 3 of TR_SafteD on the Bed_ side; action 4 is on the Bes_ side, so the
                ' action code decides the sign.
                SqlStr_ &= "SELECT @Bed_3 = SUM(SH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_SafteD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                SqlStr_ &= "AND (A.TR_Fix_SafteAction_ID = 3)" & vbCrLf
                SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
                SqlStr_ &= "----------------------------------------------------" & vbCrLf
            End If
            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--واگذاری چک دریافتی" & vbCrLf
            ' Action 4 of TR_ChequeRecD with the person on the detail row, so a received cheque
            ' passed on to this person raises their debit.
            SqlStr_ &= "SELECT @Bed_4 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 4)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--واگذاری چک پرداختی استرداد شده" & vbCrLf
            ' Action 5 of TR_ChequePayD on the Bed_ side, against action 4 in Bes_5.
            SqlStr_ &= "SELECT @Bed_5 = SUM(A.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequePayAction_ID = 5)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
            SqlStr_ &= "--عودت دادن چک دریافتی" & vbCrLf
            ' Action 9, with the person taken from the header like Bes_2, so it offsets cheques
            ' first received from the same person.
            SqlStr_ &= "SELECT @Bed_6 = SUM(CRH.Tot)" & vbCrLf
            SqlStr_ &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr_ &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND (CRH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStr_ &= "AND (A.TR_Fix_ChequeRecAction_ID = 9)" & vbCrLf
            SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
            If Show_ChequeTazmini_ = False Then
                SqlStr_ &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            ' Last Safteh block; omitted with the others when the flag is False.
            If Show_Safteh_ = True Then
                SqlStr_ &= "--پرداخت به طرف حساب" & ControlChars.NewLine
                SqlStr_ &= "--عودت دادن سفته دریافتی" & vbCrLf
                ' Action 2 of TR_SafteD with the person from the header.
                SqlStr_ &= "SELECT @Bed_7 = SUM(SH.Tot)" & vbCrLf
                SqlStr_ &= "FROM TR_SafteD A" & vbCrLf
                SqlStr_ &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_ &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                SqlStr_ &= "AND (A.TR_Fix_SafteAction_ID = 2)" & vbCrLf
                SqlStr_ &= "AND (A.FDate < @FDate)" & vbCrLf
                SqlStr_ &= "----------------------------------------------------" & vbCrLf
            End If

            ' The opening balance is read from the GN_Person row.
            SqlStr_ &= "--مانده بدهکار اول دوره شخص" & ControlChars.NewLine
            SqlStr_ &= "DECLARE @MonBed_AvalDore AS MONEY --مانده بدهکار اول دوره شخص" & vbCrLf
            SqlStr_ &= "DECLARE @RemainedTot AS MONEY --مانده اول دوره شخص" & vbCrLf
            SqlStr_ &= "DECLARE @AC_Fix_RemainedType_ID AS TINYINT --نوع مانده اول دوره شخص" & vbCrLf
            ' Read by RowID alone; without a matching row the variables stay NULL and so does the
            ' final result.
            SqlStr_ &= "SELECT @RemainedTot = ISNULL(A.RemainedTot,0)" & vbCrLf
            SqlStr_ &= ",@AC_Fix_RemainedType_ID = A.AC_Fix_RemainedType_ID " & ControlChars.NewLine
            SqlStr_ &= "FROM GN_Person A" & vbCrLf
            SqlStr_ &= "WHERE (A.RowID = @GN_Person_ID)" & vbCrLf
            ' Types 1 and 2 keep RemainedTot, type 3 negates it; another code leaves the opening
            ' NULL.
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 1 --بدون مانده" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 2 --بدهکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = @RemainedTot" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "IF @AC_Fix_RemainedType_ID = 3 --بستانکار" & vbCrLf
            SqlStr_ &= "BEGIN" & vbCrLf
            SqlStr_ &= vbTab & "SET @MonBed_AvalDore = -(@RemainedTot)" & vbCrLf
            SqlStr_ &= "END" & vbCrLf
            SqlStr_ &= "--محاسبه مانده بدهکار حساب شخص" & vbCrLf
            ' Resets every NULL left by a SUM over no rows; without this, a person with no cash
            ' rows at all would get a NULL balance.
            SqlStr_ &= "IF @Bes_1 IS NULL SET @Bes_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_2 IS NULL SET @Bes_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_3 IS NULL SET @Bes_3 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_4 IS NULL SET @Bes_4 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_5 IS NULL SET @Bes_5 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_6 IS NULL SET @Bes_6 = 0" & vbCrLf
            SqlStr_ &= "IF @Bes_7 IS NULL SET @Bes_7 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_1 IS NULL SET @Bed_1 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_2 IS NULL SET @Bed_2 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_3 IS NULL SET @Bed_3 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_4 IS NULL SET @Bed_4 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_5 IS NULL SET @Bed_5 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_6 IS NULL SET @Bed_6 = 0" & vbCrLf
            SqlStr_ &= "IF @Bed_7 IS NULL SET @Bed_7 = 0" & vbCrLf
            SqlStr_ &= "DECLARE @MonBed AS MONEY" & ControlChars.NewLine
            SqlStr_ &= "SET @MonBed = 0" & ControlChars.NewLine
            ' Example: opening type 3 with RemainedTot 200, Bed_1 1000 and Bes_2 600, all others
            ' 0, gives (-200 + 1000) - 600 = 200, a debit of 200.
            SqlStr_ &= "SET @MonBed = (@MonBed_AvalDore + @Bed_1 + @Bed_2 + @Bed_3 + @Bed_4 + @Bed_5 + @Bed_6 + @Bed_7) - (@Bes_1 + @Bes_2 + @Bes_3 + @Bes_4 + @Bes_5 + @Bes_6 + @Bes_7)" & ControlChars.NewLine
            SqlStr_ &= "----------------------------------------------------" & ControlChars.NewLine
            SqlStr_ &= "--نمایش مانده بدهکار" & ControlChars.NewLine
            SqlStr_ &= "--اگر مقدار منفی باشد یعنی بستانکار است" & ControlChars.NewLine
            ' Single value read by ExecuteScalar; negative means the person is owed money.
            SqlStr_ &= "SELECT @MonBed AS MonBed" & vbCrLf
            SqlStr_ &= "----------------------------------------------------" & vbCrLf
            SqlStr_ &= "" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            Dim Str_ As String = ""
            ' Same isolation prefix as the other two methods.
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= SqlStr_ & ControlChars.NewLine
            Str_ &= "" & vbCrLf

            ' Opened inside Try so its failure is recorded in Err_.
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Str_
                .CommandTimeout = 2000
                With .Parameters
                    ' Only the three names used by the batch are bound; the flags act at build
                    ' time, not as SQL parameters.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@GN_Person_ID", GN_Person_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With

                ' GetNumericValue receives the scalar and 0 as its default argument.
                Res_ = GetNumericValue(.ExecuteScalar, 0)
            End With
        Catch Sqlexp As SqlClient.SqlException
            ' Records the SQL message and both error numbers; the method then returns 0.
            With Err_
                .ErrDesc = Sqlexp.Message
                .ErrNumber = Err.Number & "/" & Sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "MondehBedehkarPerson_For_One_Person"
            End With
        Catch Ex As Exception
            ' Non-SQL failures go through the VB Err object.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "MondehBedehkarPerson_For_One_Person"
            End With
        Finally
            ' Releases the command whether the query succeeded or not.
            Cmd.Dispose()

            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' 0 after a failure, so callers must check Err_ to know whether the balance is real.
        Return Res_
    End Function
#End Region

End Class
End Namespace
