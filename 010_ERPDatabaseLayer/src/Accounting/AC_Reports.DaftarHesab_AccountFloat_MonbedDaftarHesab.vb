Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common
Imports ERP_Common.Enums

Namespace Accounting
    Partial Public Class AC_Reports

        ''' <summary>
        ''' Lists the articles of one floating account (AC_AccountFloat_ID on the article rows) and
        ''' returns them in OutPut_.dt with a running balance on each row. OutPut_.SELECT_ holds a
        ''' standalone SQL text of the same listing, with Persian captions and date-part columns.
        ''' MonBed_ is the balance carried in before the first row. An AC_AccountTree_ID_ of -1 or
        ''' less applies no tree filter. SearchDocs_ chooses whether a date range, a document-number
        ''' range or neither limits the rows. Where_ is added as raw SQL after WHERE (1=1), so it
        ''' must begin with a connector such as AND.
        ''' </summary>
        Public Function DaftarHesab_AccountFloat(AC_AccountFloat_ID_ As Long _
                            , AC_AccountTree_ID_ As Long _
                            , ByVal MonBed_ As Decimal _
                            , FDate_1_ As String _
                            , FDate_2_ As String _
                            , DocNo_1_ As Long _
                            , DocNo_2_ As Long _
                            , IsShowAllAC_FinancialYear_ As Boolean _
                            , ByVal SearchDocs_ As SearchDocs _
                            , Where_ As String) _
                            As ERP_Common.General.SelectOutPuts


            ' OutPut_ carries both results. If the query fails, dt has no rows, and the balance
            ' loop below then does nothing.
            Dim OutPut_ As New ERP_Common.General.SelectOutPuts
            Dim dt As New DataTable
            Dim Adp As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Sq As New SqlCommand
            Try
                'عملیات جستجوی آرتیکل
                Dim _selectQueryPart_ As String = ""

                Dim Query_ As String = ""

                ' Query_ is the inner query used by both the executed command and the SELECT_
                ' text, so a column added here can be used by both outer selects.
                Query_ &= "SELECT A.RowID" & vbNewLine
                Query_ &= ",A.SortInDocH" & vbNewLine
                Query_ &= ",A.AC_AccountTree_ID" & vbNewLine
                Query_ &= ",A.BedTot" & vbNewLine
                Query_ &= ",A.BesTot" & vbNewLine
                ' Mondeh and MondehType are typed placeholder columns. They exist so the filled
                ' DataTable already has somewhere to store the running balance and its side after
                ' the fill.
                Query_ &= ",CAST(0 AS MONEY) AS Mondeh" & vbNewLine
                Query_ &= ",N'' AS MondehType" & vbNewLine
                Query_ &= ",A.RowDesc" & vbNewLine
                Query_ &= ",DH.FDate" & vbNewLine
                Query_ &= ",DH.MDate" & vbNewLine
                Query_ &= ",DH.DocNo" & vbNewLine
                Query_ &= ",DH.RowDesc AS AC_DocH_RowDesc" & vbNewLine

                Query_ &= ",AT.FullRowCode" & vbNewLine
                Query_ &= ",AT.FullRowName" & vbNewLine
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine

                Query_ &= "FROM AC_DocD A" & vbNewLine
                Query_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                Query_ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                ' The path join is added only when a tree node is given. The subquery reads that
                ' node's RowLevel, so each article joins to its own path entry at that same depth.
                If AC_AccountTree_ID_ > -1 Then
                    Query_ &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID = A.AC_AccountTree_ID AND ATP.RowLevel = (SELECT ACAT.RowLevel FROM AC_AccountTree ACAT WHERE (ACAT.RowID = @AC_AccountTree_ID_RowLevel))" & vbNewLine
                End If
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' When all financial years are shown, the year clause is left out, and only the
                ' company and floating-account filters remain.
                If IsShowAllAC_FinancialYear_ = False Then
                    Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                End If
                Query_ &= "AND (A.AC_AccountFloat_ID = @AC_AccountFloat_ID)" & vbNewLine

                ' Keeps only articles whose path entry at the node's depth is the node itself.
                ' Example: if the node is RowID 40 at level 2, an article whose level-2 ancestor
                ' is 40 is kept, and one under any other level-2 account is dropped.
                If AC_AccountTree_ID_ > -1 Then
                    Query_ &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                End If

                ' SearchDocs.None adds no range clause, but both ranges are still bound as
                ' parameters below.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.FDate
                        Query_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                    Case Enums.SearchDocs.DocNo
                        Query_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                    Case Enums.SearchDocs.None
                End Select
                Query_ &= "" & vbNewLine

                Dim Str_Sq As String = ""

                ' READ UNCOMMITTED lets the report read without waiting on locks from open
                ' transactions, so it may include article rows that are not yet committed.
                Str_Sq &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Sq &= _selectQueryPart_ & vbNewLine
                Str_Sq &= "SELECT * FROM " & vbNewLine
                Str_Sq &= "(" & Query_ & ")Q" & vbNewLine
                Str_Sq &= "WHERE (1=1) " & vbNewLine
                Str_Sq &= Where_ & vbNewLine
                ' The running balance below depends on this order: rows are added by date, then
                ' document number, then position inside the document.
                Str_Sq &= "ORDER BY FDate ASC, DocNo ASC, SortInDocH ASC" & vbNewLine
                Str_Sq &= "" & vbNewLine

                ' SELECT_ is not executed here. It projects the inner query under Persian captions
                ' and adds calendar breakdown columns.
                OutPut_.SELECT_ &= "" & vbNewLine

                OutPut_.SELECT_ &= "SELECT TOP(999999999)   " & vbNewLine
                OutPut_.SELECT_ &= " FDate AS [تاریخ] " & vbNewLine
                OutPut_.SELECT_ &= ",SortInDocH AS [مرتب سازی] " & vbNewLine
                OutPut_.SELECT_ &= ",DocNo AS [شماره سند] " & vbNewLine
                OutPut_.SELECT_ &= ",BedTot AS [مبلغ بدهکار] " & vbNewLine
                OutPut_.SELECT_ &= ",BesTot AS [مبلغ بستانکار] " & vbNewLine
                OutPut_.SELECT_ &= ",RowDesc AS [شرح آرتیکل] " & vbNewLine
                OutPut_.SELECT_ &= ",AC_DocH_RowDesc AS [شرح سند] " & vbNewLine
                OutPut_.SELECT_ &= ",FullRowCode AS [کد حساب] " & vbNewLine
                OutPut_.SELECT_ &= ",FullRowName AS [نام حساب] " & vbNewLine
                OutPut_.SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbNewLine

                ' These columns read FDate by character position, which assumes text laid out as
                ' yyyy/mm/dd: year at 1-4, month at 6-7, day at 9-10. Example: '1402/05/17' gives
                ' year 1402, month '05' (season 2 and the fifth month name) and day '17'.
                OutPut_.SELECT_ &= ",SUBSTRING(FDate,1, 4) AS [سال]" & vbNewLine
                ' Months 01-03, 04-06, 07-09 and 10-12 map to the four seasons. Any other month
                ' text gives NULL.
                OutPut_.SELECT_ &= ",CASE " & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine
                OutPut_.SELECT_ &= "END AS [فصل]" & vbNewLine

                OutPut_.SELECT_ &= ",CASE " & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbNewLine
                OutPut_.SELECT_ &= "END AS [عدد فصل]" & vbNewLine


                OutPut_.SELECT_ &= ",CASE " & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
                OutPut_.SELECT_ &= "END AS [نام ماه]" & vbNewLine
                OutPut_.SELECT_ &= ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbNewLine
                OutPut_.SELECT_ &= ",SUBSTRING(FDate,9, 2) AS [روز]" & vbNewLine
                OutPut_.SELECT_ &= ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbNewLine
                ' The weekday comes from MDate through DATENAME, which returns names in the
                ' session language. Only English names match these cases; otherwise both weekday
                ' columns are NULL. Numbering runs from Saturday = '01' to Friday = '07'.
                OutPut_.SELECT_ &= ",CASE " & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN 'شنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN 'یکشنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Monday' THEN 'دو شنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN 'سه شنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN 'چهارشنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN 'پنجشنبه'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Friday' THEN 'جمعه'" & vbNewLine
                OutPut_.SELECT_ &= "END AS [نام روز هفته]" & vbNewLine
                OutPut_.SELECT_ &= ",CASE " & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN '01'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN '02'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Monday' THEN '03'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN '04'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN '05'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN '06'" & vbNewLine
                OutPut_.SELECT_ &= "	WHEN DATENAME(dw,MDate) = 'Friday' THEN '07'" & vbNewLine
                OutPut_.SELECT_ &= "END AS [عدد روز هفته]" & vbNewLine
                ' Day of year and week number come from MDate as text, not from FDate.
                OutPut_.SELECT_ &= ",DATENAME(dy,MDate) AS [روز سال]" & vbNewLine
                OutPut_.SELECT_ &= ",DATENAME(wk,MDate) AS [هفته]" & vbNewLine
                OutPut_.SELECT_ &= "" & vbNewLine

                OutPut_.SELECT_ &= "FROM " & vbNewLine
                OutPut_.SELECT_ &= "(" & Query_ & ")Q" & vbNewLine
                OutPut_.SELECT_ &= "WHERE (1=1) " & vbNewLine
                OutPut_.SELECT_ &= "" & Where_ & "" & vbNewLine
                ' This text is ordered by FDate, then SortInDocH; DocNo is not part of the order.
                OutPut_.SELECT_ &= "ORDER BY FDate ASC, SortInDocH ASC" & vbNewLine
                OutPut_.SELECT_ &= "" & vbNewLine

                ' SELECT_ carries no parameter collection, so each placeholder is replaced by a
                ' literal value. Ids and document numbers go in as bare numbers. The two dates are
                ' quoted, with any single quote doubled. Company and year come from the same
                ' session values as the parameters bound below.
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID), "")
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID), "")
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@DocNo_1", DocNo_1_), "")
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@DocNo_2", DocNo_2_), "")

                ' The placeholder appears in the text only when the tree join and filter were
                ' added, so for -1 this replacement changes nothing.
                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_), "")

                OutPut_.SELECT_ = GetStringValue(OutPut_.SELECT_.Replace("@AC_AccountFloat_ID", AC_AccountFloat_ID_), "")


                ' Only Str_Sq is executed; SELECT_ goes back to the caller as text.
                Cn.Open()
                Sq.Connection = Cn
                Sq.CommandType = CommandType.Text
                ' CommandTimeout is in seconds.
                Sq.CommandTimeout = 2000
                Sq.CommandText = Str_Sq

                ' All eight parameters are bound whatever options were chosen. The server ignores
                ' any that the text does not reference.
                With Sq
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                End With
                Adp.SelectCommand = Sq
                Adp.Fill(dt)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarHesab_AccountFloat"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.DaftarHesab_AccountFloat"
                End With
            Finally
                Sq.Dispose()
                Adp.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            'محاسبه مانده
            For I = 0 To dt.Rows.Count - 1
                ' Each row adds its debit minus credit to MonBed_, which starts at the carried-in
                ' balance. Null amounts count as 0. MonBed_ is ByVal, so the caller's variable
                ' does not change.
                Dim BedTot As Decimal = GetNumericValue(dt.Rows(I).Item("BedTot"), 0)
                Dim BesTot As Decimal = GetNumericValue(dt.Rows(I).Item("BesTot"), 0)

                MonBed_ = MonBed_ + BedTot - BesTot
                ' Mondeh stores the size of the balance and MondehType its side. Example: carried
                ' in 100, a row with BedTot 50 gives 150 debit (بدهکار). A next row with BesTot
                ' 200 gives -50, stored as 50 credit (بستانکار). Exactly 0 gives بدون مانده.
                dt.Rows(I).Item("Mondeh") = Math.Abs(MonBed_)
                If MonBed_ > 0 Then
                    dt.Rows(I).Item("MondehType") = "بدهکار"
                ElseIf MonBed_ < 0 Then
                    dt.Rows(I).Item("MondehType") = "بستانکار"
                ElseIf MonBed_ = 0 Then
                    dt.Rows(I).Item("MondehType") = "بدون مانده"
                End If

            Next
            ' AcceptChanges makes the written balances the rows' original values, so the rows no
            ' longer show as modified.
            dt.AcceptChanges()

            OutPut_.dt = dt
            Return OutPut_
        End Function

        ''' <summary>
        ''' Returns debit minus credit for every account under one tree node, for the current
        ''' company and financial year. With SearchDocs.FDate or SearchDocs.DocNo it covers
        ''' documents before a date or document number, or up to and including it when the Boolean
        ''' is True. With SearchDocs.None it sums the whole year. On failure the result stays 0 and
        ''' the error is written to Err_.
        ''' </summary>
        Public Function MonbedDaftarHesab(
                            AC_AccountTree_ID_ As Long _
                            , FDate_1_ As String _
                            , DocNo_1_ As Long _
                            , ByVal SearchDocs_ As SearchDocs _
                            , CalculateCuurentDateOrCurrentDocNo_ As Boolean _
                            , Where_ As String) _
                            As Decimal


            Dim Monbed_ As Decimal = 0
            Dim Cn As New SqlConnection(CnString)
            Dim Sq As New SqlCommand

            Try

                Dim Query_ As String = ""
                ' @RowLevel is the depth of the given node. If no node has that RowID, it stays
                ' NULL. The path join then matches nothing, every article fails the path filter,
                ' and the ISNULL-wrapped sums give 0.
                Query_ &= "DECLARE @RowLevel AS TINYINT" & vbNewLine
                Query_ &= "SELECT @RowLevel = A.RowLevel FROM AC_AccountTree A WHERE (A.RowID = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                Query_ &= "" & vbNewLine

                Dim _qFrom_ As String = ""
                ' The inner query always returns exactly one aggregate row, even when no articles
                ' match.
                _qFrom_ &= "SELECT ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbNewLine
                _qFrom_ &= "FROM AC_DocD A" & vbNewLine
                _qFrom_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                _qFrom_ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                _qFrom_ &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID = A.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                _qFrom_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                _qFrom_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                ' Unlike DaftarHesab_AccountFloat, this tree filter is always applied, and there
                ' is no floating-account or all-years option.
                _qFrom_ &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                Select Case SearchDocs_
                    Case Enums.SearchDocs.FDate
                        ' Example: with FDate_1 = '1402/05/01', True includes documents dated that
                        ' day. False stops before it, which gives the balance brought forward to
                        ' the start of that day.
                        If CalculateCuurentDateOrCurrentDocNo_ = True Then
                            _qFrom_ &= "AND (DH.FDate <= @FDate_1 )" & vbNewLine
                        Else
                            _qFrom_ &= "AND (DH.FDate < @FDate_1 )" & vbNewLine
                        End If
                    Case Enums.SearchDocs.DocNo
                        If CalculateCuurentDateOrCurrentDocNo_ = True Then
                            _qFrom_ &= "AND (DH.DocNo <= @DocNo_1 )" & vbNewLine
                        Else
                            _qFrom_ &= "AND (DH.DocNo < @DocNo_1 )" & vbNewLine
                        End If
                    Case Enums.SearchDocs.None
                End Select
                _qFrom_ &= "" & vbNewLine

                Dim Str_Sq As String = ""
                Str_Sq &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Sq &= Query_ & vbNewLine
                Str_Sq &= "SELECT * FROM " & vbNewLine
                Str_Sq &= "(" & _qFrom_ & ")Q" & vbNewLine
                Str_Sq &= "WHERE (1=1) " & vbNewLine
                ' Where_ filters the single aggregate row through its MonBed column. If it removes
                ' the row, ExecuteScalar returns nothing and the fallback 0 is used.
                Str_Sq &= Where_ & vbNewLine
                Str_Sq &= "" & vbNewLine
                Str_Sq &= "" & vbNewLine

                Cn.Open()
                Sq.Connection = Cn
                Sq.CommandType = CommandType.Text
                Sq.CommandTimeout = 2000
                Sq.CommandText = Str_Sq

                With Sq
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                End With
                ' ExecuteScalar reads the first column of the first row, which is the MonBed
                ' value.
                Monbed_ = GetNumericValue(Sq.ExecuteScalar, 0)

            Catch ex As SqlException
                ' As above, the error is recorded in Err_ and not rethrown, and the return value
                ' stays 0.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.MonbedDaftarHesab"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.MonbedDaftarHesab"
                End With
            Finally
                Sq.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Monbed_
        End Function
    End Class
End Namespace
