Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.General
Imports ERP_Common.Enums
Imports System.Text.RegularExpressions

Namespace Accounting
    Partial Public Class AC_Reports


        ''' <summary>
        ''' Builds a summarized journal report from AC_DocD lines rolled up to each account's tree
        ''' ancestor at RowLevel_, grouped by date, document number, both, or month according to
        ''' DaftarKoGroupByMode_. It runs one parameterized query to fill OP_.dt. It also returns in
        ''' OP_.SELECT_ a second query text, with the values written in, that adds labeled calendar
        ''' columns. Failures do not throw: they are recorded in PublicVariables.Err_ and dt is
        ''' whatever Fill loaded, so callers should check Err_.
        ''' </summary>
        Public Function DaftarRoznameSummurize_Version_1(
                                                         ByVal DaftarKoGroupByMode_ As DaftarKoGroupByMode,
                                                         ByVal RowLevel_ As Integer,
                                                         ByVal FDate_1_ As String,
                                                         ByVal FDate_2_ As String,
                                                         ByVal DocNo_1_ As Long,
                                                         ByVal DocNo_2_ As Long,
                                                         ByVal SearchDocs_ As SearchDocs,
                                                         ByVal IsShow_AC_Fix_DocHType_2_ As Boolean,
                                                         ByVal IsShow_AC_Fix_DocHType_3_ As Boolean,
                                                         ByVal IsShow_AC_Fix_DocHType_4_ As Boolean,
                                                         ByVal Where_ As String
                                                         ) As SelectOutPuts

            ' Carries both results back: the SELECT_ text and the dt table.
            Dim OP_ As New SelectOutPuts()

            Dim DT_ As New DataTable
            Dim SqlDataAdapter_ As New SqlClient.SqlDataAdapter
            ' Opened just before execution and closed in Finally only if it is still open.
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlCommand


            Try

                ' From_ is placed ahead of the executed SELECT; since it stays empty here, it only
                ' adds a blank line.
                Dim From_ As String = ""

                ' WithSTR_V holds the derived table V used as the inner source of both queries.
                ' Its inner level aggregates, and its outer level clamps the balances.
                Dim WithSTR_V As String = ""
                WithSTR_V &= "SELECT V.AC_AccountTree_ID_C" & vbCrLf
                WithSTR_V &= ",V.AC_AccountTree_ID_N" & vbCrLf
                WithSTR_V &= ",V.AC_AccountTree_ID_RowLevel" & vbCrLf
                WithSTR_V &= ",V.BedTot" & vbCrLf
                WithSTR_V &= ",V.BesTot" & vbCrLf
                WithSTR_V &= ",V.DocNo" & vbCrLf
                WithSTR_V &= ",V.FDate" & vbCrLf
                WithSTR_V &= ",V.AC_Fix_RemainedType_ID" & vbCrLf
                ' Inner MonBed and MonBes are the same net amount with opposite signs, so clamping
                ' negatives to zero leaves at most one of them positive. Example: BedTot 500 and
                ' BesTot 200 give inner MonBed 300 and MonBes -200, which come out as 300 and 0;
                ' equal totals give 0 and 0.
                WithSTR_V &= ",CASE WHEN V.MonBed > 0 THEN V.MonBed ELSE 0 END AS MonBed" & vbCrLf
                WithSTR_V &= ",CASE WHEN V.MonBes > 0 THEN V.MonBes ELSE 0 END AS MonBes" & vbCrLf
                WithSTR_V &= "FROM" & vbCrLf
                WithSTR_V &= "(" & vbCrLf

                WithSTR_V &= "SELECT " & vbCrLf
                WithSTR_V &= "ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                WithSTR_V &= ",AT2.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                WithSTR_V &= ",AT2.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                ' An ancestor account with no remained type is reported as type 1.
                WithSTR_V &= ",ISNULL(AT2.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
                ' Each mode emits both FDate and DocNo, as real values or NULL, because the outer
                ' select reads V.FDate and V.DocNo. These cases must stay in step with the GROUP
                ' BY and ORDER BY switches below.
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        WithSTR_V &= ",DH.FDate" & vbCrLf
                        WithSTR_V &= ",DH.DocNo" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        WithSTR_V &= ",DH.FDate" & vbCrLf
                        WithSTR_V &= ",NULL AS DocNo" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        WithSTR_V &= ",NULL AS FDate" & vbCrLf
                        WithSTR_V &= ",DH.DocNo" & vbCrLf

                    ' Keeps the first 7 characters of FDate, so all days of one month collapse
                    ' into one row per account; the GROUP BY below uses the same expression.
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        WithSTR_V &= ",SUBSTRING(DH.FDate,1,7) AS FDate" & vbCrLf
                        WithSTR_V &= ",NULL AS DocNo" & vbCrLf

                End Select

                WithSTR_V &= ",SUM(A.BedTot) AS BedTot" & vbCrLf
                WithSTR_V &= ",SUM(A.BesTot) AS BesTot" & vbCrLf
                ' ISNULL makes a side whose sum is NULL count as zero, so the net is not lost to
                ' NULL.
                WithSTR_V &= ",ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbCrLf
                WithSTR_V &= ",ISNULL(SUM(A.BesTot),0) - ISNULL(SUM(A.BedTot),0) AS MonBes" & vbCrLf
                WithSTR_V &= "FROM AC_DocD A" & vbCrLf
                WithSTR_V &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                WithSTR_V &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
                ' ATP links each posting account to its ancestor at the requested level, so lines
                ' of many child accounts sum into one ancestor row; AT2 supplies that ancestor's
                ' code and name.
                WithSTR_V &= "LEFT JOIN AC_AccountTreePath ATP ON AT.RowID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                WithSTR_V &= "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf
                WithSTR_V &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                WithSTR_V &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Lines whose account has no path at @RowLevel are dropped here, which makes the
                ' LEFT JOIN to ATP act as an inner join.
                WithSTR_V &= "AND (ATP.AC_AccountTree_ID_RowLevel IS NOT NULL)" & vbCrLf
                ' Only these two modes add a range; any other SearchDocs_ value leaves the report
                ' over the whole financial year. BETWEEN includes both ends, and FDate is compared
                ' as text.
                Select Case SearchDocs_
                    Case SearchDocs.SearchDocs_FDate
                        WithSTR_V &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                    Case SearchDocs.SearchDocs_DocNo
                        WithSTR_V &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                End Select

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    ' A False flag excludes that header type. A header with a NULL type also fails
                    ' the <> test, so it drops out whenever any of these three filters is added.
                    WithSTR_V &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    WithSTR_V &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    WithSTR_V &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If


                ' Grouping on the ancestor plus its code, name and remained type keeps those
                ' non-aggregated columns legal in the select list.
                WithSTR_V &= "GROUP BY ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                WithSTR_V &= ",AT2.FullRowCode, AT2.FullRowName ,AT2.AC_Fix_RemainedType_ID" & vbCrLf
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        WithSTR_V &= ", DH.FDate, DH.DocNo" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        WithSTR_V &= ", DH.FDate " & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        WithSTR_V &= ", DH.DocNo" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        WithSTR_V &= ",SUBSTRING(DH.FDate,1,7)" & vbCrLf

                End Select

                ' SQL Server requires a name on every derived table, hence the alias V.
                WithSTR_V &= ")V" & vbCrLf
                WithSTR_V &= vbCrLf

                Dim SqlStr_ As String = ""

                ' Reads are done without shared locks, so rows from uncommitted document changes
                ' can appear in the totals.
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SqlStr_ &= From_ & vbCrLf
                SqlStr_ &= "SELECT * FROM " & vbCrLf

                ' V is wrapped once more as Q so that Where_ and ORDER BY can refer to the output
                ' column names instead of the grouped expressions.
                SqlStr_ &= "(" & WithSTR_V & ")Q" & vbCrLf

                SqlStr_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or start with
                ' AND or OR. It may only name Q's columns, such as AC_AccountTree_ID_C, FDate,
                ' DocNo, MonBed or MonBes. It may also use the @ placeholders, which are bound
                ' here and replaced as text in SELECT_.
                SqlStr_ &= Where_ & vbCrLf
                ' In month mode FDate is the fixed-width 7-character prefix, so text order is also
                ' chronological order.
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SqlStr_ &= "ORDER BY FDate ASC, DocNo ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SqlStr_ &= "ORDER BY FDate ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SqlStr_ &= "ORDER BY DocNo ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SqlStr_ &= "ORDER BY FDate ASC" & vbCrLf

                End Select
                SqlStr_ &= vbCrLf

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                OP_.SELECT_ &= vbCrLf
                ' With TOP, SQL Server also accepts the trailing ORDER BY if this text is nested
                ' as a derived table; without TOP it rejects ORDER BY there.
                OP_.SELECT_ &= "SELECT TOP(999999999)   " & vbCrLf
                ' These aliases are the display headers; the executed query in SqlStr_ keeps the
                ' raw column names instead.
                OP_.SELECT_ &= " AC_AccountTree_ID_C AS [کد حساب] " & vbCrLf
                OP_.SELECT_ &= ",AC_AccountTree_ID_N AS [نام حساب] " & vbCrLf
                OP_.SELECT_ &= ",BedTot AS [مبلغ بدهکار] " & vbCrLf
                OP_.SELECT_ &= ",BesTot AS [مبلغ بستانکار] " & vbCrLf
                OP_.SELECT_ &= ",DocNo AS [شماره سند] " & vbCrLf
                OP_.SELECT_ &= ",FDate AS [تاریخ] " & vbCrLf
                OP_.SELECT_ &= ",MonBed AS [مانده بدهکار] " & vbCrLf
                OP_.SELECT_ &= ",MonBes AS [مانده بستانکار] " & vbCrLf
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                OP_.SELECT_ &= ",SUBSTRING(FDate,1, 4) AS [سال]" & vbCrLf
                ' The calendar columns read FDate by position: characters 1-4 as the year, 6-7 as
                ' the month and 9-10 as the day. Example: month characters '05' give season number
                ' 2 and the fifth month name. In DocNo-only mode FDate is NULL, so all these
                ' columns are NULL; in month mode the day column is empty text.
                OP_.SELECT_ &= ",CASE " & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf
                OP_.SELECT_ &= "END AS [فصل]" & vbCrLf
                ' Months 01-03 map to 1, 04-06 to 2, 07-09 to 3 and 10-12 to 4; any other text
                ' gives NULL.
                OP_.SELECT_ &= ",CASE " & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbCrLf
                OP_.SELECT_ &= "END AS [عدد فصل]" & vbCrLf
                OP_.SELECT_ &= ",CASE " & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf
                OP_.SELECT_ &= vbTab & "WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf
                OP_.SELECT_ &= "END AS [نام ماه]" & vbCrLf
                OP_.SELECT_ &= ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbCrLf
                OP_.SELECT_ &= ",SUBSTRING(FDate,9, 2) AS [روز]" & vbCrLf
                OP_.SELECT_ &= ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbCrLf

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                OP_.SELECT_ &= vbCrLf
                OP_.SELECT_ &= "FROM " & vbCrLf
                OP_.SELECT_ &= "(" & WithSTR_V & ")Q" & vbCrLf
                OP_.SELECT_ &= "WHERE (1=1) " & vbCrLf
                OP_.SELECT_ &= Where_ & vbCrLf
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        OP_.SELECT_ &= "ORDER BY FDate ASC, DocNo ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        OP_.SELECT_ &= "ORDER BY FDate ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        OP_.SELECT_ &= "ORDER BY DocNo ASC" & vbCrLf

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        OP_.SELECT_ &= "ORDER BY FDate ASC" & vbCrLf

                End Select
                OP_.SELECT_ &= vbCrLf

                ' SELECT_ is never bound to parameters, so each placeholder is replaced with
                ' literal text. Numbers go in through CStr, and dates are wrapped in quotes with
                ' embedded quotes doubled. A placeholder absent from the text, such as @DocNo_1 in
                ' date mode, makes its Replace a no-op.
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@AC_FinancialYear_ID", CStr(PublicVariables.CurrentFinancialYearInfo_.RowID)), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@GN_Company_ID", CStr(PublicVariables.CurrentCompanyInfo_.RowID)), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@DocNo_1", CStr(DocNo_1_)), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@DocNo_2", CStr(DocNo_2_)), "")
                OP_.SELECT_ = GetStringValue(OP_.SELECT_.Replace("@RowLevel", CStr(RowLevel_)), "")


                cn.Open()
                With Command_
                    .Connection = cn
                    .CommandType = CommandType.Text
                    ' The timeout is in seconds, so a long aggregation over a full year can run up
                    ' to 2000 seconds before failing.
                    .CommandTimeout = 2000
                    .CommandText = SqlStr_
                    With .Parameters()
                        ' All seven parameters are added even when the text does not use them; SQL
                        ' Server ignores the extra ones. AddWithValue infers each type from its
                        ' value: strings for the two dates and bigint for the Long document
                        ' numbers.
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@FDate_2", FDate_2_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@DocNo_2", DocNo_2_)
                        .AddWithValue("@RowLevel", RowLevel_)

                    End With
                End With
                SqlDataAdapter_.SelectCommand = Command_
                ' Fill runs SqlStr_ on the already open connection and leaves it open for Finally
                ' to close.
                SqlDataAdapter_.Fill(DT_)

            Catch ex As SqlClient.SqlException
                ' Records the message plus the VB error number and the provider's ErrorCode,
                ' joined by a slash.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarRoznameSummurize"
                End With

            Catch ex As Exception
                ' Any other failure is recorded from the VB Err object.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarRoznameSummurize"
                End With

            Finally
                ' Runs on success and failure alike. The connection is closed only if Open had
                ' succeeded.
                Command_.Dispose()
                SqlDataAdapter_.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try


            ' On failure DT_ is still a table, empty or partly filled, and never Nothing.
            OP_.dt = DT_

            Return OP_

        End Function

    End Class
End Namespace
