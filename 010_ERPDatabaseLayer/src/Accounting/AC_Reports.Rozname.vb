Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports ERP_Common.Enums
Imports ERP_Common.SharedSubs
Imports ERP_Common.BaseInfo
Imports ERP_Common.NoInfo
Imports ERP_Common.General
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Accounting
Partial Public Class AC_Reports

    ''' <summary>
    ''' Builds a detail-level ledger listing of AC_DocD rows for the current company and financial
    ''' year and returns it two ways. The rows themselves go in dt, filled by running a
    ''' parameterized query. SELECT_ holds a second query text with localized column labels and date
    ''' breakdowns, where each parameter name has been replaced by its literal value. Both texts
    ''' share the same inner select, filter and sort, so a change to one must be mirrored in the
    ''' other.
    ''' </summary>
    Public Function Rozname_1(FDate_1_ As String,
        FDate_2_ As String, DocNo_1_ As Long, DocNo_2_ As Long,
        SearchDocs_ As SearchDocs, Where_ As String, SortFileds_ As String) As ERP_Common.General.SelectOutPuts
        'مشترک

        Dim _Ans As New ERP_Common.General.SelectOutPuts

        ' Stays empty when the query raises a SqlException, because the catch only reports the
        ' error and the table is still returned.
        Dim DT_ As New DataTable
        Dim DA_ As New SqlDataAdapter
        Dim Conn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd1 As New SqlCommand


        ' Only SqlException is caught. Any other exception leaves the method after the Finally
        ' block closes the connection, and the caller gets no result.
        Try

            ' Inner select shared by SqlTxt and SELECT_: all detail columns plus the header's
            ' number, dates and description, and code/name pairs from the lookup tables. Every
            ' join is LEFT, so a detail with a missing lookup row is kept with NULL codes and
            ' names.
            Dim Select_ As String = ""
            Select_ &=
"SELECT A.*" & vbCrLf &
",DH.DocNo" & vbCrLf &
",DH.FDate" & vbCrLf &
",DH.MDate" & vbCrLf &
",DH.RowDesc AS DocH_RowDesc" & vbCrLf &
",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf &
",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf &
",ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf &
",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf &
",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf &
",PV.FullRowName AS AC_Project_ID_N" & vbCrLf &
",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf &
",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf &
",FS.RowName AS GN_Fix_Systems_ID_N" & vbCrLf &
",FAD.Caption AS AC_Fix_AutoDoc_ID_N" & vbCrLf &
",U1.RowName AS InsertedBy_N" & vbCrLf &
"FROM AC_DocD A" & vbCrLf &
"LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf &
"LEFT JOIN AC_AccountTree ATV ON A.AC_AccountTree_ID = ATV.RowID" & vbCrLf &
"LEFT JOIN AC_ExpenseCenter ECV ON A.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf &
"LEFT JOIN AC_Project PV ON A.AC_Project_ID = PV.RowID" & vbCrLf &
"LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf &
"LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbCrLf &
"LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbCrLf &
"LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf &
"WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf &
"AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
            ' Adds the range filter. ByFDate compares FDate as text with BETWEEN, so both bounds
            ' are inclusive and the text must sort the same way as the dates. ByDocNo uses the
            ' number bounds. All, and any other value, add nothing, which leaves the whole
            ' financial year.
            Select Case SearchDocs_

                Case SearchDocs.ByFDate
                    Select_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case SearchDocs.ByDocNo
                    Select_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case SearchDocs.All

            End Select
            Select_ &=
vbCrLf &
vbCrLf

            Dim SqlTxt As String = ""
            ' Dirty reads let the report run without waiting on locks held by open transactions,
            ' but uncommitted rows may appear in the result.
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SqlTxt &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner select as Q lets Where_ and the sort refer to its output aliases,
            ' such as AC_AccountTree_ID_C. Where_ is appended verbatim after WHERE (1=1), so it
            ' has to be empty or start with AND or OR.
            SqlTxt &= "(" & Select_ & ")Q" & vbCrLf
            SqlTxt &= "WHERE (1=1) " & vbCrLf
            SqlTxt &= Where_ & vbCrLf
            ' A blank or whitespace-only SortFileds_ falls back to date, then document number,
            ' then SortInDocH from AC_DocD, which orders lines within each document.
            If SortFileds_.Trim.Length > 0 Then
                SqlTxt &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlTxt &=
"ORDER BY FDate ASC,DocNo ASC,SortInDocH ASC" & vbCrLf
            End If
            SqlTxt &= vbCrLf

            _Ans.SELECT_ &= vbCrLf
            ' FDate is cut by position: characters 1-4 give the year, 6-7 the month, 9-10 the day,
            ' and 1-7 the year plus month. FDate is therefore assumed to be fixed-width year,
            ' month and day with one-character separators. Months 01-03, 04-06, 07-09 and 10-12
            ' map to season numbers 1 to 4 and to one label each; any other month text gives NULL.
            ' The weekday columns compare DATENAME(dw, MDate) against English names, so they
            ' depend on the session language producing those names.
            _Ans.SELECT_ &=
"SELECT TOP(999999999)   " & vbCrLf &
" RowID AS [کد سیستمی] " & vbCrLf &
",Tot AS [مبلغ جزء] " & vbCrLf &
",BedTot AS [مبلغ بدهکار] " & vbCrLf &
",BesTot AS [مبلغ بستانکار] " & vbCrLf &
",RowDesc AS [شرح آرتیکل] " & vbCrLf &
",DocH_RowDesc AS [شرح سند] " & vbCrLf &
",DocNo AS [شماره سند] " & vbCrLf &
",FDate AS [تاریخ] " & vbCrLf &
",SUBSTRING(FDate,1, 4) AS [سال]" & vbCrLf &
",CASE " & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf &
"END AS [فصل]" & vbCrLf &
",CASE " & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbCrLf &
"END AS [عدد فصل]" & vbCrLf &
",CASE " & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf &
"	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf &
"END AS [نام ماه]" & vbCrLf &
",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbCrLf &
",SUBSTRING(FDate,9, 2) AS [روز]" & vbCrLf &
",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbCrLf &
",CASE " & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Saturday' THEN 'شنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Sunday' THEN 'یکشنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Monday' THEN 'دو شنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN 'سه شنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Thursday' THEN 'پنجشنبه'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Friday' THEN 'جمعه'" & vbCrLf &
"END AS [نام روز هفته]" & vbCrLf &
",CASE " & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Saturday' THEN '01'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Sunday' THEN '02'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Monday' THEN '03'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN '04'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN '05'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Thursday' THEN '06'" & vbCrLf &
"	WHEN DATENAME(dw,MDate) = 'Friday' THEN '07'" & vbCrLf &
"END AS [عدد روز هفته]" & vbCrLf &
",DATENAME(dy,MDate) AS [روز سال]" & vbCrLf &
",DATENAME(wk,MDate) AS [هفته]" & vbCrLf &
vbCrLf &
",AC_AccountTree_ID_C AS [کد حساب] " & vbCrLf &
",AC_AccountTree_ID_N AS [نام حساب] " & vbCrLf &
",AC_ExpenseCenter_ID_C AS [کد مرکز هزینه] " & vbCrLf &
",AC_ExpenseCenter_ID_N AS [نام مرکز هزینه] " & vbCrLf &
",AC_Project_ID_C AS [کد پروژه] " & vbCrLf &
",AC_Project_ID_N AS [نام پروژه] " & vbCrLf &
",AC_AccountFloat_ID_C AS [کد حساب شناور] " & vbCrLf &
",AC_AccountFloat_ID_N AS [نام حساب شناور] " & vbCrLf &
",InsertedBy_N AS [ثبت کننده] " & vbCrLf &
vbCrLf &
"FROM " & vbCrLf &
"(" & Select_ & ")Q" & vbCrLf &
"WHERE (1=1) " & vbCrLf &
Where_ & vbCrLf
            ' Same sort choice as for SqlTxt, so the returned text and the returned rows come out
            ' in the same order.
            If SortFileds_.Trim.Length > 0 Then
                _Ans.SELECT_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _Ans.SELECT_ &=
"ORDER BY FDate ASC,DocNo ASC,SortInDocH ASC" & vbCrLf
            End If
            _Ans.SELECT_ &= vbCrLf

            'اعمال تغییرات لازم بعد از جایگذاری پارامترها
            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@AC_FinancialYear_ID",
                                           PublicVariables.CurrentFinancialYearInfo_.RowID))
            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@GN_Company_ID",
                                           PublicVariables.CurrentCompanyInfo_.RowID))

            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@FDate_1",
                                           "'" & Replace(FDate_1_, "'", "''") & "'"))
            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@FDate_2",
                                           "'" & Replace(FDate_2_, "'", "''") & "'"))
            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@DocNo_1",
                                           DocNo_1_))
            _Ans.SELECT_ = GetStringValue(_Ans.SELECT_.Replace(
                                           "@DocNo_2",
                                           DocNo_2_))


            ' The connection is opened only after both texts are built.
            Conn.Open()
            SqlCmd1.Connection = Conn
            SqlCmd1.CommandType = CommandType.Text
            ' CommandTimeout is in seconds, so 2000 allows about 33 minutes.
            SqlCmd1.CommandTimeout = 2000

            SqlCmd1.CommandText = SqlTxt
            SqlCmd1.CommandTimeout = 2000

            ' All six parameters are added whichever SearchDocs_ branch ran, and names that are
            ' not used in the text are ignored. AddWithValue infers the types from the .NET
            ' values: text for the dates and bigint for the Long document numbers.
            With SqlCmd1.Parameters
                .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@FDate_1", FDate_1_)
                .AddWithValue("@FDate_2", FDate_2_)
                .AddWithValue("@DocNo_1", DocNo_1_)
                .AddWithValue("@DocNo_2", DocNo_2_)

            End With

            DA_.SelectCommand = SqlCmd1
            ' The connection is already open, so Fill leaves it open, and the Finally block closes
            ' it.
            DA_.Fill(DT_)


        Catch ex As SqlException

            ' Reports the server error instead of rethrowing, so the method still returns normally
            ' with an empty dt.
            ErrSql(GetFarsiException(ex))

        Finally

            SqlCmd1.Dispose()
            DA_.Dispose()
            ' The connection is closed only if it is open, because Conn.Open itself may have
            ' failed.
            If Conn.State = ConnectionState.Open Then
                Conn.Close()
            End If

        End Try


        ' dt is set even after a failure. SELECT_ then holds whatever text was built before the
        ' error.
        _Ans.dt = DT_
        Return _Ans

    End Function

End Class
End Namespace
