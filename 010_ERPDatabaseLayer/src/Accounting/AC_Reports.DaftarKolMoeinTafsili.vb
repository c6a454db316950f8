Option Strict On
Imports ERP_Common.Enums
Imports ERP_Common.General
Imports WelmeviaLibrary.GeneralLibrary
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Accounting

    Partial Public Class AC_Reports
        ''' <summary>
        ''' Builds a running-balance ledger for one account-tree node at a chosen tree level. A
        ''' grouped SQL query sums debit (BedTot) and credit (BesTot) per day, document, day and
        ''' document, or month, filtered by company, financial year, a date or document-number range
        ''' and document types. The parameterised query fills a DataTable, while SLCT.SELECT_ gets a
        ''' display query with the same core, extra calendar columns and literal values substituted.
        ''' The rows are then walked in query order to carry a running balance from MonBed_ into
        ''' Mondeh and MondehType. SQL and other errors are recorded in PublicVariables.Err_ rather
        ''' than rethrown.
        ''' </summary>
        Public Function DaftarKolMoeinTafsili(
        AC_AccountTree_ID_ As Long,
        DaftarKoGroupByMode_ As DaftarKoGroupByMode,
        RowLevel_ As Integer,
        MonBed_ As Decimal,
        FDate_1_ As String,
        FDate_2_ As String,
        DocNo_1_ As Long, DocNo_2_ As Long,
        SearchDocs_ As SearchDocs,
        IsShow_AC_Fix_DocHType_2_ As Boolean,
        IsShow_AC_Fix_DocHType_3_ As Boolean,
        IsShow_AC_Fix_DocHType_4_ As Boolean,
        Where_ As String) As SelectOutPuts
            ' SLCT carries two results back to the caller: the display SQL text in SELECT_ and the
            ' filled table in dt.
            Dim SLCT As New SelectOutPuts
            Dim dt_ As New DataTable
            Dim Adp As New SqlClient.SqlDataAdapter
            ' The connection is opened only just before execution, and the Finally block closes
            ' it.
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand

            ' These hold one row's debit and credit sums during the running-balance loop after the
            ' query.
            Dim BedTot_ As Decimal
            Dim BesTot_ As Decimal

            Try

                ' This stays empty here, so it adds only a blank line to strQry.
                Dim WhereFinancialYear As String = ""

                ' Qry_ is the grouped core query. It is wrapped twice: once in strQry, which is
                ' executed, and once in SLCT.SELECT_, which is only returned as text.
                Dim Qry_ As String = ""
                Qry_ &= "SELECT V.AC_AccountTree_ID_RowLevel" & vbNewLine

                Qry_ &= ",V.AC_Fix_RemainedType_ID" & vbNewLine

                Qry_ &= ",V.BedTot" & vbNewLine
                Qry_ &= ",V.BesTot" & vbNewLine

                Qry_ &= ",V.DocNo" & vbNewLine
                Qry_ &= ",V.FDate" & vbNewLine

                ' Negative differences are clamped to 0, so at most one of MonBed and MonBes is
                ' positive per group. For example, sums of 500 debit and 200 credit give MonBed
                ' 300 and MonBes 0. Equal sums give 0 for both.
                Qry_ &= ",CASE WHEN V.MonBed > 0 THEN V.MonBed ELSE 0 END AS MonBed" & vbNewLine
                Qry_ &= ",CASE WHEN V.MonBes > 0 THEN V.MonBes ELSE 0 END AS MonBes" & vbNewLine

                ' These are typed placeholder columns (money and Unicode string), so the DataTable
                ' already has Mondeh and MondehType for the loop to write into.
                Qry_ &= ",CAST(0 AS MONEY) AS Mondeh" & vbNewLine

                Qry_ &= ",N'' AS MondehType" & vbNewLine
                Qry_ &= "FROM" & vbNewLine

                Qry_ &= "(" & vbNewLine
                Qry_ &= "SELECT " & vbNewLine

                Qry_ &= "ATP.AC_AccountTree_ID_RowLevel " & vbNewLine
                ' Defaults to 1 when the level node has no remained type or the AT2 join found no
                ' row.
                Qry_ &= ",ISNULL(AT2.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID " & vbNewLine

                ' Each mode puts FDate and DocNo in the same position. NULL stands in for
                ' whichever one is not grouped, so the outer queries can always refer to both
                ' names. This list must stay in step with the GROUP BY choice further down.
                Select Case DaftarKoGroupByMode_

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        Qry_ &= ",DH.FDate" & vbNewLine
                        Qry_ &= ",DH.DocNo" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        Qry_ &= ",DH.FDate" & vbNewLine
                        Qry_ &= ",NULL AS DocNo" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        Qry_ &= ",NULL AS FDate" & vbNewLine
                        Qry_ &= ",DH.DocNo" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        ' Month mode keeps the first seven characters of FDate. The calendar
                        ' columns below read the year from characters 1–4, the month from 6–7 and
                        ' the day from 9–10, so for a date of the form YYYY?MM?DD this keeps
                        ' YYYY?MM.
                        Qry_ &= ",SUBSTRING(DH.FDate,1,7) AS FDate" & vbNewLine
                        Qry_ &= ",NULL AS DocNo" & vbNewLine

                End Select


                Qry_ &= ",SUM(A.BedTot) AS BedTot" & vbNewLine
                Qry_ &= ",SUM(A.BesTot) AS BesTot" & vbNewLine

                ' ISNULL turns a group whose sums are NULL into 0 before subtracting, so the
                ' difference is never NULL.
                Qry_ &= ",ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbNewLine
                Qry_ &= ",ISNULL(SUM(A.BesTot),0) - ISNULL(SUM(A.BedTot),0) AS MonBes" & vbNewLine

                ' The joins are LEFT JOINs, but the WHERE conditions on ATP, and on DH when a
                ' date, number or type filter is added, drop any line whose join found nothing.
                Qry_ &= "FROM AC_DocD A" & vbNewLine
                Qry_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                ' The path row at @RowLevel links each line's account to the node whose ID is
                ' compared with @AC_AccountTree_ID_RowLevel below. As a result, lines from every
                ' account mapped to the requested node at that level are summed together.
                Qry_ &= "LEFT JOIN AC_AccountTreePath ATP ON AT.RowID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                ' AT2 is that level node itself, and it supplies the remained type selected above.
                Qry_ &= "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbNewLine

                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

                Qry_ &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine

                ' ByBoth adds no condition, so neither range limits the rows, although all range
                ' parameters are still bound.
                Select Case SearchDocs_

                    Case SearchDocs.ByDocDate
                        Qry_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine

                    Case SearchDocs.ByDocNo
                        Qry_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine

                    Case SearchDocs.ByBoth

                End Select

                ' Each flag set to False excludes one document type. When all three are True, no
                ' type filter is added.
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Qry_ &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbNewLine
                End If

                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Qry_ &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbNewLine
                End If

                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Qry_ &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbNewLine
                End If


                ' The remained type is grouped too so it can be selected. Because only one node
                ' passes the WHERE, it adds no extra split.
                Qry_ &= "GROUP BY ATP.AC_AccountTree_ID_RowLevel ,AT2.AC_Fix_RemainedType_ID" & vbNewLine

                Select Case DaftarKoGroupByMode_

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        Qry_ &= ", DH.FDate, DH.DocNo" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        Qry_ &= ", DH.FDate " & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        Qry_ &= ", DH.DocNo" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        Qry_ &= ",SUBSTRING(DH.FDate,1,7)" & vbNewLine

                End Select

                Qry_ &= ")V" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim strQry As String = ""
                ' Lets this read see uncommitted document lines and not wait on writers' locks.
                strQry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                strQry &= WhereFinancialYear & vbNewLine

                strQry &= "SELECT * FROM " & vbNewLine
                strQry &= "(" & Qry_ & ")Q" & vbNewLine

                ' (1=1) lets Where_ be appended verbatim, so it must be empty or begin with AND.
                ' The same text also goes into SLCT.SELECT_.
                strQry &= "WHERE (1=1) " & vbNewLine
                strQry &= Where_ & vbNewLine

                ' This ordering is required: the running-balance loop walks the rows in exactly
                ' this order, so a different sort would give different balances.
                Select Case DaftarKoGroupByMode_

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        strQry &= "ORDER BY FDate ASC, DocNo ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        strQry &= "ORDER BY FDate ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        strQry &= "ORDER BY DocNo ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        strQry &= "ORDER BY FDate ASC" & vbNewLine

                End Select

                strQry &= "" & vbNewLine

                ' The display query reuses the core query and derives calendar columns from FDate.
                ' It is not executed here.
                SLCT.SELECT_ &= vbNewLine
                ' TOP lets this text keep its ORDER BY if it is used as a subquery or view, where
                ' SQL Server rejects ORDER BY without TOP.
                SLCT.SELECT_ &= "SELECT TOP(999999999)   " & vbNewLine
                SLCT.SELECT_ &= " FDate AS [تاریخ] " & vbNewLine

                SLCT.SELECT_ &= ",DocNo AS [شماره سند] " & vbNewLine

                SLCT.SELECT_ &= ",BedTot AS [مبلغ بدهکار] " & vbNewLine
                SLCT.SELECT_ &= ",BesTot AS [مبلغ بستانکار] " & vbNewLine

                SLCT.SELECT_ &= ",SUBSTRING(FDate,1, 4) AS [سال]" & vbNewLine
                ' Months 01–03, 04–06, 07–09 and 10–12 each map to one of four season labels. Any
                ' other value, including a NULL FDate in document-number mode, yields NULL.
                SLCT.SELECT_ &= ",CASE " & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine

                SLCT.SELECT_ &= "END AS [فصل]" & vbNewLine

                ' Gives the season number 1–4, matching the label column above, for numeric
                ' sorting.
                SLCT.SELECT_ &= ",CASE " & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbNewLine

                SLCT.SELECT_ &= "END AS [عدد فصل]" & vbNewLine

                ' Maps each month number 01–12 to its month-name label.
                SLCT.SELECT_ &= ",CASE " & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
                SLCT.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
                SLCT.SELECT_ &= "END AS [نام ماه]" & vbNewLine

                ' Month digits come from characters 6–7, the day from 9–10, and year-plus-month
                ' from 1–7. In month mode FDate has only seven characters, so the day column comes
                ' out empty.
                SLCT.SELECT_ &= ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbNewLine
                SLCT.SELECT_ &= ",SUBSTRING(FDate,9, 2) AS [روز]" & vbNewLine
                SLCT.SELECT_ &= ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbNewLine
                SLCT.SELECT_ &= "" & vbNewLine
                SLCT.SELECT_ &= "FROM " & vbNewLine
                SLCT.SELECT_ &= "(" & Qry_ & ")Q" & vbNewLine

                SLCT.SELECT_ &= "WHERE (1=1) " & vbNewLine
                SLCT.SELECT_ &= Where_ & vbNewLine

                Select Case DaftarKoGroupByMode_

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز_و_شماره_سند
                        SLCT.SELECT_ &= "ORDER BY FDate ASC, DocNo ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_روز
                        SLCT.SELECT_ &= "ORDER BY FDate ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_شماره_سند
                        SLCT.SELECT_ &= "ORDER BY DocNo ASC" & vbNewLine

                    Case DaftarKoGroupByMode.تفکیک_تاریخ_ماه
                        SLCT.SELECT_ &= "ORDER BY FDate ASC" & vbNewLine

                End Select

                SLCT.SELECT_ &= "" & vbNewLine

                ' The display text is never run with parameters, so each placeholder is replaced
                ' by a literal. Replace changes every occurrence, including any placeholder
                ' written inside Where_.
                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@AC_FinancialYear_ID", CStr(PublicVariables.CurrentFinancialYearInfo_.RowID)), "")

                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@GN_Company_ID", CStr(PublicVariables.CurrentCompanyInfo_.RowID)), "")

                ' Dates become quoted literals with inner quotes doubled. For example, an input
                ' a'b turns into 'a''b'.
                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")

                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")

                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@DocNo_1", CStr(DocNo_1_)), "")

                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@DocNo_2", CStr(DocNo_2_)), "")

                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@RowLevel", CStr(RowLevel_)), "")

                ' The column name ATP.AC_AccountTree_ID_RowLevel has no @, so this replacement and
                ' the @RowLevel one above leave it intact.
                SLCT.SELECT_ = Validating.GetStringValue(SLCT.SELECT_.Replace("@AC_AccountTree_ID_RowLevel", CStr(AC_AccountTree_ID_)), "")


                cn_.Open()
                Cm.Connection = cn_
                Cm.CommandType = CommandType.Text
                ' The timeout is in seconds, which allows long report queries.
                Cm.CommandTimeout = 2000
                ' The text that runs is strQry, with real parameters. SLCT.SELECT_ is only
                ' returned.
                Cm.CommandText = strQry

                With Cm
                    ' All eight parameters are added whatever the mode or search type.
                    ' AddWithValue infers SQL types from the VB values, so FDate is sent as a
                    ' string and DocNo as a 64-bit integer.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    .Parameters.AddWithValue("@RowLevel", RowLevel_)
                End With


                Adp.SelectCommand = Cm
                ' The connection is already open, so Fill uses it and leaves it open for the
                ' Finally block to close.
                Adp.Fill(dt_)


            Catch ex As SqlClient.SqlException
                ' The error number combines the VB Err number and the provider error code. Nothing
                ' is rethrown, so the loop below still runs over whatever rows were filled,
                ' possibly none.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarKolMoeinTafsili"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    ' Entering a Catch block sets the VB Err object, so Err.Description and
                    ' Err.Number describe this exception.
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarKolMoeinTafsili"
                End With

            Finally
                ' The connection is closed only if it is open, because Open may itself have
                ' failed.
                Cm.Dispose()
                Adp.Dispose()
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try

            ' This accumulates the running balance from the opening MonBed_. Starting at 100, a
            ' row with debit 50 and credit 200 gives -50, so Mondeh is 50 with the credit label. A
            ' next row with debit 80 gives 30, with the debit label.
            For i = 0 To dt_.Rows.Count - 1

                ' A NULL sum reads as 0, so such a row leaves the balance unchanged.
                BedTot_ = Validating.GetNumericValue(dt_.Rows(i)("BedTot"), 0D)
                BesTot_ = Validating.GetNumericValue(dt_.Rows(i)("BesTot"), 0D)

                MonBed_ = MonBed_ + BedTot_ - BesTot_

                ' Mondeh stores the magnitude, and the sign is expressed only through MondehType.
                dt_.Rows(i)("Mondeh") = Math.Abs(MonBed_)

                If MonBed_ > 0 Then
                    dt_.Rows(i)("MondehType") = "بدهکار"

                ElseIf MonBed_ < 0 Then
                    dt_.Rows(i)("MondehType") = "بستانکار"

                ElseIf MonBed_ = 0 Then
                    dt_.Rows(i)("MondehType") = "بدون مانده"

                End If

            Next

            ' Marks the Mondeh edits as unchanged, so the returned table shows no pending
            ' modifications.
            dt_.AcceptChanges()
            SLCT.dt = dt_
            Return SLCT

        End Function

    End Class

End Namespace
