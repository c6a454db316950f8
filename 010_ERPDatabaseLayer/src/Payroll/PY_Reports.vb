Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Payroll

    ''' <summary>
    ''' Each report method here builds an inner SELECT filtered by company and optional ranges,
    ''' wraps it in an outer query that adds the caller's condition and sorting, runs it on its own
    ''' connection, and returns the filled DataTable. No instance state is kept between calls; the
    ''' connection string and the current company come from PublicVariables.
    ''' </summary>
    Public Class PY_Reports

        Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_Reports."

#Region "PY_PersonnelSalaryD_1"
        ''' <summary>
        ''' Returns one row per salary detail line (work days, daily total, amount) with the person,
        ''' period and benefit/deduction type it belongs to. Pass -1 for either ID to skip that
        ''' filter; the year and month flags switch their ranges on or off independently of each
        ''' other.
        ''' </summary>
        Public Function PY_PersonnelSalaryD_1( _
                                            ByVal IsFilter_TimeSheetYear_ As Boolean, ByVal TimeSheetYear_1_ As Integer, ByVal TimeSheetYear_2_ As Integer, _
                                            ByVal IsFilter_TimeSheetMonth_ As Boolean, ByVal TimeSheetMonth_1_ As Integer, ByVal TimeSheetMonth_2_ As Integer, _
                                            ByVal PY_BenefitsAndDeductionsType_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal Where_ As String _
                                                        ) As DataTable

            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            ' A new connection is made for each call and is closed in Finally, so nothing is held
            ' open between reports.
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlCommand

            Try
                '------------------------------------------------------------------------------------------
                Dim Qry_ As String = ""
                ' PSD.RowID is the detail line's own ID, so each result row is a detail line, not
                ' a salary header.
                Qry_ += "SELECT PSD.RowID" & vbNewLine
                ' The _C column takes the code from the person-type link row while _N takes the
                ' name from the person row, so both describe the same person through two tables.
                Qry_ += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbNewLine
                Qry_ += ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbNewLine
                Qry_ += ",PSH.TimeSheetYear" & vbNewLine
                Qry_ += ",PSH.TimeSheetMonth" & vbNewLine
                Qry_ += ",BADT.RowName AS PY_BenefitsAndDeductionsType_ID_N" & vbNewLine
                Qry_ += ",PSD.WorkDays" & vbNewLine
                Qry_ += ",PSD.DailyTot" & vbNewLine
                Qry_ += ",PSD.Amount" & vbNewLine
                Qry_ += "FROM PY_PersonnelSalaryD PSD" & vbNewLine
                ' LEFT JOINs keep a detail line even if its header, person or type row is missing;
                ' those columns come back NULL. When the year or month filter is on, such lines
                ' drop out, because a comparison on a NULL PSH column is never true.
                Qry_ += "LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                Qry_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON PSH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                Qry_ += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                Qry_ += "LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbNewLine

                ' The company condition is on the detail table's own company column; the header's
                ' company is not checked here.
                Qry_ += "WHERE (PSD.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                '------------------------------------------------------------------------------------------
                If IsFilter_TimeSheetYear_ = True Then
                    ' BETWEEN includes both ends, so 1400 to 1400 selects a single year. If the
                    ' first bound is larger than the second, no row matches.
                    Qry_ += "AND (PSH.TimeSheetYear BETWEEN @TimeSheetYear_1 AND @TimeSheetYear_2)" & vbNewLine
                End If
                If IsFilter_TimeSheetMonth_ = True Then
                    ' The month range is applied within every selected year, not as one span
                    ' across years: years 1400 to 1401 with months 3 to 5 return months 3, 4 and 5
                    ' of each year, not everything from month 3 of 1400 through month 5 of 1401.
                    Qry_ += "AND (PSH.TimeSheetMonth BETWEEN @TimeSheetMonth_1 AND @TimeSheetMonth_2)" & vbNewLine
                End If
                ' -1 means all types; any other value, including 0, adds the equality condition.
                If PY_BenefitsAndDeductionsType_ID_ <> -1 Then
                    Qry_ += "AND (PSD.PY_BenefitsAndDeductionsType_ID = @PY_BenefitsAndDeductionsType_ID)" & vbNewLine
                End If
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Qry_ += "AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                End If
                Qry_ += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Dim SqlStr As String = ""
                ' READ UNCOMMITTED lets the report read without waiting on locks held by other
                ' transactions, so rows those transactions have not yet committed can appear in
                ' the result.
                SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr += "SELECT * FROM " & vbNewLine
                ' Wrapping the query as the derived table Q lets Where_ and ORDER BY use the
                ' output aliases, such as GN_Person_GN_Fix_PersonType_ID_N, instead of
                ' table-qualified columns.
                SqlStr += "(" & Qry_ & ")Q" & vbNewLine
                ' WHERE (1=1) lets Where_ be empty or start with AND. Where_ is inserted as SQL
                ' text, so it must be valid T-SQL over Q's column names; an empty string adds no
                ' condition.
                SqlStr += "WHERE (1=1) " & vbNewLine
                SqlStr += Where_ & vbNewLine
                ' Sorting is by period only; rows within the same month come in whatever order the
                ' server returns them.
                SqlStr += "ORDER BY TimeSheetYear ASC, TimeSheetMonth ASC" & vbNewLine
                SqlStr += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    ' The timeout is in seconds, so 2000 allows about 33 minutes before the
                    ' command is cancelled.
                    .CommandTimeout = 2000
                    .CommandText = SqlStr
                    ' Every parameter is added even when its condition was not appended above; SQL
                    ' Server ignores parameters the command text does not use, so the values
                    ' passed for disabled filters have no effect.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TimeSheetYear_1", TimeSheetYear_1_)
                    .Parameters.AddWithValue("@TimeSheetYear_2", TimeSheetYear_2_)
                    .Parameters.AddWithValue("@TimeSheetMonth_1", TimeSheetMonth_1_)
                    .Parameters.AddWithValue("@TimeSheetMonth_2", TimeSheetMonth_2_)
                    .Parameters.AddWithValue("@PY_BenefitsAndDeductionsType_ID", PY_BenefitsAndDeductionsType_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                End With
                Da_.SelectCommand = Cm_
                ' The connection is already open, so Fill leaves it open, and Finally is what
                ' closes it.
                Da_.Fill(Dt_)
                '------------------------------------------------------------------------------------------
            Catch Ex As SqlException
                ' Only SqlException is caught. The message is shown through Msg and the method
                ' still returns Dt_, empty or partly filled, so the caller gets no exception.
                ' Other exception types pass up to the caller after Finally runs.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                '------------------------------------------------------------------------------------------
                Cm_.Dispose()
                Da_.Dispose()
                ' Close runs only when Open succeeded; if Open itself threw, the state is not Open
                ' and this step is skipped.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
                '------------------------------------------------------------------------------------------
            End Try
            Return Dt_
        End Function
#End Region

#Region "PY_PersonnelSalaryH_1"
        ''' <summary>
        ''' Returns one row per salary header with the period totals stored on the header, plus two
        ''' values computed from its detail lines. The filters work as in PY_PersonnelSalaryD_1,
        ''' except that there is no benefit type filter.
        ''' </summary>
        Public Function PY_PersonnelSalaryH_1( _
                                            ByVal IsFilter_TimeSheetYear_ As Boolean, ByVal TimeSheetYear_1_ As Integer, ByVal TimeSheetYear_2_ As Integer, _
                                            ByVal IsFilter_TimeSheetMonth_ As Boolean, ByVal TimeSheetMonth_1_ As Integer, ByVal TimeSheetMonth_2_ As Integer, _
                                            ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal Where_ As String _
                                                        ) As DataTable

            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlCommand

            Try
                '------------------------------------------------------------------------------------------
                Dim Qry_ As String = ""
                ' Here RowID is the header's ID, and no row is repeated per detail line, because
                ' detail data only enters through the scalar subqueries below.
                Qry_ += "SELECT PSH.RowID" & vbNewLine
                Qry_ += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbNewLine
                Qry_ += ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbNewLine
                Qry_ += ",PSH.TimeSheetYear" & vbNewLine
                Qry_ += ",PSH.TimeSheetMonth" & vbNewLine
                ' BasicPay reads the amount of the header's detail line whose type is flagged
                ' IsBasicPay. With no such line the result is NULL, since the inner ISNULL only
                ' applies to a row that exists. It expects at most one such line per header,
                ' because SQL Server raises an error when a scalar subquery returns several rows.
                Qry_ += ",BasicPay = (SELECT ISNULL(PSD.Amount,0) FROM PY_PersonnelSalaryD PSD" & vbNewLine
                Qry_ += vbTab & "    LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbNewLine
                ' ISNULL(...,'False') counts a detail line with no matching type row, or with a
                ' NULL flag, as not basic pay.
                Qry_ += vbTab & "    WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (ISNULL(BADT.IsBasicPay,'False') = 'True') )" & vbNewLine
                ' Sums every other detail line of the header; the outer ISNULL turns the no-rows
                ' case into 0. For example, lines of 5000 (basic), 800 and 200 give BasicPay 5000
                ' and 1000 here. No other column of the type is checked, so any line not flagged
                ' basic pay is included.
                Qry_ += ",SumAmountBenefitsWithoutBasicPay = (SELECT ISNULL(SUM(ISNULL(PSD.Amount,0)),0) FROM PY_PersonnelSalaryD PSD" & vbNewLine
                Qry_ += vbTab & "    LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID" & vbNewLine
                Qry_ += vbTab & "    WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (ISNULL(BADT.IsBasicPay,'False') = 'False') )" & vbNewLine
                ' These totals are taken as stored on the header and are not recomputed from the
                ' detail lines.
                Qry_ += ",PSH.SumAmountBenefits" & vbNewLine
                Qry_ += ",PSH.SumAmountDeductions" & vbNewLine
                Qry_ += ",PSH.SumIncludeInsurance" & vbNewLine
                Qry_ += ",PSH.InsuranceEmployer" & vbNewLine
                Qry_ += ",PSH.InsuranceWorker" & vbNewLine
                Qry_ += ",PSH.SumIncludeTax" & vbNewLine
                Qry_ += ",PSH.TaxPrice" & vbNewLine
                Qry_ += ",PSH.SumAmountDeductionsIncludeTaxAndInsurance" & vbNewLine
                Qry_ += ",PSH.NetPay" & vbNewLine
                Qry_ += "FROM PY_PersonnelSalaryH PSH" & vbNewLine
                Qry_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON PSH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                Qry_ += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                ' Company, year, month and person conditions all apply to the header table here,
                ' so a missing person row only leaves the name and code columns NULL.
                Qry_ += "WHERE (PSH.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                '------------------------------------------------------------------------------------------
                If IsFilter_TimeSheetYear_ = True Then
                    Qry_ += "AND (PSH.TimeSheetYear BETWEEN @TimeSheetYear_1 AND @TimeSheetYear_2)" & vbNewLine
                End If
                If IsFilter_TimeSheetMonth_ = True Then
                    Qry_ += "AND (PSH.TimeSheetMonth BETWEEN @TimeSheetMonth_1 AND @TimeSheetMonth_2)" & vbNewLine
                End If
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Qry_ += "AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                End If
                Qry_ += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Dim SqlStr As String = ""
                ' Same isolation setting as the detail report: uncommitted header rows can be
                ' included.
                SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr += "SELECT * FROM " & vbNewLine
                SqlStr += "(" & Qry_ & ")Q" & vbNewLine
                SqlStr += "WHERE (1=1) " & vbNewLine
                ' Where_ can filter on the computed columns, e.g. "AND BasicPay > 0", because they
                ' are output columns of Q.
                SqlStr += Where_ & vbNewLine
                SqlStr += "ORDER BY TimeSheetYear ASC, TimeSheetMonth ASC" & vbNewLine
                SqlStr += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    ' Same 2000-second limit; the two correlated subqueries run for each header
                    ' row, so a wide period range costs more here.
                    .CommandTimeout = 2000
                    .CommandText = SqlStr
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TimeSheetYear_1", TimeSheetYear_1_)
                    .Parameters.AddWithValue("@TimeSheetYear_2", TimeSheetYear_2_)
                    .Parameters.AddWithValue("@TimeSheetMonth_1", TimeSheetMonth_1_)
                    .Parameters.AddWithValue("@TimeSheetMonth_2", TimeSheetMonth_2_)
                    ' Only the parameters this query's text can use are added; the benefit type
                    ' filter does not exist in this method.
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)
                '------------------------------------------------------------------------------------------
            Catch Ex As SqlException
                ' Errors are handled as in the detail report: shown through Msg, with the table
                ' returned as it stands.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                '------------------------------------------------------------------------------------------
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
                '------------------------------------------------------------------------------------------
            End Try
            Return Dt_
        End Function
#End Region

#Region "PY_PersonnelTimeSheet_1"
        ''' <summary>
        ''' Returns one row per time-sheet entry with its type, period, day, hour and minute counts
        ''' and description. It is filtered like the salary reports, with an added time-sheet type
        ''' ID where -1 means all types.
        ''' </summary>
        Public Function PY_PersonnelTimeSheet_1( _
                                            ByVal IsFilter_TimeSheetYear_ As Boolean, ByVal TimeSheetYear_1_ As Integer, ByVal TimeSheetYear_2_ As Integer, _
                                            ByVal IsFilter_TimeSheetMonth_ As Boolean, ByVal TimeSheetMonth_1_ As Integer, ByVal TimeSheetMonth_2_ As Integer, _
                                            ByVal PY_TimeSheetType_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal Where_ As String _
                                                        ) As DataTable

            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cm_ As New SqlCommand

            Try
                '------------------------------------------------------------------------------------------
                Dim Qry_ As String = ""
                Qry_ += "SELECT PTS.RowID" & vbNewLine
                Qry_ += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbNewLine
                Qry_ += ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbNewLine
                ' The type name comes through a LEFT JOIN, so an entry whose type row is missing
                ' still appears, with a NULL name.
                Qry_ += ",TST.RowName AS PY_TimeSheetType_ID_N" & vbNewLine
                Qry_ += ",PTS.TimeSheetYear" & vbNewLine
                Qry_ += ",PTS.TimeSheetMonth" & vbNewLine
                ' The day, hour and minute counts are returned as three separate columns and are
                ' not combined into a single duration here.
                Qry_ += ",PTS.DaysCount" & vbNewLine
                Qry_ += ",PTS.HoursCount" & vbNewLine
                Qry_ += ",PTS.MinutesCount" & vbNewLine
                Qry_ += ",PTS.RowDesc" & vbNewLine
                Qry_ += "FROM PY_PersonnelTimeSheet PTS" & vbNewLine
                ' Every condition in this query targets the time-sheet table itself, so a missing
                ' person or type row only yields NULL name columns and never removes the entry.
                Qry_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON PTS.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                Qry_ += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                Qry_ += "LEFT JOIN PY_TimeSheetType TST ON PTS.PY_TimeSheetType_ID = TST.RowID" & vbNewLine
                Qry_ += "WHERE (PTS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                '------------------------------------------------------------------------------------------
                If IsFilter_TimeSheetYear_ = True Then
                    Qry_ += "AND (PTS.TimeSheetYear BETWEEN @TimeSheetYear_1 AND @TimeSheetYear_2)" & vbNewLine
                End If
                If IsFilter_TimeSheetMonth_ = True Then
                    Qry_ += "AND (PTS.TimeSheetMonth BETWEEN @TimeSheetMonth_1 AND @TimeSheetMonth_2)" & vbNewLine
                End If
                ' As with the other ID filters, only -1 disables it; any other value, including 0,
                ' must match exactly.
                If PY_TimeSheetType_ID_ <> -1 Then
                    Qry_ += "AND (PTS.PY_TimeSheetType_ID = @PY_TimeSheetType_ID)" & vbNewLine
                End If
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Qry_ += "AND (PTS.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                End If
                Qry_ += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Dim SqlStr As String = ""
                SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr += "SELECT * FROM " & vbNewLine
                ' The derived table lets Where_ use aliases such as PY_TimeSheetType_ID_N.
                SqlStr += "(" & Qry_ & ")Q" & vbNewLine
                SqlStr += "WHERE (1=1) " & vbNewLine
                SqlStr += Where_ & vbNewLine
                ' Entries are ordered by year and then month; for the same person and month, the
                ' relative order of entry types is not fixed.
                SqlStr += "ORDER BY TimeSheetYear ASC, TimeSheetMonth ASC" & vbNewLine
                SqlStr += "" & vbNewLine
                '------------------------------------------------------------------------------------------
                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = SqlStr
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TimeSheetYear_1", TimeSheetYear_1_)
                    .Parameters.AddWithValue("@TimeSheetYear_2", TimeSheetYear_2_)
                    .Parameters.AddWithValue("@TimeSheetMonth_1", TimeSheetMonth_1_)
                    .Parameters.AddWithValue("@TimeSheetMonth_2", TimeSheetMonth_2_)
                    ' This parameter is bound on every call, but it only affects the result when
                    ' the type condition was appended.
                    .Parameters.AddWithValue("@PY_TimeSheetType_ID", PY_TimeSheetType_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)
                '------------------------------------------------------------------------------------------
            Catch Ex As SqlException
                ' A caught SqlException leaves the method returning an empty or partial table
                ' rather than throwing.
                Msg.ErrSql(Msg.GetFarsiException(Ex))
            Finally
                '------------------------------------------------------------------------------------------
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
                '------------------------------------------------------------------------------------------
            End Try
            ' The table is returned in every case that reaches this line, including after a caught
            ' SqlException.
            Return Dt_
        End Function
#End Region

    End Class

End Namespace
