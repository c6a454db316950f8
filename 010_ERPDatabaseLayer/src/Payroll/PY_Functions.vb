' Computes monthly payroll totals for the current company. The totals are sums of work days, daily
' totals and amounts over salary detail rows, filtered by flags on their benefit-and-deduction
' type; sums of the two insurance columns on salary header rows; and a count of those header rows.
' Every function follows the same sequence: build a READ UNCOMMITTED query, open its own
' connection from CnString, bind CurrentCompanyInfo_.RowID with the year and month, run
' ExecuteScalar, and pass the scalar through GetNumericValue with 0 as the fallback. No exception
' escapes these functions. Failures are written into the shared Err_ object, and the function
' returns 0, so a caller must inspect Err_ to tell a failed query from a month with no data.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common

Namespace Payroll
Public Class PY_Functions
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error carries the class path followed by the
    ''' function name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_Functions."
#Region "Select"
    ''' <summary>
    ''' Returns the total WorkDays of basic-pay detail lines for one timesheet year and month. It
    ''' returns 0 when nothing matches or when the query fails.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_WorkDays(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Integer
        Dim ReturnVal_ As Integer = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks held by concurrent
            ' payroll writes. The total can therefore include rows from transactions that have not
            ' committed yet.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The inner ISNULL counts a NULL WorkDays as 0. The outer ISNULL turns the NULL that
            ' SUM yields over zero rows into 0. For example, rows with 22, NULL and 20 give 42,
            ' and no matching rows give 0.
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.WorkDays,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            ' These are LEFT JOINs, but the WHERE conditions on PSH and BADT drop any detail row
            ' without a matching header. The basic-pay test also drops rows without a matching
            ' type.
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            ' The company filter is applied to the detail row's own GN_Company_ID, not to the
            ' header's.
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            ' A missing or NULL IsBasicPay is treated as 'False', so only lines explicitly marked
            ' as basic pay are summed.
            SQL &= "AND (ISNULL(BADT.IsBasicPay,'False') = 'True')" & vbCrLf
            SQL &= "" & vbCrLf

            ' The connection is opened inside the Try. A failure to open is recorded in Err_ like
            ' any query error, and the Finally block then finds it not open.
            Connection_.Open()
            Command_.Connection = Connection_
            ' CommandTimeout is in seconds, so this aggregate may run for up to 2000 seconds
            ' before ADO.NET aborts it.
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                ' AddWithValue infers each parameter's SQL type from the .NET value. Year and
                ' month are bound as int, and the company comes from the shared
                ' CurrentCompanyInfo_.
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' Convert.ToInt32 narrows the numeric result to the Integer return type. If that
            ' conversion throws, the general Catch records it and ReturnVal_ keeps its initial 0.
            ReturnVal_ = Convert.ToInt32(GetNumericValue(Command_.ExecuteScalar, 0))
        Catch ex As SqlException
            ' A database error keeps the provider message. The number recorded is the VB
            ' Err.Number and the SqlException ErrorCode joined by a slash.
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_WorkDays"
        Catch ex As Exception
            ' Any other exception is recorded from the VB Err object, which is populated when the
            ' exception is caught.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_WorkDays"
        Finally
            ' The command reference is dropped, and the connection is closed only if Open
            ' succeeded. Each call therefore leaves no connection held open, whether it succeeded
            ' or failed.
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        ' This is either the query result or 0 when any step above failed.
        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Same filter as the WorkDays total, but it sums DailyTot of basic-pay lines. The Decimal
    ''' result is returned without integer narrowing.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_DailyTot(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Both ISNULLs play the same role as in the WorkDays sum: NULL values count as 0, and
            ' an empty month yields 0 instead of NULL.
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.DailyTot,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            SQL &= "AND (ISNULL(BADT.IsBasicPay,'False') = 'True')" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' GetNumericValue's result is assigned straight to the Decimal ReturnVal_. On failure
            ' the initial 0 stays.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_DailyTot"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_DailyTot"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Sums Amount of basic-pay detail lines for the month. Together with the other Amount
    ''' functions below, it differs only in the WHERE clause.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_Amount(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.Amount,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            ' Basic pay is the only type filter here. Unlike the three Amount functions that
            ' follow, this one does not test IsIncludeInsurance or PY_Fix_BenefitOrDeduction_ID.
            SQL &= "AND (ISNULL(BADT.IsBasicPay,'False') = 'True')" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Sums Amount of detail lines whose type is not basic pay, is flagged IsIncludeInsurance, and
    ''' has PY_Fix_BenefitOrDeduction_ID equal to 1.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_Amount_Deduction_Except_BasicPay(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.Amount,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            ' A missing type passes this test, because its IsBasicPay is treated as 'False'. The
            ' following conditions still drop it, since NULL = 1 is not true.
            SQL &= "AND (ISNULL(BADT.IsBasicPay,'False') = 'False')" & vbCrLf
            SQL &= "AND (ISNULL(BADT.IsIncludeInsurance,'False') = 'True')" & vbCrLf
            ' Keeps only types whose PY_Fix_BenefitOrDeduction_ID is 1. This same condition is
            ' shared by the next two functions, so the three results can be compared.
            SQL &= "AND (BADT.PY_Fix_BenefitOrDeduction_ID = 1)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' Returns 0 for a month where no line satisfies all three type conditions.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Same as the previous function but without the basic-pay exclusion. Consider a month with a
    ''' basic-pay line of 1000 and a non-basic-pay line of 200, both of type id 1 and flagged for
    ''' insurance. The previous function returns 200, and this one returns 1200.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_Amount_Deduction_Include_BasicPay(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.Amount,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            ' Only the insurance flag and the type id restrict the lines; IsBasicPay is not
            ' consulted at all.
            SQL &= "AND (ISNULL(BADT.IsIncludeInsurance,'False') = 'True')" & vbCrLf
            SQL &= "AND (BADT.PY_Fix_BenefitOrDeduction_ID = 1)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' For the same month and company, this result is never smaller than the previous
            ' function's, because its filter is a relaxation of that one.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Drops the insurance-flag condition as well, so every line whose type id is 1 counts.
    ''' Extending the earlier example with an unflagged 50 line of type id 1 gives 1250 here, while
    ''' the two previous functions stay at 200 and 1200.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryD_SUM_Amount_Deduction(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSD.Amount,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryD PSD" & vbCrLf
            SQL &= "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbCrLf
            SQL &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
            SQL &= "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            ' This is the only type condition in this query. Lines whose type row is missing or
            ' has another id are excluded.
            SQL &= "AND (BADT.PY_Fix_BenefitOrDeduction_ID = 1)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' Returns 0 when no line in the month has a type with id 1.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryD_SUM_Amount"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function

    ''' <summary>
    ''' Sums InsuranceWorker straight from the salary header rows for the month. No detail rows or
    ''' types are joined, so every header of the company for that year and month contributes.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryH_SUM_InsuranceWorker(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' A NULL InsuranceWorker counts as 0, and a month without headers yields 0.
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSH.InsuranceWorker,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryH PSH" & vbCrLf
            ' The company filter here is on the header's GN_Company_ID, because no detail table is
            ' involved.
            SQL &= "WHERE (PSH.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' The scalar is converted with 0 as the fallback. The query or connection failing also
            ' leaves 0, with details in Err_.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_SUM_InsuranceWorker"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_SUM_InsuranceWorker"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Same header-only sum as the previous function, applied to the InsuranceEmployer column.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryH_SUM_InsuranceEmployer(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' NULL InsuranceEmployer values count as 0, and no matching headers yield 0.
            SQL &= "SELECT ISNULL(SUM(ISNULL(PSH.InsuranceEmployer,0)),0)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryH PSH" & vbCrLf
            SQL &= "WHERE (PSH.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' The result and failure handling match the InsuranceWorker total.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_SUM_InsuranceEmployer"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_SUM_InsuranceEmployer"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return ReturnVal_
    End Function
    ''' <summary>
    ''' Counts salary header rows for the company, year and month, returning the count as a Decimal.
    ''' </summary>
    Public Overloads Function Get_PersonnelSalaryH_Count(ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Decimal
        Dim ReturnVal_ As Decimal = 0
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' COUNT(*) never yields NULL, so no ISNULL wrapper is needed. An empty month returns
            ' 0, and a month with 12 headers returns 12.
            SQL &= "SELECT COUNT(*)" & vbCrLf
            SQL &= "FROM PY_PersonnelSalaryH PSH" & vbCrLf
            SQL &= "WHERE (PSH.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbCrLf
            SQL &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
            SQL &= "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL
            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            ' GetNumericValue converts the integer count for assignment to the Decimal result.
            ReturnVal_ = GetNumericValue(Command_.ExecuteScalar, 0)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_Count"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PersonnelSalaryH_Count"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        ' A return of 0 means either that no headers exist or that the query failed. Err_
        ' distinguishes the two cases.
        Return ReturnVal_
    End Function
#End Region
End Class
End Namespace
