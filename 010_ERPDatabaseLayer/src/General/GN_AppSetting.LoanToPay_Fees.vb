' Reads single company-level settings for loans, SMS options, money decimal places and fees, each
' through its own public getter that fetches one column of GN_AppSetting for the row whose company
' ID equals PublicVariables.CurrentCompanyInfo_.RowID. Every getter takes the same path: build a
' SELECT under READ UNCOMMITTED, open a fresh connection from PublicVariables.CnString, run
' ExecuteScalar, convert the scalar through Validating, and close the connection in Finally.
' Failures are not rethrown but written to the shared PublicVariables.Err_, which these getters
' set and never reset. A caller that must tell a real 0, False or empty string from a failed read
' has to inspect Err_. No call order is needed between getters.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace General
Partial Public Class GN_AppSetting

#Region "Constant"

    '------------------------------------------------

    '------------joziyHa

#End Region

    '<<<<<<<<<<<<< Start 'Get_BN_MaximumDailLoanToPay->Decimal,  >>>>>>>>>
    Public Function Get_BN_MaximumDailLoanToPay() As Decimal
        ' A new connection is built per call from the shared connection string and opened inside
        ' the Try, so a failed Open lands in the Catch blocks instead of reaching the caller.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' This preset result is what the caller gets when the query throws, so 0 stands both for a
        ' configured limit of 0 and for a read that failed.
        Get_BN_MaximumDailLoanToPay = 0
        Try
            Dim Str_Sql As String = ""
            ' The leading statement runs in the same batch before the SELECT and changes the
            ' session isolation level, so the read does not wait on writers' locks on
            ' GN_AppSetting and can return a value from a transaction that is later rolled back.
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The column name comes from the class member BN_MaximumDailLoanToPay and is
            ' concatenated into the text, so it must hold a plain column identifier; only the
            ' company ID travels as a parameter.
            Str_Sql &= "SELECT " & BN_MaximumDailLoanToPay & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            ' Filters to the current company; if several rows match, ExecuteScalar yields this
            ' column from the first row returned, and with no match it yields Nothing.
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so 2000 allows about 33 minutes before the command
            ' fails with an exception that the Catch blocks record.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            ' AddWithValue infers the SQL type from RowID; if CurrentCompanyInfo_ is Nothing,
            ' reading RowID throws NullReferenceException, which the general Catch records while
            ' the preset 0 is returned.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' ExecuteScalar returns Nothing for no row and DBNull for a NULL column; the
            ' conversion is handed 0, matching the preset, so a company with no settings row reads
            ' as a maximum of 0.
            Get_BN_MaximumDailLoanToPay = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            ' SqlException is caught ahead of the general Exception clause, because the general
            ' clause would otherwise take every exception; ErrNumber here becomes one string of
            ' the form Err.Number/ErrorCode.
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            ' ErrRutine gets ClassFullName_, the same value in every getter of this file, so the
            ' trailing comment is the only place naming the failing method.
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_MaximumDailLoanToPay
        Catch Exp As Exception
            ' Visual Basic fills the Err object when a Catch takes an exception, so
            ' Err.Description and Err.Number describe the caught exception; ErrNumber here carries
            ' no ErrorCode part.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_MaximumDailLoanToPay
        Finally
            ' Runs on success and failure alike; the State check skips Close when Open itself
            ' threw, and the command reference is cleared first.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_MaximumDailLoanToPay->Decimal,  >>>>>>>>>>>>


    '<<<<<<<<<<<<< Start 'Get_BN_IsSMSFor_SMS_Duration_Withdraw->Boolean,  >>>>>>>>>
    Public Function Get_BN_IsSMSFor_SMS_Duration_Withdraw() As Boolean
        ' Same read path as the getter above, here returning a Boolean flag from
        ' BN_IsSMSFor_SMS_Duration_Withdraw.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' False is returned for a missing row, a NULL value or a failed read, so the flag counts
        ' as off whenever it cannot be read.
        Get_BN_IsSMSFor_SMS_Duration_Withdraw = False
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_IsSMSFor_SMS_Duration_Withdraw & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            ' The same company filter as every getter, so the answer follows whichever company is
            ' current at call time.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The Boolean conversion is handed False, agreeing with the preset, so both the no-row
            ' and the exception path give the same answer.
            Get_BN_IsSMSFor_SMS_Duration_Withdraw = Validating.GetBooleanValue(Cmd.ExecuteScalar, False)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsSMSFor_SMS_Duration_Withdraw
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsSMSFor_SMS_Duration_Withdraw
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_IsSMSFor_SMS_Duration_Withdraw->Boolean,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_IsSMSFor_Loan_NobatPardakht->Boolean,  >>>>>>>>>
    Public Function Get_BN_IsSMSFor_Loan_NobatPardakht() As Boolean
        ' Reads the BN_IsSMSFor_Loan_NobatPardakht flag with the same open, query, convert and
        ' close sequence.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' Defaults to False, so a company without a settings row behaves as if this flag were
        ' switched off.
        Get_BN_IsSMSFor_Loan_NobatPardakht = False
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_IsSMSFor_Loan_NobatPardakht & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Get_BN_IsSMSFor_Loan_NobatPardakht = Validating.GetBooleanValue(Cmd.ExecuteScalar, False)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsSMSFor_Loan_NobatPardakht
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsSMSFor_Loan_NobatPardakht
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_IsSMSFor_Loan_NobatPardakht->Boolean,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_Loan_NobatPardakht_SMS_Text->String,  >>>>>>>>>
    Public Function Get_BN_Loan_NobatPardakht_SMS_Text() As String
        ' Returns the stored text of BN_Loan_NobatPardakht_SMS_Text for the current company as a
        ' String.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' An empty string is the preset, so an empty configured text, a NULL column, a missing row
        ' and a failed read all look the same to the caller.
        Get_BN_Loan_NobatPardakht_SMS_Text = ""
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_Loan_NobatPardakht_SMS_Text & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The string conversion is given "" as its second argument, matching the preset, so
            ' the caller receives "" rather than Nothing when the scalar is Nothing or DBNull.
            Get_BN_Loan_NobatPardakht_SMS_Text = Validating.GetStringValue(Cmd.ExecuteScalar, "")

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Loan_NobatPardakht_SMS_Text
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Loan_NobatPardakht_SMS_Text
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_Loan_NobatPardakht_SMS_Text->String,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot->Boolean,  >>>>>>>>>
    Public Function Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot() As Boolean
        ' Reads the BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot flag; it only returns the
        ' stored setting and does not itself compare any amounts.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' False is the result whenever no value can be read, including a missing company row.
        Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot = False
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


            ' Converted with False as the fallback, consistent with the other Boolean getters in
            ' this file.
            Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot = Validating.GetBooleanValue(Cmd.ExecuteScalar, False)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot->Boolean,  >>>>>>>>>>>>


    '<<<<<<<<<<<<< Start 'Get_IsDecimalPlaceInMoney->Boolean,  >>>>>>>>>
    Public Function Get_IsDecimalPlaceInMoney() As Boolean
        ' Returns the IsDecimalPlaceInMoney flag; it reads a different column than
        ' Get_DecimalPlaceInMoney, and neither getter consults the other.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' Preset False, so an unreadable setting reads as the flag being off.
        Get_IsDecimalPlaceInMoney = False
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & IsDecimalPlaceInMoney & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Get_IsDecimalPlaceInMoney = Validating.GetBooleanValue(Cmd.ExecuteScalar, False)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_IsDecimalPlaceInMoney
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_IsDecimalPlaceInMoney
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_IsDecimalPlaceInMoney->Boolean,  >>>>>>>>>>>>


    '<<<<<<<<<<<<< Start DecimalPlaceInMoney_ - ->Integer,  >>>>>>>>>
    Public Function Get_DecimalPlaceInMoney() As Integer
        ' Reads the DecimalPlaceInMoney column and returns it as an Integer, through the same
        ' connection and query sequence as the other getters.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' 0 is returned when the row or value is missing or the read fails.
        Get_DecimalPlaceInMoney = 0
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & DecimalPlaceInMoney & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The numeric conversion's result is assigned to the Integer function result, so
            ' Visual Basic converts it on assignment; for example, a stored 2 returns 2 and a
            ' missing row returns 0.
            Get_DecimalPlaceInMoney = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_DecimalPlaceInMoney
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_DecimalPlaceInMoney
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End DecimalPlaceInMoney - ->Integer,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_Fee_OpeningAccount->Decimal,  >>>>>>>>>
    Public Function Get_BN_Fee_OpeningAccount() As Decimal
        ' Returns the BN_Fee_OpeningAccount amount as a Decimal for the current company.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        ' A fee of 0 is returned on failure or missing data, which a caller cannot tell apart from
        ' a configured zero fee without checking Err_.
        Get_BN_Fee_OpeningAccount = 0
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_Fee_OpeningAccount & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Get_BN_Fee_OpeningAccount = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_OpeningAccount
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_OpeningAccount
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_Fee_OpeningAccount->Decimal,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_Fee_ReceiptOfCheck->Decimal,  >>>>>>>>>
    Public Function Get_BN_Fee_ReceiptOfCheck() As Decimal
        ' Reads BN_Fee_ReceiptOfCheck with the same single-column, single-company query as the
        ' other fee getters.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Get_BN_Fee_ReceiptOfCheck = 0
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_Fee_ReceiptOfCheck & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' Conversion fallback 0 matches the preset, so NULL in this column yields a fee of 0.
            Get_BN_Fee_ReceiptOfCheck = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_ReceiptOfCheck
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_ReceiptOfCheck
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_Fee_ReceiptOfCheck->Decimal,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_Fee_DuplicateAccountBook->Decimal,  >>>>>>>>>
    Public Function Get_BN_Fee_DuplicateAccountBook() As Decimal
        ' Returns the BN_Fee_DuplicateAccountBook amount, using a fresh connection that is closed
        ' before returning.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Get_BN_Fee_DuplicateAccountBook = 0
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_Fee_DuplicateAccountBook & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The result is the converted scalar; a missing settings row gives 0 here as well.
            Get_BN_Fee_DuplicateAccountBook = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_DuplicateAccountBook
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_DuplicateAccountBook
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_Fee_DuplicateAccountBook->Decimal,  >>>>>>>>>>>>

    '<<<<<<<<<<<<< Start 'Get_BN_Fee_PrintBill->Decimal,  >>>>>>>>>
    Public Function Get_BN_Fee_PrintBill() As Decimal
        ' Reads BN_Fee_PrintBill, the last fee getter, following the same path as the others.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Get_BN_Fee_PrintBill = 0
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT " & BN_Fee_PrintBill & " " & vbCrLf
            Str_Sql &= "FROM GN_AppSetting A" & vbCrLf
            Str_Sql &= "WHERE (A." & GN_AppSetting.GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' A NULL, missing or unreadable value produces 0, matching the preset result of this
            ' getter.
            Get_BN_Fee_PrintBill = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExp As SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_PrintBill
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ 'Get_BN_Fee_PrintBill
        Finally
            ' The connection opened for this single query is closed here, so no getter in this
            ' file leaves one open between calls.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    '<<<<<<<<<<<<< End 'Get_BN_Fee_PrintBill->Decimal,  >>>>>>>>>>>>

End Class
End Namespace
