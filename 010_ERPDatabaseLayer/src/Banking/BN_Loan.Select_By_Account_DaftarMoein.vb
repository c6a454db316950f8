Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports Welmevia_Tools
Namespace Banking
    Partial Public Class BN_Loan

#Region "Properties"
#End Region
#Region "Additional_Select"

        ''' <summary>
        ''' Reads loan rows for the banking module from SQL Server. Each function builds an inner
        ''' query over BN_Loan, or over BN_LoanSponsor in the sponsored variant, and wraps it as the
        ''' derived table Q under READ UNCOMMITTED. The caller's Where_ text is appended to the
        ''' outer WHERE. Every call opens its own connection from PublicVariables.CnString, limits
        ''' rows to PublicVariables.CurrentCompanyInfo_.RowID, fills a DataSet and returns its first
        ''' table, so the current company must be set before any call. On failure the details go
        ''' into the shared PublicVariables.Err_ and the exception is rethrown, and Finally always
        ''' releases the command, adapter and connection.
        ''' </summary>
        Public Function Select_RowIDs_By_BN_Account_ID(ByVal IsActive_ As IsActive, ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim adapt_ As New SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand
            Dim StrSQL_ As String
            Dim IsActive_ByCondition As String = ""
            Try
                ' Any value outside the three handled members leaves the condition empty, so it
                ' behaves like All. The text starts with "and" because it is appended after the
                ' fixed WHERE predicates of the inner query, where A is the alias it filters on.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_ByCondition = ""
                    Case ERP_Common.Enums.IsActive.yes
                        IsActive_ByCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_ByCondition = "and (A.IsActive=0)"
                End Select

                Dim SelectQuery As String = ""
                SelectQuery &= "SELECT A.RowID" & vbNewLine
                SelectQuery &= ", A.LoanNo" & vbNewLine
                SelectQuery &= ", A.DueTot" & vbNewLine
                SelectQuery &= ", BA.AccountNo" & vbNewLine
                SelectQuery &= "FROM BN_Loan A " & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SelectQuery &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                SelectQuery &= "AND (A.BN_Fix_LoanStatus_ID = @BN_Fix_LoanStatus_ID)" & vbNewLine
                SelectQuery &= "AND (ISNULL(A.IsSettlement,0) = 0)" & vbNewLine
                SelectQuery &= IsActive_ByCondition & vbNewLine

                StrSQL_ = ""
                ' The isolation level is set in the same batch as the SELECT. The read does not
                ' wait on locks held by open transactions and can see rows those transactions have
                ' not yet committed.
                StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL_ &= "SELECT * FROM " & vbNewLine
                ' Wrapping the query as Q means Where_ must name Q's output columns (RowID,
                ' LoanNo, DueTot, AccountNo here), because the inner aliases A, LRD, LRH and BA
                ' are not visible outside it.
                StrSQL_ &= "(" & SelectQuery & ")Q" & vbNewLine
                ' (1=1) lets Where_ be empty or begin with AND. For example, Where_ = "AND DueTot
                ' > 0" gives WHERE (1=1) AND DueTot > 0, and an empty Where_ adds no filter.
                StrSQL_ &= "WHERE (1=1) " & vbNewLine
                StrSQL_ &= Where_ & vbNewLine
                StrSQL_ &= "" & vbNewLine
                Connection_.Open()
                Cmd_.Connection = Connection_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = StrSQL_
                With Cmd_
                    ' The company id is read from shared state when the call runs, not when the
                    ' object is created.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .Parameters.AddWithValue("@BN_Fix_LoanStatus_ID", ERP_Common.Enums.BN_Fix_LoanStatus.در_حال_پرداخت)
                End With
                adapt_.SelectCommand = Cmd_
                ' The SET statement returns no result set, so the SELECT's rows land in Tables(0).
                ' That table is still created when no loan matches, and it then has zero rows.
                adapt_.Fill(Ds_)
            Catch sqlExp As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_RowIDs_By_BN_Account_ID"
                End With
                Throw
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_RowIDs_By_BN_Account_ID"
                End With
                Throw
            Finally
                ' Finally runs on success and on failure. Close is called only when Open actually
                ' succeeded.
                Cmd_.Dispose()
                adapt_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            ' Both Catch blocks rethrow, so this line is reached only after a successful Fill.
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns loans in which a customer who owns the given account is a sponsor, not loans
        ''' drawn on that account. The same status, settlement and Where_ handling as the function
        ''' above applies.
        ''' </summary>
        Public Function Select_RowIDs_By_BN_Account_ID_Sponsered(ByVal IsActive_ As IsActive, ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim adapt_ As New SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand
            Dim StrSQL_ As String
            Dim IsActive_ByCondition As String = ""
            Try
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_ByCondition = ""
                    Case ERP_Common.Enums.IsActive.yes
                        IsActive_ByCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_ByCondition = "and (A.IsActive=0)"
                End Select

                Dim SelectQuery As String = ""
                SelectQuery &= "SELECT L.RowID, L.LoanNo" & vbNewLine
                SelectQuery &= ",BA_2.AccountNo" & vbNewLine
                ' Here A is the sponsor row. The company filter and the IsActive condition from
                ' IsActive_ByCondition therefore test BN_LoanSponsor, not the loan.
                SelectQuery &= "FROM BN_LoanSponsor A" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_AccountOwner BAO ON A.BN_Customer_ID = BAO.BN_Customer_ID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Account BA ON BAO.BN_Account_ID = BA.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                ' BA_2 is reached through the loan's request header. AccountNo is therefore the
                ' borrowing account of the loan, while BA (the sponsor's owned account) is not
                ' selected.
                SelectQuery &= "LEFT JOIN BN_Account BA_2 ON LRH.BN_Account_ID = BA_2.RowID" & vbNewLine
                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SelectQuery &= "AND (BAO.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                SelectQuery &= "AND (L.BN_Fix_LoanStatus_ID = @BN_Fix_LoanStatus_ID)" & vbNewLine
                SelectQuery &= "AND (ISNULL(L.IsSettlement,0) = 0)" & vbNewLine
                SelectQuery &= IsActive_ByCondition & vbNewLine

                StrSQL_ = ""
                StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL_ &= "SELECT * FROM " & vbNewLine
                StrSQL_ &= "(" & SelectQuery & ")Q" & vbNewLine
                StrSQL_ &= "WHERE (1=1) " & vbNewLine
                StrSQL_ &= Where_ & vbNewLine
                StrSQL_ &= "" & vbNewLine
                Connection_.Open()
                Cmd_.Connection = Connection_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = StrSQL_
                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .Parameters.AddWithValue("@BN_Fix_LoanStatus_ID", ERP_Common.Enums.BN_Fix_LoanStatus.در_حال_پرداخت)
                End With
                adapt_.SelectCommand = Cmd_
                adapt_.Fill(Ds_)
            Catch sqlExp As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_RowIDs_By_BN_Account_ID_Sponsered"
                End With
                Throw
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_RowIDs_By_BN_Account_ID_Sponsered"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                adapt_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns every column of the loans created from one request detail row, plus display
        ''' captions. It has no status or settlement filter, so only IsActive_ and Where_ narrow the
        ''' result.
        ''' </summary>
        Public Function Select_All_By_BN_LoanRequestD_ID(ByVal IsActive_ As IsActive, ByVal BN_LoanRequestD_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim adapt_ As New SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand
            Dim StrSQL_ As String
            Dim IsActive_ByCondition As String = ""
            Try
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_ByCondition = ""
                    Case ERP_Common.Enums.IsActive.yes
                        IsActive_ByCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_ByCondition = "and (A.IsActive=0)"
                End Select

                Dim SelectQuery As String = ""
                SelectQuery &= "SELECT A.*" & vbNewLine
                SelectQuery &= ",FLT.Caption AS BN_Fix_LoanType_ID_N" & vbNewLine
                SelectQuery &= ",LF.RowName AS BN_LoanFor_ID_N" & vbNewLine
                SelectQuery &= ",FLT2.Caption AS BN_Fix_LoanType2_ID_N" & vbNewLine
                SelectQuery &= ",FLS.Caption AS BN_Fix_LoanStatus_ID_N" & vbNewLine
                SelectQuery &= ",FLWT.Caption AS BN_Fix_LoanWageType_ID_N" & vbNewLine
                SelectQuery &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SelectQuery &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SelectQuery &= "FROM BN_Loan A " & vbNewLine
                ' Each lookup is a LEFT JOIN, so a loan with a missing or unmatched lookup id is
                ' still returned, with that caption NULL. Caption columns carry the source column
                ' name plus _N, so Where_ can filter on them by those names.
                SelectQuery &= "LEFT JOIN BN_Fix_LoanType FLT ON A.BN_Fix_LoanType_ID = FLT.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanFor LF ON A.BN_LoanFor_ID = LF.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanType2 FLT2 ON A.BN_Fix_LoanType2_ID = FLT2.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanStatus FLS ON A.BN_Fix_LoanStatus_ID = FLS.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanWageType FLWT ON A.BN_Fix_LoanWageType_ID = FLWT.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SelectQuery &= "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbNewLine
                SelectQuery &= IsActive_ByCondition & vbNewLine

                StrSQL_ = ""
                StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL_ &= "SELECT * FROM " & vbNewLine
                StrSQL_ &= "(" & SelectQuery & ")Q" & vbNewLine
                StrSQL_ &= "WHERE (1=1) " & vbNewLine
                StrSQL_ &= Where_ & vbNewLine
                StrSQL_ &= "" & vbNewLine
                Connection_.Open()
                Cmd_.Connection = Connection_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = StrSQL_
                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' Only two parameters are bound because this query has no status placeholder.
                    .Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                End With
                adapt_.SelectCommand = Cmd_
                adapt_.Fill(Ds_)
            Catch sqlExp As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All_By_BN_LoanRequestD_ID"
                End With
                Throw
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All_By_BN_LoanRequestD_ID"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                adapt_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns unsettled loans for an account, and optionally for its sub-accounts, with totals
        ''' already paid and still owed. Rows are ordered by RowID, and each row carries the name of
        ''' the account's default owner.
        ''' </summary>
        Public Function Select_For_Add_LoanPayment(ByVal IsActive_ As IsActive, ByVal BN_Account_ID_ As Long, ByVal IsShoWSubAccounts_ As Boolean, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim adapt_ As New SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand
            Dim StrSQL_ As String
            Dim IsActive_ByCondition As String = ""
            Try
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_ByCondition = ""
                    Case ERP_Common.Enums.IsActive.yes
                        IsActive_ByCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_ByCondition = "and (A.IsActive=0)"
                End Select

                Dim SelectQuery As String = ""
                SelectQuery &= "SELECT A.*" & vbNewLine
                ' A correlated subquery per loan sums its BN_LoanPayment rows. With no payments,
                ' SUM over no rows is NULL and ISNULL turns it into 0.
                SelectQuery &= ",SUM_LoanPaymentTot = (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = A.RowID) ) " & vbNewLine
                ' The remaining amount is DueTot minus payments. For example, DueTot 1000 with
                ' payments of 300 and 200 gives SUM_LoanPaymentTot 500 and LoanRemainedTot 500.
                ' With no payments it equals DueTot.
                SelectQuery &= ",LoanRemainedTot = (SELECT A.DueTot - ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = A.RowID) ) " & vbNewLine
                SelectQuery &= ",BA.AccountNo" & vbNewLine
                SelectQuery &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                SelectQuery &= "FROM BN_Loan A " & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
                ' Only owners flagged IsDefaultOwner feed the person name. An account with no
                ' default owner yields a NULL GN_Person_ID_N, and an account with two default
                ' owners repeats the loan row once per owner.
                SelectQuery &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' With sub-accounts off, only loans whose request header names @BN_Account_ID
                ' match. With sub-accounts on, the IN list holds that account plus every
                ' BN_Account_ID_2 linked to it in BN_SubAccount.
                If IsShoWSubAccounts_ = False Then
                    SelectQuery &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                Else
                    ' The list reaches only one level down: a sub-account's own sub-accounts are
                    ' not included. Duplicates produced by UNION ALL do not change the result of
                    ' IN.
                    SelectQuery &= "AND (LRH.BN_Account_ID IN (" & vbNewLine
                    SelectQuery &= "SELECT @BN_Account_ID" & vbNewLine
                    SelectQuery &= "UNION ALL" & vbNewLine
                    SelectQuery &= "SELECT SA.BN_Account_ID_2 " & vbNewLine
                    SelectQuery &= "FROM BN_SubAccount SA" & vbNewLine
                    SelectQuery &= "WHERE (SA.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                    SelectQuery &= "))" & vbNewLine
                End If

                ' Status is compared with the literal 3 here, while the first two functions bind
                ' an enum member as a parameter. Changing one does not change the other.
                SelectQuery &= "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbNewLine
                ' IsSettlement is compared as text. A NULL becomes 'False', so loans never marked
                ' settled are included.
                SelectQuery &= "AND (ISNULL(A.IsSettlement,'False') = 'False')" & vbNewLine
                SelectQuery &= IsActive_ByCondition & vbNewLine

                StrSQL_ = ""
                StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL_ &= "SELECT * FROM " & vbNewLine
                StrSQL_ &= "(" & SelectQuery & ")Q" & vbNewLine
                StrSQL_ &= "WHERE (1=1) " & vbNewLine
                StrSQL_ &= Where_ & vbNewLine
                ' ORDER BY comes after Where_, so Where_ must not carry its own ORDER BY. RowID
                ' here is the loan's RowID exposed through A.*.
                StrSQL_ &= "ORDER BY RowID ASC" & vbNewLine
                Connection_.Open()
                Cmd_.Connection = Connection_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = StrSQL_
                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The single @BN_Account_ID parameter serves every place it appears, including
                    ' both uses inside the sub-account list.
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With
                adapt_.SelectCommand = Cmd_
                adapt_.Fill(Ds_)
            Catch sqlExp As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_For_Add_LoanPayment"
                End With
                Throw
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_For_Add_LoanPayment"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                adapt_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Ds_.Tables(0)
        End Function

#Region "Select_DaftarMoein"
        ''' <summary>
        ''' Lists loans drawn on one account, filtered by settlement state and ordered by date, for
        ''' the Select_DaftarMoein listing. Like Select_For_Add_LoanPayment, it fixes status to 3,
        ''' but it does not compute payment totals.
        ''' </summary>
        Public Function Select_DaftarMoein(ByVal IsActive_ As IsActive, ByVal BN_Account_ID_ As Long, ByVal IsSettlement_ As IsSettlement_DropDown, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim adapt_ As New SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand
            Dim StrSQL_ As String
            Dim IsActive_ByCondition As String = ""
            Try
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_ByCondition = ""
                    Case ERP_Common.Enums.IsActive.yes
                        IsActive_ByCondition = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_ByCondition = "and (A.IsActive=0)"
                End Select

                Dim SelectQuery As String = ""
                SelectQuery &= "SELECT A.*" & vbNewLine
                SelectQuery &= ",FLT.Caption AS BN_Fix_LoanType_ID_N" & vbNewLine
                SelectQuery &= ",FLT2.Caption AS BN_Fix_LoanType2_ID_N" & vbNewLine
                SelectQuery &= ",LF.RowName AS BN_LoanFor_ID_N" & vbNewLine
                SelectQuery &= ",FLWT.Caption AS BN_Fix_LoanWageType_ID_N" & vbNewLine
                SelectQuery &= ",FLS.Caption AS BN_Fix_LoanStatus_ID_N" & vbNewLine
                SelectQuery &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SelectQuery &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SelectQuery &= "FROM BN_Loan A " & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanType FLT ON A.BN_Fix_LoanType_ID = FLT.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanType2 FLT2 ON A.BN_Fix_LoanType2_ID = FLT2.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_LoanFor LF ON A.BN_LoanFor_ID = LF.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanWageType FLWT ON A.BN_Fix_LoanWageType_ID = FLWT.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN BN_Fix_LoanStatus FLS ON A.BN_Fix_LoanStatus_ID = FLS.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SelectQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SelectQuery &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                ' The literal 3 is written here as well, separate from the status parameter used
                ' by the first two functions.
                SelectQuery &= "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbNewLine

                ' The first member keeps unsettled loans (NULL counts as unsettled), and the
                ' second keeps settled ones. The third member, or any other value, appends
                ' nothing, so both kinds are returned.
                Select Case IsSettlement_
                    Case IsSettlement_DropDown.تسویه_نشده
                        SelectQuery &= "AND (ISNULL(A.IsSettlement,'False') = 'False')" & vbNewLine
                    Case IsSettlement_DropDown.تسویه_شده
                        SelectQuery &= "AND (ISNULL(A.IsSettlement,'False') = 'True')" & vbNewLine
                    Case IsSettlement_DropDown.همه_وامها
                End Select
                ' The IsActive text goes after the settlement predicate so that its leading "and"
                ' still follows a complete WHERE clause.
                SelectQuery &= IsActive_ByCondition & vbNewLine

                StrSQL_ = ""
                StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL_ &= "SELECT * FROM " & vbNewLine
                StrSQL_ &= "(" & SelectQuery & ")Q" & vbNewLine
                StrSQL_ &= "WHERE (1=1) " & vbNewLine
                StrSQL_ &= Where_ & vbNewLine
                ' Rows sort by PaidFDate from A.* first. RowID breaks ties, so loans with the same
                ' date, or with NULL dates (which sort first in ascending order), keep a fixed
                ' order.
                StrSQL_ &= "ORDER BY PaidFDate ASC, RowID ASC" & vbNewLine
                StrSQL_ &= "" & vbNewLine
                Connection_.Open()
                Cmd_.Connection = Connection_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = StrSQL_
                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' Only company and account are bound. The status and settlement values are
                    ' literal text in the query.
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With
                adapt_.SelectCommand = Cmd_
                adapt_.Fill(Ds_)
            Catch sqlExp As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_DaftarMoein"
                End With
                Throw
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_DaftarMoein"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                adapt_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            ' This returns the first table of the filled DataSet, and it is reached only when no
            ' exception was rethrown.
            Return Ds_.Tables(0)
        End Function

#End Region

#End Region
    End Class
End Namespace
