Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace Accounting
    Partial Public Class AC_Reports


        ''' <summary>
        ''' Runs a ledger query over the detail rows that sit under the account in
        ''' AC_AccountTree_ID_ at that account's tree level, for the current company and financial
        ''' year. It then walks the rows in the order they come back and adds a running balance,
        ''' starting from MonBed_. It returns both the filled table in dt and a separate
        ''' ready-to-run SQL text in SELECT_. Errors are written to Err_ and are not rethrown, so
        ''' the caller must check Err_ as well as the table.
        ''' </summary>
        Public Function DaftarHesab(ByVal AC_AccountTree_ID_ As Long _
                                  , ByVal MonBed_ As Decimal _
                                  , ByVal FDate_1_ As String _
                                  , ByVal FDate_2_ As String _
                                  , ByVal DocNo_1_ As Long _
                                  , ByVal DocNo_2_ As Long _
                                  , ByVal IsShowDocDSourceInfo_ As Boolean _
                                  , ByVal IsAccountingAndAutomationPriceDiffer_ As Boolean _
                                  , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                                  , ByVal SortString_ As String _
                                  , ByVal Where_ As String) As ERP_Common.General.SelectOutPuts

            ' R_ carries two results: dt, the rows the method fetches and enriches, and SELECT_, a
            ' standalone query the method builds but never runs.
            Dim R_ As New ERP_Common.General.SelectOutPuts

            Dim dt_ As New DataTable
            Dim da_ As New SqlClient.SqlDataAdapter
            ' The connection is opened only after all the SQL text is built, and the Finally block
            ' closes it.
            Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand As New SqlClient.SqlCommand

            Try

                Dim _Sql_ As String = ""
                Dim _SqlGroupByRowID_ As String = ""
                Dim _SqlFact_ As String = ""


                ' _SqlFact_ is the inner query that both the executed command and SELECT_ wrap as
                ' derived table Q, so a column added here appears in both outer queries.
                _SqlFact_ &= "SELECT A.RowID" & vbCrLf
                _SqlFact_ &= ",ISNULL(A.AC_Fix_AutoDoc_ID,0) AS AC_Fix_AutoDoc_ID" & vbCrLf

                ' The two branches return the same three column names, so the outer queries and
                ' the difference filter find the same columns whichever way the flag is set.
                If (IsShowDocDSourceInfo_) Then
                    _SqlFact_ &= ",FS.RowName AS GN_Fix_Systems_ID_N" & vbCrLf
                    _SqlFact_ &= ",FAD.Caption AS AC_Fix_AutoDoc_ID_N" & vbCrLf

                    ' The CASE reads the amount from whichever join alias matches the row's
                    ' AC_Fix_AutoDoc_ID, and any code not listed gives 0. For example, a row with
                    ' code 38 takes BAT_5.OutPrice, and a row with code 13 takes CRH_3.Tot through
                    ' the cheque detail-to-header hop.
                    _SqlFact_ &= ",CASE " & vbCrLf
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 34 THEN BAT_1.InPrice" & vbCrLf '' ورود کالا 
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 35 THEN BAT_2.InPrice" & vbCrLf '' تنزیل خرید 
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 36 THEN BAT_3.InPrice" & vbCrLf '' خرید فاکتور
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 37 THEN BAT_4.OutPrice" & vbCrLf '' تنزیل فروش
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 38 THEN BAT_5.OutPrice" & vbCrLf '' فروش 
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 39 THEN CRH_1.Tot" & vbCrLf '' برگشت چک فروش
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 40 THEN BAT_6.OutPrice" & vbCrLf '' خروج کالا 
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 41 THEN BL_1.LoanTot" & vbCrLf '' وام های دریافتی
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 42 THEN BLP_1.LoanPaymentTot" & vbCrLf '' اقساط بابت اصل وام دریافتی
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 43 THEN BLP_2.LoanPaymentTot" & vbCrLf '' سپرده تضمین وام دریافتی
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 44 THEN BLP_3.LoanPaymentTot" & vbCrLf '' سود تسهیلات مالی یا وام دریافتی
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 45 THEN CRH_2.Tot" & vbCrLf '' وصول چک دریافتی
                    _SqlFact_ &= "WHEN A.AC_Fix_AutoDoc_ID = 13 THEN CRH_3.Tot" & vbCrLf '' وصول چک دریافتی
                    _SqlFact_ &= "ELSE 0" & vbCrLf
                    _SqlFact_ &= "END AS AC_Fix_AutoDoc_Price" & vbCrLf

                Else
                    _SqlFact_ &= ",N'' AS GN_Fix_Systems_ID_N" & vbCrLf
                    _SqlFact_ &= ",N'' AS AC_Fix_AutoDoc_ID_N" & vbCrLf
                    ' MONEY keeps this placeholder numeric, like the CASE result in the other
                    ' branch.
                    _SqlFact_ &= ",CAST(0 AS MONEY) AS AC_Fix_AutoDoc_Price" & vbCrLf
                End If


                _SqlFact_ &= ",A.SortInDocH" & vbCrLf
                _SqlFact_ &= ",A.AC_AccountTree_ID" & vbCrLf

                _SqlFact_ &= ",A.BedTot" & vbCrLf
                _SqlFact_ &= ",A.BesTot" & vbCrLf
                _SqlFact_ &= ",A.Tot" & vbCrLf

                ' Mondeh and MondehType are empty slots that the running-balance loop after the
                ' query fills in. They must exist in the result, and the MONEY cast gives Mondeh a
                ' decimal column for Math.Abs(MonBed_).
                _SqlFact_ &= ",CAST(0 AS MONEY) AS Mondeh" & vbCrLf
                _SqlFact_ &= ",N'' AS MondehType" & vbCrLf

                _SqlFact_ &= ",A.RowDesc" & vbCrLf
                _SqlFact_ &= ",DH.FDate" & vbCrLf
                _SqlFact_ &= ",DH.MDate" & vbCrLf
                _SqlFact_ &= ",DH.DocNo" & vbCrLf

                _SqlFact_ &= ",DH.RowDesc AS AC_DocH_RowDesc" & vbCrLf

                _SqlFact_ &= ",AT.FullRowCode" & vbCrLf
                _SqlFact_ &= ",AT.FullRowName" & vbCrLf
                ' The level account's remained type defaults to 1 when AT2 finds no row.
                _SqlFact_ &= ",ISNULL(AT2.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
                _SqlFact_ &= ",ATP.AC_AccountTree_ID_RowLevel" & vbCrLf
                _SqlFact_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf


                ' Each row here is one detail line. The joins are LEFT, but the WHERE test on ATP
                ' (and on DH when a range filter is chosen) still drops rows whose join finds
                ' nothing.
                _SqlFact_ &= "FROM AC_DocD A" & vbCrLf

                _SqlFact_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf


                _SqlFact_ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf

                ' The subquery reads the level of the requested account, so ATP yields the path
                ' row of the posted account at that same level. The WHERE clause then keeps only
                ' rows whose path entry at that level is the requested account itself.
                _SqlFact_ &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID = A.AC_AccountTree_ID AND ATP.RowLevel = (SELECT ACAT.RowLevel FROM AC_AccountTree ACAT WHERE (ACAT.RowID = @AC_AccountTree_ID_RowLevel))" & vbCrLf
                _SqlFact_ &= "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf

                _SqlFact_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf

                If (IsShowDocDSourceInfo_) Then
                    _SqlFact_ &= "LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbCrLf

                    ' Each join also tests AC_Fix_AutoDoc_ID, so an AutoDocID is read only against
                    ' the table for its own code. Without that test, the same number would match
                    ' unrelated rows in the other source tables.
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_1 ON A.AutoDocID = BAT_1.RowID AND A.AC_Fix_AutoDoc_ID = 34" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_2 ON A.AutoDocID = BAT_2.RowID AND A.AC_Fix_AutoDoc_ID = 35" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_3 ON A.AutoDocID = BAT_3.RowID AND A.AC_Fix_AutoDoc_ID = 36" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_4 ON A.AutoDocID = BAT_4.RowID AND A.AC_Fix_AutoDoc_ID = 37" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_5 ON A.AutoDocID = BAT_5.RowID AND A.AC_Fix_AutoDoc_ID = 38" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN TR_ChequeRecH CRH_1 ON A.AutoDocID = CRH_1.RowID AND A.AC_Fix_AutoDoc_ID = 39" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_AccountTransaction BAT_6 ON A.AutoDocID = BAT_6.RowID AND A.AC_Fix_AutoDoc_ID = 40" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_Loan BL_1 ON A.AutoDocID = BL_1.RowID AND A.AC_Fix_AutoDoc_ID = 41" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_LoanPayment BLP_1 ON A.AutoDocID = BLP_1.RowID AND A.AC_Fix_AutoDoc_ID = 42" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_LoanPayment BLP_2 ON A.AutoDocID = BLP_2.RowID AND A.AC_Fix_AutoDoc_ID = 43" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN BN_LoanPayment BLP_3 ON A.AutoDocID = BLP_3.RowID AND A.AC_Fix_AutoDoc_ID = 44" & vbCrLf

                    _SqlFact_ &= "LEFT JOIN TR_ChequeRecH CRH_2 ON A.AutoDocID = CRH_2.RowID AND A.AC_Fix_AutoDoc_ID = 45" & vbCrLf
                    ' For code 13, AutoDocID points at a cheque detail row, and the amount comes
                    ' from its header through CRD_1.TR_ChequeRecH_ID. CRD_1 is null for every
                    ' other code, so CRH_3 is null too.
                    _SqlFact_ &= "LEFT JOIN TR_ChequeRecD CRD_1 ON A.AutoDocID = CRD_1.RowID AND A.AC_Fix_AutoDoc_ID = 13" & vbCrLf
                    _SqlFact_ &= "LEFT JOIN TR_ChequeRecH CRH_3 ON CRD_1.TR_ChequeRecH_ID = CRH_3.RowID" & vbCrLf
                End If

                ' Company and financial year come from the current session objects through
                ' parameters, not from the method's arguments.
                _SqlFact_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _SqlFact_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                _SqlFact_ &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbCrLf

                ' Only one range filter is added. Any other SearchDocs_ value adds none, and the
                ' rows cover the whole financial year.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.FilterByDocDate
                        _SqlFact_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.FilterByDocNo
                        _SqlFact_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                End Select

                _SqlFact_ &= vbCrLf

                ' The isolation setting goes only into the executed command, so those reads may
                ' include uncommitted rows. SELECT_ does not carry it.
                _Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _Sql_ &= _SqlGroupByRowID_ & vbCrLf
                _Sql_ &= "SELECT * FROM " & vbCrLf
                _Sql_ &= "(" & _SqlFact_ & ")Q" & vbCrLf
                ' WHERE (1=1) lets Where_ and the difference filter be added as fragments that
                ' start with AND. Where_ is pasted verbatim, so it must be empty or begin with
                ' AND.
                _Sql_ &= "WHERE (1=1) " & vbCrLf

                If (IsShowDocDSourceInfo_) Then
                    ' The difference filter needs both flags. Unmatched codes give a price of 0,
                    ' so any such row with a nonzero Tot passes, while code 40 rows are always
                    ' left out.
                    If (IsAccountingAndAutomationPriceDiffer_) Then
                        _Sql_ &= "AND ((Tot <> AC_Fix_AutoDoc_Price) AND (AC_Fix_AutoDoc_ID <> 40) )" & vbCrLf
                    End If
                End If

                ' SortString_ is pasted verbatim and must be empty or a full ORDER BY clause. It
                ' sets the order in which the running balance builds up; when it is empty, that
                ' order is not defined.
                _Sql_ &= Where_ & vbCrLf
                _Sql_ &= SortString_ & vbCrLf
                _Sql_ &= vbCrLf

                ' SELECT_ reuses _SqlFact_ and Where_ but not SortString_ or the difference
                ' filter, and it has a fixed order. It also leaves out Mondeh, so it carries no
                ' running balance.
                R_.SELECT_ &= vbCrLf
                R_.SELECT_ &= "SELECT TOP(999999999)   " & vbCrLf
                R_.SELECT_ &= " FDate AS [تاریخ] " & vbCrLf
                R_.SELECT_ &= ",SortInDocH AS [مرتب سازی] " & vbCrLf
                R_.SELECT_ &= ",DocNo AS [شماره سند] " & vbCrLf
                R_.SELECT_ &= ",BedTot AS [مبلغ بدهکار] " & vbCrLf
                R_.SELECT_ &= ",BesTot AS [مبلغ بستانکار] " & vbCrLf
                R_.SELECT_ &= ",RowDesc AS [شرح آرتیکل] " & vbCrLf
                R_.SELECT_ &= ",AC_DocH_RowDesc AS [شرح سند] " & vbCrLf
                R_.SELECT_ &= ",FullRowCode AS [کد حساب] " & vbCrLf
                R_.SELECT_ &= ",FullRowName AS [نام حساب] " & vbCrLf
                R_.SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbCrLf
                ' FDate is read as fixed-position text, with year at characters 1-4, month at 6-7
                ' and day at 9-10. For a value shaped YYYY/MM/DD with month 07, the quarter number
                ' is 3 and the year-and-month column is the first seven characters.
                R_.SELECT_ &= ",SUBSTRING(FDate,1, 4) AS [سال]" & vbCrLf
                ' Months are grouped three at a time into four seasons. A month outside '01'-'12'
                ' gives NULL here and in the two CASE blocks that follow.
                R_.SELECT_ &= ",CASE " & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf
                R_.SELECT_ &= "END AS [فصل]" & vbCrLf
                R_.SELECT_ &= ",CASE " & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbCrLf
                R_.SELECT_ &= "END AS [عدد فصل]" & vbCrLf
                R_.SELECT_ &= ",CASE " & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf
                R_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf
                R_.SELECT_ &= "END AS [نام ماه]" & vbCrLf
                R_.SELECT_ &= ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbCrLf
                R_.SELECT_ &= ",SUBSTRING(FDate,9, 2) AS [روز]" & vbCrLf
                R_.SELECT_ &= ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbCrLf
                R_.SELECT_ &= ",CASE " & vbCrLf
                ' DATENAME returns weekday names in the session language, so these English
                ' comparisons match only under an English session language and give NULL
                ' otherwise. Numbering starts with Saturday as '01'.
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN 'شنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN 'یکشنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Monday' THEN 'دو شنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Friday' THEN 'جمعه'" & vbCrLf
                R_.SELECT_ &= "END AS [نام روز هفته]" & vbCrLf
                R_.SELECT_ &= ",CASE " & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN '01'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN '02'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Monday' THEN '03'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN '04'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN '05'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN '06'" & vbCrLf
                R_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Friday' THEN '07'" & vbCrLf
                R_.SELECT_ &= "END AS [عدد روز هفته]" & vbCrLf
                ' Day of year and week number are taken from the MDate column, not FDate, and
                ' DATENAME returns them as text.
                R_.SELECT_ &= ",DATENAME(dy,MDate) AS [روز سال]" & vbCrLf
                R_.SELECT_ &= ",DATENAME(wk,MDate) AS [هفته]" & vbCrLf
                R_.SELECT_ &= vbCrLf

                R_.SELECT_ &= "FROM " & vbCrLf
                R_.SELECT_ &= "(" & _SqlFact_ & ")Q" & vbCrLf
                R_.SELECT_ &= "WHERE (1=1) " & vbCrLf
                R_.SELECT_ &= Where_ & vbCrLf
                R_.SELECT_ &= "ORDER BY FDate ASC, SortInDocH ASC" & vbCrLf
                R_.SELECT_ &= vbCrLf


                ' Each placeholder in SELECT_ is replaced with a literal so the text runs without
                ' parameters. The Long values are turned into text implicitly, and the date
                ' strings are quoted with their single quotes doubled, so for example O'X becomes
                ' 'O''X'.
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@GN_Company_ID", CurrentCompanyInfo_.RowID), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@DocNo_1", DocNo_1_), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@DocNo_2", DocNo_2_), "")
                R_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(R_.SELECT_.Replace("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_), "")

                ''----OPEN CONNECTION
                SqlConnection1.Open()

                ' The executed command keeps real parameters with the same names as the
                ' placeholders that SELECT_ replaced. All seven are always added even when the
                ' chosen filter uses none of the date or number ones, and CommandTimeout is in
                ' seconds.
                With SqlCommand
                    .Connection = SqlConnection1
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = _Sql_
                    ' AddWithValue infers the SQL type from the .NET value, so Long IDs bind as
                    ' bigint and the date strings as nvarchar.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)

                End With

                da_.SelectCommand = SqlCommand
                ' The connection is already open, so Fill leaves it open and the Finally block
                ' closes it.
                da_.Fill(dt_)

            Catch ex As SqlClient.SqlException
                ' The error is recorded in Err_ and not rethrown, so execution goes on to the
                ' balance loop with whatever dt_ holds, usually no rows.
                With Err_
                    .ErrDesc = ex.Message
                    ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with a
                    ' slash.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarHesab"
                End With
            Catch ex As Exception
                With Err_
                    ' Err.Description and Err.Number come from the VB Err object, which holds the
                    ' exception just caught.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarHesab"
                End With
            Finally
                ' The Finally block runs on success and failure alike, so the connection is
                ' released even when Fill throws.
                SqlCommand.Dispose()
                da_.Dispose()
                If (SqlConnection1.State = ConnectionState.Open) Then
                    SqlConnection1.Close()
                End If
            End Try


            ' MonBed_ starts as the caller's opening balance and, row by row, adds debit and
            ' subtracts credit. For example, starting at 100, a row with BesTot 250 leaves -150
            ' (Mondeh 150, credit label). A next row with BedTot 200 gives 50 (Mondeh 50, debit
            ' label).
            For i_ As Integer = 0 To dt_.Rows.Count - 1

                Dim _Bedehkar_ As Decimal
                Dim _Bestankar_ As Decimal

                ' A null or non-numeric amount falls back to 0, so it leaves the balance
                ' unchanged.
                _Bedehkar_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_.Rows(i_).Item("BedTot"), 0)
                _Bestankar_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_.Rows(i_).Item("BesTot"), 0)

                MonBed_ = MonBed_ + _Bedehkar_ - _Bestankar_

                ' Mondeh holds only the size of the balance, and its sign is carried by the
                ' MondehType label.
                dt_.Rows(i_).Item("Mondeh") = Math.Abs(MonBed_)

                ' The three tests cover positive, negative and zero, so every row gets a label.
                If (MonBed_ > 0) Then
                    dt_.Rows(i_).Item("MondehType") = "بدهکار"
                ElseIf (MonBed_ < 0) Then
                    dt_.Rows(i_).Item("MondehType") = "بستانکار"
                ElseIf (MonBed_ = 0) Then
                    dt_.Rows(i_).Item("MondehType") = "بدون مانده"
                End If
            Next

            ' AcceptChanges marks the computed balances as unchanged, so consumers that check
            ' RowState do not see the rows as edited.
            dt_.AcceptChanges()

            ' dt is set even after a caught error, in which case it is usually empty and the
            ' reason is in Err_.
            R_.dt = dt_

            Return R_

        End Function

    End Class
End Namespace
