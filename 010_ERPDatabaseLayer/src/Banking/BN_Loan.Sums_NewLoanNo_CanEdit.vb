Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Banking
Partial Public Class BN_Loan

    ''' <summary>
    ''' Select_All turns this into a settlement filter. Value 0 keeps loans whose IsSettlement is
    ''' false or NULL, 1 keeps loans where it is true, and 2 adds no settlement condition at all.
    ''' </summary>
    Public Enum IsSettlement_DropDown
        تسویه_نشده = 0
        تسویه_شده = 1
        همه_وامها = 2
    End Enum

#Region "Get"

    ''' <summary>
    ''' Sums LoanTot over the current company's loans that are not settled (IsSettlement 0 or NULL)
    ''' and whose loan request header points at BN_Account_ID_. Where_ is appended verbatim after
    ''' the last AND condition, so it must be empty or begin with AND, and it may use the aliases A,
    ''' LRD and LRH. On any exception the details go into PublicVariables.Err_ and 0 is returned,
    ''' which is the same value an account with no open loans gives.
    ''' </summary>
    Public Function Get_SUM_LoanTot_Not_IsSettlement(ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As Decimal

        Dim SUM_LoanTot As Decimal = 0
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            ' READ UNCOMMITTED lets the aggregate run without waiting on locks held by open
            ' transactions, so rows from inserts or updates not yet committed can be counted.
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT ISNULL(SUM(A.LoanTot),0) AS SUM_LoanTot " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            ' The account is reached only through request detail, then header. A loan with no
            ' matching header gets a NULL LRH.BN_Account_ID and fails the account test, so it is
            ' excluded even though the joins are LEFT.
            Sql_Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "AND (ISNULL(A.IsSettlement,0) = 0)" & vbNewLine
            Sql_Str &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            Sql_Str &= Where_ & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            ' CommandTimeout is in seconds, so 2000 lets a slow aggregate run for roughly 33
            ' minutes before it fails.
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@BN_Fix_LoanStatus_ID", ERP_Common.Enums.BN_Fix_LoanStatus.Canceled)
            End With

            ' ISNULL in the query already turns an empty set into 0; the 0 passed to
            ' GetNumericValue is the fallback value it is given.
            SUM_LoanTot = Validating.GetNumericValue(Cm.ExecuteScalar, 0)

        Catch ex As SqlException
            ' For a SqlException the provider's ErrorCode is stored next to the VB error number as
            ' "number/code". Other exceptions record Err.Number alone.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_LoanTot_Not_IsSettlement"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_LoanTot_Not_IsSettlement"
        Finally
            ' The connection is closed here whether the query succeeded or not, so each call opens
            ' and releases a connection of its own.
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return SUM_LoanTot

    End Function

    ''' <summary>
    ''' Returns MAX(PaidFDate) over the current company's loans on the given account, and settled
    ''' loans count too, unlike Get_SUM_LoanTot_Not_IsSettlement. Where_ must be empty or start with
    ''' AND and may use A, LRD and LRH. An empty string comes back when no loan matches, through
    ''' ISNULL, and also after a failure, with the details in PublicVariables.Err_.
    ''' </summary>
    Public Function Get_MAX_PaidFDate(ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As String

        Dim MAX_PaidFDate As String = ""
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT ISNULL(MAX(A.PaidFDate),'') AS MAX_PaidFDate " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            Sql_Str &= Where_ & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            MAX_PaidFDate = Validating.GetStringValue(Cm.ExecuteScalar, "")

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_MAX_PaidFDate"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_MAX_PaidFDate"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return MAX_PaidFDate

    End Function

    ''' <summary>
    ''' Totals WageTot for the current company with no other fixed condition, so Where_ carries all
    ''' further filtering and must start with AND using alias A. The query has no ISNULL, so an
    ''' empty set yields NULL, and the caller then gets the 0 fallback handed to GetNumericValue,
    ''' the same value left after a failure.
    ''' </summary>
    Public Function Get_SUM_WageTot(ByVal Where_ As String) As Decimal

        Dim SUM_WageTot As Decimal = 0
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT SUM(A.WageTot) " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= Where_ & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            SUM_WageTot = Validating.GetNumericValue(Cm.ExecuteScalar, 0)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_WageTot"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_WageTot"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return SUM_WageTot

    End Function

    ''' <summary>
    ''' Finds the account number of the loan whose Transfer_LoanNo matches, the value written by
    ''' Update_Transfer_LoanNo. It walks loan, then request detail, then request header, then
    ''' account. TOP (1) has no ORDER BY, so if several loans share a transfer number, which one
    ''' supplies the result is not fixed. An empty string is returned when nothing matches, when the
    ''' join chain has a gap, or on error.
    ''' </summary>
    Public Function Get_AccountNo_By_Transfer_LoanNo(ByVal Transfer_LoanNo_ As String) As String

        Dim AccountNo As String = ""
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT TOP (1) BA.AccountNo " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
            Sql_Str &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "AND (A.Transfer_LoanNo = @Transfer_LoanNo)" & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@Transfer_LoanNo", Transfer_LoanNo_)
            End With

            AccountNo = Validating.GetStringValue(Cm.ExecuteScalar, "")

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_AccountNo_By_Transfer_LoanNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_AccountNo_By_Transfer_LoanNo"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return AccountNo

    End Function

    ''' <summary>
    ''' COUNT(*) always returns exactly one row, so the answer is True only when at least one loan
    ''' of the current company references AC_AccountFloat_ID_. A count of 0 and any failure both
    ''' return False.
    ''' </summary>
    Public Function IsExist_AC_AccountFloat_ID(ByVal AC_AccountFloat_ID_ As Long) As Boolean

        Dim IsExist_AC_AccountFloat_ID_ As Boolean = False
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT COUNT(*) " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "AND (A.AC_AccountFloat_ID = @AC_AccountFloat_ID) " & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
            End With

            If CLng(Validating.GetNumericValue(Cm.ExecuteScalar, 0)) > 0 Then
                IsExist_AC_AccountFloat_ID_ = True
            Else
                IsExist_AC_AccountFloat_ID_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.IsExist_AC_AccountFloat_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.IsExist_AC_AccountFloat_ID"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return IsExist_AC_AccountFloat_ID_

    End Function

    ''' <summary>
    ''' Proposes the next loan number as one above the company's highest LoanNo. With loans numbered
    ''' up to 57 it returns 58; with no loans ISNULL makes it 0 + 1 = 1. Nothing is reserved, so two
    ''' calls before a loan is saved return the same number. A result of -1 means the query failed,
    ''' with the details in PublicVariables.Err_.
    ''' </summary>
    Public Function Get_NEW_LoanNo() As Long

        Dim NEW_LoanNo As Long = -1
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT ISNULL(MAX(A.LoanNo),0) + 1 " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            ' CLng turns the decimal from GetNumericValue into the Long loan number. The -1
            ' fallback passed in matches the initial value used for failures.
            NEW_LoanNo = CLng(Validating.GetNumericValue(Cm.ExecuteScalar, -1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_NEW_LoanNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_NEW_LoanNo"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return NEW_LoanNo

    End Function

    ''' <summary>
    ''' Works out how much of the amount due by TodayFDate_ is still unpaid for loan RowID_.
    ''' BN_LoanUsance finds the installment row for that date and gives its MustPaidTot.
    ''' BN_LoanPayment gives the sum of the loan's payments. Only a shortfall counts: must-pay 300
    ''' with 200 paid gives 100, while 350 paid gives 0. Any exception leaves the result at 0.
    ''' </summary>
    Public Function Get_DelayedPrice(ByVal RowID_ As Long, ByVal TodayFDate_ As String) As Decimal

        Dim DelayedPrice As Decimal = 0

        Try
            '------------------------
            Dim DueTot As Decimal = Me.Get_DueTot(RowID_)
            '-کل مبلغ اقساطی است که در تاریخ امروز باید پرداخت شود
            '------------------------
            Dim LU As New BN_LoanUsance
            ' The installment row id found for TodayFDate_ goes straight into Get_MustPaidTot, so
            ' this date lookup decides which amount is compared against the payments.
            Dim IsFindID As Long = LU.Get_RowID_By_LoanUsanceFDate(RowID_, TodayFDate_)
            Dim MustPaidTot As Decimal = LU.Get_MustPaidTot(IsFindID)
            '-هنوز مبلغی پرداخت نشده است
            If MustPaidTot = 0 Then Return DelayedPrice
            '------------------------
            Dim LP As New BN_LoanPayment
            ' PaidTot is requested with RowID_ alone; TodayFDate_ is not passed to BN_LoanPayment.
            Dim PaidTot As Decimal = LP.Get_Sum_LoanPaymentTot(RowID_)
            '===
            'تا در این تاریخ چقدر پول برای این وام پرداخت کرده است
            If MustPaidTot > PaidTot Then
                DelayedPrice = MustPaidTot - PaidTot
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_DelayedPrice"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_DelayedPrice"
        End Try

        Return DelayedPrice

    End Function

    ''' <summary>
    ''' Returns the smallest RowID among the current company's loans created from
    ''' BN_LoanRequestD_ID_, further narrowed by Where_, which must start with AND and use alias A.
    ''' MIN over no rows gives NULL. -1 is the fallback passed to GetNumericValue and is also the
    ''' value kept after a failure.
    ''' </summary>
    Public Function Get_MIN_RowID_With_BN_LoanRequestD_ID(ByVal BN_LoanRequestD_ID_ As Long, ByVal Where_ As String) As Long

        Dim MIN_RowID As Long = -1
        Dim Sql_Str As String = ""

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT MIN(A.RowID) " & vbNewLine
            Sql_Str &= "FROM BN_Loan A" & vbNewLine
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str &= "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbNewLine
            Sql_Str &= Where_ & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
            End With

            MIN_RowID = CLng(Validating.GetNumericValue(Cm.ExecuteScalar, -1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_MIN_RowID_With_BN_LoanRequestD_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_MIN_RowID_With_BN_LoanRequestD_ID"
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return MIN_RowID

    End Function

    ''' <summary>
    ''' Builds a derived table Q holding only the RowID of the company's loans, filtered by
    ''' IsActive_, and then applies Where_ to Q. Because Q exposes RowID alone, Where_ must start
    ''' with AND and can refer only to RowID. The result is a one-column table of loan ids, or an
    ''' empty DataTable when the fill never ran.
    ''' </summary>
    Public Function Select_All_For_IsSendSMS_For_BN_LoanUsance(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim IsActiveWhere As String = ""
            ' This method uses the Whatever, Yes and No members of Enums.IsActive, while
            ' Select_All uses All, Active and inActive. Any value outside the three cases leaves
            ' the filter empty, the same as Whatever.
            Select Case IsActive_
                Case Enums.IsActive.Whatever
                    IsActiveWhere = ""
                Case Enums.IsActive.Yes
                    IsActiveWhere = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActiveWhere = "and (A.IsActive=0)"
            End Select

            '----------------------------------
            Dim Sql_SubQuery As String = ""
            Sql_SubQuery &= "SELECT A.RowID " & vbNewLine
            Sql_SubQuery &= "FROM BN_Loan A " & vbNewLine
            Sql_SubQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID) " & vbNewLine
            Sql_SubQuery &= IsActiveWhere & vbNewLine

            '----------------------------------
            Dim Sql_Str As String = ""

            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str &= "SELECT * FROM " & vbNewLine
            Sql_Str &= "(" & Sql_SubQuery & ")Q" & vbNewLine
            Sql_Str &= "WHERE (1=1) " & vbNewLine
            Sql_Str &= Where_ & vbNewLine
            Sql_Str &= "" & vbNewLine

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = Sql_Str

            ' No CommandTimeout is set here, unlike the scalar queries in this class, so the
            ' SqlCommand default of 30 seconds applies.
            Cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            DA.SelectCommand = Cm
            DA.Fill(DS)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All_For_IsSendSMS_For_BN_LoanUsance"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All_For_IsSendSMS_For_BN_LoanUsance"
        Finally
            Cm.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        ' DataSet.Tables stays empty if an exception stopped the fill, so returning a fresh
        ' DataTable keeps callers from indexing a table that does not exist.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)

    End Function

#End Region

#Region "Can..."

    '---------------------------------
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Clears any earlier error in PublicVariables.Err_ and then returns True for every RowID_.
        Dim Res As Boolean = False
        PublicVariables.Err_.ClearErr()
        Res = True
        If Res = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return Res
    End Function

    '---------------------------------
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Same as CanEdit: it clears PublicVariables.Err_ and reports any RowID_ as deletable.
        Dim Res As Boolean = False
        PublicVariables.Err_.ClearErr()
        Res = True
        If Res = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return Res
    End Function

#End Region

End Class
End Namespace
