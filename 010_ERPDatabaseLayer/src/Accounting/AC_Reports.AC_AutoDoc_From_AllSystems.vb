Imports System.Data.SqlClient
Imports ERP_Common
Namespace Accounting
Partial Public Class AC_Reports

    ''' <summary>
    ''' Builds one SELECT for the chosen auto-document type, wraps it as subquery Q, and returns
    ''' every matching row as a DataTable. Each branch outputs the same ten columns (RowID,
    ''' AC_Fix_AutoDoc_ID, FDate, DocNo, Price, RowDesc, MoreInfo and the three accounting-document
    ''' flags), so callers can bind one grid layout and filter or sort on those names whatever the
    ''' type. SearchDocs_ decides which of the two range pairs is used. On any error the shared
    ''' error fields are set and a table with no rows is returned.
    ''' </summary>
    Public Function AC_AutoDoc_From_AllSystems(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal SearchDocs_ As Enums.SearchDocs, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As String, ByVal DocNo_2_ As String, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        ' Ret_ is created before the Try, so the Return at the end always has a table. When Fill
        ' never runs, that table has no rows and no columns.
        Dim Ret_ As New DataTable
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New Data.SqlClient.SqlCommand

        Try

            ' Holds the inner query text only. Every branch must end without ORDER BY, because
            ' this text becomes a derived table further down.
            Dim FromPart_Q As String = ""
            ' An enum value with no branch here falls to Case Else, which still returns a row of
            ' the same shape.
            Select Case AC_Fix_AutoDoc_ID_

                Case Enums.AC_Fix_AutoDoc.Recognition_Fromissory 'سند اشنایی صادره
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    ' The literal is copied into every row, so rows from different branches keep
                    ' their kind after being merged or re-sorted by the caller. The fixed number
                    ' differs per branch (34 to 38, then 42 to 45).
                    FromPart_Q += ",34 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.FDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    ' The three branches that read BN_AccountTransaction before the OutPrice ones
                    ' take InPrice as Price. The two that follow read OutPrice instead.
                    FromPart_Q += ",A.InPrice AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    ' With SQL Server's default null handling, + yields NULL if either AccountNo
                    ' or RowName is NULL. For example, an account without a default owner row
                    ' gives a NULL MoreInfo rather than a partial label.
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_AccountTransaction A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                    ' The IsDefaultOwner test sits in the ON clause, not in WHERE, so transactions
                    ' whose account has no default owner are still returned. If two owner rows are
                    ' both marked default, the transaction appears twice.
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    ' Every branch scopes rows to @GN_Company_ID. That parameter is always bound
                    ' to the current company further down, so one company never sees another
                    ' company's rows.
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    ' Each BN_AccountTransaction branch differs in this transaction-type filter
                    ' (10, 11, 12, 20, 22) and in the stamped literal. The price column also
                    ' differs for the last two.
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 10)" & vbCrLf
                    ' The optional range filter is appended inside the inner query, where the real
                    ' column names apply. The outer Q only knows the aliases.
                    Select Case SearchDocs_
                        ' Leaves the query unfiltered beyond company and type. A SearchDocs_ value
                        ' not listed here behaves the same way.
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            ' BETWEEN includes both ends. For example, FDate_1_ and FDate_2_ equal
                            ' to the same value return that single day's rows.
                            FromPart_Q += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            ' DocNo_1_ and DocNo_2_ arrive as strings and are bound as string
                            ' parameters. The comparison with DocSerial then follows SQL Server's
                            ' type rules for those two types.
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' Same shape as the previous branch; only the type filter (11) and the stamped
                ' literal (35) change.
                Case Enums.AC_Fix_AutoDoc.Recognition_Income 'سند اشنایی دریافتی
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",35 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.FDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.InPrice AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_AccountTransaction A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 11)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' Same query with type 12 and literal 36, still priced from InPrice.
                Case Enums.AC_Fix_AutoDoc.Recognition_Payable 'سند اشنایی پرداختنی
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",36 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.FDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.InPrice AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_AccountTransaction A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 12)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' From this branch on, Price comes from OutPrice. The type filter is 20 and the
                ' literal is 37.
                Case Enums.AC_Fix_AutoDoc.Recognition_Receivable 'سند اشنایی دریافتنی
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",37 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.FDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.OutPrice AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_AccountTransaction A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 20)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' Uses OutPrice as well, with type 22 and literal 38.
                Case Enums.AC_Fix_AutoDoc.Recognition_Payout 'سند اشنایی پرداختی
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",38 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.FDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.OutPrice AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_AccountTransaction A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 22)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' The four loan branches read BN_LoanPayment. Each differs only in its type filter
                ' (60 to 63) and its stamped literal (42 to 45).
                Case Enums.AC_Fix_AutoDoc.Banking_ReceiptPayment 'قبض و فیش بانکی (سند مالی قرضه - پرداخت وام)
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",42 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    ' The payment date and total are renamed to FDate and Price, so the outer
                    ' filter, the sort and the caller see the same column names as in the
                    ' account-transaction branches.
                    FromPart_Q += ",A.LoanPaymentFDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentTot AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_LoanPayment A" & vbCrLf
                    ' There is no direct account link on the payment row. The account is reached
                    ' through loan, request detail, request header and then account; any missing
                    ' link along that chain leaves MoreInfo NULL.
                    FromPart_Q += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 60)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            ' The date range uses LoanPaymentFDate, not FDate. The alias FDate
                            ' does not exist inside this inner WHERE.
                            FromPart_Q += "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select
                ' Identical to the previous branch except for type 61 and literal 43.
                Case Enums.AC_Fix_AutoDoc.Banking_ReceiptGrant 'قبض و فیش بانکی (سند مالی قرضه - اعطای تسهیلات تنفس)
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",43 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentFDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentTot AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_LoanPayment A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 61)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select


                ' Identical loan query with type 62 and literal 44.
                Case Enums.AC_Fix_AutoDoc.Banking_ReceiptReturn 'قبض و فیش بانکی (سند مالی قرضه - باز پرداخت وام)
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",44 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentFDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentTot AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_LoanPayment A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 62)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' Identical loan query with type 63 and literal 45.
                Case Enums.AC_Fix_AutoDoc.Banking_ReceiptReturnPenalty 'قبض و فیش بانکی (سند مالی قرضه - جریمه بازپرداخت وام)
                    FromPart_Q += "SELECT A.RowID" & vbCrLf
                    FromPart_Q += ",45 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentFDate AS FDate" & vbCrLf
                    FromPart_Q += ",A.DocSerial AS DocNo" & vbCrLf
                    FromPart_Q += ",A.LoanPaymentTot AS Price" & vbCrLf
                    FromPart_Q += ",A.RowDesc AS RowDesc" & vbCrLf
                    FromPart_Q += ",N'حساب: ' + BA.AccountNo + N' - ' + P.RowName AS MoreInfo" & vbCrLf
                    FromPart_Q += ",A.HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",A.IsAccountingDocumentBalance" & vbCrLf
                    FromPart_Q += "FROM BN_LoanPayment A" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                    FromPart_Q += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                    FromPart_Q += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                    FromPart_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    FromPart_Q += "AND (A.BN_Fix_AccountTransactionType_ID = 63)" & vbCrLf
                    Select Case SearchDocs_
                        Case Enums.SearchDocs.All
                        Case Enums.SearchDocs.ByFilterFDate
                            FromPart_Q += "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                        Case Enums.SearchDocs.ByFilterDocNo
                            FromPart_Q += "AND (A.DocSerial BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    End Select

                ' Returns one constant row in the common column shape instead of raising an error,
                ' so the caller's grid still binds.
                Case Else
                    ' RowID -1 keeps the default ORDER BY RowID valid for this single row. The
                    ' caller's Where_ is still applied and can filter it out.
                    FromPart_Q += "SELECT -1 AS RowID" & vbCrLf
                    FromPart_Q += ",-1 AS AC_Fix_AutoDoc_ID" & vbCrLf
                    FromPart_Q += ",N'' AS FDate" & vbCrLf
                    FromPart_Q += ",-1 AS DocNo" & vbCrLf
                    FromPart_Q += ",0 AS Price" & vbCrLf
                    FromPart_Q += ",N'' AS RowDesc" & vbCrLf
                    ' The text message is shown through MoreInfo, the same column that carries
                    ' account details in the other branches.
                    FromPart_Q += ",N'این نوع هنوز برنامه نویسی نشده است' AS MoreInfo" & vbCrLf
                    FromPart_Q += ",0 AS HasAccountingDocument" & vbCrLf
                    FromPart_Q += ",0 AS IsAccountingDocumentPriceCorrect" & vbCrLf
                    FromPart_Q += ",0 AS IsAccountingDocumentBalance" & vbCrLf
            End Select

            Dim SqlTxt As String = ""

            ' READ UNCOMMITTED makes this read take no shared locks. It may therefore return rows
            ' from transactions that have not committed yet.
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT * FROM " & vbCrLf
            ' The alias Q is required, because SQL Server rejects a derived table without a name.
            SqlTxt += "(" & FromPart_Q & ")Q" & vbCrLf
            ' WHERE (1=1) lets Where_ be appended unconditionally. Where_ must therefore be empty
            ' or begin with AND or OR, for example "AND Price > 0" gives WHERE (1=1) AND Price >
            ' 0.
            SqlTxt += "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as raw SQL and can only use Q's column names, such as Price or
            ' DocNo. It cannot use the inner table aliases.
            SqlTxt += Where_ & vbCrLf
            ' A SortFileds_ of Nothing makes Trim throw. That exception lands in the general
            ' Catch, and the method returns an empty table.
            If SortFileds_.Trim.Length > 0 Then
                SqlTxt += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                ' The default sort uses RowID, which exists in every branch, including the
                ' placeholder row.
                SqlTxt += "ORDER BY RowID ASC" & vbCrLf
            End If
            SqlTxt += "" & vbCrLf

            ' The connection opens only after the SQL text is complete. A failure here is caught
            ' below, and Finally still runs.
            Cn.Open()
            '-----------------------
            With cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SqlTxt
                '-----------
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The date bounds are passed as given, so their text format must compare correctly
                ' with the stored FDate or LoanPaymentFDate values.
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                ' The adapter opens and closes connections itself only when they are closed.
                ' Because Cn is already open here, it stays open until Finally.
                da.SelectCommand = cmd

                ' Fill creates the DataTable's columns from the result set, so the column names
                ' match the aliases above.
                da.Fill(Ret_)

            End With

        Catch SqlExp As SqlException
            ' Callers learn of a failure only through these shared Err_ fields, because the method
            ' still returns the table afterwards.
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_From_AllSystems"
        Catch Exp As Exception
            ' In VB the Err object is filled from the caught exception, so Err.Description and
            ' Err.Number describe this exception.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_From_AllSystems"
        Finally
            ' These run on both success and failure. The command and adapter are released before
            ' the connection is closed.
            cmd.Dispose()
            da.Dispose()
            ' The State check avoids calling Close when Open itself failed.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' After a failure this is the table created at the start, possibly with no columns. The
        ' Err_ fields then say what went wrong.
        Return Ret_
    End Function

    ''' <summary>
    ''' Returns the accounting document detail rows (AC_DocD) that were created from one source
    ''' record. The source is identified by the auto-document type and that record's ID, matching
    ''' AC_Fix_AutoDoc_ID and RowID in the rows returned by AC_AutoDoc_From_AllSystems. Each detail
    ''' row is enriched with its header's date and number, plus names and codes from the lookup
    ''' tables. The same outer filter, sort and error-handling pattern applies.
    ''' </summary>
    Public Function AC_AutoDoc_AC_DocD(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim Ret_ As New DataTable
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New Data.SqlClient.SqlCommand

        Try

            Dim FromPart_Q As String = ""
            ' A.* carries every detail column, so the caller's Where_ and SortFileds_ may name any
            ' AC_DocD column in addition to the aliases added below.
            FromPart_Q += "SELECT A.*" & vbCrLf
            FromPart_Q += ",H.FDate" & vbCrLf
            FromPart_Q += ",H.DocNo" & vbCrLf
            FromPart_Q += ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            FromPart_Q += ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            FromPart_Q += ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            FromPart_Q += ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            FromPart_Q += ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            FromPart_Q += ",FS.RowName AS GN_Fix_Systems_ID_N" & vbCrLf
            FromPart_Q += ",FAD.Caption AS AC_Fix_AutoDoc_ID_N" & vbCrLf
            FromPart_Q += "FROM AC_DocD A" & vbCrLf
            ' LEFT JOINs keep a detail row even when its header or a lookup row is missing. The
            ' added columns are NULL in that case.
            FromPart_Q += "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbCrLf
            FromPart_Q += "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            FromPart_Q += "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            FromPart_Q += "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            FromPart_Q += "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbCrLf
            ' The system name is reached through the auto-document row, not through the detail row
            ' itself. If AC_Fix_AutoDoc has no matching row, this column is NULL too.
            FromPart_Q += "LEFT JOIN GN_Fix_Systems FS ON FAD.GN_Fix_Systems_ID = FS.RowID" & vbCrLf
            ' Both conditions are required together. Matching on AutoDocID alone could return
            ' detail rows made from a different source table that happen to share the same ID.
            FromPart_Q += "WHERE (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbCrLf
            FromPart_Q += "AND (A.AutoDocID = @AutoDocID)" & vbCrLf

            Dim SqlTxt As String = ""

            ' Same lock-free read as above, so details of an unfinished posting may appear.
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT * FROM " & vbCrLf
            SqlTxt += "(" & FromPart_Q & ")Q" & vbCrLf
            SqlTxt += "WHERE (1=1) " & vbCrLf
            ' As above, Where_ must be empty or start with AND or OR, and it is inserted as raw
            ' SQL against Q's columns.
            SqlTxt += Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SqlTxt += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                ' The default sort column can only come from A.*, because no other selected column
                ' has this name.
                SqlTxt += "ORDER BY AutoDoc_Recognition ASC" & vbCrLf
            End If
            SqlTxt += "" & vbCrLf

            Cn.Open()
            '-----------------------
            With cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SqlTxt
                '-----------
                .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                ' AutoDocID_ is a Long, so the parameter is bound as a 64-bit integer.
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)

                da.SelectCommand = cmd

                ' No matching detail rows yields a table that has columns but no rows, which is
                ' different from the error case.
                da.Fill(Ret_)

            End With

        Catch SqlExp As SqlException
            ' Same error recording as the method above. Only the routine name differs, so the
            ' source of a failure can be told apart.
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD"
        Finally
            cmd.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Returned on both success and failure. The caller must check the shared Err_ fields to
        ' tell an empty result from an error.
        Return Ret_
    End Function
End Class
End Namespace
