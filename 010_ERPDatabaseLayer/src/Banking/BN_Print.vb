Imports ERP_Common

Namespace Banking
''' <summary>
''' Each public function runs one read-only query for a print form and returns its rows as a
''' DataTable. All of them use the same shape: an inner SELECT limited to the current company and a
''' key, wrapped as derived table Q, filtered again by a SQL fragment from the caller, and run on a
''' new connection. Failures are written to PublicVariables.Err_ instead of being thrown.
''' </summary>
Public Class BN_Print
    ''' <summary>
    ''' Prefix for ErrRutine; each Catch block appends its own function name, so
    ''' PublicVariables.Err_ shows which query failed, e.g.
    ''' "ERP_DatabaseLayer.Banking.BN_Print.BN_Loan".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Print."
    '---------------------------------------------------------------------------------------------------------
    Public Function BN_LoanFollow(ByVal RowID_ As Int64, _
                                  ByVal Where_ As String) As DataTable


        ' Returns the row for one BN_LoanFollow record (RowID_) together with its loan, the
        ' account's default owner and the customer on the record, each person with address and
        ' phone columns. The table is created before Try and returned after Finally, so after any
        ' error the caller gets an empty or partly filled table and must check
        ' PublicVariables.Err_ to tell a failure from "no such row".
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        ' A new connection is made for each call from PublicVariables.CnString; it is opened only
        ' inside Try and closed in Finally.
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""

            ' Inner query. Columns from joined tables are aliased with _C (RowCode) and _N
            ' (RowName or Caption), so the Where_ fragment and the report can refer to them by
            ' those names.
            SqlStr_1 &= "SELECT A.DelayedPaymentCount" & vbCrLf
            SqlStr_1 &= ",A.DelayedPaymentTot" & vbCrLf
            SqlStr_1 &= ",A.FDate" & vbCrLf
            SqlStr_1 &= ",A.FDateDeadline" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            SqlStr_1 &= ",L.LoanNo" & vbCrLf
            SqlStr_1 &= ",L.DueTot" & vbCrLf
            SqlStr_1 &= ",L.PaymentCount" & vbCrLf
            SqlStr_1 &= ",L.PaymentTot" & vbCrLf
            SqlStr_1 &= ",FLFT.Caption AS BN_Fix_LoanFollowType_ID_N" & vbCrLf
            SqlStr_1 &= ",LFT.RowName AS BN_LoanFollowType_ID_N" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            ' The account owner's person columns get a BAO_ prefix because the same GN_Person
            ' columns are selected again below for the customer on the follow record; without the
            ' prefix the output names would clash.
            SqlStr_1 &= ",BAO_P.RowCode AS BAO_GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",BAO_P.RowName AS BAO_GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",BAO_P.HomeAddress AS BAO_HomeAddress" & vbCrLf
            SqlStr_1 &= ",BAO_P.WorkAddress AS BAO_WorkAddress" & vbCrLf
            SqlStr_1 &= ",BAO_P.HomePhoneNumber AS BAO_HomePhoneNumber" & vbCrLf
            SqlStr_1 &= ",BAO_P.WorkPhoneNumber AS BAO_WorkPhoneNumber" & vbCrLf
            SqlStr_1 &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",P.HomeAddress" & vbCrLf
            SqlStr_1 &= ",P.WorkAddress" & vbCrLf
            SqlStr_1 &= ",P.HomePhoneNumber" & vbCrLf
            SqlStr_1 &= ",P.WorkPhoneNumber" & vbCrLf
            ' Every join is LEFT, so a follow record still returns a row when its loan, request,
            ' account or owner is missing; those columns then come back as NULL.
            SqlStr_1 &= "FROM BN_LoanFollow A" & vbCrLf
            ' The path from a follow record to its account number and owner goes loan → request
            ' detail → request header → account.
            SqlStr_1 &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            ' The IsDefaultOwner test is in the ON clause, not in WHERE, so an account with no
            ' default owner keeps its row with NULL owner columns. If more than one owner row
            ' matches, the record is returned once per match.
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer BAO_C ON BAO.BN_Customer_ID = BAO_C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person BAO_P ON BAO_C.GN_Person_ID = BAO_P.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Fix_LoanFollowType FLFT ON A.BN_Fix_LoanFollowType_ID = FLFT.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanFollowType LFT ON A.BN_LoanFollowType_ID = LFT.RowID" & vbCrLf
            ' A second, separate person: the customer stored on the follow record itself, which is
            ' joined apart from the account owner above.
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            ' Both the company and the key are parameters. GN_Company_ID comes from
            ' PublicVariables.CurrentCompanyInfo_, so a RowID that belongs to another company
            ' returns no row.
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            ' Runs the batch at READ UNCOMMITTED, so the read does not wait for locks held by open
            ' write transactions and can see rows those transactions have not yet committed.
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Wrapping the inner query as derived table Q lets Where_ filter on the output
            ' aliases, such as GN_Person_ID_N, which the inner WHERE cannot see.
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            ' WHERE (1=1) gives Where_ a clause to extend, so the fragment must be empty or start
            ' with AND or OR. In VB, concatenating Nothing gives an empty string, so passing
            ' Nothing adds no filter.
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as SQL text, not as a parameter. Its column names must be aliases
            ' of Q, and any values in it must be written as SQL literals.
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            ' The connection is opened before the adapter runs. Fill leaves an already open
            ' connection open, so it is the Finally block that closes it.
            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    ' CurrentCompanyInfo_ must be set before any call; if it is Nothing, the
                    ' exception raised here is caught by the general Catch below.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            ' Fill runs the whole batch. The SET statement returns no result set, so the table
            ' receives only Q's rows.
            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            ' SQL Server errors: the message and "Err.Number/ErrorCode" joined as one string are
            ' stored, and the exception is not rethrown.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_LoanFollow"
            End With

        Catch ex As Exception

            ' Any other failure, such as a failed Open or a Nothing company, is stored from the VB
            ' Err object in the same way, again without a rethrow.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_LoanFollow"
            End With

        Finally

            ' The command and adapter are disposed in Finally, on success and failure alike. The
            ' connection is closed only if it reached the Open state, because Open itself may have
            ' thrown.
            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '---------------------------------------------------------------------------------------------------------
    Public Function BN_AccountTransaction(ByVal RowID_ As Int64, _
                                            ByVal Where_ As String) As DataTable

        ' Returns one BN_AccountTransaction row (RowID_) with its account, the account's default
        ' owner, both transaction-type captions, the destination account number and the users who
        ' inserted and last updated it. The query is built, run and reported the same way as
        ' BN_LoanFollow.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand

        Try

            Dim SqlStr_1 As String = ""

            SqlStr_1 &= "SELECT " & vbCrLf
            SqlStr_1 &= "A.FDate" & vbCrLf
            SqlStr_1 &= ",A.FTime" & vbCrLf
            SqlStr_1 &= ",A.DocSerial" & vbCrLf
            SqlStr_1 &= ",A.InPrice" & vbCrLf
            SqlStr_1 &= ",A.OutPrice" & vbCrLf
            SqlStr_1 &= ",A.RemainedPrice" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverName" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverAdrs" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverPhoneNumber" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverMoreInfo" & vbCrLf
            ' The PayTo* columns are returned as stored. When BN_Account_ID_Destination is NULL or
            ' matches no account, BN_Account_ID_Destination_AccountNo is NULL.
            SqlStr_1 &= ",A.PayToBank" & vbCrLf
            SqlStr_1 &= ",A.PayToBranch" & vbCrLf
            SqlStr_1 &= ",A.PayToAccountNo" & vbCrLf
            SqlStr_1 &= ",A.PayToPersonName" & vbCrLf
            SqlStr_1 &= ",A.PayToFDate2" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
            SqlStr_1 &= ",FATT2.Caption AS BN_Fix_AccountTransactionType2_ID_N" & vbCrLf
            SqlStr_1 &= ",BA_2.AccountNo AS BN_Account_ID_Destination_AccountNo" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
            SqlStr_1 &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
            SqlStr_1 &= "FROM BN_AccountTransaction A" & vbCrLf
            ' Here the account comes straight from the transaction, unlike the loan queries, which
            ' reach it through the loan request chain.
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType2 FATT2 ON A.BN_Fix_AccountTransactionType2_ID = FATT2.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA_2 ON A.BN_Account_ID_Destination = BA_2.RowID" & vbCrLf
            ' SC_UserInfo is joined twice, as U1 and U2, so the insert user and the update user
            ' are resolved separately; a NULL UpdatedBy gives NULL UpdatedBy_ columns.
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            ' The same Q wrapping applies: Where_ must start with AND or OR and may use any alias
            ' from the inner list, such as BN_Fix_AccountTransactionType_ID_C.
            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_AccountTransaction"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_AccountTransaction"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '---------------------------------------------------------------------------------------------------------
    Public Function BN_AccountTransactions(ByVal BN_Account_ID_ As Int64, _
                                            ByVal RowIDs_CommaSeperated_ As String, _
                                            ByVal Where_ As String) As DataTable

        ' Returns several transactions of one account, chosen by a comma-separated list of row
        ' IDs, in ascending RowID order. Unlike the single-row functions, it also returns A.RowID,
        ' so the outer ORDER BY can use it and callers can match rows to the IDs they passed.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand

        Try

            ' Only text that parses as Int64 reaches the SQL. Each piece is trimmed and parsed,
            ' then written back with the invariant culture so no group separators appear. Example:
            ' " 12, abc,34 ,12" gives 12, 34, 12; "abc" is dropped, and the repeated 12 still
            ' matches its row only once.
            Dim SafeRowIDs_ As New List(Of String)
            ' Nothing skips the loop and leaves the list empty.
            If RowIDs_CommaSeperated_ IsNot Nothing Then
                For Each Id_ As String In RowIDs_CommaSeperated_.Split(","c)
                    Dim Value_ As Int64
                    ' A value outside the Int64 range fails TryParse and is dropped, like any
                    ' other non-number.
                    If Int64.TryParse(Id_.Trim(), Value_) Then SafeRowIDs_.Add(Value_.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
            End If

            Dim SqlStr_1 As String = ""

            SqlStr_1 &= "SELECT A.RowID" & vbCrLf
            SqlStr_1 &= ",A.FDate" & vbCrLf
            SqlStr_1 &= ",A.FTime" & vbCrLf
            SqlStr_1 &= ",A.DocSerial" & vbCrLf
            SqlStr_1 &= ",A.InPrice" & vbCrLf
            SqlStr_1 &= ",A.OutPrice" & vbCrLf
            SqlStr_1 &= ",A.RemainedPrice" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverName" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverAdrs" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverPhoneNumber" & vbCrLf
            SqlStr_1 &= ",A.PayerOrReceiverMoreInfo" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
            SqlStr_1 &= ",FATT2.Caption AS BN_Fix_AccountTransactionType2_ID_N" & vbCrLf
            SqlStr_1 &= ",BA_2.AccountNo AS BN_Account_ID_Destination_AccountNo" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
            SqlStr_1 &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
            SqlStr_1 &= "FROM BN_AccountTransaction A" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType2 FATT2 ON A.BN_Fix_AccountTransactionType2_ID = FATT2.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA_2 ON A.BN_Account_ID_Destination = BA_2.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The account filter applies on top of the ID list, so an ID that belongs to another
            ' account or company is left out without any report.
            SqlStr_1 &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            ' With an empty list this renders as "IN()", which SQL Server rejects. The
            ' SqlException is then recorded in Err_ and an empty table is returned.
            SqlStr_1 &= "AND (A.RowID IN(" & String.Join(",", SafeRowIDs_) & "))" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            ' Sorting uses Q's RowID, which is why A.RowID is in the inner select list. ORDER BY
            ' is allowed here because it is on the outermost query, not inside the derived table.
            SqlStr_2 &= "ORDER BY RowID ASC" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' Only the company and the account are parameters; the row IDs are already
                    ' part of the SQL text as validated numbers.
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_AccountTransactions"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_AccountTransactions"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function BN_LoanPayment(ByVal RowID_ As Int64, _
                                         ByVal Where_ As String) As DataTable

        ' Returns one BN_LoanPayment row (RowID_) with its loan totals, the account and default
        ' owner reached through the loan request chain, its transaction type and the insert and
        ' update users.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""


            SqlStr_1 &= "SELECT " & vbCrLf
            ' The payment date, insert time and amount are aliased FDate, FTime and InPrice, the
            ' same names BN_AccountTransaction returns. A layout built on those columns can
            ' therefore show either result.
            SqlStr_1 &= "A.LoanPaymentFDate AS FDate" & vbCrLf
            SqlStr_1 &= ",A.FTimeInsert AS FTime" & vbCrLf
            SqlStr_1 &= ",A.LoanPaymentTot AS InPrice " & vbCrLf
            SqlStr_1 &= ",A.DocSerial" & vbCrLf
            SqlStr_1 &= ",A.PayerName" & vbCrLf
            SqlStr_1 &= ",A.PayerPhoneNumber" & vbCrLf
            SqlStr_1 &= ",A.PayerAdrs" & vbCrLf
            SqlStr_1 &= ",A.PayerMoreInfo" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            ' LoanTot and DueTot come from the loan, not from the payment, so every payment of one
            ' loan shows the same two values.
            SqlStr_1 &= ",L.LoanNo" & vbCrLf
            SqlStr_1 &= ",L.LoanTot" & vbCrLf
            SqlStr_1 &= ",L.DueTot" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
            SqlStr_1 &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanPayment A" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            ' The transaction type is read from the payment row itself; this query has no second
            ' type and no destination account.
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_LoanPayment"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_LoanPayment"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function BN_Account(ByVal RowID_ As Int64, _
                                  ByVal Where_ As String) As DataTable

        ' Returns one account (RowID_) with its opening date, two type captions, and the identity,
        ' address and contact columns of its default owner. The person columns keep their table
        ' names (RowCode, RowName, RowDesc) with no _C/_N aliases, so Where_ must use those plain
        ' names.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""

            SqlStr_1 &= "SELECT " & vbCrLf
            SqlStr_1 &= "A.AccountNo" & vbCrLf
            SqlStr_1 &= ",A.FDateOpen" & vbCrLf
            SqlStr_1 &= ",A.BankMellatID" & vbCrLf
            SqlStr_1 &= ",P.RowCode" & vbCrLf
            SqlStr_1 &= ",P.RowName" & vbCrLf
            SqlStr_1 &= ",P.FatherName" & vbCrLf
            SqlStr_1 &= ",P.IdNumber" & vbCrLf
            SqlStr_1 &= ",P.NationalNumber" & vbCrLf
            SqlStr_1 &= ",P.HomeAddress" & vbCrLf
            SqlStr_1 &= ",P.HomePhoneNumber" & vbCrLf
            SqlStr_1 &= ",P.MobileForSMS" & vbCrLf
            SqlStr_1 &= ",P.PlaceOfBirth" & vbCrLf
            SqlStr_1 &= ",P.DateOfBirth" & vbCrLf
            SqlStr_1 &= ",P.RowDesc" & vbCrLf
            SqlStr_1 &= ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
            SqlStr_1 &= ",DAT.RowName AS BN_DepositAccountType_ID_N" & vbCrLf
            SqlStr_1 &= "FROM BN_Account A" & vbCrLf
            ' Without a default owner row, all person columns are NULL but the account row is
            ' still returned.
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON A.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            ' There are two type lookups: Caption from BN_Fix_AccountType1 and RowName from
            ' BN_DepositAccountType. Either is NULL when its ID column is NULL or matches nothing.
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON A.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_DepositAccountType DAT ON A.BN_DepositAccountType_ID = DAT.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_Account"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_Account"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function BN_Loan(ByVal RowID_ As Int64, _
                              ByVal Where_ As String) As DataTable

        ' Returns one loan (RowID_) with its account, the default owner's personal columns, the
        ' loan's own totals and dates, and three values computed from its BN_LoanUsance rows.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""


            SqlStr_1 &= "SELECT " & vbCrLf
            ' Unlike BN_Account, the account here is found through the loan's request detail and
            ' header, so a loan whose request chain does not resolve returns NULL account and
            ' owner columns.
            SqlStr_1 &= "BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",BA.FDateOpen" & vbCrLf
            SqlStr_1 &= ",P.RowCode" & vbCrLf
            SqlStr_1 &= ",P.RowName" & vbCrLf
            SqlStr_1 &= ",P.FatherName" & vbCrLf
            SqlStr_1 &= ",P.IdNumber" & vbCrLf
            SqlStr_1 &= ",P.NationalNumber" & vbCrLf
            SqlStr_1 &= ",P.HomeAddress" & vbCrLf
            SqlStr_1 &= ",P.HomePhoneNumber" & vbCrLf
            SqlStr_1 &= ",P.MobileForSMS" & vbCrLf
            SqlStr_1 &= ",P.PlaceOfBirth" & vbCrLf
            SqlStr_1 &= ",P.DateOfBirth" & vbCrLf

            SqlStr_1 &= ",A.DueTot" & vbCrLf
            SqlStr_1 &= ",A.PaidFDate" & vbCrLf
            SqlStr_1 &= ",A.LoanNo" & vbCrLf
            SqlStr_1 &= ",A.PaymentCount" & vbCrLf
            SqlStr_1 &= ",A.PaymentTot" & vbCrLf
            SqlStr_1 &= ",A.TurnFDate" & vbCrLf
            SqlStr_1 &= ",A.TurnFTime" & vbCrLf

            ' Each of these subqueries is correlated on A.RowID, and a loan with no BN_LoanUsance
            ' rows gets NULL in all three. The first and last dates are the MIN and MAX of
            ' LoanUsanceFDate, so they follow the stored date values, not the usance numbers.
            SqlStr_1 &= ",FirstLoanUsanceFDate = (SELECT MIN(LU.LoanUsanceFDate) FROM BN_LoanUsance LU WHERE (LU.BN_Loan_ID = A.RowID))" & vbCrLf
            SqlStr_1 &= ",LastLoanUsanceFDate = (SELECT MAX(LU.LoanUsanceFDate) FROM BN_LoanUsance LU WHERE (LU.BN_Loan_ID = A.RowID))" & vbCrLf
            ' FirstLoanUsanceTot takes the amount of usance number 1. TOP (1) keeps the subquery
            ' to a single value if several rows carry that number; with no ORDER BY, which of them
            ' is returned is not defined.
            SqlStr_1 &= ",FirstLoanUsanceTot = (SELECT TOP (1) LU.LoanUsanceTot FROM BN_LoanUsance LU WHERE (LU.BN_Loan_ID = A.RowID) AND (LU.LoanUsanceNumber = 1) )" & vbCrLf

            SqlStr_1 &= "FROM BN_Loan A" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_Loan"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_Loan"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '------------------------------------------------------------------------------------------------------
    Public Function BN_LoanPayment_By_Row(ByVal BN_Loan_ID_ As Int64, _
                                            ByVal Row_ As Integer, _
                                                ByVal Where_ As String) As DataTable

        ' Returns the Row_-th payment of loan BN_Loan_ID_, counted in RowID order, with the usance
        ' date that has the same number and the loan balance left after that payment. Row_ is
        ' 1-based; zero, a negative value or a value above the payment count gives an empty table
        ' with no error.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""

            ' The outer select reads from V and LU, so every column listed here must exist in V's
            ' list or in BN_LoanUsance.
            SqlStr_1 &= "SELECT V.Row" & vbCrLf
            SqlStr_1 &= ",V.LoanNo" & vbCrLf
            SqlStr_1 &= ",V.LoanPaymentFDate" & vbCrLf
            SqlStr_1 &= ",V.LoanPaymentTot" & vbCrLf
            SqlStr_1 &= ",V.InsertedBy_C" & vbCrLf
            SqlStr_1 &= ",V.InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",LU.LoanUsanceFDate" & vbCrLf

            ' Running balance: DueTot minus the sum of all payments of this loan whose RowID is at
            ' most this payment's RowID. Example: DueTot 1000, payments with RowIDs 7, 9 and 12
            ' for 200, 300 and 250; Row_ = 2 picks RowID 9, the sum is 500, and
            ' RemainedTotUntilRow is 500. The sum has no company filter, so it counts every
            ' BN_LoanPayment row of the loan.
            SqlStr_1 &= ",RemainedTotUntilRow = (SELECT V.DueTot - (SELECT SUM(LP.LoanPaymentTot) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = V.BN_Loan_ID) AND (LP.RowID < = V.RowID) ))" & vbCrLf

            SqlStr_1 &= "FROM" & vbCrLf
            SqlStr_1 &= "(" & vbCrLf
            SqlStr_1 &= "SELECT " & vbCrLf
            SqlStr_1 &= "A.RowID" & vbCrLf
            SqlStr_1 &= ",A.BN_Loan_ID" & vbCrLf
            ' ROW_NUMBER is computed inside V, before the outer WHERE (V.Row = @Row) applies. The
            ' numbering therefore covers all of the loan's payments in this company, and the outer
            ' filter only picks one of them.
            SqlStr_1 &= ",ROW_NUMBER() OVER (ORDER BY A.RowID ASC) AS Row" & vbCrLf
            SqlStr_1 &= ",L.LoanNo" & vbCrLf
            SqlStr_1 &= ",L.DueTot" & vbCrLf
            SqlStr_1 &= ",A.LoanPaymentFDate" & vbCrLf
            SqlStr_1 &= ",A.LoanPaymentTot" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanPayment A" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            SqlStr_1 &= ")V " & vbCrLf
            ' Pairs the nth payment with usance number n. If no usance has that number,
            ' LoanUsanceFDate is NULL but the payment row is still returned.
            SqlStr_1 &= "LEFT JOIN BN_LoanUsance LU ON V.BN_Loan_ID = LU.BN_Loan_ID AND V.Row = LU.LoanUsanceNumber" & vbCrLf
            SqlStr_1 &= "WHERE (V.Row = @Row)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                    ' @Row is used only by the outer filter. Passing a position instead of a RowID
                    ' lets callers ask for, say, the second payment without knowing its key.
                    .AddWithValue("@Row", Row_)
                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_LoanPayment_By_Row"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_LoanPayment_By_Row"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '------------------------------------------------------------------------------------------------------
    Public Function BN_BN_LoanUsance(ByVal BN_Loan_ID_ As Int64, _
                                           ByVal Where_ As String) As DataTable

        ' Returns all BN_LoanUsance rows of one loan in the current company, sorted by
        ' LoanUsanceNumber. There are no joins, so the columns are exactly the four read from the
        ' usance table.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""

            SqlStr_1 &= "SELECT " & vbCrLf
            SqlStr_1 &= "A.LoanUsanceNumber" & vbCrLf
            SqlStr_1 &= ",A.LoanUsanceFDate" & vbCrLf
            SqlStr_1 &= ",A.LoanUsanceTot" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanUsance A" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf


            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            ' Ordering is applied to Q after Where_, so an extra filter only removes rows and does
            ' not change the order of the rest.
            SqlStr_2 &= "ORDER BY LoanUsanceNumber ASC" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_BN_LoanUsance"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_BN_LoanUsance"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function BN_IntroductionLetterForLoan(ByVal RowID_ As Int64, _
                                 ByVal Where_ As String) As DataTable

        ' Returns one BN_IntroductionLetterForLoan row (RowID_) with three groups of columns. The
        ' first is the account on the letter, its default owner and the balance from its last
        ' transaction. The second is the linked loan request with its account, owner, balance,
        ' loan figures and first and last usance dates. The third is the customer stored on the
        ' letter.
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sm_ As New SqlClient.SqlCommand


        Try

            Dim SqlStr_1 As String = ""

            SqlStr_1 &= "SELECT A.RowID" & vbCrLf
            SqlStr_1 &= ",A.DocNo" & vbCrLf
            SqlStr_1 &= ",A.FDate" & vbCrLf
            SqlStr_1 &= ",A.LoanTot" & vbCrLf
            SqlStr_1 &= ",A.PaymentCount" & vbCrLf
            SqlStr_1 &= ",A.RowDesc" & vbCrLf
            ' Lines that start with "--" are SQL line comments that end at the appended vbCrLf, so
            ' they drop out of the statement and the column list continues with the next line that
            ' starts with a comma. Removing that vbCrLf would also comment out the text that
            ' follows.
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات صاحب حساب وجوه اداره شده" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",P.NationalNumber" & vbCrLf
            SqlStr_1 &= ",P.FatherName" & vbCrLf
            ' RemainedPrice comes from the transaction that BA.BN_AccountTransaction_ID_Last
            ' points to, so it is whatever that stored row holds, not a sum computed here.
            SqlStr_1 &= ",BAT.RemainedPrice" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات مشتری معرفی شده جهت گرفتن وام" & vbCrLf
            SqlStr_1 &= ",P3.RowCode AS GN_Person_ID_C__Customer" & vbCrLf
            SqlStr_1 &= ",P3.RowName AS GN_Person_ID_N__Customer" & vbCrLf
            SqlStr_1 &= ",P3.NationalNumber AS NationalNumber__Customer" & vbCrLf
            SqlStr_1 &= ",P3.FatherName AS FatherName__Customer" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات وام" & vbCrLf
            SqlStr_1 &= ",L.LoanNo" & vbCrLf
            SqlStr_1 &= ",L.PaidFDate" & vbCrLf
            ' Loan columns whose names clash with letter columns (LoanTot, PaymentCount) get a
            ' __LOAN suffix; the letter's own LoanTot and PaymentCount keep their plain names.
            SqlStr_1 &= ",L.LoanTot AS LoanTot__LOAN" & vbCrLf
            SqlStr_1 &= ",L.WagePercent" & vbCrLf
            SqlStr_1 &= ",L.WageTot" & vbCrLf
            SqlStr_1 &= ",L.PaymentCount AS PaymentCount__LOAN" & vbCrLf
            SqlStr_1 &= ",BA2.AccountNo AS AccountNo__LOAN" & vbCrLf
            SqlStr_1 &= ",P2.RowCode AS GN_Person_ID_C__LOAN" & vbCrLf
            SqlStr_1 &= ",P2.RowName AS GN_Person_ID_N__LOAN" & vbCrLf
            SqlStr_1 &= ",P2.NationalNumber AS NationalNumber__LOAN" & vbCrLf
            SqlStr_1 &= ",P2.FatherName AS FatherName__LOAN" & vbCrLf
            SqlStr_1 &= ",BAT2.RemainedPrice AS RemainedPrice__LOAN" & vbCrLf
            ' The first and last usance are chosen by the smallest and largest RowID among the
            ' loan's usance rows, unlike BN_Loan, which takes the MIN and MAX of the dates. Both
            ' are NULL when the letter has no loan or the loan has no usances.
            SqlStr_1 &= ",LoanUsanceFDate_First = (SELECT LU.LoanUsanceFDate FROM BN_LoanUsance LU WHERE (LU.BN_Loan_ID = L.RowID) AND (LU.RowID = (SELECT MIN(LU2.RowID) FROM BN_LoanUsance LU2 WHERE (LU2.BN_Loan_ID = L.RowID) ) ))" & vbCrLf
            SqlStr_1 &= ",LoanUsanceFDate_Last = (SELECT LU.LoanUsanceFDate FROM BN_LoanUsance LU WHERE (LU.BN_Loan_ID = L.RowID) AND (LU.RowID = (SELECT MAX(LU2.RowID) FROM BN_LoanUsance LU2 WHERE (LU2.BN_Loan_ID = L.RowID) ) ))" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
            SqlStr_1 &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
            SqlStr_1 &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات صاحب حساب وجوه اداره شده" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountTransaction BAT ON BA.BN_AccountTransaction_ID_Last = BAT.RowID" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات وام" & vbCrLf
            ' This join goes from the letter to the request headers that point back to it; if more
            ' than one header names the same letter, the letter's row is repeated once per header.
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestH LRH ON LRH.BN_IntroductionLetterForLoan_ID = A.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA2 ON LRH.BN_Account_ID = BA2.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO2 ON BA2.RowID = BAO2.BN_Account_ID AND BAO2.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C2 ON BAO2.BN_Customer_ID = C2.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P2 ON C2.GN_Person_ID = P2.RowID" & vbCrLf
            ' Only the detail named by the header's BN_LoanRequestD_ID_Last is followed to the
            ' loan; other details of the same header are not read.
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestD LRD ON LRH.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Loan L ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_AccountTransaction BAT2 ON BA2.BN_AccountTransaction_ID_Last = BAT2.RowID" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "--مشخصات مشتری معرفی شده جهت گرفتن وام" & vbCrLf
            ' Customer section: the person stored on the letter itself, reached through C3 and P3
            ' and returned with a __Customer suffix.
            SqlStr_1 &= "LEFT JOIN BN_Customer C3 ON A.BN_Customer_ID = C3.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P3 ON C3.GN_Person_ID = P3.RowID" & vbCrLf
            SqlStr_1 &= "----------------------------------------------------------------------------" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.RowID = @RowID)" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""

            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf

            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= "" & Where_ & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            With Sm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' There is only the one RowID parameter; the letter key also drives the loan
                    ' section through the join on LRH.BN_IntroductionLetterForLoan_ID.
                    .AddWithValue("@RowID", RowID_)

                End With
            End With

            Da_.SelectCommand = Sm_
            Da_.Fill(Dt_)

        Catch ex As SqlClient.SqlException

            ' As in the other functions, the error is recorded and not rethrown, so the empty Dt_
            ' returned below is the only sign of failure besides Err_.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "BN_IntroductionLetterForLoan"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "BN_IntroductionLetterForLoan"
            End With

        Finally

            Sm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return Dt_

    End Function
End Class
End Namespace
