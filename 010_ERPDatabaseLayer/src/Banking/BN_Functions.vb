Imports ERP_Common.PublicVariables

Namespace Banking
''' <summary>
''' Groups read-only scalar queries over the banking loan tables. Each method opens its own
''' connection from CnString, runs one query, and returns the value. On an exception the method
''' returns its initial 0, and the error details are left in the shared Err_ fields rather than
''' rethrown, so callers should check Err_ to tell a failure from a real zero.
''' </summary>
Public Class BN_Functions

    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Functions."

   

    ''' <summary>
    ''' Sums LoanTot over every unsettled loan that the given customer sponsors. Where_ is appended
    ''' verbatim after the fixed conditions, so it must be empty or begin with AND and use the
    ''' aliases A, C, P or L.
    ''' </summary>
    Public Function Get_One_Customer_SUM_LoanTot_Sponsored(ByVal BN_Customer_ID_ As Long, ByVal Where_ As String) As Decimal
        Dim _Result As Decimal = 0

        ' A new connection is made per call and closed in Finally, so no connection is shared
        ' between methods.
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try


            Dim SQL_Str As String = ""
            ' READ UNCOMMITTED lets the totals include rows from transactions that are not yet
            ' committed, in exchange for not waiting on locks.
            SQL_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_Str += "SELECT SUM(L.LoanTot) " & vbCrLf
            SQL_Str += "FROM BN_LoanSponsor A" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            ' BN_Loan is left-joined, but a sponsor row with no matching loan has a NULL
            ' IsSettlement, which fails this comparison, so such rows drop out.
            SQL_Str += "WHERE (L.IsSettlement = 'False')" & vbCrLf
            SQL_Str += "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
            SQL_Str += Where_ & vbCrLf
            SQL_Str += "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            ' The timeout is in seconds, so 2000 allows more than half an hour before ADO.NET
            ' gives up.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_Str

            Cmd.Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            ' ExecuteScalar returns NULL from SUM when no rows match; it is passed to
            ' GetNumericValue with 0 as the second argument.
            _Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            ' This stores the VB Err number and the SqlException ErrorCode joined by a slash, for
            ' example "5/-2146232060".
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_One_Customer_SUM_LoanTot_Sponsored"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_One_Customer_SUM_LoanTot_Sponsored"
        Finally
            Cmd = Nothing
            ' This closes only an opened connection, so a failure inside Cn.Open does not cause a
            ' second error here.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Counts the unsettled sponsored loans for the customer using the same joins and Where_ rules
    ''' as the sum above, so the two results describe the same set of rows.
    ''' </summary>
    Public Function Get_One_Customer_COUNT_LoanTot_Sponsored(ByVal BN_Customer_ID_ As Long, ByVal Where_ As String) As Integer
        Dim _Result As Integer = 0

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try


            Dim SQL_Str As String = ""
            SQL_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_Str += "SELECT COUNT(*) " & vbCrLf
            SQL_Str += "FROM BN_LoanSponsor A" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SQL_Str += "WHERE (L.IsSettlement = 'False')" & vbCrLf
            SQL_Str += "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
            SQL_Str += Where_ & vbCrLf
            SQL_Str += "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_Str

            Cmd.Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            ' COUNT(*) returns an int, so CInt only narrows the numeric value back to Integer.
            _Result = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0))

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_One_Customer_COUNT_LoanTot_Sponsored"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_One_Customer_COUNT_LoanTot_Sponsored"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Sums the usance amounts of the current company whose LoanUsanceFDate lies between the two
    ''' bounds, inclusive. The sum counts only unsettled loans that still owe money.
    ''' </summary>
    Public Function Get_SUM_LoanUsanceTot_By_LoanUsanceFDate(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal Where_ As String) As Decimal
        Dim _Result As Decimal = 0

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try


            Dim SQL_Str As String = ""
            SQL_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_Str += "SELECT SUM(A.LoanUsanceTot)" & vbCrLf
            SQL_Str += "FROM BN_LoanUsance A" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SQL_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_Str += "AND (L.IsSettlement = 'False')" & vbCrLf
            SQL_Str += "AND (A.LoanUsanceFDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
            ' A usance row counts only while its MustPaidTot is above the total already paid on
            ' its loan. For example, MustPaidTot 500 with payments of 300 and 150 gives 500 > 450,
            ' so the row is included; payments reaching 500 exclude it. ISNULL makes a loan with
            ' no payments compare against 0.
            SQL_Str += "AND (A.MustPaidTot > (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = A.BN_Loan_ID)))" & vbCrLf
            SQL_Str += Where_ & vbCrLf
            SQL_Str += "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_Str

            With Cmd
                ' CurrentCompanyInfo_ is shared state, so it must be set before the call, or the
                ' query filters by whatever RowID it holds.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The date bounds are passed as strings, so SQL Server converts them to the
                ' column's type during the comparison.
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
            End With

            _Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_SUM_LoanUsanceTot_By_LoanUsanceFDate"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_SUM_LoanUsanceTot_By_LoanUsanceFDate"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Totals what is still outstanding on the given account's introduction letters by adding two
    ''' disjoint groups of rows. Letters with no loan request count at their full LoanTot. Letters
    ''' that have a request count the loan's due total minus its payments.
    ''' </summary>
    Public Function Get_SUM_Remained__BN_IntroductionLetterForLoan(ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As Decimal
        Dim _Result As Decimal = 0

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try


            Dim SQL_Str As String = ""
            SQL_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_Str += "SELECT SUM(V.Remained) AS SUM_Remained" & vbCrLf
            SQL_Str += "FROM" & vbCrLf
            SQL_Str += "(" & vbCrLf
            SQL_Str += "SELECT Remained = A.LoanTot" & vbCrLf
            SQL_Str += "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SQL_Str += "LEFT JOIN BN_LoanRequestH LRH ON A.RowID = LRH.BN_IntroductionLetterForLoan_ID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_LoanRequestD LRD ON LRH.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Loan L ON LRD.RowID = L.BN_LoanRequestD_ID" & vbCrLf
            SQL_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_Str += "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            ' Here the IS NULL check on the joined request column selects letters that have no
            ' BN_LoanRequestH row, so the whole LoanTot is still unused.
            SQL_Str += "AND (LRH.BN_IntroductionLetterForLoan_ID IS NULL)" & vbCrLf
            ' Where_ is inserted into both UNION branches, so any condition in it must be valid
            ' for the aliases A, LRH, LRD and L in each branch.
            SQL_Str += Where_ & vbCrLf
            SQL_Str += "" & vbCrLf
            SQL_Str += "UNION ALL" & vbCrLf
            SQL_Str += "" & vbCrLf
            ' This computes remaining debt as DueTot minus the sum of payments. For example,
            ' DueTot 1000 with payments totalling 400 gives 600. A request whose last detail has
            ' no loan yet gives 0 - 0 = 0.
            SQL_Str += "SELECT Remained = ISNULL(L.DueTot,0) - (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP WHERE (LP.BN_Loan_ID = L.RowID))" & vbCrLf
            SQL_Str += "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SQL_Str += "LEFT JOIN BN_LoanRequestH LRH ON A.RowID = LRH.BN_IntroductionLetterForLoan_ID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_LoanRequestD LRD ON LRH.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SQL_Str += "LEFT JOIN BN_Loan L ON LRD.RowID = L.BN_LoanRequestD_ID" & vbCrLf
            SQL_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_Str += "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SQL_Str += "AND (LRH.BN_IntroductionLetterForLoan_ID IS NOT NULL)" & vbCrLf
            ' ISNULL treats a missing loan as not settled, so letters whose request has not
            ' produced a loan are kept with the 0 remainder from the line above.
            SQL_Str += "AND (ISNULL(L.IsSettlement,0) <> 1)" & vbCrLf
            SQL_Str += Where_ & vbCrLf
            ' The outer SUM runs over the union of both branches; UNION ALL keeps duplicate
            ' amounts, so equal remainders from different letters are all added.
            SQL_Str += ")V" & vbCrLf
            SQL_Str += "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_Str

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            ' If both branches return no rows, SUM yields NULL, which is passed to GetNumericValue
            ' with 0 as its fallback argument.
            _Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_SUM_Remained__BN_IntroductionLetterForLoan"
        Catch Exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Functions.Get_SUM_Remained__BN_IntroductionLetterForLoan"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return _Result
    End Function

End Class
End Namespace
