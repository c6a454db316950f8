Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.General
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Accounting

    Partial Public Class AC_Reports

        '##########################################################
        Function DaftarRoznameSummurize(ByVal DaftarKoGroupByMode_ As DaftarKoGroupByMode, ByVal RowLevel_ As Integer, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal Where_ As String) As SelectOutPuts
            ' Builds a journal-style summary: detail lines are grouped by account at level
            ' RowLevel_ and by day, month or document number, depending on the mode. The result is
            ' executed into DT_ and returned in Out_.dt. Out_.SELECT_ carries a second,
            ' display-oriented SQL text with Persian column titles and calendar breakdowns, with
            ' its parameters already inlined. That text is only built here, never executed.
            Dim Out_ As New SelectOutPuts
            Dim DT_ As New DataTable
            Dim DA_ As New SqlDataAdapter
            ' The connection is opened just before the fill and closed in Finally, whether the
            ' query succeeds or fails.
            Dim CN_ As New SqlConnection(CnString)
            Dim CM_ As New SqlCommand

            Dim SUB_WHERE_ID_ As String = ""
            Try
                Dim SUB_SELECT_ As String = ""

                ' The outer select of the first half reads the grouped row set V and turns its
                ' signed balances into non-negative debit and credit balance columns.
                SUB_SELECT_ += "SELECT V.AC_AccountTree_ID_C" & vbCrLf
                SUB_SELECT_ += ",V.AC_AccountTree_ID_N" & vbCrLf
                SUB_SELECT_ += ",V.AC_AccountTree_ID_RowLevel" & vbCrLf
                SUB_SELECT_ += ",V.BedTot" & vbCrLf
                SUB_SELECT_ += ",V.BesTot" & vbCrLf
                SUB_SELECT_ += ",V.DocNo" & vbCrLf
                SUB_SELECT_ += ",V.FDate" & vbCrLf
                SUB_SELECT_ += ",V.AC_Fix_RemainedType_ID" & vbCrLf
                ' MonBed and MonBes are opposite signs of the same difference, so after clamping
                ' at most one of them is non-zero. Example: BedTot 0 and BesTot 700 give MonBed
                ' -700, clamped to 0, and MonBes 700.
                SUB_SELECT_ += ",CASE WHEN V.MonBed > 0 THEN V.MonBed ELSE 0 END AS MonBed" & vbCrLf
                SUB_SELECT_ += ",CASE WHEN V.MonBes > 0 THEN V.MonBes ELSE 0 END AS MonBes" & vbCrLf
                SUB_SELECT_ += "FROM" & vbCrLf
                SUB_SELECT_ += "(" & vbCrLf
                SUB_SELECT_ += "SELECT " & vbCrLf
                ' The account reported is the ancestor at level @RowLevel taken from
                ' AC_AccountTreePath, not the posting account itself. All deeper accounts under
                ' one ancestor therefore fold into a single row.
                SUB_SELECT_ += "ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                ' Accounts with no remained-type set are reported as type 1.
                SUB_SELECT_ += ",ISNULL(AT2.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf

                ' The grouping mode decides which of FDate and DocNo carry values. The other
                ' column is emitted as NULL so both halves of the UNION ALL keep the same shape.
                ' The mode must be one of these four cases; otherwise no FDate or DocNo column
                ' exists and the outer V.FDate and V.DocNo references fail on the server.
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SUB_SELECT_ += ",DH.FDate" & vbCrLf
                        SUB_SELECT_ += ",NULL AS DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SUB_SELECT_ += ",NULL AS FDate" & vbCrLf
                        SUB_SELECT_ += ",DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SUB_SELECT_ += ",DH.FDate" & vbCrLf
                        SUB_SELECT_ += ",DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        ' In month mode FDate is cut to its first seven characters, the year and
                        ' month part. The later SUBSTRING calls read the year at positions 1–4,
                        ' the month at 6–7 and the day at 9–10.
                        SUB_SELECT_ += ",SUBSTRING(DH.FDate,1,7) AS FDate" & vbCrLf
                        SUB_SELECT_ += ",NULL AS DocNo" & vbCrLf
                End Select

                ' The SUM columns are the grouped totals shown per row. MonBed and MonBes below
                ' are derived from the same sums.
                SUB_SELECT_ += ",SUM(A.BedTot) AS BedTot" & vbCrLf
                SUB_SELECT_ += ",SUM(A.BesTot) AS BesTot" & vbCrLf
                ' ISNULL keeps the difference defined if a sum comes back NULL, treating a missing
                ' total as zero rather than making the whole balance NULL.
                SUB_SELECT_ += ",ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbCrLf
                SUB_SELECT_ += ",ISNULL(SUM(A.BesTot),0) - ISNULL(SUM(A.BedTot),0) AS MonBes" & vbCrLf
                ' Detail lines drive the query. Headers and accounts are attached by LEFT JOIN, so
                ' any header or account filter applied later in WHERE also drops detail lines that
                ' have no match.
                SUB_SELECT_ += "FROM AC_DocD A" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
                ' The RowLevel condition sits in the join, so each detail line matches at most its
                ' one path row at that level, as long as the path table holds a single row per
                ' account and level.
                SUB_SELECT_ += "LEFT JOIN AC_AccountTreePath ATP ON AT.RowID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf
                SUB_SELECT_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SUB_SELECT_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' This half takes only lines whose debit is zero, so it totals credit postings.
                ' The second half mirrors it with BesTot = 0. A line whose debit and credit are
                ' both zero satisfies both halves and appears in each with zero amounts.
                SUB_SELECT_ += "AND (A.BedTot = 0)" & vbCrLf
                ' Turns the path join into an inner match: lines whose account has no ancestor at
                ' the requested level are left out of the report.
                SUB_SELECT_ += "AND (ATP.AC_AccountTree_ID_RowLevel IS NOT NULL)" & vbCrLf


                ' ------------------------------------- WHERE_ID
                Select Case SearchDocs_
                    ' BETWEEN is inclusive at both ends. FDate is compared as text, so the bounds
                    ' must use the same fixed-width form as DH.FDate for the range to select
                    ' correctly.
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_By_Date
                        SUB_SELECT_ += "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_By_DocNo
                        SUB_SELECT_ += "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    ' With SearchDocs_All no range is added. The FDate and DocNo parameters are
                    ' still sent but have no effect.
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_All
                End Select

                ' Each excluded header type adds its own condition. Because <> on a NULL type is
                ' not true, these conditions also drop lines whose header has no type or no header
                ' at all.
                If Not IsShow_AC_Fix_DocHType_2_ Then 'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If

                If Not IsShow_AC_Fix_DocHType_3_ Then  'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If

                If Not IsShow_AC_Fix_DocHType_4_ Then  'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If

                ' The GROUP BY must list every non-aggregated column of the inner select. The
                ' mode-specific part below has to match the columns chosen by the Select Case
                ' above, or the server rejects the query.
                SUB_SELECT_ += "GROUP BY ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowCode, AT2.FullRowName ,AT2.AC_Fix_RemainedType_ID" & vbCrLf

                ' Mirrors the earlier mode switch, so each mode's grouping keys equal the FDate
                ' and DocNo expressions it selects. In month mode the grouping is on the
                ' seven-character prefix, so all days of a month merge.
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SUB_SELECT_ += ", DH.FDate " & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SUB_SELECT_ += ", DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SUB_SELECT_ += ", DH.FDate, DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SUB_SELECT_ += ",SUBSTRING(DH.FDate,1,7)" & vbCrLf
                End Select
                ' The grouped set is aliased V so the outer select can clamp its balances.
                SUB_SELECT_ += ")V" & vbCrLf

                '----------------------------------------------------------
                SUB_SELECT_ += "" & vbCrLf
                ' UNION ALL keeps both halves without removing duplicates. An account with both
                ' debit and credit lines in the same day, month or document yields two rows: one
                ' from the credit half and one from the debit half.
                SUB_SELECT_ += "UNION ALL" & vbCrLf

                ' The second half repeats the first exactly except for the line filter. Any column
                ' or filter changed in one half must be changed in the other to keep the union's
                ' column lists aligned.
                SUB_SELECT_ += "SELECT V.AC_AccountTree_ID_C" & vbCrLf
                SUB_SELECT_ += ",V.AC_AccountTree_ID_N" & vbCrLf
                SUB_SELECT_ += ",V.AC_AccountTree_ID_RowLevel" & vbCrLf
                SUB_SELECT_ += ",V.BedTot" & vbCrLf
                SUB_SELECT_ += ",V.BesTot" & vbCrLf
                SUB_SELECT_ += ",V.DocNo" & vbCrLf
                SUB_SELECT_ += ",V.FDate" & vbCrLf
                SUB_SELECT_ += ",V.AC_Fix_RemainedType_ID" & vbCrLf
                SUB_SELECT_ += ",CASE WHEN V.MonBed > 0 THEN V.MonBed ELSE 0 END AS MonBed" & vbCrLf
                SUB_SELECT_ += ",CASE WHEN V.MonBes > 0 THEN V.MonBes ELSE 0 END AS MonBes" & vbCrLf
                SUB_SELECT_ += "FROM" & vbCrLf
                SUB_SELECT_ += "(" & vbCrLf
                SUB_SELECT_ += "SELECT " & vbCrLf
                SUB_SELECT_ += "ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                SUB_SELECT_ += ",ISNULL(AT2.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf

                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SUB_SELECT_ += ",DH.FDate" & vbCrLf
                        SUB_SELECT_ += ",NULL AS DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SUB_SELECT_ += ",NULL AS FDate" & vbCrLf
                        SUB_SELECT_ += ",DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SUB_SELECT_ += ",DH.FDate" & vbCrLf
                        SUB_SELECT_ += ",DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SUB_SELECT_ += ",SUBSTRING(DH.FDate,1,7) AS FDate" & vbCrLf
                        SUB_SELECT_ += ",NULL AS DocNo" & vbCrLf
                End Select

                SUB_SELECT_ += ",SUM(A.BedTot) AS BedTot" & vbCrLf
                SUB_SELECT_ += ",SUM(A.BesTot) AS BesTot" & vbCrLf
                SUB_SELECT_ += ",ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbCrLf
                SUB_SELECT_ += ",ISNULL(SUM(A.BesTot),0) - ISNULL(SUM(A.BedTot),0) AS MonBes" & vbCrLf
                SUB_SELECT_ += "FROM AC_DocD A" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_AccountTreePath ATP ON AT.RowID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                SUB_SELECT_ += "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf
                SUB_SELECT_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SUB_SELECT_ += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Keeps only lines with zero credit, so this half totals debit postings. Example:
                ' a single 500 debit gives BedTot 500, MonBed 500 and MonBes 0 after clamping.
                SUB_SELECT_ += "AND (A.BesTot = 0)" & vbCrLf
                SUB_SELECT_ += "AND (ATP.AC_AccountTree_ID_RowLevel IS NOT NULL)" & vbCrLf


                ' ------------------------------------- WHERE_ID
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_By_Date
                        SUB_SELECT_ += "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_By_DocNo
                        SUB_SELECT_ += "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.SearchDocs_All
                End Select

                If Not IsShow_AC_Fix_DocHType_2_ Then 'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If

                If Not IsShow_AC_Fix_DocHType_3_ Then  'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If

                If Not IsShow_AC_Fix_DocHType_4_ Then  'جهت گزارش ماده 147 و 149 و 210 نشان داده نمی شود
                    SUB_SELECT_ += "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If

                SUB_SELECT_ += "GROUP BY ATP.AC_AccountTree_ID_RowLevel " & vbCrLf
                SUB_SELECT_ += ",AT2.FullRowCode, AT2.FullRowName ,AT2.AC_Fix_RemainedType_ID" & vbCrLf

                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SUB_SELECT_ += ", DH.FDate " & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SUB_SELECT_ += ", DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SUB_SELECT_ += ", DH.FDate, DH.DocNo" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SUB_SELECT_ += ",SUBSTRING(DH.FDate,1,7)" & vbCrLf
                End Select
                SUB_SELECT_ += ")V" & vbCrLf
                SUB_SELECT_ += "" & vbCrLf

                '-----------------------------------------------------------
                Dim SELECT_ As String = ""
                ' READ UNCOMMITTED lets the report read without waiting on locks held by open
                ' transactions, at the cost of possibly including rows that are later rolled back.
                SELECT_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SELECT_ += SUB_WHERE_ID_ & vbCrLf
                ' The union is wrapped as Q so the caller's extra filter in Where_ can refer to
                ' the unified column names.
                SELECT_ += "SELECT * FROM " & vbCrLf
                SELECT_ += "(" & SUB_SELECT_ & ")Q" & vbCrLf

                '------------------------------------- WHERE
                SELECT_ += "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1). It must start with AND or OR
                ' and use Q's column names; an empty string adds no filter.
                SELECT_ += Where_ & vbCrLf

                ' Rows are sorted chronologically or by document. Within each group, MonBed DESC
                ' places debit-balance rows before credit-balance rows.
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SELECT_ += "ORDER BY FDate ASC, DocNo ASC, MonBed DESC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SELECT_ += "ORDER BY FDate ASC, MonBed DESC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SELECT_ += "ORDER BY DocNo ASC, MonBed DESC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SELECT_ += "ORDER BY FDate ASC, MonBed DESC" & vbCrLf
                End Select
                SELECT_ += "" & vbCrLf
                '--------------------------------------------------------------
                Out_.SELECT_ += "" & vbCrLf
                ' TOP keeps the trailing ORDER BY valid if this text is later nested as a derived
                ' table or view, where SQL Server rejects ORDER BY without TOP.
                Out_.SELECT_ += "SELECT TOP(999999999)   " & vbCrLf
                Out_.SELECT_ += " AC_AccountTree_ID_C AS [کد حساب] " & vbCrLf
                Out_.SELECT_ += ",AC_AccountTree_ID_N AS [نام حساب] " & vbCrLf
                Out_.SELECT_ += ",BedTot AS [مبلغ بدهکار] " & vbCrLf
                Out_.SELECT_ += ",BesTot AS [مبلغ بستانکار] " & vbCrLf
                Out_.SELECT_ += ",DocNo AS [شماره سند] " & vbCrLf
                Out_.SELECT_ += ",FDate AS [تاریخ] " & vbCrLf
                Out_.SELECT_ += ",MonBed AS [مانده بدهکار] " & vbCrLf
                Out_.SELECT_ += ",MonBes AS [مانده بستانکار] " & vbCrLf
                ' The calendar columns below are cut from FDate by position. In document-number
                ' mode FDate is NULL, so all of them are NULL. In month mode the seven-character
                ' FDate leaves the day column empty.
                Out_.SELECT_ += ",SUBSTRING(FDate,1, 4) AS [سال]" & vbCrLf
                ' Maps the two-digit month to a season name, three months per season. Any value
                ' outside 01–12 matches no branch and yields NULL.
                Out_.SELECT_ += ",CASE " & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf
                Out_.SELECT_ += "END AS [فصل]" & vbCrLf

                ' The numeric season runs 1 to 4 in the same three-month blocks, giving a sortable
                ' key for the season names above. Example: month 08 gives 3.
                Out_.SELECT_ += ",CASE " & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbCrLf
                Out_.SELECT_ += "END AS [عدد فصل]" & vbCrLf

                ' Maps each two-digit month to its Persian calendar month name; unmatched values
                ' give NULL.
                Out_.SELECT_ += ",CASE " & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf
                Out_.SELECT_ += "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf
                Out_.SELECT_ += "END AS [نام ماه]" & vbCrLf
                Out_.SELECT_ += ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbCrLf

                ' For day-level FDate values the day sits at positions 9–10. The year-month column
                ' reproduces the month-mode key, so day rows can be regrouped by month.
                Out_.SELECT_ += ",SUBSTRING(FDate,9, 2) AS [روز]" & vbCrLf
                Out_.SELECT_ += ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbCrLf
                Out_.SELECT_ += "" & vbCrLf
                Out_.SELECT_ += "FROM " & vbCrLf
                ' Embeds the same union text as the executed query, so both texts return the same
                ' rows before Where_ and sorting. This one drops the MonBed tie-break in its ORDER
                ' BY.
                Out_.SELECT_ += "(" & SUB_SELECT_ & ")Q" & vbCrLf
                Out_.SELECT_ += "WHERE (1=1) " & vbCrLf
                Out_.SELECT_ += Where_ & vbCrLf
                Select Case DaftarKoGroupByMode_
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        Out_.SELECT_ += "ORDER BY FDate ASC, DocNo ASC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        Out_.SELECT_ += "ORDER BY FDate ASC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        Out_.SELECT_ += "ORDER BY DocNo ASC" & vbCrLf
                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        Out_.SELECT_ += "ORDER BY FDate ASC" & vbCrLf
                End Select
                ' This text is never run with parameters, so the replacements below inline every
                ' placeholder as a literal. The company and year RowIDs, document numbers and row
                ' level are converted to text as they are.
                Out_.SELECT_ += "" & vbCrLf


                '------------------------------------------------------------------
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID), "")
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@GN_Company_ID", CurrentCompanyInfo_.RowID), "")
                ' The date bounds are wrapped in quotes with embedded single quotes doubled, so
                ' the inlined literal stays a single string.
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@DocNo_1", DocNo_1_), "")
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@DocNo_2", DocNo_2_), "")
                ' @RowLevel is inlined as a bare number into the path join condition of both
                ' halves.
                Out_.SELECT_ = GetStringValue(Out_.SELECT_.Replace("@RowLevel", RowLevel_), "")
                '------------------------------------------------------------------
                CN_.Open()
                ' The executed query uses real parameters instead of inlined values.
                With CM_
                    .Connection = CN_
                    .CommandType = CommandType.Text
                    ' CommandTimeout is in seconds, so a large year may run for over half an hour
                    ' before the command gives up.
                    .CommandTimeout = 2000
                    .CommandText = SELECT_
                    ' All seven parameters are always added. Those whose placeholders are absent,
                    ' such as the range bounds under SearchDocs_All, are simply not referenced by
                    ' the text.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@RowLevel", RowLevel_)
                End With
                DA_.SelectCommand = CM_
                ' Fill opens no connection of its own here because CN_ is already open; it loads
                ' the sorted result of SELECT_ into DT_.
                DA_.Fill(DT_)

            Catch ex As SqlException
                ' SQL errors are recorded in the shared Err_ and not rethrown. Callers must
                ' inspect Err_ to tell a failed run from an empty result.
                With Err_
                    .ErrDesc = ex.Message
                    ' The stored number joins the VB error number and the provider error code with
                    ' a slash.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarRoznameSummurize"
                End With
            Catch ex As Exception
                With Err_
                    ' Any other failure, including one raised while opening the connection, is
                    ' recorded the same way without a provider code.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarRoznameSummurize"
                End With
            Finally
                ' Command and adapter are disposed and the connection closed on every path,
                ' including the error paths above.
                CM_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try
            ' DT_ is returned even after an error, in which case it is empty or holds whatever
            ' Fill loaded before failing.
            Out_.dt = DT_
            Return Out_

        End Function


    End Class

End Namespace
