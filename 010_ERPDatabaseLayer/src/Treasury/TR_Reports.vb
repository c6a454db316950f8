Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports System.Data.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Treasury
''' <summary>
''' TR_Reports returns report tables for one bank account, one coffer or one person. Each method
''' builds a UNION ALL of SELECTs, one per source table or action, wraps it in an outer query that
''' adds the caller's filter and a date order, and fills a DataTable through a SqlDataAdapter. No
''' method keeps state between calls: each opens its own connection from CnString and scopes every
''' branch to CurrentCompanyInfo_.RowID. The Mojodi and Bill methods then walk the filled rows once
''' to write a running balance, seeded by a TR_Functions call.
''' </summary>
Public Class TR_Reports

    ''' <summary>
    ''' Every catch block joins this prefix to the method name to fill Err_.ErrRutine. The trailing
    ''' dot lets the name be appended directly, giving for example
    ''' "ERP_DatabaseLayer.Treasury.TR_Reports.AghlamBaz_Khazane_For_One_BankAccount".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Reports."

    ''' <summary>
    ''' Returns rows for one bank account from nine source branches, dated from FDate_1_ to
    ''' FDate_2_, that no TR_BankBillContrast row points to. The first five branches put the amount
    ''' in BedTot and 0 in BesTot; the four after the separator do the opposite. Where_ is pasted
    ''' verbatim after WHERE (1=1), so it must be empty or start with AND/OR, and it may only name
    ''' the union's output columns.
    ''' </summary>
    Public Function AghlamBaz_Khazane_For_One_BankAccount(ByVal TR_BankAccount_ID_ As Long, _
                                                          ByVal FDate_1_ As String, _
                                                          ByVal FDate_2_ As String, _
                                                          ByVal Where_ As String) As DataTable
        ' Fill creates the result table inside this DataSet, and the method returns its Tables(0).
        Dim Ds_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        ' The connection is created here but opened only after the SQL text is complete, so an
        ' error while building the text never leaves a connection open.
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            ' SqlStr1 collects the whole inner union. Each fragment must end in a line break
            ' wherever the next fragment could otherwise merge with it into one invalid or
            ' commented-out SQL line.
            Dim SqlStr1 As String = ""

            ' Lines that start with "--" are SQL line comments. Each one is followed by vbCrLf;
            ' without that break, the first SELECT or UNION ALL after it would become part of the
            ' comment and silently disappear from the query.
            SqlStr1 &= "--اقلام باز خزانه" & vbCrLf
            'افزایش موجودی حساب بانکی
            SqlStr1 &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از صندوق به بانک
            SqlStr1 &= "--انتقال وجه از صندوق به بانک" & vbCrLf
            ' The first branch of a UNION ALL fixes the column names for the whole union. Later
            ' branches are matched by position only, so their aliases are ignored. The outer query
            ' and Where_ therefore see RowID, TR_Fix_AffectedInBankType_ID,
            ' TR_Fix_AffectedInBankCategory_ID, TR_Fix_AffectedInBankCategory_ID_N,
            ' TR_Fix_AffectedInBankType_N, FDate, DocumentNumber, BedTot and BesTot. Every later
            ' branch must keep this nine-column order.
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            ' This fragment has no vbCrLf, but the next one begins with a comma, so both columns
            ' land on one SQL line and stay valid. The same pattern repeats in every branch below.
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            SqlStr1 &= ",A.FishNo AS DocumentNumber" & vbCrLf
            SqlStr1 &= ",A.Tot AS BedTot" & vbCrLf
            ' CAST(0 AS MONEY) gives this position a money type in the branch that names it. The
            ' later branches supply a bare 0 or a Tot column here, and SQL Server types the union
            ' column by the highest-precedence type among all branches.
            SqlStr1 &= ",CAST(0 AS MONEY) AS BesTot" & vbCrLf
            SqlStr1 &= "FROM TR_BankTransaction A" & vbCrLf
            ' This LEFT JOIN, together with the BBC.RowID IS NULL test further down, works as an
            ' anti-join. A transaction survives only if no contrast row links to it through
            ' TR_BankTransaction_ID. Because every matched row is removed, the join can never
            ' repeat a surviving row, even when several contrast rows would match.
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankTransaction_ID" & vbCrLf
            ' The join condition does not involve the transaction; it attaches the single
            ' TR_Fix_AffectedInBankType row with RowID 100 to every row of this branch, so they
            ' all carry that row's id, caption and category. If that lookup row is absent, the
            ' LEFT JOIN still keeps the transactions, with NULL in the four label columns.
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 100" & vbCrLf
            ' The category is reached through the type row, so its caption is NULL whenever the
            ' type row is missing or has no category.
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            ' Every branch filters on the same @GN_Company_ID, @TR_BankAccount_ID and date-range
            ' parameters. A new branch can reuse them without binding anything new.
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' This branch takes only TR_BankTransaction rows with TR_Fix_BankTransactionType_ID =
            ' 1. Type 2 rows of the same table appear later, in the branch joined to lookup row
            ' 200, with the amount on the BesTot side.
            SqlStr1 &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            ' BETWEEN includes both ends. The bounds are bound as strings, so the comparison is
            ' textual: FDate values and both bounds must share one fixed-width layout for the
            ' range, and the later ORDER BY, to follow calendar order.
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStr1 &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'واریز به بانک
            SqlStr1 &= "--واریز به بانک" & vbCrLf
            ' UNION ALL keeps every row and does no duplicate-removal pass. Rows from different
            ' source tables that happen to share a RowID are all kept, and each is told apart by
            ' its TR_Fix_AffectedInBankType_ID.
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            ' FishNo fills the DocumentNumber position; its own name is dropped because the first
            ' branch already named this column.
            SqlStr1 &= ",A.FishNo" & vbCrLf
            SqlStr1 &= ",A.Tot " & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            ' TR_BankTransaction_2 has no fixed type column of its own, so the branch reaches
            ' TR_Fix_BankTransactionType_ID through TR_BankTransactionType.
            SqlStr1 &= "FROM TR_BankTransaction_2 A" & vbCrLf
            ' TR_BankTransaction_2 rows are linked to contrast rows through
            ' TR_BankTransaction_2_ID, a separate column from the one used for TR_BankTransaction.
            ' Each source table has its own link column in TR_BankBillContrast.
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankTransaction_2_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 101" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            ' The later test on BTT.TR_Fix_BankTransactionType_ID = 1 makes this LEFT JOIN behave
            ' as an inner join. A TR_BankTransaction_2 row with no matching TR_BankTransactionType
            ' row fails that test and drops out.
            SqlStr1 &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BTT.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStr1 &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'اعلام وصول چک دریافتی به حساب خوابانده شده
            SqlStr1 &= "--اعلام وصول چک دریافتی به حساب خوابانده شده" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            ' The serial and the amount come from the header TR_ChequeRecH. The detail row
            ' supplies only the date, the bank account and the action used in the filters.
            SqlStr1 &= ",CRH.Serial" & vbCrLf
            SqlStr1 &= ",CRH.Tot " & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_ChequeRecD_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 102" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            ' If a detail row has no header, the LEFT JOIN keeps it with NULL in the serial and
            ' amount positions.
            SqlStr1 &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Only detail rows whose TR_Fix_ChequeRecAction_ID is 7 belong to this branch. The
            ' account is read from the detail row itself, not from its header.
            SqlStr1 &= "AND (A.TR_Fix_ChequeRecAction_ID = 7)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStr1 &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از سایر حسابهای بانکی
            SqlStr1 &= "--انتقال وجه از سایر حسابهای بانکی" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            ' DocNo is cast to NVARCHAR(100) so this branch always supplies text in the
            ' DocumentNumber position, whatever DocNo's own type. The other branches put FishNo or
            ' serial values in that same position.
            SqlStr1 &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStr1 &= ",A.Tot" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            ' TR_BankToBank is read twice. This branch matches TR_BankAccount_ID_To and puts the
            ' amount in BedTot; the branch joined to lookup row 201 matches TR_BankAccount_ID_From
            ' and puts it in BesTot. A transfer therefore shows as an increase on the receiving
            ' account's report and a decrease on the sending account's report.
            SqlStr1 &= "FROM TR_BankToBank A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankToBank_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 103" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' This branch uses the destination-account column instead of TR_BankAccount_ID, which
            ' is why it does not share the filter line used by the other branches.
            SqlStr1 &= "AND (A.TR_BankAccount_ID_To = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStr1 &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'حواله های واریزی
            SqlStr1 &= "--حواله های واریزی" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            ' TR_Draft supplies FDate1 in the FDate position and is filtered on FDate1 as well, so
            ' its sorting and its range test use the same value.
            SqlStr1 &= ",A.FDate1" & vbCrLf
            SqlStr1 &= ",A.Serial" & vbCrLf
            SqlStr1 &= ",A.Tot" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= "FROM TR_Draft A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_Draft_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 104" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            ' The date-range test is on FDate1 here, unlike every other branch of this method,
            ' which tests FDate.
            SqlStr1 &= "AND (A.FDate1 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            '=============================================
            'کاهش موجودی حساب بانکی
            SqlStr1 &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از بانک به صندوق
            SqlStr1 &= "--انتقال وجه از بانک به صندوق" & vbCrLf
            ' From this branch on, the amount moves to the ninth position (BesTot) and 0 goes to
            ' BedTot. That one swap is the only thing that separates decreasing branches from
            ' increasing ones for any consumer summing the table.
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            SqlStr1 &= ",A.FishNo AS DocumentNumber" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= ",A.Tot " & vbCrLf
            SqlStr1 &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankTransaction_ID" & vbCrLf
            ' Lookup row 200 labels TR_BankTransaction rows of type 2. The increasing branch above
            ' labels type 1 rows of the same table with row 100, so each row of that table falls
            ' into at most one of the two branches.
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 200" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'کاهش موجودی حساب بانکی
            SqlStr1 &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه به سایر حسابهای بانکی
            SqlStr1 &= "--انتقال وجه به سایر حسابهای بانکی" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            ' The DocNo cast matches the one in the incoming-transfer branch, so both sides of a
            ' transfer show the same document text.
            SqlStr1 &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= ",A.Tot" & vbCrLf
            SqlStr1 &= "FROM TR_BankToBank A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankToBank_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 201" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID_From = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'کاهش موجودی حساب بانکی
            SqlStr1 &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'برداشت از بانک
            SqlStr1 &= "--برداشت از بانک" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            ' FishNo again fills the DocumentNumber position, as in the incoming
            ' TR_BankTransaction_2 branch.
            SqlStr1 &= ",A.FishNo" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= ",A.Tot " & vbCrLf
            SqlStr1 &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankTransaction_2_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 202" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BTT.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'کاهش موجودی حساب بانکی
            SqlStr1 &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'پاس کردن چک پرداختی
            SqlStr1 &= "--پاس کردن چک پرداختی" & vbCrLf
            SqlStr1 &= "UNION ALL" & vbCrLf
            SqlStr1 &= "SELECT A.RowID" & vbCrLf
            SqlStr1 &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStr1 &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStr1 &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStr1 &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStr1 &= ",A.FDate" & vbCrLf
            SqlStr1 &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStr1 &= ",0 " & vbCrLf
            SqlStr1 &= ",A.Tot " & vbCrLf
            ' Paid-cheque detail rows carry no bank account of their own. The account is found
            ' through the chain TR_ChequePayH, TR_ChequeBookPage, TR_ChequeBook.
            SqlStr1 &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_ChequePayD_ID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 203" & vbCrLf
            SqlStr1 &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Filtering on CB.TR_BankAccount_ID turns the whole LEFT JOIN chain into an inner one:
            ' a detail whose header, page or book is missing yields NULL here and is dropped.
            SqlStr1 &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Only TR_Fix_ChequePayAction_ID values 2 and 3 are counted in this branch.
            SqlStr1 &= "AND (A.TR_Fix_ChequePayAction_ID IN(2,3))" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStr1 &= "" & vbCrLf


            Dim Str_Final As String = ""
            ' SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED holds for the rest of this batch.
            ' The SELECT therefore reads without waiting on row locks, and it can include rows
            ' written by transactions that have not yet committed. The SET statement returns no
            ' result set, so the SELECT's rows remain the only table the adapter fills.
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            ' Wrapping the union as a derived table named Q lets Where_ and ORDER BY refer to the
            ' union's output column names. They cannot refer to the per-branch source columns.
            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStr1 & ")Q" & vbCrLf
            ' WHERE (1=1) always holds, so Where_ can be an empty string or a chain of AND clauses
            ' without the caller knowing whether a WHERE clause already exists.
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            ' Rows sort by FDate and then by RowID. RowIDs from different source tables can be
            ' equal, and SQL Server gives no fixed order between two rows that tie on both keys.
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            ' The connection is opened only after the command text is complete; Fill then uses
            ' this already-open connection.
            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds
                ' before the client aborts it.
                .CommandTimeout = 2000

                ' The company comes from CurrentCompanyInfo_.RowID, not from a method argument, so
                ' the result is always limited to the company held there when the call runs.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                ' Both date bounds are passed as .NET strings, so AddWithValue binds them as
                ' NVARCHAR. The comparison in every BETWEEN is therefore textual.
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Because the connection was opened before Fill, the adapter leaves it open after
            ' filling. The Finally block is what closes it.
            Adapter_.Fill(Ds_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "AghlamBaz_Khazane_For_One_BankAccount"
            End With
            Throw

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "AghlamBaz_Khazane_For_One_BankAccount"
            End With
            Throw


        Finally
            ' The Finally block runs both after success and after a rethrow. It disposes the
            ' command and the adapter, and closes the connection only if it reached the Open
            ' state, since Open itself may be what failed.
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        ' This line is reached only when no exception occurred, because both catch blocks rethrow.
        ' Tables(0) is the table that Fill created for the single SELECT.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns TR_BankBill rows for one bank account that no TR_BankBillContrast row points to.
    ''' IsFilterFDate_ decides whether the date range applies at all. The output has TR_BankBill's
    ''' own columns rather than the nine-column treasury layout, so Where_ must use those column
    ''' names.
    ''' </summary>
    Public Function AghlamBaz_BankBill_For_One_BankAccount(ByVal TR_BankAccount_ID_ As Long, _
                                                           ByVal IsFilterFDate_ As Boolean, _
                                                           ByVal FDate_1_ As String, _
                                                           ByVal FDate_2_ As String, _
                                                           ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim SqlStr1 As String = ""


            'تا ریخ را دور زد

            '----------------------------------------------
            SqlStr1 &= "SELECT A.*" & vbCrLf
            SqlStr1 &= "FROM TR_BankBill A" & vbCrLf
            ' Bank bill rows are matched to contrast rows through TR_BankBill_ID; with BBC.RowID
            ' IS NULL below, only unmatched bill rows remain.
            SqlStr1 &= "LEFT JOIN TR_BankBillContrast BBC ON A.RowID = BBC.TR_BankBill_ID" & vbCrLf
            SqlStr1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1 &= "AND (BBC.RowID IS NULL)" & vbCrLf
            ' When IsFilterFDate_ is False, no date condition is added and every unmatched bill of
            ' the account is returned. @FDate_1 and @FDate_2 are still bound, and SQL Server
            ' accepts parameters that the text never uses.
            If IsFilterFDate_ = True Then
                SqlStr1 &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            End If
            ' This empty fragment only adds a line break before the derived table's closing
            ' parenthesis.
            SqlStr1 &= "" & vbCrLf



            Dim Str_Final As String = ""
            ' The same READ UNCOMMITTED prefix as in the treasury query, so bill rows still in an
            ' open transaction can appear.
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStr1 & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(Ds_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "AghlamBaz_BankBill_For_One_BankAccount"
            End With
            Throw

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "AghlamBaz_BankBill_For_One_BankAccount"
            End With
            Throw


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the same nine treasury branches, columns and amount sides as
    ''' AghlamBaz_Khazane_For_One_BankAccount, with the contrast condition reversed. A row is kept
    ''' only if its RowID appears in the matching link column of some TR_BankBillContrast row of the
    ''' current company. Where_, the ordering and the error handling work as in that method.
    ''' </summary>
    Public Function AghlamKhazane_In_BankBillContrast(ByVal TR_BankAccount_ID_ As Long, _
                                                      ByVal FDate_1_ As String, _
                                                      ByVal FDate_2_ As String, _
                                                      ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            ' SqlStrSource plays the same role as SqlStr1 in the open-items query. The branch text
            ' differs only in its contrast test, so a change to a branch's columns or filters
            ' usually needs to be made in both methods.
            Dim SqlStrSource As String = ""

            '----------------------------------------------
            SqlStrSource &= "--اقلام خزانه" & vbCrLf
            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از صندوق به بانک
            SqlStrSource &= "--انتقال وجه از صندوق به بانک" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",A.FishNo AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",A.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BesTot" & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            ' No LEFT JOIN to TR_BankBillContrast appears in these branches. Matching is done with
            ' the IN subquery at the end of each branch, so the contrast table cannot multiply
            ' rows.
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 100" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' An IN subquery is used instead of a join, so a transaction referenced by several
            ' contrast rows still appears once. The subquery is limited to the company, not the
            ' account; the account filter comes from the branch itself. IS NOT NULL keeps only
            ' contrast rows that actually link to this source table.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankTransaction_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankTransaction_ID IS NOT NULL) ))" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'واریز به بانک
            SqlStrSource &= "--واریز به بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",A.FishNo" & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 101" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (BTT.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' The same membership test, applied to TR_BankTransaction_2 through
            ' TR_BankTransaction_2_ID.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankTransaction_2_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankTransaction_2_ID IS NOT NULL) ))" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'اعلام وصول چک دریافتی به حساب خوابانده شده
            SqlStrSource &= "--اعلام وصول چک دریافتی به حساب خوابانده شده" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",CRH.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 102" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 7)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' Received-cheque detail rows are matched through TR_ChequeRecD_ID. Serial and amount
            ' still come from the header, as in the open-items version.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_ChequeRecD_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_ChequeRecD_ID IS NOT NULL) ))" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از سایر حسابهای بانکی
            SqlStrSource &= "--انتقال وجه از سایر حسابهای بانکی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= "FROM TR_BankToBank A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 103" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID_To = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' The incoming transfer branch tests TR_BankToBank_ID. The outgoing branch below tests
            ' the same column, so a transfer linked once is reported as matched on both accounts'
            ' reports.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankToBank_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankToBank_ID IS NOT NULL) ))" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'حواله های واریزی
            SqlStrSource &= "--حواله های واریزی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate1" & vbCrLf
            SqlStrSource &= ",A.Serial" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= "FROM TR_Draft A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 104" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate1 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' Drafts are matched through TR_Draft_ID, and their date range is tested on FDate1.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_Draft_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_Draft_ID IS NOT NULL) ))" & vbCrLf

            '=============================================
            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از بانک به صندوق
            SqlStrSource &= "--انتقال وجه از بانک به صندوق" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",A.FishNo AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 200" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' The decreasing TR_BankTransaction branch uses the same link column as the increasing
            ' one; only the type filter separates the two.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankTransaction_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankTransaction_ID IS NOT NULL) ))" & vbCrLf


            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه به سایر حسابهای بانکی
            SqlStrSource &= "--انتقال وجه به سایر حسابهای بانکی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= "FROM TR_BankToBank A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 201" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID_From = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankToBank_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankToBank_ID IS NOT NULL) ))" & vbCrLf


            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'برداشت از بانک
            SqlStrSource &= "--برداشت از بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",A.FishNo" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 202" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (BTT.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' Withdrawals from TR_BankTransaction_2 are matched through TR_BankTransaction_2_ID,
            ' the same column as the deposits branch.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankTransaction_2_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_BankTransaction_2_ID IS NOT NULL) ))" & vbCrLf


            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'پاس کردن چک پرداختی
            SqlStrSource &= "--پاس کردن چک پرداختی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 203" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' As in the open-items version, only pay actions 2 and 3 count. The account comes from
            ' the cheque book through the LEFT JOIN chain, so rows with a broken chain drop out.
            SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID IN(2,3))" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' Paid-cheque detail rows are matched through TR_ChequePayD_ID.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_ChequePayD_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) AND (BBC.TR_ChequePayD_ID IS NOT NULL) ))" & vbCrLf
            SqlStrSource &= "" & vbCrLf

            '----------------------------------------------


            Dim Str_Final As String = ""
            ' Reads run without waiting on row locks for this batch, as in the other report
            ' methods.
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStrSource & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Fill adds the result table to Ds_; the method returns it after the Finally block.
            Adapter_.Fill(Ds_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "AghlamKhazane_In_BankBillContrast"
            End With
            Throw

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "AghlamKhazane_In_BankBillContrast"
            End With
            Throw


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns TR_BankBill rows for one bank account that some TR_BankBillContrast row of the
    ''' current company already references. IsFilterFDate_ toggles the date range exactly as in
    ''' AghlamBaz_BankBill_For_One_BankAccount, and the output keeps TR_BankBill's own columns.
    ''' </summary>
    Public Function AghlamBankBill_In_BankBillContrast(ByVal TR_BankAccount_ID_ As Long, _
                                                       ByVal IsFilterFDate_ As Boolean, _
                                                       ByVal FDate_1_ As String, _
                                                       ByVal FDate_2_ As String, _
                                                       ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim SqlStrSource As String = ""


            'تا ریخ را دور زد

            '----------------------------------------------

            SqlStrSource &= "SELECT A.*" & vbCrLf
            SqlStrSource &= "FROM TR_BankBill A" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' This subquery has no IS NOT NULL test. That is harmless here, because a NULL in an
            ' IN list never equals any RowID and so can never make a row match.
            SqlStrSource &= "AND (A.RowID IN (SELECT BBC.TR_BankBill_ID FROM TR_BankBillContrast BBC WHERE (BBC.GN_Company_ID = @GN_Company_ID) ))" & vbCrLf
            ' The optional date condition is appended after the membership test. Both are joined
            ' by AND, so their order does not change the result.
            If IsFilterFDate_ = True Then
                SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            End If
            SqlStrSource &= "" & vbCrLf
            '----------------------------------------------


            Dim Str_Final As String = ""
            ' The same READ UNCOMMITTED prefix, so matched bills still inside an open transaction
            ' can be returned.
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStrSource & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Fill puts the single result table into Ds_, which the method returns once the
            ' Finally block has run.
            Adapter_.Fill(Ds_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "AghlamBankBill_In_BankBillContrast"
            End With
            Throw

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "AghlamBankBill_In_BankBillContrast"
            End With
            Throw


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the movements of one bank account between FDate_1_ and FDate_2_, led by a
    ''' carry-forward row, with a running balance written into Mondeh and MondehType after the
    ''' query. Two flags add optional cheque branches. Unlike the contrast reports, it applies no
    ''' TR_BankBillContrast filter and adds TR_POSTransaction rows, so every movement in the range
    ''' counts toward the balance.
    ''' </summary>
    Public Function MojodiBank_For_One_BankAccount(ByVal TR_BankAccount_ID_ As Long, _
                                                   ByVal FDate_1_ As String, _
                                                   ByVal FDate_2_ As String, _
                                                   ByVal Show_ChequePay_DarJarianVosol_ As Boolean, _
                                                   ByVal Show_ChequeRec_DarJarianVosol_ As Boolean, _
                                                   ByVal Where_ As String) As DataTable
        ' Fill writes straight into this DataTable, so later code can read Tbl_.Rows directly
        ' without going through a DataSet.
        Dim Tbl_ As New DataTable
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            ' The union here has thirteen columns: the nine treasury columns plus Mondeh,
            ' MondehType, RowDesc and AffectType. Every branch, optional ones included, must keep
            ' that order.
            Dim SqlStrSource As String = ""

            '=================================================================
            SqlStrSource &= "--مانده انتقالی از قبل" & vbCrLf
            ' The carry-forward row has no FROM clause, so it yields exactly one row when
            ' @TR_BankAccount_ID is not -1 and none when it is. RowID 0 and an empty FDate sort it
            ' ahead of rows with non-empty dates. The balance code below relies on that order to
            ' treat Rows(0) as this row, so Where_ must not filter it out.
            SqlStrSource &= "SELECT 0 AS RowID" & vbCrLf
            SqlStrSource &= ",0 AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            ' This fragment has no line break, and the next one begins with a comma, so the two
            ' columns share one SQL line.
            SqlStrSource &= ",0 AS TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",'' AS FDate" & vbCrLf
            SqlStrSource &= ",N'' AS DocumentNumber" & vbCrLf
            ' CAST(0 AS MONEY) on BedTot, BesTot and Mondeh fixes those union columns as money
            ' even though most branches supply a bare 0. The values written into them later in VB
            ' go into money-typed columns.
            SqlStrSource &= ",CAST(0 AS MONEY) AS BedTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BesTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS Mondeh" & vbCrLf
            ' MondehType is left empty in every branch; only the VB loop after the query fills it.
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            ' This literal, rather than a source row's RowDesc, is the description shown on the
            ' carry-forward row.
            SqlStrSource &= ",N'مانده انتقالی از قبل' AS RowDesc" & vbCrLf
            ' AffectType is empty for the carry-forward row. Every other branch states which
            ' lookup table its TR_Fix_AffectedInBankType_ID came from.
            SqlStrSource &= ",N'' AS AffectType" & vbCrLf
            SqlStrSource &= "WHERE (@TR_BankAccount_ID <> -1)" & vbCrLf


            'اقلام خزانه
            SqlStrSource &= "--اقلام خزانه" & vbCrLf
            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از صندوق به بانک
            SqlStrSource &= "--انتقال وجه از صندوق به بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            ' Unlike the contrast reports, this branch shows DocNo (cast to text) as
            ' DocumentNumber instead of FishNo.
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",A.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",0 AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            ' The literal 'TR_Fix_AffectedInBankType' marks that the type id in this row refers to
            ' TR_Fix_AffectedInBankType. The optional branches use TR_Fix_AffectedInBankType_2,
            ' whose RowIDs overlap (both tables are joined on 100 and 200 here), so a consumer
            ' must read AffectType together with the id to find the right label.
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            ' No TR_BankBillContrast test appears in this method. Matched and unmatched
            ' transactions both count toward the balance.
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 100" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'واریز به بانک
            SqlStrSource &= "--واریز به بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 101" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (BTT.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            ' Deposits from TR_BankTransaction_2 still need a TR_BankTransactionType row whose
            ' fixed type is 1; rows without one drop out.
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'اعلام وصول چک دریافتی به حساب خوابانده شده
            SqlStrSource &= "--اعلام وصول چک دریافتی به حساب خوابانده شده" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            ' Serial and amount come from the received-cheque header, so every qualifying detail
            ' row reports the header's full Tot.
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",CRH.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 102" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 7)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' This self-referencing NOT IN drops a detail row if another detail row of the same
            ' header points to it through TR_ChequeRecD_ID. ISNULL(..., -1) keeps NULLs out of the
            ' list; a single NULL would make NOT IN unknown and remove every row. For example, if
            ' header H has detail 10 with action 7 and detail 11 whose TR_ChequeRecD_ID is 10,
            ' then row 10 is excluded and row 11 is tested against its own action.
            SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf


            'افزایش موجودی حساب بانکی در آینده نزدیک 
            'چکهای دریافتی در جریان وصول
            If Show_ChequeRec_DarJarianVosol_ = True Then
                SqlStrSource &= "--افزایش موجودی حساب بانکی در آینده نزدیک" & vbCrLf
                SqlStrSource &= "--چکهای دریافتی در جریان وصول" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
                SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
                SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
                SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CRH.Serial" & vbCrLf
                SqlStrSource &= ",CRH.Tot " & vbCrLf
                SqlStrSource &= ",0 " & vbCrLf
                SqlStrSource &= ",0 " & vbCrLf
                SqlStrSource &= ",N'' " & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                ' These rows are labelled from TR_Fix_AffectedInBankType_2, and AffectType says
                ' so, because their RowID 100 would otherwise be confused with row 100 of
                ' TR_Fix_AffectedInBankType.
                SqlStrSource &= ",N'TR_Fix_AffectedInBankType_2' AS AffectType" & vbCrLf
                SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType_2 AIB ON AIB.RowID = 100" & vbCrLf
                SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
                ' Only received-cheque details with action 5 are included here, and the account is
                ' read from the detail row.
                SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 5)" & vbCrLf
                ' The range test uses the header's FDate2 while the FDate column shows the
                ' detail's FDate. A row can therefore be selected by FDate2 but placed in the
                ' order, and in the running balance, by its detail date.
                SqlStrSource &= "AND (CRH.FDate2 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                ' The same self-reference exclusion as in the action-7 branch, so a detail row
                ' that another detail points back to is left out here too.
                SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf

            End If

            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از سایر حسابهای بانکی
            SqlStrSource &= "--انتقال وجه از سایر حسابهای بانکی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_BankToBank A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 103" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Incoming transfers match on the destination-account column, as in the contrast
            ' reports.
            SqlStrSource &= "AND (A.TR_BankAccount_ID_To = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'حواله های واریزی
            SqlStrSource &= "--حواله های واریزی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate1" & vbCrLf
            SqlStrSource &= ",A.Serial" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_Draft A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 104" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Drafts are filtered and shown by FDate1, as in the other draft branches.
            SqlStrSource &= "AND (A.FDate1 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf


            'افزایش موجودی حساب بانکی
            SqlStrSource &= "--افزایش موجودی حساب بانکی" & vbCrLf

            'واریز از طریق پوز بانکی
            SqlStrSource &= "--واریز از طریق پوز بانکی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            ' POS rows have no document number, so an empty string fills that position to keep the
            ' column count at thirteen.
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            ' POS transactions appear only in this method among the bank queries. They join lookup
            ' row 105 and count as increases.
            SqlStrSource &= "FROM TR_POSTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 105" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            ' A POS transaction carries no bank account itself. The account comes from its
            ' TR_BankAccountPOS row.
            SqlStrSource &= "LEFT JOIN dbo.TR_BankAccountPOS BAP ON A.TR_BankAccountPOS_ID = BAP.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Filtering on BAP.TR_BankAccount_ID makes the POS join effectively inner: a
            ' transaction without a linked POS row is excluded.
            SqlStrSource &= "AND (BAP.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            '=============================================
            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه از بانک به صندوق
            SqlStrSource &= "--انتقال وجه از بانک به صندوق" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            ' Withdrawals to a coffer show DocNo as text, like the matching increase branch, and
            ' put the amount in BesTot.
            SqlStrSource &= ",CAST(A.DocNo  AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 200" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf


            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'انتقال وجه به سایر حسابهای بانکی
            SqlStrSource &= "--انتقال وجه به سایر حسابهای بانکی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_BankToBank A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 201" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Outgoing transfers match on the source-account column and put the amount in BesTot,
            ' so the same TR_BankToBank row lowers this account and raises the destination
            ' account.
            SqlStrSource &= "AND (A.TR_BankAccount_ID_From = @TR_BankAccount_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'برداشت از بانک
            SqlStrSource &= "--برداشت از بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",A.FishNo" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_BankTransaction_2 A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 202" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' As with deposits, TR_BankTransaction_2 rows need a TR_BankTransactionType row, here
            ' with fixed type 2.
            SqlStrSource &= "AND (BTT.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            'کاهش موجودی حساب بانکی
            SqlStrSource &= "--کاهش موجودی حساب بانکی" & vbCrLf

            'پاس کردن چک پرداختی
            SqlStrSource &= "--پاس کردن چک پرداختی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
            SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
            SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",A.Tot " & vbCrLf
            SqlStrSource &= ",0 " & vbCrLf
            SqlStrSource &= ",N'' " & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInBankType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType AIB ON AIB.RowID = 203" & vbCrLf
            SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' Paid cheques with actions 2 and 3 reduce the balance. The account is resolved
            ' through the cheque book chain, as in the contrast reports.
            SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID IN(2,3))" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' The same self-reference exclusion as for received cheques, applied through
            ' TR_ChequePayD_ID within one TR_ChequePayH header.
            SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CPD.TR_ChequePayD_ID,-1) FROM TR_ChequePayD CPD WHERE (CPD.TR_ChequePayH_ID = A.TR_ChequePayH_ID) ))" & vbCrLf

            'کاهش موجودی حساب بانکی در آینده نزدیک
            'چکهای پرداختی وصول نشده
            If Show_ChequePay_DarJarianVosol_ = True Then
                SqlStrSource &= "--کاهش موجودی حساب بانکی در آینده نزدیک" & vbCrLf
                SqlStrSource &= "--چکهای پرداختی وصول نشده" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIB.RowID AS TR_Fix_AffectedInBankType_ID" & vbCrLf
                SqlStrSource &= ",AIB.TR_Fix_AffectedInBankCategory_ID"
                SqlStrSource &= ",AIBC.Caption AS TR_Fix_AffectedInBankCategory_ID_N" & vbCrLf
                SqlStrSource &= ",AIB.Caption AS TR_Fix_AffectedInBankType_N" & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
                SqlStrSource &= ",0 " & vbCrLf
                SqlStrSource &= ",A.Tot " & vbCrLf
                SqlStrSource &= ",0 " & vbCrLf
                SqlStrSource &= ",N'' " & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= ",N'TR_Fix_AffectedInBankType_2' AS AffectType" & vbCrLf
                SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInBankType_2 AIB ON AIB.RowID = 200" & vbCrLf
                SqlStrSource &= "LEFT JOIN dbo.TR_Fix_AffectedInBankCategory AIBC ON AIB.TR_Fix_AffectedInBankCategory_ID = AIBC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequeBook CB ON CBP.TR_ChequeBook_ID = CB.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (CB.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
                SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID IN(1,5))" & vbCrLf
                ' Using FDate2 for the range means a cheque is counted in the period its header's
                ' FDate2 falls into, not the period of its detail FDate.
                SqlStrSource &= "AND (CPH.FDate2 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CPD.TR_ChequePayD_ID,-1) FROM TR_ChequePayD CPD WHERE (CPD.TR_ChequePayH_ID = A.TR_ChequePayH_ID) ))" & vbCrLf

            End If
            SqlStrSource &= "" & vbCrLf

            '=================================================================


            Dim Str_Final As String = ""
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            ' The carry-forward row is the first branch, so its column names and money types
            ' govern the whole derived table Q.
            Str_Final &= "(" & SqlStrSource & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                ' The connection was opened just before this block, so the command runs on it
                ' directly.
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Fill adds columns from the result schema and one DataRow per result row, in the
            ' ORDER BY sequence. The balance loop depends on that order.
            Adapter_.Fill(Tbl_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "MojodiBank_For_One_BankAccount"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "MojodiBank_For_One_BankAccount"
            End With


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try


        '===================================================================
        If True Then
            Dim TrFunctions_ As New TR_Functions
            ' The opening value comes from TR_Functions.MondehBedehkarBank_For_One_BankAccount,
            ' called with the same account, the start date FDate_1_ and the same two cheque flags
            ' this report used. It is read through GetNumericValue with 0 as the second argument.
            ' Its sign decides which side the carry-forward amount goes on.
            Dim Mondeh As Decimal = GetNumericValue(TrFunctions_.MondehBedehkarBank_For_One_BankAccount(TR_BankAccount_ID_, FDate_1_, Show_ChequePay_DarJarianVosol_, Show_ChequeRec_DarJarianVosol_), 0)
            Dim MondehType As String = ""

            ' An empty table gets no balance pass. This also covers the case where
            ' @TR_BankAccount_ID was -1 and Where_ removed every row.
            If Tbl_.Rows.Count > 0 Then
                ' The carry-forward row gets the opening magnitude on one side only. For example,
                ' 500 sets BedTot to 500 with the positive label, and -300 sets BesTot to 300 with
                ' the negative label; with 0, both stay 0 and the label is empty.
                If Mondeh > 0 Then
                    MondehType = "بدهکار"
                    Tbl_.Rows(0).Item("BedTot") = System.Math.Abs(Mondeh)
                ElseIf Mondeh < 0 Then
                    MondehType = "بستانکار"
                    Tbl_.Rows(0).Item("BesTot") = System.Math.Abs(Mondeh)
                Else
                    MondehType = ""
                End If
                ' Mondeh always stores the absolute value, so the direction of a balance can be
                ' read only from MondehType.
                Tbl_.Rows(0).Item("Mondeh") = System.Math.Abs(Mondeh)
                Tbl_.Rows(0).Item("MondehType") = MondehType

                ' The loop starts at index 1 because the opening value is already in Mondeh, and
                ' adding row 0's BedTot or BesTot again would count it twice. Each row adds BedTot
                ' and subtracts BesTot. For example, opening 500, then BedTot 200 gives 700, then
                ' BesTot 900 gives -200, stored as Mondeh 200 with the negative label.
                For RowIndex As Integer = 1 To Tbl_.Rows.Count - 1
                    '------------------------------------------------------
                    Dim RowBed As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BedTot"), 0)
                    Dim RowBes As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BesTot"), 0)
                    Mondeh += RowBed
                    Mondeh -= RowBes


                    ' The label is recomputed from the running signed value after every row, so a
                    ' balance that crosses zero switches labels at exactly that row.
                    If Mondeh > 0 Then
                        MondehType = "بدهکار"
                    ElseIf Mondeh < 0 Then
                        MondehType = "بستانکار"

                    Else
                        MondehType = ""
                    End If
                    Tbl_.Rows(RowIndex).Item("Mondeh") = System.Math.Abs(Mondeh)
                    Tbl_.Rows(RowIndex).Item("MondehType") = MondehType
                    '------------------------------------------------------
                Next
            End If
        End If
        '===================================================================
        Return Tbl_
    End Function

    ''' <summary>
    ''' Returns the movements of one coffer between FDate_1_ and FDate_2_, led by a carry-forward
    ''' row, with a running balance written after the query. Show_ChequeRec_VosolNashode_ and
    ''' Show_ChequeRec_Bargashti_ each add a received-cheque branch dated by the header's FDate2.
    ''' Bank transactions appear here with sides opposite to the bank report, matched by
    ''' TR_Coffer_ID instead of a bank account.
    ''' </summary>
    Public Function MojodiCoffer_For_One_Coffer(ByVal TR_Coffer_ID_ As Long, _
                                                ByVal FDate_1_ As String, _
                                                ByVal FDate_2_ As String, _
                                                ByVal Show_ChequeRec_VosolNashode_ As Boolean, _
                                                ByVal Show_ChequeRec_Bargashti_ As Boolean, _
                                                ByVal Where_ As String) As DataTable
        Dim Tbl_ As New DataTable
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            ' The union has thirteen columns, named for coffer lookups:
            ' TR_Fix_AffectedInCofferType_ID, TR_Fix_AffectedInCofferCategory_ID and their two
            ' captions, then FDate, DocumentNumber, BedTot, BesTot, Mondeh, MondehType, RowDesc
            ' and AffectType.
            Dim SqlStrSource As String = ""

            SqlStrSource &= "--موجودی صندوق" & vbCrLf
            ' Each dashed separator is a SQL comment ending in vbCrLf, so it affects neither the
            ' next branch nor whether an optional block is present.
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            SqlStrSource &= "--مانده انتقالی از قبل" & vbCrLf
            ' The coffer's carry-forward row works as in the bank report: no FROM, one row unless
            ' @TR_Coffer_ID is -1, and an empty FDate so it sorts ahead of rows with non-empty
            ' dates and becomes Rows(0).
            SqlStrSource &= "SELECT 0 AS RowID" & vbCrLf
            SqlStrSource &= ",0 AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",0 AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",'' AS FDate" & vbCrLf
            SqlStrSource &= ",N'' AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BedTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BesTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",N'مانده انتقالی از قبل' AS RowDesc" & vbCrLf
            SqlStrSource &= ",N'' AS AffectType" & vbCrLf
            SqlStrSource &= "WHERE (@TR_Coffer_ID <> -1)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'افزایش موجودی صندوق
            SqlStrSource &= "--افزایش موجودی صندوق" & vbCrLf
            'وصول کردن چکهای دریافتی - نقد کردن
            SqlStrSource &= "--وصول کردن چکهای دریافتی - نقد کردن" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            ' Unlike the bank branches, the category id here is taken from the category row
            ' (AICC.RowID) rather than from the type row's foreign key. The value is the same when
            ' the category row exists, but NULL when it does not.
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",CRH.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",0 AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            ' Every row of this branch is labelled from TR_Fix_AffectedInCofferType row 100,
            ' attached without reference to the cheque itself.
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 100" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            ' The header is joined on both RowID and action id, so header columns are filled only
            ' when the header's TR_Fix_ChequeRecAction_ID equals the detail's. Otherwise the
            ' detail row stays, but with NULL Serial and NULL BedTot.
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID AND A.TR_Fix_ChequeRecAction_ID = CRH.TR_Fix_ChequeRecAction_ID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The coffer for this branch is read from the detail row. The optional cheque branches
            ' below read it from the header instead.
            SqlStrSource &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            ' Only received-cheque details with action 2 count here as an increase of the coffer.
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' A detail row is dropped when another detail of the same header points to it through
            ' TR_ChequeRecD_ID; ISNULL keeps NULLs out of the NOT IN list so the test works row by
            ' row.
            SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf


            'افزایش موجودی صندوق در آینده 
            'چکهای دریافتی وصول نشده
            If Show_ChequeRec_VosolNashode_ = True Then
                SqlStrSource &= "--افزایش موجودی صندوق در آینده" & vbCrLf
                SqlStrSource &= "--چکهای دریافتی وصول نشده" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
                SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
                SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
                SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
                ' Here the header's FDate2 fills the FDate position, so these rows both sort and
                ' are range-tested by FDate2. The trailing inline SQL comment relies on vbCrLf;
                ' without it, the next column would be commented out and the branch would lose a
                ' column.
                SqlStrSource &= ",CRH.FDate2 --تاریخ سررسید" & vbCrLf
                SqlStrSource &= ",CRH.Serial AS DocumentNumber" & vbCrLf
                SqlStrSource &= ",CRH.Tot AS BedTot" & vbCrLf
                SqlStrSource &= ",0 AS BesTot" & vbCrLf
                SqlStrSource &= ",0 AS Mondeh" & vbCrLf
                SqlStrSource &= ",N'' AS MondehType" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= ",N'TR_Fix_AffectedInCofferType_2' AS AffectType" & vbCrLf
                SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType_2 AICT ON AICT.RowID = 100" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Filtering on the header's coffer makes the header join effectively inner: a
                ' detail without a header is dropped.
                SqlStrSource &= "AND (CRH.TR_Coffer_ID = @TR_Coffer_ID) " & vbCrLf
                SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID IN(1,6))" & vbCrLf
                SqlStrSource &= "AND (CRH.FDate2 BETWEEN @FDate_1 AND @FDate_2) --تاریخ سررسید چک لحاظ شده است" & vbCrLf
                SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
                SqlStrSource &= "-------------------------------------------------" & vbCrLf
            End If

            ' The returned-cheque block uses the same layout as the block above, but with actions
            ' 3 and 8 and TR_Fix_AffectedInCofferType_2 row 101. Both optional blocks may be on at
            ' once, and each starts with its own UNION ALL.
            If Show_ChequeRec_Bargashti_ = True Then
                SqlStrSource &= "--افزایش موجودی صندوق در آینده" & vbCrLf
                SqlStrSource &= "--چکهای دریافتی برگشتی" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
                SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
                SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
                SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
                SqlStrSource &= ",CRH.FDate2 --تاریخ سررسید" & vbCrLf
                SqlStrSource &= ",CRH.Serial AS DocumentNumber" & vbCrLf
                SqlStrSource &= ",CRH.Tot AS BedTot" & vbCrLf
                SqlStrSource &= ",0 AS BesTot" & vbCrLf
                SqlStrSource &= ",0 AS Mondeh" & vbCrLf
                SqlStrSource &= ",N'' AS MondehType" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= ",N'TR_Fix_AffectedInCofferType_2' AS AffectType" & vbCrLf
                SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType_2 AICT ON AICT.RowID = 101" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (CRH.TR_Coffer_ID = @TR_Coffer_ID) " & vbCrLf
                SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID IN(3,8))" & vbCrLf
                ' As in the previous optional block, FDate2 both selects and orders these rows.
                SqlStrSource &= "AND (CRH.FDate2 BETWEEN @FDate_1 AND @FDate_2) --تاریخ سررسید چک لحاظ شده است" & vbCrLf
                SqlStrSource &= "AND (A.RowID NOT IN(SELECT ISNULL(CRD.TR_ChequeRecD_ID,-1) FROM TR_ChequeRecD CRD WHERE (CRD.TR_ChequeRecH_ID = A.TR_ChequeRecH_ID) ))" & vbCrLf
                SqlStrSource &= "-------------------------------------------------" & vbCrLf
            End If

            'افزایش موجودی صندوق
            SqlStrSource &= "--افزایش موجودی صندوق" & vbCrLf
            'دریافت نقدی
            SqlStrSource &= "--دریافت نقدی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",A.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",0 AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' TR_Cash rows with TR_Fix_CashType_ID 1 raise the coffer. The same table with type 2
            ' appears further down with the amount in BesTot.
            SqlStrSource &= "FROM TR_Cash A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 101" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_CashType_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'افزایش موجودی صندوق
            SqlStrSource &= "--افزایش موجودی صندوق" & vbCrLf
            'انتقال وجه از حساب بانکی - بانک به صندوق
            SqlStrSource &= "--انتقال وجه از حساب بانکی - بانک به صندوق" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",A.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",0 AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' TR_BankTransaction rows of type 2 raise the coffer here. On the bank report the same
            ' type is a decrease (lookup row 200), so one transaction moves money between the bank
            ' account and the coffer, and each report shows its own side.
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 102" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'افزایش موجودی صندوق
            SqlStrSource &= "--افزایش موجودی صندوق" & vbCrLf
            'انتقال وجه از سایر صندوقها - صندوق به صندوق
            SqlStrSource &= "--انتقال وجه از سایر صندوقها - صندوق به صندوق" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",A.Tot AS BedTot" & vbCrLf
            SqlStrSource &= ",0 AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' TR_CofferToCoffer rows matched on TR_Coffer_ID_To raise this coffer. The same table
            ' matched on TR_Coffer_ID_From lowers it further down.
            SqlStrSource &= "FROM TR_CofferToCoffer A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 103" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID_To = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'کاهش موجودی صندوق
            SqlStrSource &= "--کاهش موجودی صندوق" & vbCrLf
            'پرداخت نقدی
            SqlStrSource &= "--پرداخت نقدی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",0 AS BedTot" & vbCrLf
            SqlStrSource &= ",A.Tot AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' Cash rows of type 2 lower the coffer and are labelled with
            ' TR_Fix_AffectedInCofferType row 200.
            SqlStrSource &= "FROM TR_Cash A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 200" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_CashType_ID = 2)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'کاهش موجودی صندوق
            SqlStrSource &= "--کاهش موجودی صندوق" & vbCrLf
            'انتقال وجه به حساب بانکی - صندوق به بانک
            SqlStrSource &= "--انتقال وجه به حساب بانکی - صندوق به بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",0 AS BedTot" & vbCrLf
            SqlStrSource &= ",A.Tot AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' TR_BankTransaction rows of type 1 lower the coffer, the mirror of their BedTot side
            ' on the bank report, and are labelled with row 201.
            SqlStrSource &= "FROM TR_BankTransaction A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 201" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_BankTransactionType_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            'کاهش موجودی صندوق
            SqlStrSource &= "--کاهش موجودی صندوق" & vbCrLf
            'انتقال وجه به سایر صندوقها - صندوق به صندوق
            SqlStrSource &= "--انتقال وجه به سایر صندوقها - صندوق به صندوق" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AICT.RowID AS TR_Fix_AffectedInCofferType_ID" & vbCrLf
            SqlStrSource &= ",AICC.RowID AS TR_Fix_AffectedInCofferCategory_ID" & vbCrLf
            SqlStrSource &= ",AICC.Caption AS TR_Fix_AffectedInCofferCategory_ID_N" & vbCrLf
            SqlStrSource &= ",AICT.Caption AS TR_Fix_AffectedInCofferType_ID_N" & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100)) AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",0 AS BedTot" & vbCrLf
            SqlStrSource &= ",A.Tot AS BesTot" & vbCrLf
            SqlStrSource &= ",0 AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= ",N'TR_Fix_AffectedInCofferType' AS AffectType" & vbCrLf
            ' Outgoing coffer transfers match TR_Coffer_ID_From and put the amount in BesTot under
            ' lookup row 202.
            SqlStrSource &= "FROM TR_CofferToCoffer A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferType AICT ON AICT.RowID = 202" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInCofferCategory AICC ON AICT.TR_Fix_AffectedInCofferCategory_ID = AICC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Coffer_ID_From = @TR_Coffer_ID)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf


            ' The closing line break keeps the derived table's closing parenthesis off the last
            ' dashed SQL comment; otherwise that parenthesis would be commented out.
            SqlStrSource &= "" & vbCrLf
            Dim Str_Final As String = ""
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStrSource & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' This method binds @TR_Coffer_ID instead of @TR_BankAccount_ID, and every branch
                ' and the carry-forward row refer to that name.
                .Parameters.AddWithValue("@TR_Coffer_ID", TR_Coffer_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Filling Tbl_ directly gives the balance loop the rows in FDate and RowID order.
            Adapter_.Fill(Tbl_)

        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "MojodiCoffer_For_One_Coffer"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "MojodiCoffer_For_One_Coffer"
            End With


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        '===================================================================
        If True Then
            Dim TrFunctions_ As New TR_Functions
            ' The opening value comes from TR_Functions.MondehBedehkarCoffer_For_One_Coffer for
            ' this coffer at FDate_1_, called with the same two cheque flags, and is read through
            ' GetNumericValue with 0 as its second argument.
            Dim Mondeh As Decimal = GetNumericValue(TrFunctions_.MondehBedehkarCoffer_For_One_Coffer(TR_Coffer_ID_, FDate_1_, Show_ChequeRec_VosolNashode_, Show_ChequeRec_Bargashti_), 0)
            Dim MondehType As String = ""

            ' The balance pass matches the bank report's: row 0 takes the opening magnitude on the
            ' side its sign picks, then each later row adds BedTot and subtracts BesTot. Mondeh
            ' stores the magnitude and MondehType the direction.
            If Tbl_.Rows.Count > 0 Then
                If Mondeh > 0 Then
                    MondehType = "بدهکار"
                    Tbl_.Rows(0).Item("BedTot") = System.Math.Abs(Mondeh)
                ElseIf Mondeh < 0 Then
                    MondehType = "بستانکار"
                    Tbl_.Rows(0).Item("BesTot") = System.Math.Abs(Mondeh)
                Else
                    MondehType = ""
                End If
                Tbl_.Rows(0).Item("Mondeh") = System.Math.Abs(Mondeh)
                Tbl_.Rows(0).Item("MondehType") = MondehType

                ' For example, opening -50 gives row 0 BesTot 50 with the negative label; a cash
                ' receipt of 80 makes the balance 30, and a payment of 30 makes it 0 with an empty
                ' label.
                For RowIndex As Integer = 1 To Tbl_.Rows.Count - 1
                    '------------------------------------------------------
                    Dim RowBed As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BedTot"), 0)
                    Dim RowBes As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BesTot"), 0)
                    Mondeh += RowBed
                    Mondeh -= RowBes


                    If Mondeh > 0 Then
                        MondehType = "بدهکار"
                    ElseIf Mondeh < 0 Then
                        MondehType = "بستانکار"

                    Else
                        MondehType = ""
                    End If
                    Tbl_.Rows(RowIndex).Item("Mondeh") = System.Math.Abs(Mondeh)
                    Tbl_.Rows(RowIndex).Item("MondehType") = MondehType
                    '------------------------------------------------------
                Next
            End If
        End If
        '===================================================================

        Return Tbl_
    End Function
    ''' <summary>
    ''' Returns one person's movements between FDate_1_ and FDate_2_, led by a carry-forward row,
    ''' with a running balance written after the query. Amounts received from the person go in
    ''' BesTot and lower the balance; amounts paid to the person go in BedTot and raise it.
    ''' Show_ChequeTazmini_ widens the cheque branches, and Show_Safteh_ adds the TR_SafteD
    ''' branches.
    ''' </summary>
    Public Function Bill_For_One_Person(ByVal GN_Person_ID_ As Long, _
                                        ByVal FDate_1_ As String, _
                                        ByVal FDate_2_ As String, _
                                        ByVal Show_ChequeTazmini_ As Boolean, _
                                        ByVal Show_Safteh_ As Boolean, _
                                        ByVal Where_ As String) As DataTable
        Dim Tbl_ As New DataTable
        Dim Adapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim SqlStrSource As String = ""

            ' The two empty fragments only add blank lines at the top of the SQL text.
            SqlStrSource &= "" & vbCrLf
            SqlStrSource &= "" & vbCrLf
            SqlStrSource &= "--گردش و مانده حساب اشخاص" & vbCrLf
            ' These DECLARE lines start with "--", so SQL Server treats them as comments and
            ' declares nothing. The real values reach the query through the four parameters bound
            ' on Cmd_ below.
            SqlStrSource &= "--DECLARE @GN_Person_ID AS BIGINT = 13" & vbCrLf
            SqlStrSource &= "--DECLARE @GN_Company_ID AS SMALLINT = 1" & vbCrLf
            SqlStrSource &= "--DECLARE @FDate_1 AS CHAR(10)='1392/01/01'" & vbCrLf
            SqlStrSource &= "--DECLARE @FDate_2 AS CHAR(10)='1392/12/29'" & vbCrLf

            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            SqlStrSource &= "--مانده انتقالی از قبل" & vbCrLf
            ' This carry-forward row works like the bank and coffer ones, keyed on @GN_Person_ID
            ' <> -1. It has twelve columns, with no AffectType, so every branch of this union must
            ' supply exactly twelve values.
            SqlStrSource &= "SELECT 0 AS RowID" & vbCrLf
            SqlStrSource &= ",0 AS TR_Fix_AffectedInPersonType_ID" & vbCrLf
            SqlStrSource &= ",0 AS TR_Fix_AffectedInPersonCategory_ID" & vbCrLf
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInPersonCategory_ID_N" & vbCrLf
            SqlStrSource &= ",N'' AS TR_Fix_AffectedInPersonType_ID_N" & vbCrLf
            SqlStrSource &= ",'' AS FDate" & vbCrLf
            SqlStrSource &= ",N'' AS DocumentNumber" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BedTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS BesTot" & vbCrLf
            SqlStrSource &= ",CAST(0 AS MONEY) AS Mondeh" & vbCrLf
            SqlStrSource &= ",N'' AS MondehType" & vbCrLf
            SqlStrSource &= ",N'مانده انتقالی از قبل' AS RowDesc" & vbCrLf
            ' With @GN_Person_ID equal to -1 there is no carry-forward row. The balance loop would
            ' then treat the first real movement as row 0.
            SqlStrSource &= "WHERE (@GN_Person_ID <> -1)" & vbCrLf
            SqlStrSource &= "-------------------------------------------------" & vbCrLf

            '------------------------------------------------

            'دریافت از طرف حساب
            SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
            'دریافت نقدی
            SqlStrSource &= "--دریافت نقدی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            ' Later branches give no aliases, so the output names are those of the carry-forward
            ' row: TR_Fix_AffectedInPersonType_ID, TR_Fix_AffectedInPersonCategory_ID,
            ' TR_Fix_AffectedInPersonCategory_ID_N and TR_Fix_AffectedInPersonType_ID_N.
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            ' In the receipt group, 0 goes in the BedTot position and the amount in BesTot. Each
            ' receipt therefore subtracts from the running balance.
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_Cash A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 100" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_CashType CT ON A.TR_Fix_CashType_ID = CT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_CashType_ID = 1)" & vbCrLf
            ' Only cash rows whose BN_AccountTransaction_ID is NULL are counted. Rows carrying
            ' that link are left out of this report.
            SqlStrSource &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            '------------------------------------------------------
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'دریافت از طرف حساب
            SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
            'دریافت چک
            SqlStrSource &= "--دریافت چک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",CRH.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 101" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' For this branch the person is read from the cheque header, not from the detail row.
            SqlStrSource &= "AND (CRH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            ' Received-cheque details with action 1 appear here. Other actions of the same table
            ' are picked up by the branches for actions 6, 4 and 9.
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 1)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            ' When Show_ChequeTazmini_ is False, this condition is appended to the current
            ' branch's WHERE before the next UNION ALL, limiting it to TR_Fix_ChequeType_ID 1.
            ' When True, cheques of every type are included. The same pattern repeats on each
            ' cheque branch.
            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            ' This separator is emitted before the optional block whether or not it follows; as a
            ' SQL comment it never changes the query.
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            ' With Show_Safteh_ False, no TR_SafteD rows appear anywhere in the report. The flag
            ' is also passed to the opening-balance call, so both use the same scope.
            If Show_Safteh_ = True Then
                'دریافت از طرف حساب
                SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
                'دریافت سفته
                SqlStrSource &= "--دریافت سفته" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIPT.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.Caption " & vbCrLf
                SqlStrSource &= ",AIPT.Caption " & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CAST(SH.Serial AS NVARCHAR(100))" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",SH.Tot" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",N''" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= "FROM TR_SafteD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 102" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' TR_SafteD branches read the person from the TR_SafteH header, so the header join
                ' is effectively inner.
                SqlStrSource &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                SqlStrSource &= "AND (A.TR_Fix_SafteAction_ID = 1)" & vbCrLf
                SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                SqlStrSource &= "-------------------------------------------------" & vbCrLf
            End If
            '------------------------------------------------------

            'دریافت از طرف حساب
            SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
            'حواله واریزی به بانک
            SqlStrSource &= "--حواله واریزی به بانک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            ' Drafts use FDate1 for both the shown date and the range test.
            SqlStrSource &= ",A.FDate1" & vbCrLf
            SqlStrSource &= ",A.Serial" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_Draft A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 103" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            ' As with cash, drafts carrying a BN_AccountTransaction_ID are left out of the
            ' person's report.
            SqlStrSource &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStrSource &= "AND (A.FDate1 BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            '------------------------------------------------------
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'دریافت از طرف حساب
            SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
            '     استرداد چک پرداختی
            SqlStrSource &= "--استرداد چک پرداختی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 104" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' This paid-cheque branch reads the person from the detail row's own GN_Person_ID, and
            ' only action 4 counts as a receipt.
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID = 4)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If


            '-------------------------------------------------"
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'دریافت از طرف حساب
            SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
            '     استرداد چک دریافتی واگذار شده
            SqlStrSource &= "--استرداد چک دریافتی واگذار شده" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",CRH.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 105" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Received-cheque details with action 6 are matched on the detail's GN_Person_ID
            ' rather than the header's, and count as receipts.
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 6)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            If Show_Safteh_ = True Then
                'دریافت از طرف حساب
                SqlStrSource &= "--دریافت از طرف حساب" & vbCrLf
                '     استرداد سفته پرداختی
                SqlStrSource &= "--استرداد سفته پرداختی" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIPT.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.Caption " & vbCrLf
                SqlStrSource &= ",AIPT.Caption " & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CAST(SH.Serial AS NVARCHAR(100))" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",SH.Tot" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",N''" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= "FROM TR_SafteD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 106" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                ' TR_SafteD action 4 counts as a receipt and is labelled with
                ' TR_Fix_AffectedInPersonType row 106.
                SqlStrSource &= "AND (A.TR_Fix_SafteAction_ID = 4)" & vbCrLf
                SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            End If
            '------------------------------------------------------

            '===================================
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'پرداخت به طرف حساب
            SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
            'پرداخت نقدی
            SqlStrSource &= "--پرداخت نقدی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(A.DocNo AS NVARCHAR(100))" & vbCrLf
            ' In the payment group, the amount goes in BedTot and 0 in BesTot, so each payment
            ' adds to the running balance.
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_Cash A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 200" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_CashType CT ON A.TR_Fix_CashType_ID = CT.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_CashType_ID = 2)" & vbCrLf
            ' Paid cash rows linked through BN_AccountTransaction_ID are excluded, mirroring the
            ' receipt branch.
            SqlStrSource &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
            'پرداخت چک
            SqlStrSource &= "--پرداخت چک" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 201" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            ' Paid-cheque details with actions 1 or 3 count as payments to the person; action 4
            ' was a receipt and action 5 has its own branch below.
            SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID IN(1,3))" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            If Show_Safteh_ = True Then
                'پرداخت به طرف حساب
                SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
                'پرداخت سفته
                SqlStrSource &= "--پرداخت سفته" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIPT.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.Caption " & vbCrLf
                SqlStrSource &= ",AIPT.Caption " & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CAST(SH.Serial AS NVARCHAR(100))" & vbCrLf
                SqlStrSource &= ",SH.Tot" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",N''" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= "FROM TR_SafteD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 202" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                ' TR_SafteD action 3 counts as a payment under lookup row 202; actions 1, 4 and 2
                ' are handled by the other TR_SafteD branches.
                SqlStrSource &= "AND (A.TR_Fix_SafteAction_ID = 3)" & vbCrLf
                SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                SqlStrSource &= "-------------------------------------------------" & vbCrLf
            End If

            '------------------------------------------------------
            'پرداخت به طرف حساب"
            SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
            '     واگذاری چک دریافتی
            SqlStrSource &= "--واگذاری چک دریافتی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",CRH.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 203" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Received-cheque details with action 4 are matched on the detail's GN_Person_ID and
            ' count as payments.
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 4)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            '-------------------------------------------------"
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'پرداخت به طرف حساب"
            SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
            '     واگذاری چک پرداختی استرداد شده
            SqlStrSource &= "--واگذاری چک پرداختی استرداد شده" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CAST(CBP.Serial AS NVARCHAR(100))" & vbCrLf
            SqlStrSource &= ",A.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequePayD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 204" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequePayH CPH ON A.TR_ChequePayH_ID = CPH.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeBookPage CBP ON CPH.TR_ChequeBookPage_ID = CBP.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStrSource &= "AND (A.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            ' Paid-cheque details with action 5 count as payments and are labelled with
            ' TR_Fix_AffectedInPersonType row 204.
            SqlStrSource &= "AND (A.TR_Fix_ChequePayAction_ID = 5)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            '-------------------------------------------------"
            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            'پرداخت به طرف حساب"
            SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
            '     عودت دادن چک دریافتی
            SqlStrSource &= "--عودت دادن چک دریافتی" & vbCrLf
            SqlStrSource &= "UNION ALL" & vbCrLf
            SqlStrSource &= "SELECT A.RowID" & vbCrLf
            SqlStrSource &= ",AIPT.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.RowID " & vbCrLf
            SqlStrSource &= ",AIPC.Caption " & vbCrLf
            SqlStrSource &= ",AIPT.Caption " & vbCrLf
            SqlStrSource &= ",A.FDate" & vbCrLf
            SqlStrSource &= ",CRH.Serial" & vbCrLf
            SqlStrSource &= ",CRH.Tot" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",0" & vbCrLf
            SqlStrSource &= ",N''" & vbCrLf
            SqlStrSource &= ",A.RowDesc" & vbCrLf
            SqlStrSource &= "FROM TR_ChequeRecD A" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 205" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
            SqlStrSource &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Received-cheque details with action 9 are matched on the header's GN_Person_ID, like
            ' action 1, but land on the payment side.
            SqlStrSource &= "AND (CRH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
            SqlStrSource &= "AND (A.TR_Fix_ChequeRecAction_ID = 9)" & vbCrLf
            SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            If Show_ChequeTazmini_ = False Then
                SqlStrSource &= "AND (A.TR_Fix_ChequeType_ID = 1)" & vbCrLf
            End If

            SqlStrSource &= "-------------------------------------------------" & vbCrLf
            If Show_Safteh_ = True Then
                'پرداخت به طرف حساب"
                SqlStrSource &= "--پرداخت به طرف حساب" & vbCrLf
                'عودت دادن سفته دریافتی
                SqlStrSource &= "--عودت دادن سفته دریافتی" & vbCrLf
                SqlStrSource &= "UNION ALL" & vbCrLf
                SqlStrSource &= "SELECT A.RowID" & vbCrLf
                SqlStrSource &= ",AIPT.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.RowID " & vbCrLf
                SqlStrSource &= ",AIPC.Caption " & vbCrLf
                SqlStrSource &= ",AIPT.Caption " & vbCrLf
                SqlStrSource &= ",A.FDate" & vbCrLf
                SqlStrSource &= ",CAST(SH.Serial AS NVARCHAR(100))" & vbCrLf
                SqlStrSource &= ",SH.Tot" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",0" & vbCrLf
                SqlStrSource &= ",N''" & vbCrLf
                SqlStrSource &= ",A.RowDesc" & vbCrLf
                SqlStrSource &= "FROM TR_SafteD A" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonType AIPT ON AIPT.RowID = 206" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_Fix_AffectedInPersonCategory AIPC ON AIPT.TR_Fix_AffectedInPersonCategory_ID = AIPC.RowID" & vbCrLf
                SqlStrSource &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & vbCrLf
                SqlStrSource &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStrSource &= "AND (SH.GN_Person_ID = @GN_Person_ID)" & vbCrLf
                ' TR_SafteD action 2 counts as a payment under lookup row 206 and appears only
                ' when Show_Safteh_ is True.
                SqlStrSource &= "AND (A.TR_Fix_SafteAction_ID = 2)" & vbCrLf
                SqlStrSource &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                SqlStrSource &= "-------------------------------------------------" & vbCrLf
            End If

            ' The closing blank lines put the derived table's closing parenthesis on its own line,
            ' after the last branch or separator comment.
            SqlStrSource &= "" & vbCrLf
            SqlStrSource &= "" & vbCrLf

            '-------------------------------------------------

            Dim Str_Final As String = ""
            Str_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Final &= "SELECT * FROM " & vbCrLf
            Str_Final &= "(" & SqlStrSource & ")Q" & vbCrLf
            Str_Final &= "WHERE (1=1) " & vbCrLf
            Str_Final &= Where_ & vbCrLf
            Str_Final &= "ORDER BY FDate ASC, RowID ASC" & vbCrLf
            Str_Final &= "" & vbCrLf


            Cn_.Open()


            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Final
                .CommandTimeout = 2000

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The person id is the only entity parameter here. The carry-forward row and every
                ' branch refer to @GN_Person_ID.
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

            End With
            Adapter_.SelectCommand = Cmd_
            ' Rows arrive in FDate and RowID order, which is the order the running balance is
            ' accumulated in.
            Adapter_.Fill(Tbl_)
        Catch Sql_Ext As SqlException
            With Err_
                .ErrDesc = Sql_Ext.Message
                .ErrNumber = Err.Number & "/" & Sql_Ext.ErrorCode
                .ErrRutine = ClassFullName_ & "Bill_For_One_Person"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Bill_For_One_Person"
            End With


        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        '===================================================================
        If True Then
            Dim TrFunctions_ As New TR_Functions
            ' The opening value comes from TR_Functions.MondehBedehkarPerson_For_One_Person for
            ' this person at FDate_1_, called with the same Show_ChequeTazmini_ and Show_Safteh_
            ' values, and is read through GetNumericValue with 0 as its second argument.
            Dim Mondeh As Decimal = GetNumericValue(TrFunctions_.MondehBedehkarPerson_For_One_Person(GN_Person_ID_, FDate_1_, Show_ChequeTazmini_, Show_Safteh_), 0)
            Dim MondehType As String = ""

            If Tbl_.Rows.Count > 0 Then
                ' A positive opening goes to BedTot and a negative one to BesTot on the
                ' carry-forward row. For example, -1000 gives BesTot 1000, Mondeh 1000 and the
                ' negative label.
                If Mondeh > 0 Then
                    MondehType = "بدهکار"
                    Tbl_.Rows(0).Item("BedTot") = System.Math.Abs(Mondeh)
                ElseIf Mondeh < 0 Then
                    MondehType = "بستانکار"
                    Tbl_.Rows(0).Item("BesTot") = System.Math.Abs(Mondeh)
                Else
                    MondehType = ""
                End If
                Tbl_.Rows(0).Item("Mondeh") = System.Math.Abs(Mondeh)
                Tbl_.Rows(0).Item("MondehType") = MondehType

                ' Continuing that example: a cash receipt of 400 in BesTot takes the balance to
                ' -1400, then a cheque paid of 1500 in BedTot takes it to 100, stored as Mondeh
                ' 100 with the positive label.
                For RowIndex As Integer = 1 To Tbl_.Rows.Count - 1
                    '------------------------------------------------------
                    Dim RowBed As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BedTot"), 0)
                    Dim RowBes As Decimal = GetNumericValue(Tbl_.Rows(RowIndex).Item("BesTot"), 0)
                    Mondeh += RowBed
                    Mondeh -= RowBes


                    If Mondeh > 0 Then
                        MondehType = "بدهکار"
                    ElseIf Mondeh < 0 Then
                        MondehType = "بستانکار"

                    Else
                        MondehType = ""
                    End If
                    ' As in the other two balance passes, only the magnitude is stored, and
                    ' MondehType carries the direction, with an empty label at exactly zero.
                    Tbl_.Rows(RowIndex).Item("Mondeh") = System.Math.Abs(Mondeh)
                    Tbl_.Rows(RowIndex).Item("MondehType") = MondehType
                    '------------------------------------------------------
                Next
            End If
        End If
        '===================================================================

        Return Tbl_

    End Function


End Class
End Namespace
