Imports ERP_Common
Imports WelmeviaLibrary

Namespace Banking
    Public Class BN_Reports

#Region "Today DataBase Time"

#End Region

        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Reports."

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds the overdue-loan list as of LoanUsanceFDate_. For each loan it takes the amount
        ''' due on or before that date, subtracts all payments, and keeps only status-3 loans that
        ''' are not settled and still show a positive difference. Where_ is appended verbatim after
        ''' the outer "WHERE (1=1)", so it must start with AND or OR and may only name columns of
        ''' the inner result Q. IsShow_BN_LoanFollow_Info_ switches the follow-up columns between
        ''' real lookups and empty strings. IsCalc_DelayedDays_ fills DelayedDays after the read.
        ''' </summary>
        Public Function DirkardKoli(ByVal LoanUsanceFDate_ As String, ByVal IsCalc_DelayedDays_ As Boolean, ByVal IsShow_BN_LoanFollow_Info_ As Boolean, ByVal Where_ As String) As DataTable
            ' The result table is declared outside the Try, so it is still returned, possibly
            ' empty, when an error is caught below.
            Dim a As New DataTable
            Dim adptr As New SqlClient.SqlDataAdapter
            ' Each call opens its own connection from the global connection string; no connection
            ' is kept on the instance between calls.
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                ' V is the per-loan derived table built further down. Every column after V.* is
                ' looked up from it through the loan, request detail, request header and account
                ' chain.
                Str_SelectCmd &= "SELECT V.*" & vbNewLine

                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine

                ' Person columns come from the account's default owner. Every join here is a LEFT
                ' JOIN, so a loan whose chain breaks anywhere (no request, no account, no default
                ' owner) still appears, with these columns NULL.
                Str_SelectCmd &= ",P.RowID AS GN_Person_ID" & vbNewLine
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                Str_SelectCmd &= ",P.HomePhoneNumber " & vbNewLine
                Str_SelectCmd &= ",P.WorkPhoneNumber " & vbNewLine
                Str_SelectCmd &= ",P.HomeMobileNumber " & vbNewLine
                Str_SelectCmd &= ",P.WorkMobileNumber " & vbNewLine
                Str_SelectCmd &= ",P.MobileForSMS " & vbNewLine

                Str_SelectCmd &= ",L.LoanNo" & vbNewLine
                Str_SelectCmd &= ",L.PaidFDate" & vbNewLine
                Str_SelectCmd &= ",L.DueTot" & vbNewLine

                ' DelayedDays and DelayedPayment are typed INT placeholders so the filled
                ' DataTable has integer columns that can be written to. DelayedDays is overwritten
                ' by the loop at the end when requested. Nothing in this method sets
                ' DelayedPayment, so it stays 0.
                Str_SelectCmd &= ",CAST(0 AS INT) AS DelayedDays" & vbNewLine
                Str_SelectCmd &= ",CAST(0 AS INT) AS DelayedPayment" & vbNewLine

                ' This is the RemainedPrice stored on the transaction that the account references
                ' through BN_AccountTransaction_ID_Last, not a sum over the account's
                ' transactions.
                Str_SelectCmd &= ",AT.RemainedPrice" & vbNewLine

                ' Each of the six follow-up columns is a separate correlated subquery that picks
                ' the BN_LoanFollow row with the highest RowID for the loan. All six use the same
                ' filter, so they read from the same row. Each returns NULL when the loan has no
                ' follow-up rows. The three joins only feed the columns the subqueries return.
                If IsShow_BN_LoanFollow_Info_ = True Then
                    Str_SelectCmd &= ",BN_LoanFollow__FDate = " & vbNewLine
                    Str_SelectCmd &= "(SELECT LF.FDate " & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    ' The MAX(RowID) test makes each subquery return at most one row, which a
                    ' scalar subquery in a select list requires. Without it, a loan with several
                    ' follow-ups would raise a SQL error.
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ") " & vbNewLine

                    Str_SelectCmd &= ",BN_LoanFollow__FDateDeadline = " & vbNewLine
                    Str_SelectCmd &= "(SELECT LF.FDateDeadline " & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ")" & vbNewLine

                    Str_SelectCmd &= ",BN_LoanFollow__RowDesc = " & vbNewLine
                    Str_SelectCmd &= "(SELECT LF.RowDesc " & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ")" & vbNewLine

                    ' Caption comes from the fixed follow-up type table, while the next column
                    ' takes RowName from the user-defined type table; either may be NULL when the
                    ' follow-up row has no such type.
                    Str_SelectCmd &= ",BN_LoanFollow__BN_Fix_LoanFollowType_ID_N = " & vbNewLine
                    Str_SelectCmd &= "(SELECT FLFT.Caption AS BN_Fix_LoanFollowType_ID_N" & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ")" & vbNewLine

                    Str_SelectCmd &= ",BN_LoanFollow__BN_LoanFollowType_ID_N = " & vbNewLine
                    Str_SelectCmd &= "(SELECT LFT.RowName AS BN_LoanFollowType_ID_N" & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ")" & vbNewLine

                    ' InsertedBy_N is the name of the user who recorded the chosen follow-up row,
                    ' read through SC_UserInfo.
                    Str_SelectCmd &= ",BN_LoanFollow__InsertedBy_N = " & vbNewLine
                    Str_SelectCmd &= "(SELECT LF_UI.RowName AS InsertedBy_N" & vbNewLine
                    Str_SelectCmd &= "FROM BN_LoanFollow LF" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON LF.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN BN_LoanFollowType LFT ON LF.BN_LoanFollowType_ID = LFT.RowID" & vbNewLine
                    Str_SelectCmd &= "LEFT JOIN SC_UserInfo LF_UI ON LF.InsertedBy = LF_UI.RowID" & vbNewLine
                    Str_SelectCmd &= "WHERE (LF.BN_Loan_ID = V.BN_Loan_ID)" & vbNewLine
                    Str_SelectCmd &= "AND (LF.RowID = (SELECT MAX(LF_2.RowID) FROM BN_LoanFollow LF_2 WHERE (LF_2.BN_Loan_ID = V.BN_Loan_ID)))" & vbNewLine
                    Str_SelectCmd &= ")" & vbNewLine
                Else
                    ' This branch emits the same six column names as empty strings, so callers get
                    ' the same column set whether or not follow-up info was requested. Only the
                    ' values and their SQL types differ from the lookup branch.
                    Str_SelectCmd &= ",BN_LoanFollow__FDate = N''" & vbNewLine
                    Str_SelectCmd &= ",BN_LoanFollow__FDateDeadline = N''" & vbNewLine
                    Str_SelectCmd &= ",BN_LoanFollow__RowDesc = N''" & vbNewLine
                    Str_SelectCmd &= ",BN_LoanFollow__BN_Fix_LoanFollowType_ID_N = N''" & vbNewLine
                    Str_SelectCmd &= ",BN_LoanFollow__BN_LoanFollowType_ID_N = N''" & vbNewLine
                    Str_SelectCmd &= ",BN_LoanFollow__InsertedBy_N = N''" & vbNewLine
                End If

                ' The inner structure has two parts: LU aggregates due installments and LP
                ' aggregates payments. They are joined per loan into V.
                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                Str_SelectCmd &= "SELECT LU.BN_Loan_ID" & vbNewLine
                Str_SelectCmd &= ",LU.LoanUsanceFDate" & vbNewLine
                Str_SelectCmd &= ",LU.MustPaidTot" & vbNewLine
                ' ISNULL turns a loan with no payments into '' and 0. Without it, the subtraction
                ' on the next lines would yield NULL and the loan would fail the RetardTot > 0
                ' test.
                Str_SelectCmd &= ",ISNULL(LP.LoanPaymentFDate,'') AS LoanPaymentFDate" & vbNewLine
                Str_SelectCmd &= ",ISNULL(LP.LoanPaymentTot,0) AS LoanPaymentTot" & vbNewLine
                ' Example: MustPaidTot 5,000,000 and payments totalling 3,000,000 give RetardTot
                ' 2,000,000, which passes the filter below. Payments of 5,000,000 or more give 0
                ' or less, and the loan is dropped.
                Str_SelectCmd &= ",(LU.MustPaidTot - ISNULL(LP.LoanPaymentTot,0)) AS RetardTot" & vbNewLine
                Str_SelectCmd &= "FROM " & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                Str_SelectCmd &= "SELECT A.BN_Loan_ID" & vbNewLine
                ' For each loan, LU takes the latest LoanUsanceFDate and the largest MustPaidTot
                ' among its usance rows dated on or before @LoanUsanceFDate. A loan whose first
                ' usance is after the cutoff is absent and never reported. The two MAX values are
                ' taken independently, so they need not come from the same usance row.
                Str_SelectCmd &= ",MAX(A.LoanUsanceFDate) AS LoanUsanceFDate" & vbNewLine
                Str_SelectCmd &= ",MAX(A.MustPaidTot) AS MustPaidTot" & vbNewLine
                Str_SelectCmd &= "FROM BN_LoanUsance A" & vbNewLine
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbNewLine
                Str_SelectCmd &= "AND (A.LoanUsanceFDate <= @LoanUsanceFDate)" & vbNewLine
                Str_SelectCmd &= "GROUP BY A.BN_Loan_ID" & vbNewLine
                Str_SelectCmd &= ")LU" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                Str_SelectCmd &= "SELECT A.BN_Loan_ID" & vbNewLine
                ' LP sums every payment of the loan regardless of date and keeps the latest
                ' payment date. A payment made after LoanUsanceFDate_ therefore still reduces
                ' RetardTot.
                Str_SelectCmd &= ",MAX(A.LoanPaymentFDate) AS LoanPaymentFDate" & vbNewLine
                Str_SelectCmd &= ",SUM(A.LoanPaymentTot) AS LoanPaymentTot" & vbNewLine
                Str_SelectCmd &= "FROM BN_LoanPayment A" & vbNewLine
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbNewLine
                Str_SelectCmd &= "GROUP BY A.BN_Loan_ID" & vbNewLine
                Str_SelectCmd &= ")LP" & vbNewLine
                ' LEFT JOIN keeps loans that have due amounts but no payment rows at all.
                Str_SelectCmd &= "ON LU.BN_Loan_ID = LP.BN_Loan_ID" & vbNewLine
                Str_SelectCmd &= ")V" & vbNewLine

                ' BN_Loan is reached through a LEFT JOIN, but the status test in the WHERE below
                ' discards rows with no matching loan. In effect, only existing loans remain.
                Str_SelectCmd &= "LEFT JOIN BN_Loan L ON V.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountTransaction AT ON BA.BN_AccountTransaction_ID_Last = AT.RowID" & vbNewLine
                ' Only the default owner is joined. If an account had more than one owner row
                ' flagged as default, the loan would be returned once per such row; the same join
                ' appears in every report below.
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner AO ON BA.RowID = AO.BN_Account_ID AND AO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON AO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (V.RetardTot > 0)" & vbNewLine
                ' Only loans whose BN_Fix_LoanStatus_ID is 3 pass. The next test uses ISNULL, so a
                ' loan whose IsSettlement is NULL counts as not settled.
                Str_SelectCmd &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine
                Str_SelectCmd &= "AND (ISNULL(L.IsSettlement,'False') = 'False')" & vbNewLine

                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                ' Prefixing the batch with READ UNCOMMITTED lets the report read without waiting
                ' on locks held by writers, and it may see rows not yet committed. The setting
                ' holds for the session for the rest of the batch. Every report in this class
                ' starts the same way.
                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                ' Wrapping the built select as Q lets Where_ filter on computed aliases such as
                ' RetardTot, which could not be named in the inner WHERE.
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' The largest outstanding amount comes first.
                szQuery &= "ORDER BY RetardTot DESC" & vbNewLine
                szQuery &= "" & vbNewLine

                ' The connection is opened only after the text is built. The Finally block closes
                ' it on every path.
                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                ' The timeout is in seconds; 2000 is about 33 minutes. Every report in this class
                ' uses the same value.
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    ' The company always comes from the global current-company info, so the report
                    ' is scoped to the company selected in the session. The cutoff date is passed
                    ' as a string parameter, not concatenated into the text.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@LoanUsanceFDate", LoanUsanceFDate_)
                End With

                adptr.SelectCommand = SQLCommand
                ' The SET statement produces no result set, so the DataTable receives the rows of
                ' the SELECT.
                adptr.Fill(a)
            Catch ex As SqlClient.SqlException
                ' SQL errors and other errors are both recorded in PublicVariables.Err_. In this
                ' method only, they are not rethrown: the caller gets the table as filled so far
                ' and must inspect Err_ to tell an empty result from a failure.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' ErrNumber joins the VB Err.Number and the SqlException error code with a
                    ' slash.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.DirkardKoli"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.DirkardKoli"
                End With
            Finally
                ' The command and adapter are disposed and the connection closed whether the query
                ' succeeded or an error was caught.
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            ' This block runs even after a caught error; with an empty table the loop body never
            ' executes.
            If IsCalc_DelayedDays_ = True Then
                For i = 0 To a.Rows.Count - 1
                    ' Each row's LoanUsanceFDate is the latest due date at or before the cutoff,
                    ' as produced by LU, read here as text.
                    Dim LoanUsanceFDate As String = WelmeviaValidation.Validating.GetStringValue(a.Rows(i).Item("LoanUsanceFDate"), "")

                    ' The day count is computed only when FarsiDate.Test_Date returns an empty
                    ' string for both the row's date and the cutoff. Otherwise the row keeps the 0
                    ' placeholder from the query.
                    If FarsiDate.Test_Date(LoanUsanceFDate) = "" AndAlso FarsiDate.Test_Date(LoanUsanceFDate_) = "" Then
                        ' Both dates pass through FarsiDate.En_Date and then CDate. If CDate
                        ' cannot parse the text in the current culture it throws, and this loop
                        ' sits outside the Try above, so the exception reaches the caller.
                        Dim dtmDFrom As Date = CDate(FarsiDate.En_Date(LoanUsanceFDate))
                        Dim dtmDTo As Date = CDate(FarsiDate.En_Date(LoanUsanceFDate_))
                        Dim lngCountDay As Integer = 0

                        ' DateDiff counts day boundaries from the due date to the cutoff. LU only
                        ' keeps due dates on or before the cutoff, so the result is 0 or more.
                        ' Example: a due date ten days before the cutoff gives DelayedDays 10; a
                        ' due date equal to the cutoff gives 0.
                        lngCountDay = DateDiff(DateInterval.Day, dtmDFrom, dtmDTo)

                        a.Rows(i).Item("DelayedDays") = lngCountDay
                    End If

                Next
                ' AcceptChanges clears the Modified state the loop left on the rows. The computed
                ' DelayedDays values are then not treated as pending edits if the table is later
                ' checked for changes or handed to an adapter.
                a.AcceptChanges()
            End If

            Return a
        End Function

        ''' <summary>
        ''' Lists the company's money movements as one table by stacking four sources with UNION
        ''' ALL: BN_AccountTransaction rows, BN_Loan rows for LoanTot, BN_LoanPayment rows, and
        ''' BN_Loan rows again for WageTot. Only SearchDocs_.ByDocFDate adds a date range; the other
        ''' two values add no date filter, so every company row is returned. IsFilterInsertedBy_
        ''' limits each branch to one user. Where_ is appended after the outer "WHERE (1=1)" as in
        ''' DirkardKoli.
        ''' </summary>
        Public Function DailyOperationInDetail(ByVal SearchDocs_ As Enums.SearchDocs, _
                                ByVal FDate_1_ As String, _
                                ByVal FDate_2_ As String, _
                                ByVal IsFilterInsertedBy_ As Boolean, _
                                ByVal InsertedBy_ As Long, _
                                ByVal Where_ As String) As DataTable
            ' A DataSet is filled here, and its first table is returned at the end.
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                ' In a UNION ALL, the output column names and order come from the first branch.
                ' Every later branch must supply the same number of columns in the same order, and
                ' its own aliases are ignored.
                Str_SelectCmd &= "SELECT V.*" & vbNewLine
                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine

                '----------
                Str_SelectCmd &= "SELECT N'پس انداز' AS TableType" & vbNewLine
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.NationalNumber" & vbNewLine
                ' Each branch puts its own date and time into these two positions, and the outer
                ' ORDER BY sorts all four sources on them.
                Str_SelectCmd &= ",A.FDate" & vbNewLine
                Str_SelectCmd &= ",A.FTimeInsert" & vbNewLine
                Str_SelectCmd &= ",A.DocSerial" & vbNewLine
                Str_SelectCmd &= ",A.RowDesc" & vbNewLine
                Str_SelectCmd &= ",A.InPrice" & vbNewLine
                Str_SelectCmd &= ",A.OutPrice" & vbNewLine
                ' InPrice_Horof and OutPrice_Horof are empty text placeholders in every branch;
                ' nothing in this method fills them.
                Str_SelectCmd &= ",N'' AS InPrice_Horof" & vbNewLine
                Str_SelectCmd &= ",N'' AS OutPrice_Horof" & vbNewLine
                '------------
                Str_SelectCmd &= ",A.ComputerNameInsert" & vbNewLine
                Str_SelectCmd &= ",A.FDateInsert" & vbNewLine
                Str_SelectCmd &= ",U1.RowCode AS InsertedBy_C" & vbNewLine
                Str_SelectCmd &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                '-----------
                Str_SelectCmd &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbNewLine
                Str_SelectCmd &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbNewLine
                '-----------
                Str_SelectCmd &= ",A.PayerOrReceiverName" & vbNewLine
                Str_SelectCmd &= ",A.PayerOrReceiverPhoneNumber" & vbNewLine
                Str_SelectCmd &= ",A.PayerOrReceiverAdrs" & vbNewLine
                Str_SelectCmd &= ",A.PayerOrReceiverMoreInfo" & vbNewLine

                Str_SelectCmd &= "FROM BN_AccountTransaction A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                ' Each branch repeats the company filter, because UNION ALL branches do not share
                ' a WHERE clause.
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' The user filter tests InsertedBy for transactions and payments, but PaidBy in
                ' both BN_Loan branches.
                If IsFilterInsertedBy_ = True Then
                    Str_SelectCmd &= "AND (A.InsertedBy = @InsertedBy)" & vbNewLine
                End If

                ' Only ByDocFDate narrows by date. The insert and update cases are empty, so
                ' choosing them returns all company rows for this branch. Any other enum value
                ' also falls through with no date filter.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDocFDate
                        Str_SelectCmd &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine

                    Case Enums.SearchDocs.ByDocFDateInsert

                    Case Enums.SearchDocs.ByDocFDateUpdate

                End Select

                Str_SelectCmd &= "" & vbNewLine
                ' UNION ALL keeps every row from every branch; identical rows from different
                ' sources are not merged.
                Str_SelectCmd &= "UNION ALL" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                '-----------
                Str_SelectCmd &= "SELECT N'وام'" & vbNewLine
                ' In the loan branch, PaidFDate lands in FDate and FTimeUpdate in FTimeInsert.
                ' Positions with no counterpart are filled with N'' or 0 to keep the column count
                ' equal to the first branch.
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode" & vbNewLine
                Str_SelectCmd &= ",P.RowName" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.NationalNumber" & vbNewLine
                Str_SelectCmd &= ",A.PaidFDate" & vbNewLine
                Str_SelectCmd &= ",A.FTimeUpdate" & vbNewLine
                Str_SelectCmd &= ",N'' AS DocSerial" & vbNewLine
                Str_SelectCmd &= ",A.RowDesc" & vbNewLine
                ' InPrice is 0 and LoanTot goes into the OutPrice position. The payment and
                ' WageTot branches below put their amounts into InPrice instead.
                Str_SelectCmd &= ",0" & vbNewLine
                Str_SelectCmd &= ",A.LoanTot" & vbNewLine
                Str_SelectCmd &= ",N'' AS InPrice_Horof" & vbNewLine
                Str_SelectCmd &= ",N'' AS OutPrice_Horof" & vbNewLine
                '------------
                Str_SelectCmd &= ",N''" & vbNewLine
                Str_SelectCmd &= ",A.FDateInsert" & vbNewLine
                Str_SelectCmd &= ",U1.RowCode AS InsertedBy_C" & vbNewLine
                Str_SelectCmd &= ",U1.RowName" & vbNewLine
                '-----------
                Str_SelectCmd &= ",N''" & vbNewLine
                ' A fixed label stands in the BN_Fix_AccountTransactionType_ID_N position, since
                ' this branch joins no transaction type row.
                Str_SelectCmd &= ",N'پرداخت وام'" & vbNewLine
                '-----------
                Str_SelectCmd &= ",N'' AS PayerOrReceiverName" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverPhoneNumber" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverAdrs" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverMoreInfo" & vbNewLine

                Str_SelectCmd &= "FROM BN_Loan A" & vbNewLine
                ' The user columns come from PaidBy here, matching the PaidBy user filter below.
                Str_SelectCmd &= "LEFT JOIN SC_UserInfo U1 ON A.PaidBy = U1.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                If IsFilterInsertedBy_ = True Then
                    Str_SelectCmd &= "AND (A.PaidBy = @InsertedBy)" & vbNewLine
                End If

                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDocFDate
                        ' The date range applies to PaidFDate, the column that fills FDate for
                        ' this branch.
                        Str_SelectCmd &= "AND (A.PaidFDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine

                    Case Enums.SearchDocs.ByDocFDateInsert

                    Case Enums.SearchDocs.ByDocFDateUpdate

                End Select

                Str_SelectCmd &= "" & vbNewLine
                Str_SelectCmd &= "UNION ALL" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                '-----------
                Str_SelectCmd &= "SELECT N'قسط'" & vbNewLine

                ' In the payment branch, LoanPaymentFDate maps to FDate and LoanPaymentTot to
                ' InPrice. Unlike the two BN_Loan branches, it joins
                ' BN_Fix_AccountTransactionType, so the type columns carry table values.
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode" & vbNewLine
                Str_SelectCmd &= ",P.RowName" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.NationalNumber" & vbNewLine
                Str_SelectCmd &= ",A.LoanPaymentFDate" & vbNewLine
                Str_SelectCmd &= ",A.FTimeInsert" & vbNewLine
                Str_SelectCmd &= ",A.DocSerial" & vbNewLine
                Str_SelectCmd &= ",A.RowDesc" & vbNewLine
                Str_SelectCmd &= ",A.LoanPaymentTot" & vbNewLine
                Str_SelectCmd &= ",0" & vbNewLine
                Str_SelectCmd &= ",N'' AS InPrice_Horof" & vbNewLine
                Str_SelectCmd &= ",N'' AS OutPrice_Horof" & vbNewLine
                '------------
                Str_SelectCmd &= ",A.ComputerNameInsert" & vbNewLine
                Str_SelectCmd &= ",A.FDateInsert" & vbNewLine
                Str_SelectCmd &= ",U1.RowCode AS InsertedBy_C" & vbNewLine
                Str_SelectCmd &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                '-----------
                Str_SelectCmd &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbNewLine
                Str_SelectCmd &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbNewLine
                '-----------
                Str_SelectCmd &= ",N'' AS PayerOrReceiverName" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverPhoneNumber" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverAdrs" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverMoreInfo" & vbNewLine

                Str_SelectCmd &= "FROM BN_LoanPayment A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                ' A payment reaches its account only through its loan, request detail and request
                ' header. A break anywhere in that chain leaves AccountNo and the person columns
                ' NULL, but the payment row stays.
                Str_SelectCmd &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                If IsFilterInsertedBy_ = True Then
                    Str_SelectCmd &= "AND (A.InsertedBy = @InsertedBy)" & vbNewLine
                End If

                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDocFDate
                        Str_SelectCmd &= "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine

                    Case Enums.SearchDocs.ByDocFDateInsert

                    Case Enums.SearchDocs.ByDocFDateUpdate

                End Select

                Str_SelectCmd &= "" & vbNewLine
                Str_SelectCmd &= "UNION ALL" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                '-----------
                Str_SelectCmd &= "SELECT N'کارمزد وام'" & vbNewLine
                ' The WageTot branch reads BN_Loan again, with WageTot in InPrice and a fixed type
                ' label. It uses the same PaidFDate and PaidBy filters as the loan branch, so a
                ' loan and its WageTot row always fall inside or outside the filters together.
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode" & vbNewLine
                Str_SelectCmd &= ",P.RowName" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.NationalNumber" & vbNewLine
                Str_SelectCmd &= ",A.PaidFDate" & vbNewLine
                Str_SelectCmd &= ",A.FTimeUpdate" & vbNewLine
                Str_SelectCmd &= ",N'' AS DocSerial" & vbNewLine
                Str_SelectCmd &= ",A.RowDesc" & vbNewLine
                Str_SelectCmd &= ",A.WageTot" & vbNewLine
                Str_SelectCmd &= ",0" & vbNewLine
                Str_SelectCmd &= ",N'' AS InPrice_Horof" & vbNewLine
                Str_SelectCmd &= ",N'' AS OutPrice_Horof" & vbNewLine
                '------------
                Str_SelectCmd &= ",N''" & vbNewLine
                Str_SelectCmd &= ",A.FDateInsert" & vbNewLine
                Str_SelectCmd &= ",U1.RowCode AS InsertedBy_C" & vbNewLine
                Str_SelectCmd &= ",U1.RowName" & vbNewLine
                '-----------
                Str_SelectCmd &= ",N''" & vbNewLine
                Str_SelectCmd &= ",N'کارمزد وام'" & vbNewLine
                '-----------
                Str_SelectCmd &= ",N'' AS PayerOrReceiverName" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverPhoneNumber" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverAdrs" & vbNewLine
                Str_SelectCmd &= ",N'' AS PayerOrReceiverMoreInfo" & vbNewLine
                Str_SelectCmd &= "FROM BN_Loan A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN SC_UserInfo U1 ON A.PaidBy = U1.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                If IsFilterInsertedBy_ = True Then
                    Str_SelectCmd &= "AND (A.PaidBy = @InsertedBy)" & vbNewLine
                End If

                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDocFDate
                        Str_SelectCmd &= "AND (A.PaidFDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine

                    Case Enums.SearchDocs.ByDocFDateInsert

                    Case Enums.SearchDocs.ByDocFDateUpdate

                End Select

                ' This closes V, the union of the four branches.
                Str_SelectCmd &= ")V" & vbNewLine

                Str_SelectCmd &= "" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' The sort uses the unified FDate and FTimeInsert positions, so the four sources
                ' interleave by date and then time.
                szQuery &= "ORDER BY FDate ASC, FTimeInsert ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' @InsertedBy and both date parameters are always added, even when the built
                    ' text does not reference them. SQL Server accepts parameters the batch does
                    ' not use.
                    .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.DailyOperationInDetail"
                End With
                ' Unlike DirkardKoli, errors here are recorded and then rethrown, so the Return
                ' below is reached only after a successful Fill.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.DailyOperationInDetail"
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            ' Tables(0) holds the SELECT result, because the leading SET statement yields no
            ' result set.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists installments of loans flagged IsAlaramOnDueDate that are not settled and whose
        ''' MustPaidTot exceeds everything paid on the loan. With IsFilterFDate_1_, due dates must
        ''' lie between FDate_1_ and FDate_2_. Without it, every installment due on or before
        ''' FDate_2_ qualifies, so FDate_2_ is needed in both cases. Where_ is appended to the outer
        ''' query as in DirkardKoli.
        ''' </summary>
        Public Function BN_Loan_IsAlaramOnDueDate(ByVal IsFilterFDate_1_ As Boolean, _
            ByVal FDate_1_ As String, _
            ByVal FDate_2_ As String, _
            ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "SELECT V.*" & vbNewLine
                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                ' A.* returns every column of the usance row, including RowID, LoanUsanceFDate and
                ' MustPaidTot, which the outer filter and ordering rely on.
                Str_SelectCmd &= "SELECT A.*" & vbNewLine
                '------------
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowName" & vbNewLine
                '------------
                Str_SelectCmd &= ",L.LoanNo" & vbNewLine
                Str_SelectCmd &= ",L.LoanTot" & vbNewLine

                ' Sum_LoanPaymentTot totals all payments of the loan with no date limit. It is
                ' NULL when the loan has none, and the outer filter handles that with ISNULL.
                Str_SelectCmd &= ",Sum_LoanPaymentTot = (SELECT SUM(LP.LoanPaymentTot) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = A.BN_Loan_ID))" & vbNewLine

                Str_SelectCmd &= "FROM BN_LoanUsance A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 1" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                ' ISNULL treats a missing flag as off, so only loans explicitly flagged are
                ' listed.
                Str_SelectCmd &= "AND (ISNULL(L.IsAlaramOnDueDate,0) = 1)" & vbNewLine
                ' This test has no ISNULL. A loan whose IsSettlement is NULL, or a usance with no
                ' matching loan, fails it and is left out.
                Str_SelectCmd &= "and (L.IsSettlement = 0)" & vbNewLine
                If IsFilterFDate_1_ = True Then
                    Str_SelectCmd &= "AND (A.LoanUsanceFDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine
                Else
                    Str_SelectCmd &= "AND (A.LoanUsanceFDate <= @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= ")V" & vbNewLine
                ' Example: an installment with MustPaidTot 6,000,000 on a loan with 4,000,000 paid
                ' in total is kept; once total payments reach 6,000,000 it drops out. All
                ' installments of one loan are compared with the same payment total.
                Str_SelectCmd &= "WHERE (V.MustPaidTot > ISNULL(V.Sum_LoanPaymentTot,0))" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' RowID here is the usance row's own id, taken from A.*.
                szQuery &= "ORDER BY LoanUsanceFDate ASC, RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' @FDate_1 is added even when the text only uses @FDate_2.
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.BN_Loan_IsAlaramOnDueDate"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.BN_Loan_IsAlaramOnDueDate"
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Groups status-3 loans by request detail, paid date, account and default-owner person,
        ''' counting loans and summing LoanTot. The four average-account columns are returned as
        ''' typed zero or empty placeholders that a caller can fill in the DataTable; nothing here
        ''' computes them. IsFilterFDate_ limits PaidFDate to the given range. Where_ is appended to
        ''' the outer query as in DirkardKoli.
        ''' </summary>
        Public Function BN_Loan_Summary(ByVal IsFilterFDate_ As Boolean, _
            ByVal FDate_1_ As String, _
            ByVal FDate_2_ As String, _
            ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                ' The request detail id is exposed as RowID and used by the outer ORDER BY. All
                ' loans paid against the same request detail on the same date collapse into one
                ' row.
                Str_SelectCmd &= "SELECT A.BN_LoanRequestD_ID AS RowID" & vbNewLine
                Str_SelectCmd &= ", A.PaidFDate" & vbNewLine
                Str_SelectCmd &= ", LRH.BN_Account_ID" & vbNewLine
                Str_SelectCmd &= ", BA.AccountNo" & vbNewLine
                '-----------
                Str_SelectCmd &= ", P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ", P.RowName AS GN_Person_ID_N" & vbNewLine
                '-----------
                Str_SelectCmd &= ", COUNT(*) AS CountRows" & vbNewLine
                Str_SelectCmd &= ", Sum(A.LoanTot) AS Sum_LoanTot" & vbNewLine
                ' CAST(0 AS money) makes the DataTable column decimal rather than integer, so
                ' fractional amounts can be written into it later.
                Str_SelectCmd &= ", AverageAccount = CAST(0 AS money)" & vbNewLine
                Str_SelectCmd &= ", Sum_LoanTot_Minus_AverageAccount = CAST(0 AS money)" & vbNewLine
                ' The two date placeholders are empty Unicode text, giving string columns for a
                ' caller to fill.
                Str_SelectCmd &= ", FDate1_AverageAccount = N''" & vbNewLine
                Str_SelectCmd &= ", FDate2_AverageAccount = N''" & vbNewLine

                Str_SelectCmd &= "FROM BN_Loan A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Str_SelectCmd &= "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (A.PaidFDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine
                End If

                ' Every non-aggregated selected column must appear in this GROUP BY. A column
                ' added above without being added here makes SQL Server reject the query.
                Str_SelectCmd &= "GROUP BY A.BN_LoanRequestD_ID, A.PaidFDate, LRH.BN_Account_ID, BA.AccountNo, P.RowCode, P.RowName " & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                szQuery &= "ORDER BY PaidFDate ASC, RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.BN_Loan_Summary"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Reports.BN_Loan_Summary"
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the company's accounts with the default owner, the person referenced by
        ''' GN_Person_ID_Reagent, education, and the InPrice of the account's transaction with the
        ''' lowest RowID. IsFilterFDate_ limits FDateOpen to the given range. The lowest RowID is
        ''' found inside V, then joined back outside V to read its InPrice. Where_ is appended to
        ''' the outer query as in DirkardKoli.
        ''' </summary>
        Public Function AccountOpeningReport(ByVal IsFilterFDate_ As Boolean, _
       ByVal FDate_1_ As String, _
       ByVal FDate_2_ As String, _
       ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "SELECT V.*" & vbNewLine

                Str_SelectCmd &= ",BAT.InPrice" & vbNewLine

                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(SELECT" & vbNewLine
                Str_SelectCmd &= "BA.RowID" & vbNewLine
                Str_SelectCmd &= ",BA.FDateOpen" & vbNewLine
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                Str_SelectCmd &= ",P.AverageMonthlyIncome" & vbNewLine
                Str_SelectCmd &= ",P2.RowCode AS GN_Person_ID_Reagent_C" & vbNewLine
                Str_SelectCmd &= ",P2.RowName AS GN_Person_ID_Reagent_N" & vbNewLine
                Str_SelectCmd &= ",E.RowName AS GN_Education_ID_N" & vbNewLine

                ' An account with no transactions gets NULL here and NULL InPrice after the LEFT
                ' JOIN below, but is still listed.
                Str_SelectCmd &= ",MIN_BN_AccountTransaction_ID = (SELECT MIN(BAT.RowID) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = BA.RowID))" & vbNewLine

                Str_SelectCmd &= "FROM BN_Account BA" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Education E ON P.GN_Education_ID = E.RowID" & vbNewLine
                ' P2 is a second join to GN_Person through the owner's GN_Person_ID_Reagent; it is
                ' NULL when that reference is empty.
                Str_SelectCmd &= "LEFT JOIN GN_Person P2 ON P.GN_Person_ID_Reagent = P2.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (BA.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (BA.FDateOpen BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine
                End If

                Str_SelectCmd &= ")V" & vbNewLine
                ' The join sits outside V because it needs MIN_BN_AccountTransaction_ID, which is
                ' only available once V is computed.
                Str_SelectCmd &= "LEFT JOIN BN_AccountTransaction BAT ON V.MIN_BN_AccountTransaction_ID = BAT.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (1 = 1)" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' Ordered by the account's FDateOpen.
                szQuery &= "ORDER BY FDateOpen ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' From this report on, ErrRutine receives only the class prefix, without the
                    ' method name.
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Lists accounts whose last referenced transaction left RemainedPrice exactly 0, with that
        ''' transaction's date, OutPrice and description. IsFilterFDate_ filters on that
        ''' transaction's FDate, not on any date stored on the account. Example: a last transaction
        ''' paying out 1,500,000 and leaving RemainedPrice 0 lists the account with that OutPrice
        ''' and date. Where_ is appended to the outer query as in DirkardKoli.
        ''' </summary>
        Public Function AccountClosingReport(ByVal IsFilterFDate_ As Boolean, _
        ByVal FDate_1_ As String, _
        ByVal FDate_2_ As String, _
        ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "SELECT" & vbNewLine
                Str_SelectCmd &= "BA.RowID" & vbNewLine
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine

                Str_SelectCmd &= ",BAT.FDate" & vbNewLine

                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine

                Str_SelectCmd &= ",BAT.OutPrice" & vbNewLine
                Str_SelectCmd &= ",BAT.RowDesc" & vbNewLine

                Str_SelectCmd &= "FROM BN_Account BA " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountTransaction BAT ON BA.BN_AccountTransaction_ID_Last = BAT.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine

                Str_SelectCmd &= "WHERE (BA.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' Accounts with no last transaction are excluded. The RemainedPrice = 0 test also
                ' drops accounts whose referenced transaction row is missing, because the LEFT
                ' JOIN then yields NULL and NULL = 0 is not true.
                Str_SelectCmd &= "AND (BA.BN_AccountTransaction_ID_Last IS NOT NULL)" & vbNewLine
                Str_SelectCmd &= "AND (BAT.RemainedPrice = 0)" & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (BAT.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' Ordered by the date of the last transaction.
                szQuery &= "ORDER BY FDate ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' For each company account, returns deposits and withdrawals in two periods. Period 1 is
        ''' everything before FDate_1_; period 2 is FDate_1_ through FDate_2_. Each period has an
        ''' InPrice minus OutPrice balance, and Balance_3 is their sum. Without the date filter,
        ''' period 1 is forced empty and period 2 has no date limit, so Balance_2 and Balance_3 both
        ''' equal the all-time total.
        ''' </summary>
        Public Function BN_Account_Balance(ByVal IsFilterFDate_ As Boolean, _
        ByVal FDate_1_ As String, _
        ByVal FDate_2_ As String, _
        ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "SELECT V.RowID" & vbNewLine
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                '------------
                Str_SelectCmd &= ",V.Sum_InPrice_1" & vbNewLine
                Str_SelectCmd &= ",V.Sum_OutPrice_1" & vbNewLine
                ' Example: 8,000,000 in and 3,000,000 out before FDate_1_ give Balance_1
                ' 5,000,000. Then 1,000,000 in and 2,500,000 out within the range give Balance_2
                ' -1,500,000, and Balance_3 is 3,500,000.
                Str_SelectCmd &= ",Balance_1 = V.Sum_InPrice_1 - V.Sum_OutPrice_1" & vbNewLine
                '-----------
                Str_SelectCmd &= ",V.Sum_InPrice_2" & vbNewLine
                Str_SelectCmd &= ",V.Sum_OutPrice_2" & vbNewLine
                Str_SelectCmd &= ",Balance_2 = V.Sum_InPrice_2 - V.Sum_OutPrice_2" & vbNewLine
                '-----------
                Str_SelectCmd &= ",Balance_3 = ((V.Sum_InPrice_1 - V.Sum_OutPrice_1) + (V.Sum_InPrice_2 - V.Sum_OutPrice_2))" & vbNewLine

                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                Str_SelectCmd &= "SELECT A.RowID" & vbNewLine

                ' Each sum is a correlated subquery per account. ISNULL turns an account with no
                ' matching transactions into 0, so no balance becomes NULL.
                Str_SelectCmd &= ",Sum_InPrice_1 = (SELECT ISNULL(SUM(BAT.InPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID) " & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (BAT.FDate < @FDate_1)" & vbNewLine
                Else
                    ' "1 = 0" makes the period-1 sums return 0 when no range is given, so every
                    ' movement is counted once, in period 2.
                    Str_SelectCmd &= "AND (1 = 0)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine

                Str_SelectCmd &= ",Sum_OutPrice_1 = (SELECT ISNULL(SUM(BAT.OutPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID) " & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (BAT.FDate < @FDate_1)" & vbNewLine
                Else
                    Str_SelectCmd &= "AND (1 = 0)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine

                Str_SelectCmd &= ",Sum_InPrice_2 = (SELECT ISNULL(SUM(BAT.InPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID) " & vbNewLine
                If IsFilterFDate_ = True Then
                    ' Period 2 uses >= and <=, so both end dates are included. A transaction dated
                    ' exactly FDate_1_ belongs to period 2, not period 1, because period 1 uses a
                    ' strict <.
                    Str_SelectCmd &= "AND (BAT.FDate >= @FDate_1) AND (BAT.FDate <= @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine

                Str_SelectCmd &= ",Sum_OutPrice_2 = (SELECT ISNULL(SUM(BAT.OutPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID) " & vbNewLine
                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (BAT.FDate >= @FDate_1) AND (BAT.FDate <= @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine


                ' V covers every BN_Account row. The company restriction is applied only after V
                ' is joined back to BA below.
                Str_SelectCmd &= "FROM BN_Account A" & vbNewLine
                Str_SelectCmd &= ")V" & vbNewLine

                ' V is joined back to BN_Account only to get the account number, the company and
                ' the default owner.
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON V.RowID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (BA.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' Ordered by account RowID.
                szQuery &= "ORDER BY RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Same two-period layout as BN_Account_Balance, but per account's loans. Out sums DueTot
        ''' of status-3 loans by PaidFDate, In sums payments on those loans by LoanPaymentFDate, and
        ''' each balance is Out minus In. Without the date filter, period 1 is zero and period 2
        ''' covers all dates. Where_ is appended to the outer query as in DirkardKoli.
        ''' </summary>
        Public Function BN_Loan_Balance(ByVal IsFilterFDate_ As Boolean, _
        ByVal FDate_1_ As String, _
        ByVal FDate_2_ As String, _
        ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "SELECT V.RowID" & vbNewLine
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '------------
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                '------------
                Str_SelectCmd &= ",V.Sum_InPrice_1" & vbNewLine
                Str_SelectCmd &= ",V.Sum_OutPrice_1" & vbNewLine
                ' Example: DueTot 10,000,000 and payments 4,000,000 before FDate_1_ give Balance_1
                ' 6,000,000. A new loan of 2,000,000 and payments of 1,000,000 within the range
                ' give Balance_2 1,000,000, and Balance_3 is 7,000,000.
                Str_SelectCmd &= ",Balance_1 = V.Sum_OutPrice_1 - V.Sum_InPrice_1" & vbNewLine
                '-----------
                Str_SelectCmd &= ",V.Sum_InPrice_2" & vbNewLine
                Str_SelectCmd &= ",V.Sum_OutPrice_2" & vbNewLine
                Str_SelectCmd &= ",Balance_2 = V.Sum_OutPrice_2 - V.Sum_InPrice_2" & vbNewLine
                '-----------
                Str_SelectCmd &= ",Balance_3 = ((V.Sum_OutPrice_1 - V.Sum_InPrice_1) + (V.Sum_OutPrice_2 - V.Sum_InPrice_2))" & vbNewLine

                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(" & vbNewLine
                Str_SelectCmd &= "SELECT A.RowID" & vbNewLine

                Str_SelectCmd &= ",Sum_OutPrice_1 = (SELECT ISNULL(SUM(L.DueTot),0) FROM BN_Loan L " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                ' A loan is tied to an account only through its request detail and request header.
                ' A loan with a broken chain has a NULL LRH.BN_Account_ID and is counted for no
                ' account.
                Str_SelectCmd &= "WHERE (LRH.BN_Account_ID = A.RowID)" & vbNewLine

                Str_SelectCmd &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine

                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (L.PaidFDate < @FDate_1) " & vbNewLine
                Else
                    Str_SelectCmd &= "AND (1 = 0)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine

                Str_SelectCmd &= ",Sum_InPrice_1 = (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Loan L ON LP.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (LRH.BN_Account_ID = A.RowID)" & vbNewLine

                ' The status-3 test also applies to payments, so payments on loans of any other
                ' status are ignored in both periods.
                Str_SelectCmd &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine

                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (LP.LoanPaymentFDate < @FDate_1) " & vbNewLine
                Else
                    Str_SelectCmd &= "AND (1 = 0)" & vbNewLine
                End If
                Str_SelectCmd &= ") " & vbNewLine

                Str_SelectCmd &= ",Sum_OutPrice_2 = (SELECT ISNULL(SUM(L.DueTot),0) FROM BN_Loan L " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (LRH.BN_Account_ID = A.RowID)" & vbNewLine
                Str_SelectCmd &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine

                If IsFilterFDate_ = True Then
                    ' As in the account report, both ends of the range are included for period 2,
                    ' and period 1 stops strictly before FDate_1_.
                    Str_SelectCmd &= "AND (L.PaidFDate >= @FDate_1) AND (L.PaidFDate <= @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= ")" & vbNewLine


                Str_SelectCmd &= ",Sum_InPrice_2 = (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Loan L ON LP.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (LRH.BN_Account_ID = A.RowID)" & vbNewLine

                Str_SelectCmd &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine

                If IsFilterFDate_ = True Then
                    Str_SelectCmd &= "AND (LP.LoanPaymentFDate >= @FDate_1) AND (LP.LoanPaymentFDate <= @FDate_2)" & vbNewLine
                End If
                Str_SelectCmd &= ") " & vbNewLine

                Str_SelectCmd &= "FROM BN_Account A" & vbNewLine
                Str_SelectCmd &= ")V" & vbNewLine

                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON V.RowID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID " & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (BA.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                szQuery &= "ORDER BY RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery
                With SQLCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' For company accounts whose BN_Fix_AccountType1_ID is 3, totals introduction letters,
        ''' requested amounts, loan DueTot and payments traced through those letters. It then
        ''' derives Sum_Loan_Remained as DueTot minus payments. There are no date parameters;
        ''' Where_, appended as in DirkardKoli, is the only caller filter.
        ''' </summary>
        Public Function BN_Account_IntroductionLetterForLoan_01(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "" & vbNewLine

                Str_SelectCmd &= "SELECT V.*" & vbNewLine

                ' Example: SUM_L_DueTot 12,000,000 and SUM_LP_LoanPaymentTot 9,000,000 give
                ' Sum_Loan_Remained 3,000,000. Both inner sums use ISNULL, so an account with no
                ' letters gets 0 rather than NULL.
                Str_SelectCmd &= ",Sum_Loan_Remained = (V.SUM_L_DueTot - V.SUM_LP_LoanPaymentTot)" & vbNewLine

                Str_SelectCmd &= "FROM" & vbNewLine
                Str_SelectCmd &= "(SELECT A.RowID" & vbNewLine
                Str_SelectCmd &= ",A.AccountNo" & vbNewLine
                Str_SelectCmd &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine

                Str_SelectCmd &= ",BAT.RemainedPrice" & vbNewLine

                ' Letters are counted directly by BN_Account_ID; COUNT(*) gives 0 when there are
                ' none.
                Str_SelectCmd &= ",SUM_ILFL_Count = (SELECT COUNT(*) FROM BN_IntroductionLetterForLoan ILFL WHERE (ILFL.BN_Account_ID = A.RowID))" & vbNewLine
                Str_SelectCmd &= ",SUM_ILFL_LoanTot = (SELECT ISNULL(SUM(ILFL.LoanTot),0) FROM BN_IntroductionLetterForLoan ILFL WHERE (ILFL.BN_Account_ID = A.RowID))" & vbNewLine

                ' The requested total uses only each header's BN_LoanRequestD_ID_Last detail, so
                ' earlier details of the same request are not added. Headers are tied to the
                ' account through their letter, and the WHERE on ILFL means a header without a
                ' letter never counts.
                Str_SelectCmd &= ",SUM_LRD_RequestTot = (SELECT ISNULL(SUM(LRD.RequestTot),0) FROM BN_LoanRequestH LRH" & vbNewLine
                ' The leading tab only indents the generated SQL text.
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_LoanRequestD LRD ON LRH.BN_LoanRequestD_ID_Last = LRD.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_IntroductionLetterForLoan ILFL ON LRH.BN_IntroductionLetterForLoan_ID = ILFL.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "WHERE (ILFL.BN_Account_ID = A.RowID))" & vbNewLine

                ' Loan DueTot and payments are attributed to the account of the letter behind the
                ' loan's request header, not to LRH.BN_Account_ID as in BN_Loan_Balance. A loan
                ' whose header has no letter is not counted here.
                Str_SelectCmd &= ",SUM_L_DueTot = (SELECT ISNULL(SUM(L.DueTot),0) FROM BN_Loan L " & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_IntroductionLetterForLoan ILFL ON LRH.BN_IntroductionLetterForLoan_ID = ILFL.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "WHERE (ILFL.BN_Account_ID = A.RowID))" & vbNewLine

                Str_SelectCmd &= ",SUM_LP_LoanPaymentTot = (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP " & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_Loan L ON LP.BN_Loan_ID = L.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "LEFT JOIN BN_IntroductionLetterForLoan ILFL ON LRH.BN_IntroductionLetterForLoan_ID = ILFL.RowID" & vbNewLine
                Str_SelectCmd &= vbTab & "WHERE (ILFL.BN_Account_ID = A.RowID))" & vbNewLine

                Str_SelectCmd &= "FROM BN_Account A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON A.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountTransaction BAT ON A.BN_AccountTransaction_ID_Last = BAT.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' Only accounts whose BN_Fix_AccountType1_ID is 3 are listed.
                Str_SelectCmd &= "AND (A.BN_Fix_AccountType1_ID = 3)" & vbNewLine
                Str_SelectCmd &= ")V" & vbNewLine

                Str_SelectCmd &= "" & vbNewLine


                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                szQuery &= "ORDER BY RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery

                ' Only @GN_Company_ID is added, because this query has no date filters.
                SQLCommand.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists every company transaction row whose stored RemainedPrice is below zero, with
        ''' account number and default owner. It checks each transaction row, not only the account's
        ''' last one, so one account can appear several times. Where_ is appended to the outer query
        ''' as in DirkardKoli.
        ''' </summary>
        Public Function BN_AccountTransaction_Negative_RemainedPrice(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim adptr As New SqlClient.SqlDataAdapter
            Dim cnSQL As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SQLCommand As New SqlClient.SqlCommand

            Try
                Dim Str_SelectCmd As String = ""

                Str_SelectCmd &= "" & vbNewLine

                Str_SelectCmd &= "SELECT A.RowID" & vbNewLine
                Str_SelectCmd &= ",A.FDate" & vbNewLine
                Str_SelectCmd &= ",A.RemainedPrice" & vbNewLine
                '-----------
                Str_SelectCmd &= ",BA.AccountNo" & vbNewLine
                '-----------
                Str_SelectCmd &= ",P.RowName AS GN_Person_ID_N" & vbNewLine

                Str_SelectCmd &= "FROM BN_AccountTransaction A" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                Str_SelectCmd &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                Str_SelectCmd &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' The test is strictly below zero, so a RemainedPrice of exactly 0 is not listed.
                Str_SelectCmd &= "AND (A.RemainedPrice < 0)" & vbNewLine
                Str_SelectCmd &= "" & vbNewLine

                Dim szQuery As String = ""

                szQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                szQuery &= "SELECT * FROM " & vbNewLine
                szQuery &= "(" & Str_SelectCmd & ")Q" & vbNewLine
                szQuery &= "WHERE (1=1) " & vbNewLine
                szQuery &= Where_ & vbNewLine

                ' Ordered by transaction RowID.
                szQuery &= "ORDER BY RowID ASC" & vbNewLine
                szQuery &= "" & vbNewLine

                cnSQL.Open()

                SQLCommand.Connection = cnSQL
                SQLCommand.CommandType = CommandType.Text
                SQLCommand.CommandTimeout = 2000
                SQLCommand.CommandText = szQuery

                ' The company id is the only parameter.
                SQLCommand.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                adptr.SelectCommand = SQLCommand
                adptr.Fill(ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                SQLCommand.Dispose()
                adptr.Dispose()
                If cnSQL.State = ConnectionState.Open Then
                    cnSQL.Close()
                End If
            End Try

            Return ds.Tables(0)
        End Function

    End Class

End Namespace
