Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaDatabase
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General

Namespace Banking
Partial Public Class BN_AccountTransaction


#Region "Funcions And Subs : GUI"

#Region "Selecting Datas"
    ''' <summary>
    ''' Builds and runs read-only SQL Server queries over the BN_AccountTransaction rows of one
    ''' account, returning either a ledger-style DataTable or single scalar values. Each method
    ''' opens its own connection from CnString, sends a text batch that starts with SET TRANSACTION
    ''' ISOLATION LEVEL READ UNCOMMITTED, and closes the connection in Finally. Select_All assembles
    ''' an inner query from its filter arguments and two GN_AppSetting switches. When one of those
    ''' switches is on, it first calls Get_Count_Records_With_Negative_RemainedPrice. It then wraps
    ''' the inner query in an outer query that appends caller-supplied SQL text. On failure every
    ''' method fills Err_; the two Select methods rethrow, while the Get methods swallow the error
    ''' and return their starting value.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal cboSelectTopN_ As Integer, ByVal BN_Account_ID_ As Long, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Dim GN_AppSetting_ As New GN_AppSetting
        Try

            ' The leading space matters because this fragment is appended straight after the other
            ' WHERE conditions; All adds no condition, and any enum value not listed also leaves
            ' it empty.
            Dim StrAnd_IsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    StrAnd_IsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    StrAnd_IsActive = " and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    StrAnd_IsActive = " and (A.IsActive=0)"
            End Select

            Dim strSelectTopN As String = ""

            strSelectTopN &= "SELECT " & vbNewLine
            ' cboSelectTopN_ is a list index, not a row count: 1 to 12 map to TOP(10) up to
            ' TOP(10000), while 0 and any other value add no TOP, so every matching row is
            ' returned.
            Select Case cboSelectTopN_
                Case 1 : strSelectTopN &= "TOP(10) " & vbNewLine
                Case 2 : strSelectTopN &= "TOP(20) " & vbNewLine
                Case 3 : strSelectTopN &= "TOP(50) " & vbNewLine
                Case 4 : strSelectTopN &= "TOP(100) " & vbNewLine
                Case 5 : strSelectTopN &= "TOP(200) " & vbNewLine
                Case 6 : strSelectTopN &= "TOP(300) " & vbNewLine
                Case 7 : strSelectTopN &= "TOP(400) " & vbNewLine
                Case 8 : strSelectTopN &= "TOP(500) " & vbNewLine
                Case 9 : strSelectTopN &= "TOP(1000) " & vbNewLine
                Case 10 : strSelectTopN &= "TOP(2000) " & vbNewLine
                Case 11 : strSelectTopN &= "TOP(5000) " & vbNewLine
                Case 12 : strSelectTopN &= "TOP(10000) " & vbNewLine
                Case 0 ' All
            End Select
            strSelectTopN &= " " & vbNewLine
            strSelectTopN &= "A.RowID, A.GN_Company_ID, A.BN_Account_ID, A.BN_Fix_AccountTransactionType_ID, A.FDate, A.FTime, A.InPrice, A.OutPrice, A.SortIndex " & vbNewLine
            strSelectTopN &= ", A.RemainedPrice, A.IsActive, A.InsertedBy, A.UpdatedBy, A.FDateInsert, A.FDateUpdate, A.FTimeInsert" & vbNewLine
            strSelectTopN &= ", A.FTimeUpdate, A.InsertServerDateTime, A.UpdateServerDateTime, A.RowUpdateVersion, A.UniqueIdentifierValue, A.PayerOrReceiverName" & vbNewLine
            strSelectTopN &= ", A.PayerOrReceiverAdrs, A.PayerOrReceiverPhoneNumber, A.PayerOrReceiverMoreInfo, A.BN_Fix_AccountTransactionType2_ID" & vbNewLine
            strSelectTopN &= ", A.TR_Coffer_ID, A.TR_BankAccountPOS_ID, A.POS_Bank, A.POS_CardNo, A.POS_AccountOwnerName, A.TR_BankAccount_ID, A.DraftBank" & vbNewLine
            strSelectTopN &= ", A.DraftBranch, A.DraftNo, A.DraftFDate, A.DraftPersonName, A.TR_ChequeRecD_ID, A.PayToBank, A.PayToBranch, A.PayToAccountNo" & vbNewLine
            strSelectTopN &= ", A.PayToPersonName, A.PayToNo, A.TR_ChequePayD_ID, A.PayToFDate, A.PayToWage1, A.PayToWage2, A.PayToWage1Type, A.PayToWage2Type" & vbNewLine
            strSelectTopN &= ", A.PayToBankAccountOrCoffer, A.BN_AccountTransaction_ID_PayToWage1, A.BN_AccountBookPage_ID, A.ComputerNameInsert" & vbNewLine
            strSelectTopN &= ", A.ComputerNameUpdate, A.BN_Loan_ID, A.IsTransfered, A.Transfer_UserName " & vbNewLine
            ' DocSerial joins the row's own serial with the serial of the received-cheque header
            ' reached through TR_ChequeRecD; ISNULL turns each missing part into an empty string,
            ' so one null does not make the whole value null.
            strSelectTopN &= ", DocSerial = (ISNULL(A.DocSerial,'') + ISNULL(TR_CRH.Serial,'') ) " & vbNewLine
            ' RowDesc appends the cheque header's bank, branch and account number with single
            ' spaces; when there is no linked cheque the trailing spaces are trimmed away, and
            ' when every part is null the result is an empty string.
            strSelectTopN &= ", RowDesc = RTRIM(LTRIM((ISNULL(A.RowDesc,'')  + ' ' + ISNULL(TR_CRH.BankName,'') + ' ' +  ISNULL(TR_CRH.ShobeName,'') + ' ' +  ISNULL(TR_CRH.BankAccountNo,''))))" & vbNewLine
            ' The three CASE columns share one rule: types 23 and 16 read the destination account
            ' BA and its default owner's person P, type 64 reads BA2 and P2 reached through the
            ' loan chain, and every other type gets NULL because there is no ELSE.
            strSelectTopN &= ", CASE " & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 23 THEN BA.AccountNo" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 16 THEN BA.AccountNo" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 64 THEN BA2.AccountNo" & vbNewLine
            strSelectTopN &= "END AS AccountNo_Source_Or_Destination" & vbNewLine
            strSelectTopN &= ", CASE " & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 23 THEN P.RowCode" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 16 THEN P.RowCode" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 64 THEN P2.RowCode" & vbNewLine
            strSelectTopN &= "END AS AccountNo_Source_Or_Destination_GN_Person_ID_C" & vbNewLine
            strSelectTopN &= ", CASE " & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 23 THEN P.RowName" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 16 THEN P.RowName" & vbNewLine
            strSelectTopN &= "WHEN A.BN_Fix_AccountTransactionType_ID = 64 THEN P2.RowName" & vbNewLine
            strSelectTopN &= "END AS AccountNo_Source_Or_Destination_GN_Person_ID_N" & vbNewLine
            strSelectTopN &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbNewLine
            strSelectTopN &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbNewLine
            ' These three constant columns take no data from the tables; they only add
            ' RemainedPrice_Days, Coefficient and AllocatedLoan to the result, the last typed as
            ' money by the CAST.
            strSelectTopN &= ",0 AS RemainedPrice_Days" & vbNewLine
            strSelectTopN &= ",0 AS Coefficient" & vbNewLine
            strSelectTopN &= ",CAST(0 AS MONEY) AS AllocatedLoan" & vbNewLine
            strSelectTopN &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strSelectTopN &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            strSelectTopN &= "FROM BN_AccountTransaction A " & vbNewLine
            ' All joins are LEFT JOINs, so a transaction is kept even when its type, cheque,
            ' destination account, owner or loan links are missing; a join that matches several
            ' rows repeats the transaction once per match.
            strSelectTopN &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN TR_ChequeRecD TR_CRD ON A.TR_ChequeRecD_ID = TR_CRD.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN TR_ChequeRecH TR_CRH ON TR_CRD.TR_ChequeRecH_ID = TR_CRH.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID_Destination = BA.RowID" & vbNewLine
            ' Only owners flagged as default are joined, so the person shown for the destination
            ' account is its default owner.
            strSelectTopN &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
            ' This chain runs from loan payment to loan, loan request detail, loan request header
            ' and finally the header's account BA2, whose default owner gives P2 for type 64 rows.
            strSelectTopN &= "LEFT JOIN BN_LoanPayment LP ON A.RowID = LP.BN_AccountTransaction_ID_Source" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_Loan L ON LP.BN_Loan_ID = L.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_Account BA2 ON LRH.BN_Account_ID = BA2.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_AccountOwner BAO2 ON BA2.RowID = BAO2.BN_Account_ID AND BAO2.IsDefaultOwner = 'True'" & vbNewLine
            strSelectTopN &= "LEFT JOIN BN_Customer C2 ON BAO2.BN_Customer_ID = C2.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN GN_Person P2 ON C2.GN_Person_ID = P2.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSelectTopN &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' Company and account are always bound as parameters here, so the inner query never
            ' mixes companies or accounts, whatever Where_ adds later.
            strSelectTopN &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSelectTopN &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.SubmitDateColumns
                    ' Only SubmitDateColumns filters FDate between the two dates; other SearchDocs
                    ' values ignore FDate_1_ and FDate_2_, although both are still bound below.
                    strSelectTopN &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case Else
            End Select

            ' When this setting is on, rows are also limited to the current financial year, on top
            ' of any range above, so a range outside that year returns no rows.
            If GN_AppSetting_.Get_BN_IsLimitReportAccountTransactionToCurrentFinancialPeriod Then
                strSelectTopN &= "AND (A.FDate BETWEEN @FDate_StartFinancialYear AND @FDate_EndFinancialYear )" & vbNewLine
            End If

            ' The negative-balance condition is added only when the setting is on and the account
            ' has at least one row with RemainedPrice below zero. The count call opens its own
            ' connection before this method opens one, and its error results of 0 or -1 both leave
            ' the condition out.
            If GN_AppSetting_.Get_BN_IsErrOnNegativeAccountTransaction Then
                If Get_Count_Records_With_Negative_RemainedPrice(BN_Account_ID_) > 0 Then
                    strSelectTopN &= "AND (RemainedPrice_Last > 0)" & vbNewLine
                End If
            End If

            strSelectTopN &= StrAnd_IsActive & vbNewLine
            ' With a row limit, ORDER BY SortIndex DESC makes TOP keep the highest SortIndex
            ' values. For example, index 4 keeps the 100 latest rows, which the outer ORDER BY
            ' then lists lowest SortIndex first. When cboSelectTopN_ is 0, the inner query has no
            ' ORDER BY.
            If cboSelectTopN_ > 0 Then
                strSelectTopN &= "ORDER BY A.SortIndex DESC" & vbNewLine
            End If

            Dim strQS As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on other writers' locks, so
            ' it may return rows from transactions that are not yet committed.
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT * FROM " & vbNewLine
            ' Wrapping the inner query as Q lets Where_ refer to computed aliases such as RowDesc,
            ' DocSerial or InsertedBy_N. Because of WHERE (1=1), Where_ must be empty or begin
            ' with AND, and it is inserted as raw SQL text rather than as a parameter.
            strQS &= "(" & strSelectTopN & ")Q" & vbNewLine
            strQS &= "WHERE (1=1) " & vbNewLine
            strQS &= Where_ & vbNewLine
            ' The final order is always ascending SortIndex, whatever order the inner query used
            ' to pick its TOP rows.
            strQS &= "ORDER BY SortIndex ASC" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            With Cm
                ' All six parameters are added on every call, even when the matching condition was
                ' not built, and unused parameters do not break the batch; company and financial
                ' year come from CurrentCompanyInfo_ and CurrentFinancialYearInfo_.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@FDate_StartFinancialYear", CurrentFinancialYearInfo_.FDateStart)
                .Parameters.AddWithValue("@FDate_EndFinancialYear", CurrentFinancialYearInfo_.FDateEnd)
            End With
            Da.SelectCommand = Cm
            ' Fill runs the whole batch; the SET statement returns no result set, so the rows land
            ' in Ds.Tables(0).
            Da.Fill(Ds)
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with a slash; both
            ' catch blocks rethrow with Throw, which keeps the original stack trace for the
            ' caller.
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
            Throw
        Finally
            ' Disposing the command and adapter and closing the connection here runs on both
            ' success and failure.
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        ' This is reached only on success, since both catch blocks rethrow.
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only RowID, SortIndex, FDate and FTime for one account, in a caller-chosen order;
    ''' because the outer query sees only these four columns, Where_ and SortFileds_ can refer to
    ''' nothing else.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Account_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try
            Dim StrAnd_IsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    StrAnd_IsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    ' Unlike Select_All, these fragments have no leading space; the vbNewLine
                    ' appended before them keeps the SQL valid.
                    StrAnd_IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    StrAnd_IsActive = "and (A.IsActive=0)"
            End Select

            Dim strSelect As String = ""
            strSelect &= "SELECT A.RowID, A.SortIndex, A.FDate, A.FTime " & vbNewLine
            strSelect &= "FROM BN_AccountTransaction A " & vbNewLine
            strSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            strSelect &= "WHERE (1=1)" & vbNewLine
            strSelect &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSelect &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            strSelect &= StrAnd_IsActive & vbNewLine
            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT * FROM " & vbNewLine
            strQS &= "(" & strSelect & ")Q" & vbNewLine
            strQS &= "WHERE (1=1) " & vbNewLine
            strQS &= Where_ & vbNewLine
            ' SortFileds_ is inserted as raw ORDER BY text, for example "FDate, FTime"; blank or
            ' whitespace-only text falls back to SortIndex ASC, while Nothing throws at .Trim and
            ' is rethrown by the general catch.
            If SortFileds_.Trim.Length > 0 Then
                strQS &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                strQS &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With
            Da.SelectCommand = Cm
            Da.Fill(Ds)
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_RowIDs"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_RowIDs"
            Throw
        Finally
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return Ds.Tables(0)
    End Function

#End Region

#Region "Getting Datas"

    ''' <summary>
    ''' Proposes the next SortIndex for an account as the current maximum plus one within the
    ''' current company, so an account with no rows yields 1 and one whose highest index is 7 yields
    ''' 8.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal BN_Account_ID_ As Long) As Decimal
        Dim DefaultValue As Long = 1
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try

            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns the MAX of an empty set into 0 before 1 is added.
            strQS &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            strQS &= "FROM BN_AccountTransaction A" & vbNewLine
            strQS &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strQS &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                ' The result passes through Convert.ToInt64, so the returned Decimal is always
                ' whole. On any error the catch records Err_ without rethrowing, so the caller
                ' gets the starting value 1 and cannot tell it from a real first index.
                DefaultValue = Convert.ToInt64(GetNumericValue(.ExecuteScalar, 1))
            End With
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_New_SortIndex"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_New_SortIndex"
        Finally
            ' Setting Cm to Nothing only drops the reference; closing the connection below is what
            ' releases it.
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Reads the stored SortIndex of one transaction by RowID alone, with no company or account
    ''' filter.
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal
        Dim DefaultValue As Decimal = -1
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand

        Try
            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT A.SortIndex " & vbNewLine
            strQS &= "FROM BN_AccountTransaction A" & vbNewLine
            strQS &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds before
            ' failing.
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            ' -1 is both the fallback handed to GetNumericValue and the value left when an error
            ' is caught, since neither catch rethrows.
            DefaultValue = GetNumericValue(Cm.ExecuteScalar, -1)
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SortIndex"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SortIndex"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Returns the RemainedPrice stored on one transaction; errors are recorded and swallowed, so a
    ''' failed query returns 0, the same as a zero balance.
    ''' </summary>
    Public Function Get_RemainedPrice(ByVal RowID_ As Long) As Decimal
        Dim DefaultValue As Decimal = 0
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try
            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT A.RemainedPrice " & vbNewLine
            strQS &= "FROM BN_AccountTransaction A" & vbNewLine
            strQS &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            Cm.Parameters.AddWithValue("@RowID", RowID_)
            DefaultValue = GetNumericValue(Cm.ExecuteScalar, 0)
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RemainedPrice"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RemainedPrice"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Counts an account's transactions whose FDate equals the given date; only account and date
    ''' are filtered, with no company condition.
    ''' </summary>
    Public Function Get_Count_Records_ForOneDay(ByVal BN_Account_ID_ As Long, ByVal FDate_ As String) As Long
        Dim DefaultValue As Long = -1
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try
            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT COUNT(A.RowID) " & vbNewLine
            strQS &= "FROM BN_AccountTransaction A" & vbNewLine
            strQS &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            strQS &= "AND (A.FDate = @FDate)" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            With Cm
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@FDate", FDate_)
                ' -1 is both the starting value and the fallback, so a caught error returns -1
                ' rather than a count, letting callers tell a failure from a day with no rows.
                DefaultValue = Convert.ToInt64(GetNumericValue(.ExecuteScalar, -1))
            End With
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Count_Records_ForOneDay"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Count_Records_ForOneDay"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Counts an account's rows with a negative RemainedPrice, filtered by account only; Select_All
    ''' uses a result above zero to decide whether to add its negative-balance condition.
    ''' </summary>
    Public Function Get_Count_Records_With_Negative_RemainedPrice(ByVal BN_Account_ID_ As Long) As Long
        Dim DefaultValue As Long = 0
        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlCommand
        Try
            Dim strQS As String = ""
            strQS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strQS &= "SELECT COUNT(A.RowID) " & vbNewLine
            strQS &= "FROM BN_AccountTransaction A" & vbNewLine
            strQS &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            strQS &= "AND (A.RemainedPrice < 0)" & vbNewLine
            strQS &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strQS
            Cm.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            ' A caught error leaves the initial 0, while the GetNumericValue fallback is -1; a
            ' caller testing for a value above zero treats both as no negative rows.
            DefaultValue = Convert.ToInt64(GetNumericValue(Cm.ExecuteScalar, -1))
            ' --------------------------------------------------------------------- 
        Catch exSql As SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            ' This method records ClassFullName_ as the routine name, where the other methods
            ' record a method-specific name.
            Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        Return DefaultValue
    End Function

#End Region

#End Region

End Class
End Namespace
