Imports ERP_Common.PublicVariables

Namespace Banking
    Partial Public Class BN_AccountTransaction
        ''' <summary>
        ''' Prefix of this class's full name; the error handlers below write their routine names out
        ''' in full rather than building them from this prefix.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountTransaction."

        ''' <summary>
        ''' Name of the table that every query in this class reads, matching the FROM clauses below.
        ''' </summary>
        Public Const TableName_ As String = "BN_AccountTransaction"


        ''' <summary>
        ''' Column-name constants for the table. Each value equals its constant's name, so callers
        ''' can index DataRow columns without typing literal strings.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_Account_ID As String = "BN_Account_ID"

        Public Const BN_Fix_AccountTransactionType_ID As String = "BN_Fix_AccountTransactionType_ID"
        Public Const BN_Fix_AccountTransactionType2_ID As String = "BN_Fix_AccountTransactionType2_ID"
        Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
        Public Const FDate As String = "FDate"
        Public Const FTime As String = "FTime"
        Public Const InPrice As String = "InPrice"
        Public Const OutPrice As String = "OutPrice"
        ''' <summary>
        ''' RemainedPrice is the per-row balance column. The Select_For_UpdateRemainedPrice queries
        ''' return rows ordered by SortIndex, and Select_For_Calc_Loan uses it for an opening
        ''' balance.
        ''' </summary>
        Public Const RemainedPrice As String = "RemainedPrice"
        Public Const DocSerial As String = "DocSerial"
        Public Const PayerOrReceiverName As String = "PayerOrReceiverName"
        Public Const PayerOrReceiverAdrs As String = "PayerOrReceiverAdrs"
        Public Const PayerOrReceiverPhoneNumber As String = "PayerOrReceiverPhoneNumber"
        Public Const PayerOrReceiverMoreInfo As String = "PayerOrReceiverMoreInfo"

        Public Const TR_BankAccountPOS_ID As String = "TR_BankAccountPOS_ID"
        Public Const POS_Bank As String = "POS_Bank"
        Public Const POS_CardNo As String = "POS_CardNo"
        Public Const POS_AccountOwnerName As String = "POS_AccountOwnerName"

        Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
        Public Const DraftBank As String = "DraftBank"
        Public Const DraftBranch As String = "DraftBranch"
        Public Const DraftNo As String = "DraftNo"
        Public Const DraftFDate As String = "DraftFDate"
        Public Const DraftPersonName As String = "DraftPersonName"

        Public Const TR_ChequeRecD_ID As String = "TR_ChequeRecD_ID"
        Public Const PayToBank As String = "PayToBank"
        Public Const PayToBranch As String = "PayToBranch"
        Public Const PayToAccountNo As String = "PayToAccountNo"
        Public Const PayToPersonName As String = "PayToPersonName"
        Public Const PayToFDate As String = "PayToFDate"
        Public Const PayToFDate2 As String = "PayToFDate2"
        Public Const PayToNo As String = "PayToNo"

        Public Const TR_ChequePayD_ID As String = "TR_ChequePayD_ID"
        Public Const PayToWage1 As String = "PayToWage1"
        Public Const PayToWage2 As String = "PayToWage2"
        Public Const PayToBankAccountOrCoffer As String = "PayToBankAccountOrCoffer"
        Public Const PayToWage1Type As String = "PayToWage1Type"
        Public Const PayToWage2Type As String = "PayToWage2Type"
        Public Const BN_AccountTransaction_ID_PayToWage1 As String = "BN_AccountTransaction_ID_PayToWage1"

        Public Const BN_AccountBookPage_ID As String = "BN_AccountBookPage_ID"
        Public Const BN_Loan_ID As String = "BN_Loan_ID"

        Public Const FDateLastSarresidInterest As String = "FDateLastSarresidInterest"

        Public Const HasAccountingDocument As String = "HasAccountingDocument"
        Public Const IsAccountingDocumentPriceCorrect As String = "IsAccountingDocumentPriceCorrect"
        Public Const IsAccountingDocumentBalance As String = "IsAccountingDocumentBalance"
        Public Const BN_Account_ID_Destination As String = "BN_Account_ID_Destination"
        Public Const BN_AccountTransaction_ID_Source As String = "BN_AccountTransaction_ID_Source"

        ''' <summary>
        ''' SortIndex gives the row order that the RemainedPrice queries follow. Rows are ordered by
        ''' it rather than by RowID or FDate.
        ''' </summary>
        Public Const SortIndex As String = "SortIndex"
        Public Const BN_Fix_AccountTransactionType3_ID As String = "BN_Fix_AccountTransactionType3_ID"

        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
        Public Const ComputerNameInsert As String = "ComputerNameInsert"
        Public Const ComputerNameUpdate As String = "ComputerNameUpdate"

        Public Const IsTransfered As String = "IsTransfered"
        Public Const Transfer_UserName As String = "Transfer_UserName"

        ''' <summary>
        ''' Holds whatever transaction a caller passes in. The queries below do not attach it to
        ''' their commands.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)

                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds a caller-supplied connection. The private queries below do not use it; each opens
        ''' its own SqlConnection from CnString and closes it in its Finally block.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)

                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Stores the caller's transaction and connection as given. Neither is opened, checked or
        ''' validated here.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing. This is enough for the private queries
        ''' shown, since they build their own connections.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the RowID of the nearest row of the same account below RowID_, or -1. RowID_
        ''' does not need to exist any more, because the comparison is strict. For example, if the
        ''' account has rows 5, 9 and 14, passing 9 (or 9 after it was deleted) gives 5, and passing
        ''' 5 gives no match.
        ''' </summary>
        Private Function Get_Before_RowID(ByVal RowID_ As Int64, ByVal BN_Account_ID_ As Int64) As Int64
            ' The result starts at -1, so a swallowed exception returns -1 to the caller.
            Dim RecordAffected_ As Int64 = -1
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim sqlStr As String = ""

                ' READ UNCOMMITTED lets this lookup see rows from transactions that are not yet
                ' committed, and it does not wait on their locks.
                sqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf

                sqlStr += "DECLARE @RowID_BeforeDeleted AS BIGINT" + vbCrLf
                ' MAX over no matching rows yields NULL instead of an empty result. The trailing
                ' SELECT then returns that NULL as the scalar.
                sqlStr += "SELECT @RowID_BeforeDeleted = MAX(A.RowID)" + vbCrLf
                sqlStr += "FROM BN_AccountTransaction A" + vbCrLf
                sqlStr += "WHERE (A.BN_Account_ID = @BN_Account_ID)" + vbCrLf
                sqlStr += "AND (A.RowID < @RowID_Deleted)" + vbCrLf
                sqlStr += "" + vbCrLf
                sqlStr += "SELECT @RowID_BeforeDeleted" + vbCrLf
                sqlStr += "" + vbCrLf

                Connection.Open()
                With cmd
                    .Connection = Connection
                    ' The timeout here is in seconds, so the command may run for over half an hour
                    ' before timing out.
                    .CommandTimeout = 2000
                    .CommandType = Data.CommandType.Text
                    .CommandText = sqlStr
                    With .Parameters
                        .AddWithValue("@RowID_Deleted", RowID_)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                    ' ExecuteScalar's value goes through GetNumericValue with -1 as the fallback.
                    ' This is how a NULL from an empty MAX is meant to reach the caller as a
                    ' number.
                    RecordAffected_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
                End With

            Catch sqlexp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlexp.Message
                    ' The number combines the VB Err.Number with the SqlException's ErrorCode,
                    ' separated by a slash.
                    .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Before_RowID"
                End With

            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Before_RowID"
                End With
            Finally
                cmd = Nothing
                ' The connection is closed only if Open succeeded. If Open itself threw, there is
                ' nothing to close.
                If Connection.State = Data.ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try

            Return RecordAffected_
        End Function

        ''' <summary>
        ''' Mirror of Get_Before_RowID. It returns the smallest RowID of the same account strictly
        ''' above RowID_, or -1. With rows 5, 9 and 14, passing 9 gives 14, and passing 14 gives no
        ''' match.
        ''' </summary>
        Private Function Get_After_RowID(ByVal RowID_ As Int64, ByVal BN_Account_ID_ As Int64) As Int64
            Dim RecordAffected_ As Int64 = -1
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim sqlStr As String = ""

                sqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf

                sqlStr += "DECLARE @RowID_AfterDeleted AS BIGINT" + vbCrLf
                ' MIN over no rows gives NULL, which is handled the same way as the MAX in
                ' Get_Before_RowID.
                sqlStr += "SELECT @RowID_AfterDeleted = MIN(A.RowID)" + vbCrLf
                sqlStr += "FROM BN_AccountTransaction A" + vbCrLf
                sqlStr += "WHERE (A.BN_Account_ID = @BN_Account_ID)" + vbCrLf
                sqlStr += "AND (A.RowID > @RowID_Deleted)" + vbCrLf
                sqlStr += "" + vbCrLf
                sqlStr += "SELECT @RowID_AfterDeleted" + vbCrLf
                sqlStr += "" + vbCrLf

                Connection.Open()
                With cmd
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = Data.CommandType.Text
                    .CommandText = sqlStr
                    With .Parameters
                        .AddWithValue("@RowID_Deleted", RowID_)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                    ' The fallback is -1, as in Get_Before_RowID. A value of -1 therefore means
                    ' either that no later row exists or that an error was swallowed.
                    RecordAffected_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
                End With

            Catch sqlexp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlexp.Message
                    .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_After_RowID"
                End With

            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_After_RowID"
                End With
            Finally
                cmd = Nothing
                If Connection.State = Data.ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try

            Return RecordAffected_
        End Function

        ''' <summary>
        ''' Returns every row of the account whose SortIndex is at least that of the row RowID_,
        ''' ascending. This gives the starting row and everything after it in SortIndex order.
        ''' </summary>
        Private Function Select_For_UpdateRemainedPrice_AfterDelete(ByVal RowID_ As Int64, ByVal BN_Account_ID_ As Int64) As Data.DataTable
            ' The rows come from Ds.Tables(0), which Fill creates; this table is not what gets
            ' returned.
            Dim dt As New Data.DataTable
            Dim Ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SqlSubStr_ As String = ""

                SqlSubStr_ += vbCrLf + "SELECT A.*"
                SqlSubStr_ += vbCrLf + "FROM BN_AccountTransaction A"
                SqlSubStr_ += vbCrLf + "WHERE (A.BN_Account_ID = @BN_Account_ID)"
                ' The scalar subquery looks up the start row's SortIndex by RowID alone, without
                ' checking the account. If RowID_ no longer exists, the subquery is NULL, the
                ' comparison is never true, and an empty table comes back.
                SqlSubStr_ += vbCrLf + "AND (A.SortIndex >= (SELECT BAT.SortIndex FROM BN_AccountTransaction BAT WHERE (BAT.RowID = @RowID_Start)))"
                SqlSubStr_ += vbCrLf + ""

                Dim SqlStr As String = ""

                ' Uncommitted rows are visible here too, so the returned set can include changes
                ' that another transaction has not yet committed.
                SqlStr += vbCrLf + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; "


                SqlStr += vbCrLf + "SELECT * FROM "
                ' The inner SELECT is wrapped as the derived table Q, so the outer WHERE and ORDER
                ' BY work on its columns by bare name.
                SqlStr += vbCrLf + "(" & SqlSubStr_ & ")Q"
                SqlStr += vbCrLf + "WHERE (1=1) "

                SqlStr += vbCrLf + "ORDER BY SortIndex ASC"
                SqlStr += vbCrLf + ""

                Connection.Open()
                With cmd
                    .Connection = Connection
                    .CommandType = Data.CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        ' @GN_Company_ID is supplied but does not appear in this SQL text, so the
                        ' account id alone limits the rows.
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowID_Start", RowID_)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                    da.SelectCommand = cmd
                    ' Fill puts the result into Ds as its first table, which is returned below.
                    da.Fill(Ds)
                End With

            Catch sqlexp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlexp.Message
                    .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                ' Unlike the Get_ lookups, this method records the error in Err_ and then rethrows
                ' it. The caller gets the exception and no table.
                Throw

            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                Throw
            Finally
                ' The command and adapter are disposed and the connection closed whether or not
                ' the query failed.
                cmd.Dispose()
                da.Dispose()
                If Connection.State = Data.ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try
            ' This line is reached only when no exception escaped. Fill always adds a table for a
            ' SELECT, even when no rows match.
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns all of an account's rows in SortIndex order. It is the full-account counterpart
        ''' of Select_For_UpdateRemainedPrice_AfterDelete, which starts part-way through.
        ''' </summary>
        Private Function Select_For_UpdateRemainedPrice(ByVal BN_Account_ID_ As Int64) As Data.DataTable
            Dim dt As New Data.DataTable
            Dim Ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SqlSubStr_ As String = ""

                SqlSubStr_ += vbCrLf + "SELECT A.*"
                SqlSubStr_ += vbCrLf + "FROM BN_AccountTransaction A"
                ' Only the account filters rows. Company and IsActive play no part here, so
                ' inactive rows are included.
                SqlSubStr_ += vbCrLf + "WHERE (A.BN_Account_ID = @BN_Account_ID)"
                SqlSubStr_ += vbCrLf + ""

                Dim SqlStr As String = ""

                SqlStr += vbCrLf + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; "


                SqlStr += vbCrLf + "SELECT * FROM "
                SqlStr += vbCrLf + "(" & SqlSubStr_ & ")Q"
                SqlStr += vbCrLf + "WHERE (1=1) "

                SqlStr += vbCrLf + "ORDER BY SortIndex ASC"
                SqlStr += vbCrLf + ""

                Connection.Open()
                With cmd
                    .Connection = Connection
                    .CommandType = Data.CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                    da.SelectCommand = cmd
                    da.Fill(Ds)
                End With

            Catch sqlexp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlexp.Message
                    .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                ' The error is rethrown after being recorded in Err_, so a failure never returns a
                ' partial table.
                Throw

            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If Connection.State = Data.ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try
            Return Ds.Tables(0)
        End Function


        ''' <summary>
        ''' Builds a balance series for an account: an opening row at FDate_1 followed by the
        ''' account's rows in the window, all with RowID, FDate and RemainedPrice. Where_ is
        ''' appended to the outer query as raw SQL text, not as a parameter.
        ''' </summary>
        Private Function Select_For_Calc_Loan(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Account_ID_ As Int64, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal Where_ As String) As Data.DataTable
            Dim dt As New Data.DataTable
            Dim Ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SearchActive_ As String = ""
                ' This fragment is added only to the second UNION branch. The opening-balance row
                ' is chosen whatever its IsActive value. Enum values other than the three listed
                ' leave the filter empty.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        SearchActive_ = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        SearchActive_ += vbCrLf + "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        SearchActive_ += vbCrLf + "and (A.IsActive=0)"
                End Select

                Dim SqlSubStr_ As String = ""

                SqlSubStr_ += vbCrLf + "SELECT V.RowID"
                SqlSubStr_ += vbCrLf + ",V.FDate"
                SqlSubStr_ += vbCrLf + ",V.RemainedPrice"
                SqlSubStr_ += vbCrLf + "FROM" 'Select top = 1
                ' The opening row is the account's latest row on or before FDate_1. Among rows on
                ' that date it takes the one with the lowest RemainedPrice. For example, rows
                ' dated D-3 with 500 and D-1 with 700 and 650 give RemainedPrice 650 when FDate_1
                ' is D.
                SqlSubStr_ += vbCrLf + "(SELECT TOP(1) A.RowID"
                ' The opening row reports FDate_1 as its date, not its own FDate. Its RowID and
                ' RemainedPrice still come from the original row.
                SqlSubStr_ += vbCrLf + ",@FDate_1 AS FDate"
                SqlSubStr_ += vbCrLf + ",A.RemainedPrice"
                SqlSubStr_ += vbCrLf + "FROM BN_AccountTransaction A "
                SqlSubStr_ += vbCrLf + "WHERE (A.GN_Company_ID = @GN_Company_ID)"
                SqlSubStr_ += vbCrLf + "AND (A.BN_Account_ID = @BN_Account_ID)"
                SqlSubStr_ += vbCrLf + "AND (A.FDate <= @FDate_1)"
                ' ORDER BY is allowed in this derived table only because it also uses TOP. It sets
                ' which single row TOP(1) keeps.
                SqlSubStr_ += vbCrLf + "ORDER BY A.FDate DESC, A.RemainedPrice ASC"
                ' If no row is dated on or before FDate_1, this branch is empty and the result
                ' starts with the window rows alone.
                SqlSubStr_ += vbCrLf + ")V "
                SqlSubStr_ += vbCrLf + ""
                SqlSubStr_ += vbCrLf + "UNION ALL"
                SqlSubStr_ += vbCrLf + ""
                SqlSubStr_ += vbCrLf + "SELECT A.RowID"
                SqlSubStr_ += vbCrLf + ",A.FDate"
                SqlSubStr_ += vbCrLf + ",A.RemainedPrice"
                SqlSubStr_ += vbCrLf + "FROM BN_AccountTransaction A "
                SqlSubStr_ += vbCrLf + "WHERE (A.GN_Company_ID = @GN_Company_ID)"
                SqlSubStr_ += vbCrLf + "AND (A.BN_Account_ID = @BN_Account_ID)"
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.Selection
                        ' Only Selection limits the second branch by date. The lower bound is
                        ' strict, so a row dated exactly FDate_1 can appear only as the opening
                        ' row. Before and After add no date filter, so every row of the account
                        ' follows the opening row.
                        SqlSubStr_ += vbCrLf + "AND (A.FDate > @FDate_1 AND A.FDate <= @FDate_2 )"
                    Case ERP_Common.Enums.SearchDocs.Before
                    Case ERP_Common.Enums.SearchDocs.After
                End Select
                SqlSubStr_ += vbCrLf + SearchActive_
                SqlSubStr_ += vbCrLf + ""

                Dim SqlStr As String = ""

                SqlStr += vbCrLf + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; "

                SqlStr += vbCrLf + "SELECT * FROM "
                SqlStr += vbCrLf + "(" & SqlSubStr_ & ")Q"
                SqlStr += vbCrLf + "WHERE (1=1) "
                ' Where_ follows "WHERE (1=1)", so it must be empty or begin with AND/OR. It can
                ' name only Q's columns: RowID, FDate and RemainedPrice.
                SqlStr += vbCrLf + Where_ & ""

                ' The final order is by RowID, not FDate. The opening row keeps its source RowID,
                ' so its position in the result follows that RowID.
                SqlStr += vbCrLf + "ORDER BY RowID ASC"
                SqlStr += vbCrLf + ""

                Connection.Open()
                With cmd
                    .Connection = Connection
                    .CommandType = Data.CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                        ' Both dates are passed as strings. The comparisons in the SQL above treat
                        ' them as values of the FDate column.
                        .AddWithValue("@FDate_1", FDate_1_)
                        ' FDate_2 is bound even when SearchDocs_ is not Selection; in that case
                        ' the SQL text simply does not reference it.
                        .AddWithValue("@FDate_2", FDate_2_)
                    End With
                    da.SelectCommand = cmd
                    da.Fill(Ds)
                End With

            Catch sqlexp As SqlClient.SqlException
                With Err_
                    .ErrDesc = sqlexp.Message
                    .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                ' The error is rethrown after being recorded in Err_, as in the other Select_
                ' methods.
                Throw

            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If Connection.State = Data.ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try
            ' This returns the combined series: at most one opening row plus the filtered window
            ' rows.
            Return Ds.Tables(0)
        End Function
    End Class
End Namespace
