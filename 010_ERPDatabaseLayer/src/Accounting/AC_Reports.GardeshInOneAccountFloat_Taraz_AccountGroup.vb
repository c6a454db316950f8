Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.Util
Imports WelmeviaLibrary.BaseTable
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_Common.BaseTable
Namespace Accounting
Partial Public Class AC_Reports

#Region "Part 7"

#Region "   Function"


    ''' <summary>
    ''' Builds a debit and credit turnover report for the single AC_AccountFloat row whose RowCode
    ''' equals AC_AccountFloat_ID_C_, with one row per project: SumBed and SumBes cover the chosen
    ''' document range, and MonBed and MonBes give the running balance from the start of the
    ''' financial year to the end of that range. The result can be narrowed further by Where_, and
    ''' an empty table is returned when the query fails.
    ''' </summary>
    Public Function GardeshProjectsInOneAccountFloat(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, ByVal AC_AccountFloat_ID_C_ As String, ByVal Where_ As String) As DataTable
        Dim MyDataSet As New DataSet()
        Dim MyAdapter As New SqlDataAdapter
        Dim MySqlConnection As New SqlConnection(CnString)
        Dim MySqlCommand As New SqlCommand

        Try
            ' The two temp tables go into the same command text as the main query because #tables
            ' exist only within the session that creates them. #AC_AccountFloat keeps only exact
            ' RowCode matches, so the inner join further down drops the detail rows of every other
            ' float. An unknown code gives an empty result.
            Dim _Str__Temp_Table As String = ""
            _Str__Temp_Table &= "SELECT A.* " & vbCrLf
            _Str__Temp_Table &= "INTO #AC_AccountFloat" & vbCrLf
            _Str__Temp_Table &= "FROM AC_AccountFloat A" & vbCrLf
            _Str__Temp_Table &= "WHERE (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            _Str__Temp_Table &= "AND (A.RowCode = @AC_AccountFloat_ID_C)" & vbCrLf
            _Str__Temp_Table &= ";" & vbCrLf

            ' #AC_Project holds every project of the current company. It supplies the FullRowCode
            ' and FullRowName used to label and group the result.
            _Str__Temp_Table &= "SELECT A.* " & vbCrLf
            _Str__Temp_Table &= "INTO #AC_Project" & vbCrLf
            _Str__Temp_Table &= "FROM AC_Project A" & vbCrLf
            _Str__Temp_Table &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" & vbCrLf
            _Str__Temp_Table &= "WHERE (P.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            _Str__Temp_Table &= ";" & vbCrLf
            _Str__Temp_Table &= vbCrLf
            _Str__Temp_Table &= vbCrLf


            Dim _Qry As String = ""
            ' The outer layer passes the turnover sums through unchanged and clamps each balance
            ' column at zero, so a pair ends up showing its balance on one side only.
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "V2.AC_AccountFloat_ID_C" & vbCrLf
            _Qry &= ",V2.AC_AccountFloat_ID_N" & vbCrLf
            _Qry &= ",V2.AC_Project_ID_C" & vbCrLf
            _Qry &= ",V2.AC_Project_ID_N" & vbCrLf
            _Qry &= ",V2.SumBed" & vbCrLf
            _Qry &= ",V2.SumBes" & vbCrLf
            ' Example: if the detail rows up to the end of the range total Bed 500 and Bes 300, V2
            ' carries MonBed 200 and MonBes -200. After clamping, the row shows MonBed 200 and
            ' MonBes 0. When the two totals are equal, both columns are 0.
            _Qry &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            _Qry &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            _Qry &= "FROM" & vbCrLf
            _Qry &= "(" & vbCrLf
            ' V1 can hold two rows for each project and float pair, one from each half of the
            ' UNION ALL. V2 adds them together, so every output row carries both its period
            ' figures and its balance figures.
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            _Qry &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            _Qry &= ",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf
            _Qry &= ",PV.FullRowName AS AC_Project_ID_N" & vbCrLf
            _Qry &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            _Qry &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            _Qry &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            _Qry &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            _Qry &= "FROM" & vbCrLf
            _Qry &= "(" & vbCrLf
            ' This is the period half. It sums only the detail rows inside the requested date or
            ' document-number range and puts zeros in the balance columns.
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "A.AC_Project_ID" & vbCrLf
            _Qry &= ",A.AC_AccountFloat_ID" & vbCrLf
            _Qry &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            _Qry &= ",0 AS MonBed" & vbCrLf
            _Qry &= ",0 AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' The range is chosen by search mode. By date, DH.FDate is compared with the string
            ' parameters in whatever type the column has, so callers must pass dates in the format
            ' the column stores. By number, DocNo is used with inclusive bounds.
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                ' DocSearchByDocNew appends no condition, so this half covers every document in
                ' the financial year.
                Case SearchDocs.DocSearchByDocNew
            End Select
            _Qry &= "GROUP BY A.AC_Project_ID,A.AC_AccountFloat_ID " & vbCrLf

            ' UNION ALL keeps the rows of both halves as they are, and the later SUM merges them.
            _Qry &= "UNION ALL" & vbCrLf

            ' This is the balance half. It applies only the upper bound, so it accumulates
            ' everything from the start of the financial year up to FDate_2 or DocNo_2. Because
            ' the period range lies inside that bound, any pair found by the period half is also
            ' found here.
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "A.AC_Project_ID" & vbCrLf
            _Qry &= ",A.AC_AccountFloat_ID" & vbCrLf
            _Qry &= ",0 AS SumBed" & vbCrLf
            _Qry &= ",0 AS SumBes" & vbCrLf
            ' Both signed differences are computed, and each is the negative of the other. The
            ' outer CASE then keeps whichever one is positive.
            _Qry &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNew
            End Select
            _Qry &= "GROUP BY A.AC_Project_ID,A.AC_AccountFloat_ID " & vbCrLf
            _Qry &= ")V1" & vbCrLf
            ' The inner joins keep only detail rows whose project and float appear in the temp
            ' tables, which limits the result to the requested float. Rows whose project does not
            ' match any #AC_Project row are left out.
            _Qry &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" & vbCrLf
            _Qry &= "INNER JOIN #AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            ' Grouping is by code and name rather than by RowID. Any RowIDs that share the same
            ' FullRowCode and FullRowName are therefore merged into one output row.
            _Qry &= "GROUP BY " & vbCrLf
            _Qry &= "PV.FullRowCode,PV.FullRowName " & vbCrLf
            _Qry &= ",AF.RowCode ,AF.RowName " & vbCrLf
            _Qry &= ")V2" & vbCrLf
            _Qry &= "" & vbCrLf
            _Qry &= "" & vbCrLf

            Dim _Str_Sql As String = ""
            ' READ UNCOMMITTED lets the report read without waiting on locks held by writers, at
            ' the cost of possibly seeing uncommitted rows.
            _Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The temp-table statements must come before the SELECT that joins them, and all of it
            ' is sent as one batch on one command.
            _Str_Sql &= _Str__Temp_Table & vbCrLf
            _Str_Sql &= "SELECT * FROM " & vbCrLf
            _Str_Sql &= "(" & _Qry & ")Q" & vbCrLf
            ' Where_ is appended after WHERE (1=1), so it must be empty or start with AND or OR.
            ' It may refer to any column of the derived table Q, such as MonBed.
            _Str_Sql &= "WHERE (1=1) " & vbCrLf
            _Str_Sql &= Where_ & vbCrLf
            _Str_Sql &= "" & vbCrLf

            MySqlConnection.Open()
            MySqlCommand.Connection = MySqlConnection
            MySqlCommand.CommandType = CommandType.Text
            ' The timeout is set in seconds on the SqlCommand.
            MySqlCommand.CommandTimeout = 2000
            MySqlCommand.CommandText = _Str_Sql

            With MySqlCommand
                ' The company and financial year come from the shared CurrentCompanyInfo_ and
                ' CurrentFinancialYearInfo_, which must be set before the call. Every parameter is
                ' added whatever the search mode, and the ones the chosen text does not reference
                ' are simply unused.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@AC_AccountFloat_ID_C", AC_AccountFloat_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            MyAdapter.SelectCommand = MySqlCommand
            ' SELECT INTO returns no result set, so the only table that Fill adds is the final
            ' SELECT.
            MyAdapter.Fill(MyDataSet)
        Catch ex As SqlException
            ' A SqlException is reported through ErrSql and not rethrown, so execution continues
            ' with the DataSet possibly empty. Other exception types propagate to the caller after
            ' Finally runs.
            ErrSql(GetFarsiException(ex))
        Finally
            ' Finally runs on both success and failure, releasing the command and adapter and
            ' closing the connection if it was opened.
            MySqlCommand.Dispose()
            MyAdapter.Dispose()
            If MySqlConnection.State = ConnectionState.Open Then
                MySqlConnection.Close()
            End If
        End Try
        ' This covers the case where the failure path left no table, so callers receive an empty
        ' DataTable instead of an index error.
        If MyDataSet.Tables.Count = 0 Then Return New DataTable()
        Return MyDataSet.Tables(0)
    End Function


    ''' <summary>
    ''' Follows the same query shape and error handling as GardeshProjectsInOneAccountFloat, but
    ''' pairs the chosen float with expense centers instead of projects, grouping detail rows by
    ''' AC_ExpenseCenter_ID.
    ''' </summary>
    Public Function GardeshExpenseCentersInOneAccountFloat(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, ByVal AC_AccountFloat_ID_C_ As String, ByVal Where_ As String) As DataTable
        Dim MyDataSet As New DataSet()
        Dim MyAdapter As New SqlDataAdapter
        Dim MySqlConnection As New SqlConnection(CnString)
        Dim MySqlCommand As New SqlCommand

        Try
            Dim _Str__Temp_Table As String = ""
            _Str__Temp_Table &= "SELECT A.* " & vbCrLf
            _Str__Temp_Table &= "INTO #AC_AccountFloat" & vbCrLf
            _Str__Temp_Table &= "FROM AC_AccountFloat A" & vbCrLf
            _Str__Temp_Table &= "WHERE (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            _Str__Temp_Table &= "AND (A.RowCode = @AC_AccountFloat_ID_C)" & vbCrLf
            _Str__Temp_Table &= ";" & vbCrLf

            ' #AC_ExpenseCenter holds every expense center of the company and provides the
            ' FullRowCode and FullRowName labels for each output row.
            _Str__Temp_Table &= "SELECT A.* " & vbCrLf
            _Str__Temp_Table &= "INTO #AC_ExpenseCenter" & vbCrLf
            _Str__Temp_Table &= "FROM AC_ExpenseCenter A" & vbCrLf
            _Str__Temp_Table &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" & vbCrLf
            _Str__Temp_Table &= "WHERE (EC.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            _Str__Temp_Table &= ";" & vbCrLf
            _Str__Temp_Table &= vbCrLf
            _Str__Temp_Table &= vbCrLf


            Dim _Qry As String = ""
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "V2.AC_AccountFloat_ID_C" & vbCrLf
            _Qry &= ",V2.AC_AccountFloat_ID_N" & vbCrLf
            _Qry &= ",V2.AC_ExpenseCenter_ID_C" & vbCrLf
            _Qry &= ",V2.AC_ExpenseCenter_ID_N" & vbCrLf
            _Qry &= ",V2.SumBed" & vbCrLf
            _Qry &= ",V2.SumBes" & vbCrLf
            _Qry &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            _Qry &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            _Qry &= "FROM" & vbCrLf
            _Qry &= "(" & vbCrLf
            _Qry &= "SELECT" & vbCrLf
            _Qry &= "AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            _Qry &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            _Qry &= ",ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            _Qry &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            _Qry &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            _Qry &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            _Qry &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            _Qry &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            _Qry &= "FROM" & vbCrLf
            _Qry &= "(" & vbCrLf
            _Qry &= "SELECT" & vbCrLf
            ' The period half uses the full range. The balance half after UNION ALL uses only the
            ' upper bound, and both group by expense center and float.
            _Qry &= "A.AC_ExpenseCenter_ID" & vbCrLf
            _Qry &= ",A.AC_AccountFloat_ID" & vbCrLf
            _Qry &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            _Qry &= ",0 AS MonBed" & vbCrLf
            _Qry &= ",0 AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNew
            End Select
            _Qry &= "GROUP BY A.AC_ExpenseCenter_ID,A.AC_AccountFloat_ID " & vbCrLf

            _Qry &= "UNION ALL" & vbCrLf

            _Qry &= "SELECT" & vbCrLf
            _Qry &= "A.AC_ExpenseCenter_ID" & vbCrLf
            _Qry &= ",A.AC_AccountFloat_ID" & vbCrLf
            _Qry &= ",0 AS SumBed" & vbCrLf
            _Qry &= ",0 AS SumBes" & vbCrLf
            _Qry &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNew
            End Select
            _Qry &= "GROUP BY A.AC_ExpenseCenter_ID,A.AC_AccountFloat_ID " & vbCrLf
            _Qry &= ")V1" & vbCrLf
            ' Detail rows whose expense center has no match in #AC_ExpenseCenter are dropped by
            ' this inner join, as are rows for any float other than the requested one.
            _Qry &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf
            _Qry &= "INNER JOIN #AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            _Qry &= "GROUP BY " & vbCrLf
            _Qry &= "ECV.FullRowCode,ECV.FullRowName " & vbCrLf
            _Qry &= ",AF.RowCode ,AF.RowName " & vbCrLf
            _Qry &= ")V2" & vbCrLf
            _Qry &= "" & vbCrLf
            _Qry &= "" & vbCrLf

            Dim _Str_Sql As String = ""
            _Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_Sql &= _Str__Temp_Table & vbCrLf
            _Str_Sql &= "SELECT * FROM " & vbCrLf
            _Str_Sql &= "(" & _Qry & ")Q" & vbCrLf
            _Str_Sql &= "WHERE (1=1) " & vbCrLf
            _Str_Sql &= Where_ & vbCrLf
            _Str_Sql &= "" & vbCrLf

            MySqlConnection.Open()
            MySqlCommand.Connection = MySqlConnection
            MySqlCommand.CommandType = CommandType.Text
            MySqlCommand.CommandTimeout = 2000
            MySqlCommand.CommandText = _Str_Sql

            With MySqlCommand
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@AC_AccountFloat_ID_C", AC_AccountFloat_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            MyAdapter.SelectCommand = MySqlCommand
            MyAdapter.Fill(MyDataSet)
        Catch ex As SqlException
            ' On a SqlException the DataSet may have no tables, and the count check below then
            ' returns an empty DataTable.
            ErrSql(GetFarsiException(ex))
        Finally
            MySqlCommand.Dispose()
            MyAdapter.Dispose()
            If MySqlConnection.State = ConnectionState.Open Then
                MySqlConnection.Close()
            End If
        End Try
        If MyDataSet.Tables.Count = 0 Then Return New DataTable()
        Return MyDataSet.Tables(0)
    End Function


    ''' <summary>
    ''' Builds a trial balance grouped by account group. Each AC_DocD row is mapped to the level-1
    ''' node of its account tree, and then to that node's AC_AccountGroup_ID. The three flags decide
    ''' whether headers of AC_Fix_DocHType_ID 2, 3 and 4 are included.
    ''' </summary>
    Public Function Taraz_AccountGroup(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal Where_ As String) As DataTable
        Dim MyDataSet As New DataSet()
        Dim MyAdapter As New SqlDataAdapter
        Dim MySqlConnection As New SqlConnection(CnString)
        Dim MySqlCommand As New SqlCommand

        Try
            Dim _Qry As String = ""
            ' Unlike the per-float reports, the clamping is applied directly to the summed columns
            ' in this single grouped layer. RowID carries the group's ID so callers can identify
            ' the row.
            _Qry &= "SELECT V1.AC_AccountGroup_ID AS RowID" & vbCrLf
            _Qry &= ",AG.RowCode AS AC_AccountGroup_ID_C" & vbCrLf
            _Qry &= ",AG.RowName AS AC_AccountGroup_ID_N" & vbCrLf
            _Qry &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            _Qry &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            _Qry &= ",CASE WHEN SUM(V1.MonBed) > 0 THEN SUM(V1.MonBed) ELSE 0 END AS MonBed" & vbCrLf
            _Qry &= ",CASE WHEN SUM(V1.MonBes) > 0 THEN SUM(V1.MonBes) ELSE 0 END AS MonBes" & vbCrLf
            _Qry &= "FROM" & vbCrLf
            _Qry &= "(" & vbCrLf
            ' This is the balance half: all matching detail rows up to the upper bound of the
            ' range. It is placed first here, but because both halves list their columns in the
            ' same order, the UNION ALL lines up.
            _Qry &= "SELECT AT.AC_AccountGroup_ID" & vbCrLf
            _Qry &= ",0 AS SumBed" & vbCrLf
            _Qry &= ",0 AS SumBes" & vbCrLf
            _Qry &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            ' AC_AccountTreePath is filtered to RowLevel = 1, which yields for each detail's tree
            ' node the ID of its level-1 entry. Detail rows without such a path row are dropped by
            ' the inner join.
            _Qry &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbCrLf
            ' The level-1 AC_AccountTree row supplies AC_AccountGroup_ID, which is the grouping
            ' key for the whole report.
            _Qry &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNew
            End Select
            ' Each flag left False appends an exclusion for one header type. The same exclusions
            ' are repeated in the period half, which keeps the balance and turnover figures based
            ' on the same documents.
            If Not IsShow_AC_Fix_DocHType_2_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If Not IsShow_AC_Fix_DocHType_3_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If Not IsShow_AC_Fix_DocHType_4_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If
            _Qry &= "GROUP BY AT.AC_AccountGroup_ID " & vbCrLf

            _Qry &= "UNION ALL" & vbCrLf

            ' This is the period half. It sums detail rows inside the full date or document-number
            ' range and puts zero in the balance columns.
            _Qry &= "SELECT AT.AC_AccountGroup_ID" & vbCrLf
            _Qry &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            _Qry &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            _Qry &= ",0 AS MonBed" & vbCrLf
            _Qry &= ",0 AS MonBes" & vbCrLf
            _Qry &= "FROM AC_DocD A" & vbCrLf
            _Qry &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbCrLf
            _Qry &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            _Qry &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Qry &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case SearchDocs.DocSearchByDocDate
                    _Qry &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNO
                    _Qry &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                Case SearchDocs.DocSearchByDocNew
            End Select
            If Not IsShow_AC_Fix_DocHType_2_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If Not IsShow_AC_Fix_DocHType_3_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If Not IsShow_AC_Fix_DocHType_4_ Then
                _Qry &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If
            _Qry &= "GROUP BY AT.AC_AccountGroup_ID " & vbCrLf
            _Qry &= ")V1" & vbCrLf
            ' Group codes and names are read directly from AC_AccountGroup, and groups with no
            ' matching row there are dropped.
            _Qry &= "INNER JOIN AC_AccountGroup AG ON V1.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            ' V1 holds up to two rows per group, and this grouping combines them. Example: period
            ' totals of 100 and 40 plus a balance of 250 and -250 give SumBed 100, SumBes 40,
            ' MonBed 250 and MonBes 0.
            _Qry &= "GROUP BY V1.AC_AccountGroup_ID , AG.RowCode , AG.RowName" & vbCrLf
            _Qry &= "" & vbCrLf

            Dim _Str_Sql As String = ""
            _Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Str_Sql &= "SELECT * FROM " & vbCrLf
            _Str_Sql &= "(" & _Qry & ")Q" & vbCrLf
            _Str_Sql &= "WHERE (1=1) " & vbCrLf
            _Str_Sql &= Where_ & vbCrLf
            _Str_Sql &= "" & vbCrLf

            MySqlConnection.Open()
            MySqlCommand.Connection = MySqlConnection
            MySqlCommand.CommandType = CommandType.Text
            MySqlCommand.CommandTimeout = 2000
            MySqlCommand.CommandText = _Str_Sql

            ' This query has no float or tree code filter, so only the company, year and range
            ' parameters are needed.
            With MySqlCommand
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            MyAdapter.SelectCommand = MySqlCommand
            MyAdapter.Fill(MyDataSet)
        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            MySqlCommand.Dispose()
            MyAdapter.Dispose()
            If MySqlConnection.State = ConnectionState.Open Then
                MySqlConnection.Close()
            End If
        End Try
        ' An empty DataTable is returned when Fill did not run or failed with a SqlException.
        If MyDataSet.Tables.Count = 0 Then Return New DataTable()
        Return MyDataSet.Tables(0)
    End Function



#End Region

#End Region

End Class
End Namespace
