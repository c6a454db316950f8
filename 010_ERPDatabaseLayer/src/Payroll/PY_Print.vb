#Region "Option"
Option Explicit On
Option Strict On
#End Region

#Region "Imports"
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports ERP_Common.Common.Common
Imports ERP_DatabaseLayer.Payroll
Imports WelmeviaLibrary.WelmeviaValidation.Validating
#End Region

Namespace Payroll
    Public Class PY_Print
        ''' <summary>
        ''' Prefix joined with the method name in every catch block, so the ErrRutine recorded in
        ''' Err_ names both the class and the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_Print."

#Region "PY_PersonnelSalaryH"
        ''' <summary>
        ''' لیست رکورد های جدول حقوق پرسنل 
        ''' </summary>
        ''' <param name="RowID_">کد سیستمی رکورد که تنها همین رکورد نمایش داده شود. در صورتیکه همه رکوردها نمایش داده شوند0 ارسال شود</param>
        ''' <param name="Where_">بخش از دستور SQL که جهت حذف اطلاعات مشخص شده دستی را انتخاب نمایید</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PY_PersonnelSalaryH(ByVal RowID_ As Int64, ByVal Where_ As String) As DataTable
            ' The table, adapter, connection and command are created before the Try so that the
            ' Finally block can always dispose and close them, even when Open or Fill throws.
            Dim Table_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                'امکان ارسال این فیلدها از برنامه فراخوان وجود دارد
                Dim Select_ As String = ""
                ' The inner query applies the fixed filters: current company and the single
                ' requested RowID. Its column aliases (InsertedBy_N, InsertedBy_C) become the
                ' column names the caption block below looks up, so any column added or renamed
                ' here must be matched there.
                Select_ &= "SELECT A.RowID " & vbCrLf
                Select_ &= ",A.TimeSheetYear" & vbCrLf
                Select_ &= ",A.TimeSheetMonth" & vbCrLf
                Select_ &= ",A.SumAmountBenefits" & vbCrLf
                Select_ &= ",A.SumAmountDeductions" & vbCrLf
                Select_ &= ",A.RowDesc" & vbCrLf
                Select_ &= ",A.SumIncludeInsurance" & vbCrLf
                Select_ &= ",A.InsuranceEmployer" & vbCrLf
                Select_ &= ",A.InsuranceWorker" & vbCrLf
                Select_ &= ",A.SumIncludeTax" & vbCrLf
                Select_ &= ",A.TaxPrice" & vbCrLf
                Select_ &= ",A.SumAmountDeductionsIncludeTaxAndInsurance" & vbCrLf
                Select_ &= ",A.NetPay" & vbCrLf
                Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Select_ &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Select_ &= "FROM PY_PersonnelSalaryH A" & vbCrLf
                Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select_ &= "AND (A.RowID = @RowID)" & vbCrLf
                Select_ &= "" & vbCrLf

                Dim Sql_ As String = ""
                ' READ UNCOMMITTED lets this read go ahead without waiting on locks held by open
                ' payroll transactions, at the cost of possibly seeing rows that are later rolled
                ' back.
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Wrapping the inner query as derived table Q lets the caller's Where_ refer to
                ' the aliased output columns, such as InsertedBy_N, rather than to the base table
                ' columns.
                Sql_ &= "SELECT * FROM " & vbCrLf
                Sql_ &= "(" & Select_ & ")Q" & vbCrLf
                ' WHERE (1=1) is always true, so Where_ can be empty or begin with AND. For
                ' example, Where_ = "AND TimeSheetYear = 1400" simply narrows Q, and an empty
                ' Where_ leaves Q unfiltered.
                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf
                Sql_ &= "" & vbCrLf

                Cn_.Open()
                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Sql_
                With Cm_
                    ' The company comes from the shared CurrentCompanyInfo_, not from a parameter,
                    ' so the result is always limited to the company currently selected in the
                    ' application.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Table_)
            Catch ex As SqlException
                ' Errors are recorded in the shared Err_ and not rethrown. The caller gets a table
                ' back either way and must inspect Err_ to tell a failure from an empty result.
                ' ErrNumber joins the VB error number and the SQL error code with a slash.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelSalaryH"
                End With
            Catch ex As Exception
                ' Errors other than SqlException keep only the VB error number and description.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelSalaryH"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                ' The connection is closed only if it reached the Open state. When Open itself
                ' failed, there is nothing to close.
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
            ' When the query failed before Fill created any columns, the table is returned bare.
            ' Columns.Item would return Nothing for the missing names, and setting Caption on it
            ' would throw outside the Try.
            If Table_.Columns.Count = 0 Then Return Table_

            ' The captions are display labels for grids and reports. Each lookup is by name and
            ' depends on the exact column list built in Select_.
            With Table_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("TimeSheetYear").Caption = "سال"
                .Item("TimeSheetMonth").Caption = "ماه"
                .Item("SumAmountBenefits").Caption = "جمع حقوق و مزایا"
                .Item("SumAmountDeductions").Caption = "جمع کسورات"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("SumIncludeInsurance").Caption = "جمع مبلغ مشمول حق بیمه"
                .Item("InsuranceEmployer").Caption = "بیمه سهم کارفرما"
                .Item("InsuranceWorker").Caption = "بیمه سهم کارگر"
                .Item("SumIncludeTax").Caption = "جمع مبلغ مشمول مالیات"
                .Item("TaxPrice").Caption = "مبلغ مالیات"
                .Item("SumAmountDeductionsIncludeTaxAndInsurance").Caption = "جمع کسورات با احتساب مالیات و بیمه سهم کارگر"
                .Item("NetPay").Caption = "مبلغ خالص پرداختی حقوق"
                .Item("InsertedBy_N").Caption = "نام کاربر ثبت کننده"
                .Item("InsertedBy_C").Caption = "کد کاربر ثبت کننده"
            End With

            ' MonthName is computed on the client after the fill, one value per row, from the
            ' numeric TimeSheetMonth.
            Table_.Columns.Add("MonthName", System.Type.GetType("System.String"))
            Table_.Columns("MonthName").Caption = "نام ماه"

            For i As Integer = 0 To Table_.Rows.Count - 1
                Dim MonthName_ As String = ""
                ' A null TimeSheetMonth becomes -1 through GetNumericValue's default before it is
                ' passed to Get_MonthName_Persian.
                MonthName_ = Get_MonthName_Persian(CInt(GetNumericValue(Table_.Rows(i)("TimeSheetMonth"), -1)))
                Table_.Rows(i)("MonthName") = MonthName_
            Next

            ' AcceptChanges marks the rows as Unchanged, so the MonthName values written above are
            ' not treated as pending edits if the table is later handed to an adapter.
            Table_.AcceptChanges()
            Return Table_
        End Function
#End Region

#Region "PY_PersonnelSalaryD"
        ''' <summary>
        ''' لیست رکورد های جدول حقوق پرسنل 
        ''' </summary>
        ''' <param name="PY_PersonnelSalaryH_ID_">کد سیستمی تراکنش اصلی مربوط به این </param>
        ''' <param name="Where_">بخش از دستور SQL که جهت حذف اطلاعات مشخص شده دستی را انتخاب نمایید</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PY_PersonnelSalaryD(ByVal PY_PersonnelSalaryH_ID_ As Int64, ByVal Where_ As String) As DataTable
            ' This uses the same disposal, error and caption pattern as PY_PersonnelSalaryH, but
            ' returns every detail line of one salary header instead of a single header row.
            Dim Table_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                'امکان ارسال این فیلدها از برنامه فراخوان وجود دارد
                Dim Select_ As String = ""
                ' The inner query joins each detail line to its benefit/deduction type, exposing
                ' the type's code and name under aliased names plus its insurance and tax flags.
                ' Lines whose type is missing keep nulls there because of the LEFT JOIN.
                Select_ &= "SELECT A.RowID " & vbCrLf
                Select_ &= ",A.Amount" & vbCrLf
                Select_ &= ",A.RowDesc" & vbCrLf
                Select_ &= ",BADT.RowCode AS PY_BenefitsAndDeductionsType_ID_C" & vbCrLf
                Select_ &= ",BADT.RowName AS PY_BenefitsAndDeductionsType_ID_N" & vbCrLf
                Select_ &= ",BADT.IsIncludeInsurance" & vbCrLf
                Select_ &= ",BADT.IsIncludeTax" & vbCrLf
                Select_ &= "FROM PY_PersonnelSalaryD A" & vbCrLf
                Select_ &= "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON A.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbCrLf
                Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select_ &= "AND (A.PY_PersonnelSalaryH_ID = @PY_PersonnelSalaryH_ID)" & vbCrLf
                Select_ &= "" & vbCrLf

                Dim Sql_ As String = ""
                ' The isolation level, the derived table Q and WHERE (1=1) serve the same purpose
                ' as in PY_PersonnelSalaryH: non-blocking reads, and a Where_ that may be empty or
                ' start with AND.
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                Sql_ &= "(" & Select_ & ")Q" & vbCrLf
                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf
                Sql_ &= "" & vbCrLf

                Cn_.Open()
                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Sql_
                With Cm_
                    ' The company filter again comes from CurrentCompanyInfo_. The header ID
                    ' narrows the result to the lines of one salary record.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@PY_PersonnelSalaryH_ID", PY_PersonnelSalaryH_ID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Table_)
            Catch ex As SqlException
                ' As in the other queries, failures go into Err_ and an empty or partial table is
                ' still returned.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelSalaryD"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelSalaryD"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
            ' The captions below are skipped when the fill produced no columns, which avoids a
            ' null reference on Columns.Item.
            If Table_.Columns.Count = 0 Then Return Table_

            With Table_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("Amount").Caption = "مبلغ"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("PY_BenefitsAndDeductionsType_ID_C").Caption = "کد مزایا و کسور"
                .Item("PY_BenefitsAndDeductionsType_ID_N").Caption = "نام مزایا و کسور"
                .Item("IsIncludeInsurance").Caption = "مشمول بیمه"
                .Item("IsIncludeTax").Caption = "مشمول مالیات"
            End With
            Return Table_
        End Function
        ''' <summary>
        ''' لیست رکوردهای حقوق و مزایا و کسور به صورت دو ستونی
        ''' </summary>
        ''' <param name="PY_PersonnelSalaryH_ID_">کد سیستمی تراکنش اصلی مربوطه</param>
        ''' <param name="Where_">شرط انتخاب</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PY_PersonnelSalaryD_2(ByVal PY_PersonnelSalaryH_ID_ As Int64, ByVal Where_ As String) As DataTable
            ' Builds a side-by-side layout: benefits fill the Benefit_* columns and deductions
            ' fill the Deduction_* columns of the same rows, so row i pairs the i-th benefit with
            ' the i-th deduction.
            Dim Table_2 As New DataTable
            Dim Table_D1 As DataTable
            Dim Table_D2 As DataTable
            Dim Count_ As Integer

            Try
                'ایجاد کولامن های جدول
                With Table_2.Columns
                    'ستون های مربوط به مزایا
                    .Add("Benefit_RowID", System.Type.GetType("System.Int64"))
                    .Add("Benefit_Amount", System.Type.GetType("System.Decimal"))
                    .Add("Benefit_RowDesc", System.Type.GetType("System.String"))
                    .Add("Benefit_RowCode", System.Type.GetType("System.String"))
                    .Add("Benefit_RowName", System.Type.GetType("System.String"))
                    .Add("Benefit_IsIncludeInsurance", System.Type.GetType("System.Boolean"))
                    .Add("Benefit_IsIncludeTax", System.Type.GetType("System.Boolean"))

                    .Item("Benefit_RowID").Caption = "کد سیستمی حقوق و مزایا"
                    .Item("Benefit_Amount").Caption = "مبلغ حقوق و مزایا"
                    .Item("Benefit_RowDesc").Caption = "توضیحات حقوق و مزایا"
                    .Item("Benefit_RowCode").Caption = "کد حقوق و مزایا"
                    .Item("Benefit_RowName").Caption = "نام حقوق و مزایا"
                    .Item("Benefit_IsIncludeInsurance").Caption = "مشمول بیمه حقوق و مزایا"
                    .Item("Benefit_IsIncludeTax").Caption = "مشمول مالیات حقوق و مزایا"
                    'ستون های مربوط به کسور
                    .Add("Deduction_RowID", System.Type.GetType("System.Int64"))
                    .Add("Deduction_Amount", System.Type.GetType("System.Decimal"))
                    .Add("Deduction_RowDesc", System.Type.GetType("System.String"))
                    .Add("Deduction_RowCode", System.Type.GetType("System.String"))
                    .Add("Deduction_RowName", System.Type.GetType("System.String"))
                    .Add("Deduction_IsIncludeInsurance", System.Type.GetType("System.Boolean"))
                    .Add("Deduction_IsIncludeTax", System.Type.GetType("System.Boolean"))

                    .Item("Deduction_RowID").Caption = "کد سیستمی کسور"
                    .Item("Deduction_Amount").Caption = "مبلغ کسور"
                    .Item("Deduction_RowDesc").Caption = "توضیحات کسور"
                    .Item("Deduction_RowCode").Caption = "کد کسور"
                    .Item("Deduction_RowName").Caption = "نام کسور"
                    .Item("Deduction_IsIncludeInsurance").Caption = "مشمول بیمه کسور"
                    .Item("Deduction_IsIncludeTax").Caption = "مشمول مالیات کسور"
                End With
                'محاسبات مالیات و بیمه
                Dim PY_PersonnelSalaryH_ As New PY_PersonnelSalaryH
                'خواندن جزییات حقوق و مزایا
                Dim PY_PersonnelSalaryD_ As New PY_PersonnelSalaryD
                ' The detail lines are read twice through Select_For_Print_01 on the
                ' PY_PersonnelSalaryD class, once for benefits and once for deductions, with
                ' IsActive.All. The column names read below (RowID, Amount, RowDesc, the _C/_N
                ' aliases and the two flags) must exist in the table it returns.
                Table_D1 = PY_PersonnelSalaryD_.Select_For_Print_01(IsActive.All, PY_PersonnelSalaryH_ID_, PY_Fix_BenefitOrDeduction.Benefit, "")
                Table_D2 = PY_PersonnelSalaryD_.Select_For_Print_01(IsActive.All, PY_PersonnelSalaryH_ID_, PY_Fix_BenefitOrDeduction.Deduction, "")
                '1398/10/02 - جهت مدیریت نمایش رکورد های اضافی کد زیر جایگذاشته شده است
                Count_ = Table_D1.Rows.Count
                ' Enough rows are reserved for the longer side. The deduction side needs two extra
                ' rows for the tax and worker-insurance lines appended after it. With 5 benefits
                ' and 2 deductions, Count_ = max(5, 2+2) = 5. With 3 benefits and 4 deductions,
                ' Count_ = max(3, 6) = 6.
                If ((Table_D2.Rows.Count + 2) > Count_) Then
                    Count_ = Table_D2.Rows.Count + 2
                End If
                ' All rows are added up front so that the benefit and deduction loops can write by
                ' index into existing rows.
                For i As Integer = 1 To Count_
                    Dim Row_ As DataRow = Table_2.NewRow
                    Table_2.Rows.Add(Row_)
                Next

                'Benefit
                For i As Integer = 0 To Table_D1.Rows.Count - 1
                    ' RowID defaults to -1 and Amount to 0 when the source value is null, so a
                    ' benefit row never carries DBNull in those two columns.
                    Table_2.Rows(i)("Benefit_RowID") = GetNumericValue(Table_D1.Rows(i)("RowID"), -1)
                    Table_2.Rows(i)("Benefit_Amount") = GetNumericValue(Table_D1.Rows(i)("Amount"), 0)
                    Table_2.Rows(i)("Benefit_RowDesc") = GetStringValue(Table_D1.Rows(i)("RowDesc"), "")
                    Table_2.Rows(i)("Benefit_RowCode") = GetStringValue(Table_D1.Rows(i)("PY_BenefitsAndDeductionsType_ID_C"), "")
                    Table_2.Rows(i)("Benefit_RowName") = GetStringValue(Table_D1.Rows(i)("PY_BenefitsAndDeductionsType_ID_N"), "")
                    Table_2.Rows(i)("Benefit_IsIncludeInsurance") = GetBooleanValue(Table_D1.Rows(i)("IsIncludeInsurance"), False)
                    Table_2.Rows(i)("Benefit_IsIncludeTax") = GetBooleanValue(Table_D1.Rows(i)("IsIncludeTax"), False)
                Next
                'Deduction
                Count_ = -1
                ' Count_ was reset to -1 and is set to the last deduction index written. With no
                ' deductions it stays -1, and the tax line then lands in row 0.
                For i As Integer = 0 To Table_D2.Rows.Count - 1
                    ' Deductions start at row 0, beside the benefits. Rows past the end of either
                    ' list keep DBNull on that side.
                    Table_2.Rows(i)("Deduction_RowID") = GetNumericValue(Table_D2.Rows(i)("RowID"), -1)
                    Table_2.Rows(i)("Deduction_Amount") = GetNumericValue(Table_D2.Rows(i)("Amount"), 0)
                    Table_2.Rows(i)("Deduction_RowDesc") = GetStringValue(Table_D2.Rows(i)("RowDesc"), "")
                    Table_2.Rows(i)("Deduction_RowCode") = GetStringValue(Table_D2.Rows(i)("PY_BenefitsAndDeductionsType_ID_C"), "")
                    Table_2.Rows(i)("Deduction_RowName") = GetStringValue(Table_D2.Rows(i)("PY_BenefitsAndDeductionsType_ID_N"), "")
                    Table_2.Rows(i)("Deduction_IsIncludeInsurance") = GetBooleanValue(Table_D2.Rows(i)("IsIncludeInsurance"), False)
                    Table_2.Rows(i)("Deduction_IsIncludeTax") = GetBooleanValue(Table_D2.Rows(i)("IsIncludeTax"), False)
                    Count_ = i
                Next
                'TaxPrice
                Count_ += 1
                ' The tax line goes in the row right after the last deduction. Its amount comes
                ' from Get_TaxPrice on the header. Deduction_RowID is left DBNull, which separates
                ' this computed line from stored deduction lines.
                Table_2.Rows(Count_)("Deduction_Amount") = PY_PersonnelSalaryH_.Get_TaxPrice(PY_PersonnelSalaryH_ID_)
                ' The description and name hold fixed display text, and both flags are False
                ' because the tax line is not itself subject to insurance or tax.
                Table_2.Rows(Count_)("Deduction_RowDesc") = "مالیات"
                Table_2.Rows(Count_)("Deduction_RowCode") = ""
                Table_2.Rows(Count_)("Deduction_RowName") = "مالیات"
                Table_2.Rows(Count_)("Deduction_IsIncludeInsurance") = False
                Table_2.Rows(Count_)("Deduction_IsIncludeTax") = False
                'PY_InsuranceWorker
                Count_ += 1
                ' The worker's insurance share follows in the next row, also computed from the
                ' header. The row count reserved earlier guarantees that both index Count_ and
                ' Count_+1 exist. With 2 deductions, tax goes to row 2 and insurance to row 3.
                Table_2.Rows(Count_)("Deduction_Amount") = PY_PersonnelSalaryH_.Get_InsuranceWorker(PY_PersonnelSalaryH_ID_)
                Table_2.Rows(Count_)("Deduction_RowDesc") = "بیمه سهم کارگر"
                Table_2.Rows(Count_)("Deduction_RowCode") = ""
                Table_2.Rows(Count_)("Deduction_RowName") = "بیمه"
                Table_2.Rows(Count_)("Deduction_IsIncludeInsurance") = False
                Table_2.Rows(Count_)("Deduction_IsIncludeTax") = False

                ' AcceptChanges marks the rows as Unchanged, since this table is built only for
                ' display and printing.
                Table_2.AcceptChanges()
            Catch ex As Exception
                ' Any failure, for example a missing column in the detail tables, is recorded in
                ' Err_. The table is still returned with its columns and whatever rows were filled
                ' up to that point.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelSalaryD_2"
                End With
            End Try
            ' Table_2 is returned on both paths. Its columns always exist because they are added
            ' at the start of the Try, before any data access.
            Return Table_2
        End Function
#End Region

#Region "PY_PersonnelTimeSheet"
        ''' <summary>
        ''' لیست رکورد های جدول کارکرد پرسنل 
        ''' </summary>
        ''' <param name="Where_">بخش از دستور SQL که جهت حذف اطلاعات مشخص شده دستی را انتخاب نمایید</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PY_PersonnelTimeSheet(ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer, ByVal Where_ As String) As DataTable
            ' This returns the time-sheet lines of one person-type record for one year and month,
            ' following the same query, cleanup and caption pattern as the salary queries.
            Dim Table_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                'امکان ارسال این فیلدها از برنامه فراخوان وجود دارد
                Dim Select_ As String = ""
                ' The inner query exposes the day, hour and minute counts separately, with the
                ' time-sheet type name under an alias. A missing type leaves that name null
                ' because of the LEFT JOIN.
                Select_ &= "SELECT A.RowID " & vbCrLf
                Select_ &= ",A.DaysCount" & vbCrLf
                Select_ &= ",A.HoursCount" & vbCrLf
                Select_ &= ",A.MinutesCount" & vbCrLf
                Select_ &= ",A.RowDesc" & vbCrLf
                Select_ &= ",TST.RowName AS PY_TimeSheetType_ID_N" & vbCrLf
                Select_ &= "FROM PY_PersonnelTimeSheet A" & vbCrLf
                Select_ &= "LEFT JOIN PY_TimeSheetType TST ON A.PY_TimeSheetType_ID = TST.RowID" & vbCrLf
                ' All four filters are fixed and parameterised. Only rows whose year and month
                ' both match exactly are returned, and the caller's Where_ can only narrow this
                ' set further.
                Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                Select_ &= "AND (A.TimeSheetYear = @TimeSheetYear)" & vbCrLf
                Select_ &= "AND (A.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf
                Select_ &= "" & vbCrLf

                Dim Sql_ As String = ""
                ' The same read-uncommitted, derived-table and WHERE (1=1) arrangement lets the
                ' caller append conditions on the aliased columns.
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                Sql_ &= "(" & Select_ & ")Q" & vbCrLf
                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf
                Sql_ &= "" & vbCrLf

                Cn_.Open()
                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Sql_
                With Cm_
                    ' Year and month are passed as integers straight from the arguments. No range
                    ' check is made here, so an out-of-range month just yields an empty table.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                    .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Table_)
            Catch ex As SqlException
                ' SQL errors are stored in Err_ with both error numbers. The caller receives an
                ' empty table and must check Err_ to notice the failure.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelTimeSheet"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "PY_PersonnelTimeSheet"
                End With
            Finally
                ' The command and adapter are disposed, and the connection is closed only if Open
                ' had succeeded, whatever the outcome.
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
            ' A failed query leaves the table without columns, so the caption lookups below are
            ' skipped to avoid a null reference.
            If Table_.Columns.Count = 0 Then Return Table_

            ' The captions are matched by name to the aliases in Select_. Adding or renaming a
            ' selected column requires the same change here.
            With Table_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("PY_TimeSheetType_ID_N").Caption = "نوع کارکرد"
                .Item("DaysCount").Caption = "تعداد روز"
                .Item("HoursCount").Caption = "تعداد ساعات"
                .Item("MinutesCount").Caption = "تعداد دقایق"
                .Item("RowDesc").Caption = "توضیحات"
            End With
            Return Table_
        End Function
#End Region

    End Class
End Namespace
