Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common
Imports ERP_DatabaseLayer.General
Imports ERP_Common.WelmeviaTypes
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Banking
Partial Public Class BN_AccountTransaction

    Public Function Get_SUM_PayToWage1(ByVal Where_ As String) As Decimal
        Dim RVal As Decimal = Nothing

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            ' Under READ UNCOMMITTED the total may include rows from transactions that are not yet
            ' committed.
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectCommand &= "SELECT SUM(A.PayToWage1) " & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A" & vbCrLf
            SelectCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Where_ is appended verbatim after the company condition, so it must be empty or
            ' begin with AND and may reference only alias A.
            SelectCommand &= Where_ & vbCrLf
            SelectCommand &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SelectCommand
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            ' SUM yields NULL when no row matches. Decimal.Zero is the fallback handed to
            ' GetNumericValue for that result, so "no rows" and "rows summing to 0" both give 0.
            RVal = GetNumericValue(Cm.ExecuteScalar, Decimal.Zero)

        Catch SQLExp As Data.SqlClient.SqlException
            ' SQL errors record the server message and join the VB Err.Number with the exception's
            ' ErrorCode as "number/code". Nothing is rethrown, so the caller gets RVal's initial 0
            ' (Nothing for Decimal) and must inspect Err_ to see the failure.
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_PayToWage1"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_PayToWage1"
        Finally
            Cm = Nothing
            ' The close is guarded by the state check because Cn.Open itself may have thrown,
            ' leaving the connection never opened.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RVal
    End Function

    ''' <summary>
    ''' Totals PayToWage2 with exactly the same filter, isolation and error handling as
    ''' Get_SUM_PayToWage1. A change to one method's query shape usually has to be mirrored in the
    ''' other.
    ''' </summary>
    Public Function Get_SUM_PayToWage2(ByVal Where_ As String) As Decimal
        Dim RVal As Decimal = Nothing

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectCommand &= "SELECT SUM(A.PayToWage2) " & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A" & vbCrLf
            SelectCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectCommand &= Where_ & vbCrLf
            SelectCommand &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SelectCommand
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            RVal = GetNumericValue(Cm.ExecuteScalar, Decimal.Zero)

        Catch SQLExp As Data.SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_PayToWage2"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_PayToWage2"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RVal
    End Function

    ''' <summary>
    ''' Lists each distinct POS id used by the current company's transactions, with its name.
    ''' TableName_Where goes inside the inner query and may use A and BAP columns. Where_ is applied
    ''' to the outer alias Q and can use only TR_BankAccountPOS_ID and TR_BankAccountPOS_ID_N. Both
    ''' strings are inserted verbatim and must be empty or start with AND.
    ''' </summary>
    Public Function Select_TR_BankAccountPOS_ID(ByVal TableName_Where As String, ByVal Where_ As String) As DataTable


        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            SelectCommand &= "SELECT DISTINCT A.TR_BankAccountPOS_ID" & vbCrLf
            SelectCommand &= ",BAP.RowName AS TR_BankAccountPOS_ID_N" & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A " & vbCrLf
            ' The LEFT JOIN keeps an id even when no TR_BankAccountPOS row matches; its name
            ' column is then NULL.
            SelectCommand &= "LEFT JOIN TR_BankAccountPOS BAP ON A.TR_BankAccountPOS_ID = BAP.RowID" & vbCrLf
            SelectCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Excluding NULL ids keeps transactions without a POS from collapsing into one NULL
            ' row after DISTINCT.
            SelectCommand &= "AND (A.TR_BankAccountPOS_ID IS NOT NULL)" & vbCrLf
            SelectCommand &= TableName_Where & vbCrLf
            SelectCommand &= "" & vbCrLf

            Dim Qry As String = ""
            Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qry &= "SELECT * FROM " & vbCrLf
            Qry &= "(" & SelectCommand & ")Q" & vbCrLf
            Qry &= "WHERE (1=1) " & vbCrLf
            Qry &= Where_ & vbCrLf
            Qry &= " " & vbCrLf
            Qry &= "" & vbCrLf

            Cn.Open()
            ' No CommandTimeout is set here, unlike the scalar methods, so the SqlCommand default
            ' applies.
            With Cm
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Qry
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            With Da
                .SelectCommand = Cm
                .Fill(Ds)
            End With

        Catch SQLExp As Data.SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_TR_BankAccountPOS_ID"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_TR_BankAccountPOS_ID"
        Finally
            Cm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' If an exception stopped Fill, the DataSet has no tables. An empty DataTable is returned
        ' instead, so callers never receive Nothing.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the lowest RemainedPrice among one account's transactions dated exactly FDate_, with
    ''' no company filter. -1 comes back both when the account has no transaction that day (MIN is
    ''' NULL and -1 is the fallback) and when the query fails.
    ''' </summary>
    Public Function Get_MIN_RemainedPrice_OneDay(ByVal BN_Account_ID_ As Long, ByVal FDate_ As String) As Decimal
        Dim RVal As Decimal = -1

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectCommand &= "SELECT MIN(A.RemainedPrice) " & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A" & vbCrLf
            SelectCommand &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SelectCommand &= "AND (A.FDate = @FDate)" & vbCrLf
            SelectCommand &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SelectCommand
                With .Parameters
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With
            End With

            RVal = GetNumericValue(Cm.ExecuteScalar, -1)

        Catch SQLExp As Data.SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_MIN_RemainedPrice_OneDay"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_MIN_RemainedPrice_OneDay"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RVal
    End Function

    ''' <summary>
    ''' Returns the RemainedPrice of the latest transaction strictly before FDate_, i.e. the balance
    ''' carried into that day. Example: an account has rows on day D-2 with RowIDs 10 and 12, plus
    ''' rows on day D. Asking for D skips D's rows and returns RowID 12's value, because ties on
    ''' FDate go to the higher RowID.
    ''' </summary>
    Public Function Get_Last_RemainedPrice_UntilOneDay(ByVal BN_Account_ID_ As Long, ByVal FDate_ As String) As Decimal
        Dim RVal As Decimal = Nothing

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Assigning into a MONEY variable makes the batch always return exactly one scalar.
            ' The variable stays NULL when no earlier transaction exists, and GetNumericValue then
            ' falls back to 0, which is also the result after a failure.
            SelectCommand &= "DECLARE @RemainedPrice AS MONEY" & vbCrLf
            SelectCommand &= "" & vbCrLf
            SelectCommand &= "SELECT  TOP(1) @RemainedPrice = A.RemainedPrice" & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A" & vbCrLf
            SelectCommand &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SelectCommand &= "AND (A.FDate < @FDate)" & vbCrLf
            SelectCommand &= "ORDER BY A.FDate DESC, A.RowID DESC" & vbCrLf
            SelectCommand &= "" & vbCrLf
            SelectCommand &= "SELECT @RemainedPrice" & vbCrLf
            SelectCommand &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SelectCommand
                With .Parameters
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With
            End With

            RVal = GetNumericValue(Cm.ExecuteScalar, Decimal.Zero)

        Catch SQLExp As Data.SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Last_RemainedPrice_UntilOneDay"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Last_RemainedPrice_UntilOneDay"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RVal
    End Function

    ''' <summary>
    ''' Returns the RowID of the account's latest transaction in the current company on or before
    ''' FDate_. The &lt;= includes that day, unlike the strict &lt; in
    ''' Get_Last_RemainedPrice_UntilOneDay. Ties on FDate go to the highest RowID, and -1 means no
    ''' such row or a failed query.
    ''' </summary>
    Public Function Get_Last_BN_AccountTransaction_ID_Until_SpeceficDate(ByVal BN_Account_ID_ As Long, ByVal FDate_ As String) As Long
        Dim RVal As Long = -1

        Dim Cn As New SqlConnection(CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim SelectCommand As String = ""
            SelectCommand &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectCommand &= "SELECT TOP(1) A.RowID " & vbCrLf
            SelectCommand &= "FROM BN_AccountTransaction A" & vbCrLf
            SelectCommand &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectCommand &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SelectCommand &= "AND (A.FDate <=  @FDate )" & vbCrLf
            SelectCommand &= "ORDER BY A.FDate DESC, A.RowID DESC" & vbCrLf
            SelectCommand &= "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SelectCommand
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@FDate", FDate_)
                End With
            End With

            ' The scalar goes through GetNumericValue with -1 as the fallback and is then
            ' converted to Long for the return type.
            RVal = Convert.ToInt64(GetNumericValue(Cm.ExecuteScalar, -1))

        Catch SQLExp As Data.SqlClient.SqlException
            Err_.ErrDesc = SQLExp.Message
            Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Last_BN_AccountTransaction_ID_Until_SpeceficDate"
        Catch Exp As System.Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_Last_BN_AccountTransaction_ID_Until_SpeceficDate"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RVal
    End Function


    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RVal As Boolean = False

        With Err_
            .ClearErr()

            RVal = True

            If RVal = False And IsShowErrMsg_ = True Then .MsgErr()

        End With

        Return RVal
    End Function

    ''' <summary>
    ''' Tests the refusal conditions in order. The first one that applies writes its message to
    ''' Err_.ErrDesc and leaves RVal False; True is returned only when none applies. Each check is a
    ''' separate database round trip.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RVal As Boolean = False

        With Err_
            ' Clearing first stops a message left by an earlier call from being shown when this
            ' row passes.
            .ClearErr()

            ' Existence is checked first so the later lookups, which return fallback values for a
            ' missing row, are never consulted for a RowID that no longer exists.
            If Select_By_RowID(RowID_).Rows.Count <= 0 Then

                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            ElseIf Get_IsTransfered(RowID_) Then

                .ErrDesc = "رکورد انتخاب شده توسط عملیات کانورت اطلاعات تولید شده است، امکان حذف وجود ندارد"

            ElseIf General.Functions.IsAccess(77011, False) = False AndAlso
                    Get_FDate(RowID_) <> General.Functions.Get_ServerFDate() Then

                ' Users without access code 77011 may delete only rows whose FDate equals the
                ' server's current FDate as a string. AndAlso skips the date lookup entirely when
                ' access is granted.
                .ErrDesc = "کاربر گرامی، شما مجوز حذف رکوردهای مربوط به روزهای دیگر را ندارید"

            ElseIf Get_BN_Fix_AccountTransactionType_ID(RowID_) = 16 Then 'Move Between Account

                ' This branch, the loan branch and the type 64 branch all refuse and direct the
                ' user to delete the originating transaction instead.
                .ErrDesc = "رکورد انتخاب شده توسط سند انتقال حساب به حساب تولید شده است، امکان حذف وجود ندارد" & vbCrLf & vbCrLf &
                            "جهت حذف باید تراکنش مبدأ را حذف نمایید"

            ElseIf Get_BN_Loan_ID(RowID_) <> -1 Then

                ' Get_BN_Loan_ID returns -1 when the row's BN_Loan_ID is NULL, so any other value
                ' marks the row as produced from the loan section.
                .ErrDesc = "رکورد انتخاب شده به صورت اتوماتیک و از قسمت وامها تولید شده است، امکان حذف وجود ندارد" & vbCrLf & vbCrLf &
                            "جهت حذف باید تراکنش مبدأ را حذف نمایید"

            ElseIf Get_BN_Fix_AccountTransactionType_ID(RowID_) = 64 Then

                .ErrDesc = "رکورد انتخاب شده توسط سند دریافت قسط-برداشت از حساب تولید شده است، امکان حذف وجود ندارد" & vbCrLf & vbCrLf &
                            "جهت حذف باید تراکنش مبدأ را حذف نمایید"
            Else


                RVal = True

            End If

            ' The message box appears only on refusal and only when the caller asks for it;
            ' otherwise the reason stays in Err_.ErrDesc for the caller to read.
            If RVal = False And IsShowErrMsg_ = True Then .MsgErr()

        End With

        Return RVal
    End Function


    ''' <summary>
    ''' Groups draft details (bank, branch, number, FDate, person name) with the TR_BankAccount id
    ''' as plain values with no validation.
    ''' </summary>
    Public Structure Draft_INFO


        Dim TR_BankAccount_ID As Long

        Dim DraftBank As String
        Dim DraftBranch As String
        Dim DraftNo As String
        Dim DraftFDate As String
        Dim DraftPersonName As String


    End Structure


    ''' <summary>
    ''' Bundles the bank account, cheque book and cheque page ids with FDate2 for a cheque payment.
    ''' </summary>
    Public Structure ChequePay_INFO


        Dim TR_BankAccount_ID As Long
        Dim TR_ChequeBook_ID As Long
        Dim TR_ChequeBookPage_ID As Long

        Dim FDate2 As String

    End Structure

    ''' <summary>
    ''' Holds the POS id together with its bank, card number and account owner name.
    ''' </summary>
    Public Structure POS_INFO

        Dim TR_BankAccountPOS_ID As Long

        Dim POS_Bank As String
        Dim POS_CardNo As String
        Dim POS_AccountOwnerName As String

    End Structure

    ''' <summary>
    ''' Mirrors the PayTo columns of BN_AccountTransaction, including PayToFDate, the column
    ''' Select_For_PayTo tests for NULL.
    ''' </summary>
    Public Structure PayTo_INFO

        Dim PayToBank As String
        Dim PayToBranch As String
        Dim PayToAccountNo As String
        Dim PayToPersonName As String
        Dim PayToFDate As String
        Dim PayToFDate2 As String

    End Structure


    ''' <summary>
    ''' Carries a fee's transaction type id with its base amount and price as Decimal values.
    ''' </summary>
    Public Structure Fee_INFO

        Dim BN_Fix_AccountTransactionType3_ID As Integer

        Dim FeeBasedOn As Decimal
        Dim FeePrice As Decimal

    End Structure


    ''' <summary>
    ''' Pairs the source transaction RowID with the destination account id.
    ''' </summary>
    Public Structure MoveBetweenAccounts

        Dim BN_AccountTransaction_ID_Source As Long
        Dim BN_Account_ID_Destination As Long

    End Structure

End Class

End Namespace
