Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables

Namespace Banking
    Partial Public Class BN_Loan

        'Sql columns

        Public Function Select_DaftarMoein_2(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                             ByVal BN_Customer_ID_ As Long,
                                             ByVal IsSettlement_ As BN_Loan.IsSettlement_DropDown,
                                             ByVal Where_ As String) As DataTable

            ' The DataSet, adapter, connection and command are created before Try so that Finally
            ' can dispose and close them whichever step fails. The connection is built from
            ' CnString and opened by this method alone, so the read never joins a caller's
            ' connection or transaction.
            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try
                Dim ActiveCondition As String = ""
                ' Any IsActive_ value other than the two filtering members leaves ActiveCondition
                ' empty, so no IsActive test is added. The text starts with "and" because it is
                ' appended after the fixed WHERE clauses of the inner query.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.HameNokhodha
                        ActiveCondition = ""
                    Case ERP_Common.Enums.IsActive.FaghatFaālha
                        ActiveCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.FaghatGheirFaāla
                        ActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim SqlText As String = ""

                ' The inner query returns every BN_Loan column plus captions with an _N suffix.
                ' All of them become columns of the derived table Q, so each output name must be
                ' unique. If a new alias repeats a column name from A.*, SQL Server rejects the
                ' whole statement.
                SqlText &= "SELECT A.*" & vbCrLf
                SqlText &= ",BA.AccountNo" & vbCrLf

                SqlText &= ",FLT.Caption AS BN_Fix_LoanType_ID_N" & vbCrLf
                SqlText &= ",FLT2.Caption AS BN_Fix_LoanType2_ID_N" & vbCrLf
                SqlText &= ",LF.RowName AS BN_LoanFor_ID_N" & vbCrLf
                SqlText &= ",FLWT.Caption AS BN_Fix_LoanWageType_ID_N" & vbCrLf
                SqlText &= ",FLS.Caption AS BN_Fix_LoanStatus_ID_N" & vbCrLf

                SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                SqlText &= "FROM BN_Loan A " & vbCrLf

                ' Every join is a LEFT JOIN, so a loan with a missing lookup row still appears,
                ' with NULL in that caption. However, the customer filter below tests
                ' LRH.BN_Account_ID, which drops any loan that has no request header or account.
                SqlText &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanType FLT ON A.BN_Fix_LoanType_ID = FLT.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanType2 FLT2 ON A.BN_Fix_LoanType2_ID = FLT2.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanFor LF ON A.BN_LoanFor_ID = LF.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanWageType FLWT ON A.BN_Fix_LoanWageType_ID = FLWT.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanStatus FLS ON A.BN_Fix_LoanStatus_ID = FLS.RowID" & vbCrLf

                SqlText &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlText &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' Scopes the rows to the current company. The value comes from
                ' CurrentCompanyInfo_.RowID when the command runs, not from an argument.
                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' A loan matches when the account on its request header has any BN_AccountOwner
                ' row for the customer, not only the default owner. Because IN does not multiply
                ' rows, a loan is listed once even if the customer owns the account through
                ' several rows.
                SqlText &= "AND (LRH.BN_Account_ID IN(SELECT BAO.BN_Account_ID FROM BN_AccountOwner BAO WHERE (BAO.BN_Customer_ID = @BN_Customer_ID)))" & vbCrLf


                ' Only loans whose BN_Fix_LoanStatus_ID is exactly 3 are returned, whatever the
                ' other arguments are.
                SqlText &= "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbCrLf

                Select Case IsSettlement_
                    Case BN_Loan.IsSettlement_DropDown.تسویه_نشده
                        ' ISNULL turns a NULL IsSettlement into 'False', so loans never marked
                        ' fall into the تسویه_نشده set. همه_وامها, and any other value, adds no
                        ' condition.
                        SqlText &= "AND (ISNULL(A.IsSettlement,'False') = 'False')" & vbCrLf
                    Case BN_Loan.IsSettlement_DropDown.تسویه_شده
                        SqlText &= "AND (ISNULL(A.IsSettlement,'False') = 'True')" & vbCrLf
                    Case BN_Loan.IsSettlement_DropDown.همه_وامها
                End Select

                ' When ActiveCondition is empty, this appends only a line break, which SQL Server
                ' ignores.
                SqlText &= ActiveCondition & vbCrLf

                Dim SqlTextWhere As String = ""
                ' READ UNCOMMITTED lets the select read rows without waiting on other
                ' transactions' locks, at the cost of possibly returning their uncommitted
                ' changes. It is sent as the first statement of the same batch, so it applies to
                ' the select that follows.
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextWhere &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as Q lets the caller's filter refer to the computed _N
                ' columns and AccountNo as well as to BN_Loan columns.
                SqlTextWhere &= "(" & SqlText & ")Q" & vbCrLf

                ' WHERE (1=1) lets Where_ be empty or any text that starts with AND or OR, for
                ' example "AND (LoanTot > 0)". Where_ is inserted verbatim as SQL, so its column
                ' names must exist in Q, and it cannot use parameters beyond the two added below.
                SqlTextWhere &= "WHERE (1=1) " & vbCrLf
                SqlTextWhere &= Where_ & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    ' The names must match the @ markers in the SQL text exactly. AddWithValue
                    ' infers the SQL type from the .NET value, so the Long customer ID is sent as
                    ' bigint.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

                End With
                ' The connection is already open, so Fill uses it and leaves it open for Finally
                ' to close. The SET statement yields no result set, so the select's rows are the
                ' only table Fill adds.
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                ' Err_ records the message and an "Err.Number/ErrorCode" pair, then Throw rethrows
                ' the same exception. Callers therefore receive both the exception and Err_, and
                ' the Return below runs only on success.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_DaftarMoein_2"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_DaftarMoein_2"
                End With
                Throw
            Finally
                ' Disposes the command and adapter, and closes the connection only if Open
                ' succeeded. This keeps a failed Open from being followed by a second failure
                ' here.
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' On success Fill always adds one table, even when no loan matches, so Tables(0)
            ' exists but may have zero rows.
            Return dts.Tables(0)
        End Function

        ''' <summary>
        ''' This follows the same steps as Select_DaftarMoein_2. It selects loans where the customer
        ''' is linked through BN_LoanSponsor rather than as an account owner, and it adds the
        ''' default owner's person code and name.
        ''' </summary>
        Public Function Select_DaftarMoein_3(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                             ByVal BN_Customer_ID_ As Long,
                                             ByVal IsSettlement_ As BN_Loan.IsSettlement_DropDown,
                                             ByVal Where_ As String) As DataTable

            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try
                Dim ActiveCondition As String = ""
                ' The condition uses the alias L because it is appended to a query that names the
                ' loan table L. Copying a condition between these methods needs the alias of the
                ' query it lands in.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.HameNokhodha
                        ActiveCondition = ""
                    Case ERP_Common.Enums.IsActive.FaghatFaālha
                        ActiveCondition = "and (L.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.FaghatGheirFaāla
                        ActiveCondition = "and (L.IsActive=0)"
                End Select

                Dim SqlText As String = ""

                SqlText &= "SELECT L.*" & vbCrLf
                SqlText &= ",BA.AccountNo" & vbCrLf

                SqlText &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SqlText &= ",P.RowName AS GN_Person_ID_N" & vbCrLf

                SqlText &= ",FLT.Caption AS BN_Fix_LoanType_ID_N" & vbCrLf
                SqlText &= ",FLT2.Caption AS BN_Fix_LoanType2_ID_N" & vbCrLf
                SqlText &= ",LF.RowName AS BN_LoanFor_ID_N" & vbCrLf
                SqlText &= ",FLWT.Caption AS BN_Fix_LoanWageType_ID_N" & vbCrLf
                SqlText &= ",FLS.Caption AS BN_Fix_LoanStatus_ID_N" & vbCrLf

                SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                ' Driving the query from BN_LoanSponsor yields one row per sponsor row, so a loan
                ' linked to the same customer twice appears twice. The WHERE test on
                ' L.GN_Company_ID drops sponsor rows with no matching loan even though the join is
                ' a LEFT JOIN.
                SqlText &= "FROM BN_LoanSponsor LS" & vbCrLf
                SqlText &= "LEFT JOIN BN_Loan L ON LS.BN_Loan_ID = L.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf

                ' Only owner rows flagged IsDefaultOwner = 'True' are joined. An account with no
                ' such row gives NULL person columns, and one with two such rows returns the loan
                ' twice.
                SqlText &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                SqlText &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                SqlText &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

                SqlText &= "LEFT JOIN BN_Fix_LoanType FLT ON L.BN_Fix_LoanType_ID = FLT.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanType2 FLT2 ON L.BN_Fix_LoanType2_ID = FLT2.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanFor LF ON L.BN_LoanFor_ID = LF.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanWageType FLWT ON L.BN_Fix_LoanWageType_ID = FLWT.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Fix_LoanStatus FLS ON L.BN_Fix_LoanStatus_ID = FLS.RowID" & vbCrLf

                SqlText &= "LEFT JOIN SC_UserInfo U1 ON L.InsertedBy = U1.RowID" & vbCrLf
                SqlText &= "LEFT JOIN SC_UserInfo U2 ON L.UpdatedBy = U2.RowID" & vbCrLf

                SqlText &= "WHERE (L.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' The customer is matched on the sponsor row itself, not on ownership of the
                ' loan's account as in Select_DaftarMoein_2.
                SqlText &= "AND (LS.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf

                SqlText &= "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbCrLf

                Select Case IsSettlement_
                    Case BN_Loan.IsSettlement_DropDown.تسویه_نشده
                        SqlText &= "AND (ISNULL(L.IsSettlement,'False') = 'False')" & vbCrLf
                    Case BN_Loan.IsSettlement_DropDown.تسویه_شده
                        SqlText &= "AND (ISNULL(L.IsSettlement,'False') = 'True')" & vbCrLf
                    Case BN_Loan.IsSettlement_DropDown.همه_وامها
                End Select

                SqlText &= ActiveCondition & vbCrLf

                Dim SqlTextWhere As String = ""
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextWhere &= "SELECT * FROM " & vbCrLf
                SqlTextWhere &= "(" & SqlText & ")Q" & vbCrLf

                SqlTextWhere &= "WHERE (1=1) " & vbCrLf
                SqlTextWhere &= Where_ & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    ' Only these two parameters exist, so any value the caller puts in Where_ must
                    ' already be written into that text.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

                End With
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_DaftarMoein_2"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_DaftarMoein_2"
                End With
                Throw
            Finally
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' The result has zero rows when the customer sponsors no loan that passes the filters.
            ' Otherwise it has one row per sponsor link and default owner combination.
            Return dts.Tables(0)
        End Function

        ''' <summary>
        ''' Returns only the RowID of each current-company BN_Loan row created from the given
        ''' request detail. Callers get a one-column table rather than full loan rows.
        ''' </summary>
        Public Function Select_RowIDs_By_BN_LoanRequestD_ID(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                                           ByVal BN_LoanRequestD_ID_ As Long,
                                                           ByVal Where_ As String) As DataTable

            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try
                Dim ActiveCondition As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.HameNokhodha
                        ActiveCondition = ""
                    Case ERP_Common.Enums.IsActive.FaghatFaālha
                        ActiveCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.FaghatGheirFaāla
                        ActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim SqlText As String = ""

                ' Q holds only the RowID column, so Where_ can refer to RowID alone; any other
                ' column name makes the statement fail.
                SqlText &= "SELECT A.RowID" & vbCrLf

                SqlText &= "FROM BN_Loan A " & vbCrLf

                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' Unlike the DaftarMoein queries, there is no status or settlement filter here, so
                ' loans in any status are returned. ActiveCondition is the only optional filter.
                SqlText &= "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf

                SqlText &= ActiveCondition & vbCrLf

                Dim SqlTextWhere As String = ""
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextWhere &= "SELECT * FROM " & vbCrLf
                SqlTextWhere &= "(" & SqlText & ")Q" & vbCrLf

                SqlTextWhere &= "WHERE (1=1) " & vbCrLf
                SqlTextWhere &= Where_ & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)

                End With
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_RowIDs_By_BN_LoanRequestD_ID"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_RowIDs_By_BN_LoanRequestD_ID"
                End With
                Throw
            Finally
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return dts.Tables(0)
        End Function

        ''' <summary>
        ''' Loads one loan by RowID together with its account number and the default owner's person
        ''' code and name. There is no IsActive filter and no caller-supplied Where_.
        ''' </summary>
        Public Function Select_Loan_Full_Info(ByVal RowID_ As Long) As DataTable

            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try

                Dim SqlText As String = ""

                SqlText &= "SELECT A.*" & vbCrLf
                SqlText &= ",BA.AccountNo" & vbCrLf

                SqlText &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SqlText &= ",P.RowName AS GN_Person_ID_N" & vbCrLf

                SqlText &= "FROM BN_Loan A" & vbCrLf

                ' The request detail, header, account and owner chain is joined only to reach
                ' AccountNo and the person columns. A missing link leaves those columns NULL but
                ' keeps the loan row.
                SqlText &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf

                SqlText &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                SqlText &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                SqlText &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Together with the company test, a RowID that belongs to another company returns
                ' zero rows rather than an error.
                SqlText &= "AND (A.RowID = @RowID)" & vbCrLf
                SqlText &= vbCrLf

                Dim SqlTextWhere As String = ""
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                ' There is no outer Q wrapper here. The built text runs directly after the SET
                ' statement, since no extra filter is appended.
                SqlTextWhere &= SqlText & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@RowID", RowID_)

                End With
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_Loan_Full_Info"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_Loan_Full_Info"
                End With
                Throw
            Finally
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' The table has zero rows for an unknown RowID and more than one row if the loan's
            ' account has several default owner rows.
            Return dts.Tables(0)
        End Function

        ''' <summary>
        ''' Totals LoanTot per TurnFDate from the given date onward and compares each day with the
        ''' company's BN_MaximumDailLoanToPay setting. It also shows what would remain if
        ''' LoanTotToPay_ were added to that day.
        ''' </summary>
        Public Function Select_For_TurnFDate(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                             ByVal TurnFDate_ As String,
                                             ByVal LoanTotToPay_ As Decimal,
                                             ByVal Where_ As String) As DataTable

            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try
                Dim ActiveCondition As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.HameNokhodha
                        ActiveCondition = ""
                    Case ERP_Common.Enums.IsActive.FaghatFaālha
                        ActiveCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.FaghatGheirFaāla
                        ActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim SqlText As String = ""

                SqlText &= "SELECT V2.TurnFDate" & vbCrLf
                SqlText &= ",V2.Sum_LoanTot" & vbCrLf
                SqlText &= ",V2.BN_MaximumDailLoanToPay" & vbCrLf
                ' For example, with a maximum of 1000 and a day total of 700,
                ' RemainedDailLoanToPay is 300. With LoanTotToPay_ = 200 the next column is 100,
                ' and a negative result means the new amount would exceed that day's limit.
                SqlText &= ",(V2.BN_MaximumDailLoanToPay - V2.Sum_LoanTot) AS RemainedDailLoanToPay" & vbCrLf
                SqlText &= ",(V2.BN_MaximumDailLoanToPay - V2.Sum_LoanTot - @LoanTotToPay) " & " AS RemainedDailLoanToPayWithCurrentLoantTot" & vbCrLf

                SqlText &= "FROM" & vbCrLf
                SqlText &= "(" & vbCrLf

                SqlText &= "SELECT V.*" & vbCrLf
                ' This scalar subquery must find at most one GN_AppSetting row per company, or SQL
                ' Server raises an error. If no row is found it gives NULL, which makes both
                ' remainder columns NULL for every day.
                SqlText &= ",(SELECT APS.BN_MaximumDailLoanToPay FROM GN_AppSetting APS WHERE (APS.GN_Company_ID = @GN_Company_ID)) AS BN_MaximumDailLoanToPay" & vbCrLf
                SqlText &= "FROM" & vbCrLf
                SqlText &= "(" & vbCrLf

                SqlText &= "SELECT A.TurnFDate" & vbCrLf
                ' SUM skips NULL LoanTot values. A day whose loans all have NULL LoanTot gets a
                ' NULL total, and its remainders are NULL as well.
                SqlText &= ",SUM(LoanTot) AS Sum_LoanTot" & vbCrLf

                SqlText &= "FROM BN_Loan A " & vbCrLf

                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText &= "AND (A.TurnFDate IS NOT NULL)" & vbCrLf
                SqlText &= "AND (A.TurnFDate >= @TurnFDate)" & vbCrLf

                ' ActiveCondition sits before GROUP BY, so it decides which loans are summed, not
                ' which days are shown.
                SqlText &= ActiveCondition & vbCrLf

                ' Only dates with at least one qualifying loan produce a row. Dates with no loans
                ' are absent from the result rather than shown with a zero total.
                SqlText &= "GROUP BY A.TurnFDate" & vbCrLf
                SqlText &= ")V" & vbCrLf
                SqlText &= ")V2" & vbCrLf

                Dim SqlTextWhere As String = ""
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextWhere &= "SELECT * FROM " & vbCrLf
                SqlTextWhere &= "(" & SqlText & ")Q" & vbCrLf

                SqlTextWhere &= "WHERE (1=1) " & vbCrLf
                SqlTextWhere &= Where_ & vbCrLf
                ' The outer ORDER BY sets the row order of the result, earliest TurnFDate first.
                ' The grouped inner query gives no order of its own.
                SqlTextWhere &= "ORDER BY TurnFDate ASC" & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@TurnFDate", TurnFDate_)

                    .Parameters.AddWithValue("@LoanTotToPay", LoanTotToPay_)

                End With
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
                Throw
            Finally
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return dts.Tables(0)
        End Function

        ''' <summary>
        ''' Lists up to ten loans with status 3 on one account whose IsSettlement is 0. It orders
        ''' them by PaidFDate descending and uses RowID as the tie-break.
        ''' </summary>
        Public Function Select_One_Account_Last_10_Loans(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                                         ByVal BN_Account_ID_ As Long,
                                                         ByVal Where_ As String) As DataTable

            Dim dts As New DataSet
            Dim dta As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand

            Try
                Dim ActiveCondition As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.HameNokhodha
                        ActiveCondition = ""
                    Case ERP_Common.Enums.IsActive.FaghatFaālha
                        ActiveCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.FaghatGheirFaāla
                        ActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim SqlText As String = ""

                '10 ta آخرین وام مربوط به یک حساب بانکی
                SqlText &= "SELECT TOP(10) A.*" & vbCrLf

                SqlText &= "FROM BN_Loan A" & vbCrLf
                ' The request detail and header are joined only to reach LRH.BN_Account_ID. The
                ' account test below drops rows where either link is missing, so these joins
                ' filter like inner joins.
                SqlText &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlText &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf

                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                SqlText &= "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbCrLf
                ' IsSettlement = 0 excludes rows where IsSettlement is NULL, because a NULL
                ' comparison is never true. The ISNULL form used in the DaftarMoein queries treats
                ' the same rows as unsettled.
                SqlText &= "AND (A.IsSettlement = 0)" & vbCrLf
                SqlText &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf

                SqlText &= ActiveCondition & vbCrLf

                ' This ORDER BY decides which ten rows TOP keeps; SQL Server accepts ORDER BY
                ' inside a derived table only together with TOP. Without it, the ten rows kept
                ' would be arbitrary.
                SqlText &= "ORDER BY A.PaidFDate DESC , A.RowID DESC" & vbCrLf

                Dim SqlTextWhere As String = ""
                SqlTextWhere = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextWhere &= "SELECT * FROM " & vbCrLf
                SqlTextWhere &= "(" & SqlText & ")Q" & vbCrLf

                SqlTextWhere &= "WHERE (1=1) " & vbCrLf
                ' Where_ is applied after TOP has chosen ten rows, so it can only shrink that set.
                ' For example, if 3 of the 10 fail Where_, 7 rows come back even when older
                ' matching loans exist.
                SqlTextWhere &= Where_ & vbCrLf
                ' The outer ORDER BY is needed because the derived table's order is not carried
                ' into the final result. It repeats the inner sort so the caller sees the newest
                ' loan first.
                SqlTextWhere &= "ORDER BY PaidFDate DESC, RowID DESC" & vbCrLf
                SqlTextWhere &= vbCrLf

                cn.Open()
                With Cm
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlTextWhere

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

                End With
                dta.SelectCommand = Cm
                dta.Fill(dts)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cm.Dispose()
                dta.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return dts.Tables(0)
        End Function

    End Class
End Namespace
