Option Strict Off
Option Explicit On


Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common
Imports ERP_Common.Enums

Namespace Accounting
    '***********************************************************************************
    Public Partial Class AC_Reports

        ''' <summary>
        ''' Builds one SQL batch and returns one row per project and expense center pair. The
        ''' project list is restricted to the project whose FullRowCode is AC_Project_ID_C_ and the
        ''' projects below it. SumBed and SumBes total BedTot and BesTot for documents in the chosen
        ''' range. MonBed and MonBes give the running balance from the start of the financial year
        ''' up to the range's upper bound. Both the company and the financial year are read from
        ''' PublicVariables, not from the arguments.
        ''' </summary>
        Public Function GardeshExpenseCentersInOneProject(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As SearchDocs, ByVal AC_Project_ID_C_ As String, ByVal Where_ As String) As DataTable

            ' Filled by the adapter with one DataTable per result set in the batch. SET and SELECT
            ' INTO return no rows, so the final SELECT becomes Tables(0).
            Dim DS As New DataSet
            Dim DAdapter As New SqlClient.SqlDataAdapter
            ' Each call opens its own connection. The #AC_Project and #AC_ExpenseCenter temp
            ' tables therefore belong only to this session and are dropped when the connection
            ' closes, so the SELECT INTO statements never find them already present.
            Dim SqlConnection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SelectCommand_ As New SqlClient.SqlCommand

            Try

                ' The first part of the batch fills two temp tables. The aggregate query joins
                ' against them, so this part has to run before SqlStr_2 in the batch.
                Dim SqlStr_1 As String = ""
                SqlStr_1 &= "SELECT A.* " + vbCrLf
                SqlStr_1 &= "INTO #AC_Project" + vbCrLf
                SqlStr_1 &= "FROM AC_Project A" + vbCrLf
                ' The self-join on RowID pairs each row with itself. In effect it keeps the
                ' AC_Project rows whose GN_Company_ID matches @GN_Company_ID.
                SqlStr_1 &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" + vbCrLf
                SqlStr_1 &= "WHERE (P.GN_Company_ID = @GN_Company_ID )" + vbCrLf
                ' Appending '-' to both sides turns this into a prefix match on whole code
                ' segments. With @AC_Project_ID_C = '01', the pattern is '01-%'. That matches '01'
                ' itself (since '01' + '-' is '01-') and '01-03', but not '010'.
                SqlStr_1 &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_Project_ID_C + '-') + '%' )" + vbCrLf
                SqlStr_1 &= ";" + vbCrLf
                ' Expense centers are filtered only by company, not by code. Every expense center
                ' of the company can therefore appear in the report.
                SqlStr_1 &= "SELECT A.* " + vbCrLf
                SqlStr_1 &= "INTO #AC_ExpenseCenter" + vbCrLf
                SqlStr_1 &= "FROM AC_ExpenseCenter A" + vbCrLf
                SqlStr_1 &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" + vbCrLf
                SqlStr_1 &= "WHERE (EC.GN_Company_ID = @GN_Company_ID) " + vbCrLf
                SqlStr_1 &= ";" + vbCrLf
                SqlStr_1 &= vbCrLf
                SqlStr_1 &= vbCrLf

                Dim SqlStr_2 As String = ""

                ' The outer level forces each balance column to be zero or positive. Within a V2
                ' row, MonBes always equals minus MonBed, so at most one of them is non-zero. When
                ' debits and credits cancel, both are 0.
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "V2.AC_Project_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_Project_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.AC_ExpenseCenter_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_ExpenseCenter_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.SumBed" + vbCrLf
                SqlStr_2 &= ",V2.SumBes" + vbCrLf
                ' Example: cumulative BedTot 800 and BesTot 500 give V2.MonBed 300 and V2.MonBes
                ' -300. The output then shows MonBed 300 and MonBes 0.
                SqlStr_2 &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" + vbCrLf
                SqlStr_2 &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                ' This level merges the two V1 branches for each pair and replaces ids with codes
                ' and names. It groups by FullRowCode and FullRowName, so two ids that share the
                ' same code and name are added together.
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "ECV.FullRowCode AS AC_ExpenseCenter_ID_C" + vbCrLf
                SqlStr_2 &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" + vbCrLf
                SqlStr_2 &= ",PV.FullRowCode AS AC_Project_ID_C" + vbCrLf
                SqlStr_2 &= ",PV.FullRowName AS AC_Project_ID_N" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBed) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBes) AS SumBes" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBed) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBes) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                ' The first branch carries the movement totals for the chosen range, with zero
                ' balance columns.
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "A.AC_ExpenseCenter_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_Project_ID" + vbCrLf
                SqlStr_2 &= ",SUM(A.BedTot) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) AS SumBes" + vbCrLf
                SqlStr_2 &= ",0 AS MonBed" + vbCrLf
                SqlStr_2 &= ",0 AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                ' The numeric cases match SearchDocs values 0, 1 and 2. For 2, or for any other
                ' value, no document filter is added, so every document of the financial year
                ' counts.
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        ' FDate is passed as a string, so BETWEEN compares text. The order is
                        ' right only when all stored dates and both arguments use the same
                        ' fixed-width format.
                        SqlStr_2 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                SqlStr_2 &= "GROUP BY A.AC_ExpenseCenter_ID,A.AC_Project_ID " + vbCrLf
                ' The second branch carries only balance columns, with SumBed and SumBes set to 0.
                ' This way the outer SUM can add both kinds of row for the same pair without
                ' mixing them up.
                SqlStr_2 &= "UNION ALL" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "A.AC_ExpenseCenter_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_Project_ID" + vbCrLf
                SqlStr_2 &= ",0 AS SumBed" + vbCrLf
                SqlStr_2 &= ",0 AS SumBes" + vbCrLf
                ' The balance is the net of all movements for the pair. MonBes is the same figure
                ' with the opposite sign.
                SqlStr_2 &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                ' This branch has only an upper bound, so documents before the range still count
                ' toward the balance. A pair whose documents all fall before FDate_1 still
                ' appears, with SumBed and SumBes of 0 and a non-zero balance.
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        SqlStr_2 &= "AND (DH.FDate <= @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo <= @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                SqlStr_2 &= "GROUP BY A.AC_ExpenseCenter_ID,A.AC_Project_ID " + vbCrLf
                SqlStr_2 &= ")V1" + vbCrLf
                ' The inner joins drop any detail rows whose project lies outside the selected
                ' subtree or whose ids are null or have no match.
                SqlStr_2 &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" + vbCrLf
                SqlStr_2 &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" + vbCrLf
                SqlStr_2 &= "GROUP BY " + vbCrLf
                SqlStr_2 &= "ECV.FullRowCode,ECV.FullRowName " + vbCrLf
                SqlStr_2 &= ",PV.FullRowCode ,PV.FullRowName " + vbCrLf
                SqlStr_2 &= ")V2" + vbCrLf
                SqlStr_2 &= vbCrLf
                SqlStr_2 &= vbCrLf

                Dim SqlStr_Main As String = ""

                ' Reads in this batch do not wait for row locks and can include changes that are
                ' not yet committed.
                SqlStr_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SqlStr_Main &= SqlStr_1 & vbCrLf

                ' The aggregate is wrapped as Q so that Where_ can filter on its output column
                ' names, such as AC_ExpenseCenter_ID_C or MonBed.
                SqlStr_Main &= "SELECT * FROM " + vbCrLf
                SqlStr_Main &= "(" & SqlStr_2 & ")Q" + vbCrLf
                SqlStr_Main &= "WHERE (1=1) " + vbCrLf
                ' Because it follows WHERE (1=1), Where_ has to be empty or begin with AND or OR.
                SqlStr_Main &= Where_ & vbCrLf

                SqlStr_Main &= vbCrLf

                SqlConnection_.Open()

                With SelectCommand_
                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    ' The timeout is in seconds.
                    .CommandTimeout = 2000

                    .CommandText = SqlStr_Main

                    With .Parameters
                        ' All seven parameters are added whatever SearchDocs_ is, because the SQL
                        ' text always names some of them and SQL Server ignores unused ones.
                        ' AddWithValue infers nvarchar for the string arguments and bigint for the
                        ' Int64 arguments.
                        .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@FDate_2", FDate_2_)
                        .AddWithValue("@AC_Project_ID_C", AC_Project_ID_C_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@DocNo_2", DocNo_2_)
                    End With

                End With

                DAdapter.SelectCommand = SelectCommand_
                ' Fill opens nothing here, since the connection is already open. It runs the whole
                ' batch in one round trip.
                DAdapter.Fill(DS)

            Catch ex As SqlException
                ' Only SqlException is handled here. The error is shown through Msg, and an empty
                ' DataTable with no columns is returned. Any other exception propagates after
                ' Finally has run.
                Msg.ErrSql(Msg.GetFarsiException(ex))
                Return New DataTable
            Finally
                ' Finally runs on success, on the early Return and on unhandled exceptions alike.
                ' Closing the connection also drops the session's temp tables.
                SelectCommand_.Dispose()
                DAdapter.Dispose()
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try

            ' This is reached only after a successful Fill.
            Return DS.Tables(0)
        End Function
        ''' <summary>
        ''' Uses the same two-branch layout and the same clamping as
        ''' GardeshExpenseCentersInOneProject, but groups by account float instead of expense
        ''' center. Only #AC_Project is created here. Rows are limited to the chosen project
        ''' subtree, and each float is reported with its own code and name.
        ''' </summary>
        Public Function GardeshAccountFloatsInOneProject(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As SearchDocs, ByVal AC_Project_ID_C_ As String, ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DAdapter As New SqlClient.SqlDataAdapter
            Dim SqlConnection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SelectCommand_ As New SqlClient.SqlCommand

            Try

                Dim SqlStr_1 As String = ""
                SqlStr_1 &= "SELECT A.* " + vbCrLf
                SqlStr_1 &= "INTO #AC_Project" + vbCrLf
                SqlStr_1 &= "FROM AC_Project A" + vbCrLf
                SqlStr_1 &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" + vbCrLf
                SqlStr_1 &= "WHERE (P.GN_Company_ID = @GN_Company_ID )" + vbCrLf
                ' The same segment-prefix match applies: '01' selects '01' and codes starting with
                ' '01-'.
                SqlStr_1 &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_Project_ID_C + '-') + '%' )" + vbCrLf
                SqlStr_1 &= ";" + vbCrLf
                SqlStr_1 &= vbCrLf
                SqlStr_1 &= vbCrLf

                Dim SqlStr_2 As String = ""

                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "V2.AC_Project_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_Project_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.AC_AccountFloat_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_AccountFloat_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.SumBed" + vbCrLf
                SqlStr_2 &= ",V2.SumBes" + vbCrLf
                SqlStr_2 &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" + vbCrLf
                SqlStr_2 &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                ' Floats use RowCode and RowName rather than the FullRowCode and FullRowName used
                ' for projects.
                SqlStr_2 &= "AF.RowCode AS AC_AccountFloat_ID_C" + vbCrLf
                SqlStr_2 &= ",AF.RowName AS AC_AccountFloat_ID_N" + vbCrLf
                SqlStr_2 &= ",PV.FullRowCode AS AC_Project_ID_C" + vbCrLf
                SqlStr_2 &= ",PV.FullRowName AS AC_Project_ID_N" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBed) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBes) AS SumBes" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBed) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBes) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "A.AC_AccountFloat_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_Project_ID" + vbCrLf
                SqlStr_2 &= ",SUM(A.BedTot) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) AS SumBes" + vbCrLf
                SqlStr_2 &= ",0 AS MonBed" + vbCrLf
                SqlStr_2 &= ",0 AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        SqlStr_2 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                ' The grouping key is float plus project, so one float used under several projects
                ' yields one row per project.
                SqlStr_2 &= "GROUP BY A.AC_AccountFloat_ID,A.AC_Project_ID " + vbCrLf
                SqlStr_2 &= "UNION ALL" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "A.AC_AccountFloat_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_Project_ID" + vbCrLf
                SqlStr_2 &= ",0 AS SumBed" + vbCrLf
                SqlStr_2 &= ",0 AS SumBes" + vbCrLf
                SqlStr_2 &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        SqlStr_2 &= "AND (DH.FDate <= @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo <= @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                SqlStr_2 &= "GROUP BY A.AC_AccountFloat_ID,A.AC_Project_ID " + vbCrLf
                SqlStr_2 &= ")V1" + vbCrLf
                SqlStr_2 &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" + vbCrLf
                ' AC_AccountFloat is joined directly rather than through a temp table, with no
                ' company condition of its own. A float appears only if detail rows of this
                ' company reference it.
                SqlStr_2 &= "INNER JOIN AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" + vbCrLf
                SqlStr_2 &= "GROUP BY " + vbCrLf
                SqlStr_2 &= "AF.RowCode,AF.RowName " + vbCrLf
                SqlStr_2 &= ",PV.FullRowCode ,PV.FullRowName " + vbCrLf
                SqlStr_2 &= ")V2" + vbCrLf
                SqlStr_2 &= vbCrLf
                SqlStr_2 &= vbCrLf

                Dim SqlStr_Main As String = ""

                SqlStr_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SqlStr_Main &= SqlStr_1 & vbCrLf

                SqlStr_Main &= "SELECT * FROM " + vbCrLf
                SqlStr_Main &= "(" & SqlStr_2 & ")Q" + vbCrLf
                SqlStr_Main &= "WHERE (1=1) " + vbCrLf
                SqlStr_Main &= Where_ & vbCrLf

                SqlStr_Main &= vbCrLf

                SqlConnection_.Open()

                With SelectCommand_
                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000

                    .CommandText = SqlStr_Main

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@FDate_2", FDate_2_)
                        .AddWithValue("@AC_Project_ID_C", AC_Project_ID_C_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@DocNo_2", DocNo_2_)
                    End With

                End With

                DAdapter.SelectCommand = SelectCommand_
                DAdapter.Fill(DS)

            Catch ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(ex))
                Return New DataTable
            Finally
                SelectCommand_.Dispose()
                DAdapter.Dispose()
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try

            Return DS.Tables(0)
        End Function
        ''' <summary>
        ''' Mirrors the other two reports from the expense center side. The expense center subtree
        ''' is selected by AC_ExpenseCenter_ID_C_, and rows are grouped per account tree node. The
        ''' account tree temp table holds only rows of the current company and financial year, so
        ''' detail rows pointing at other years' nodes drop out at the join.
        ''' </summary>
        Public Function GardeshAccountsInOneExpenseCenter(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As SearchDocs, ByVal AC_ExpenseCenter_ID_C_ As String, ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DAdapter As New SqlClient.SqlDataAdapter
            Dim SqlConnection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SelectCommand_ As New SqlClient.SqlCommand

            Try

                Dim SqlStr_1 As String = ""

                SqlStr_1 &= "SELECT A.* " + vbCrLf
                SqlStr_1 &= "INTO #AC_ExpenseCenter" + vbCrLf
                SqlStr_1 &= "FROM AC_ExpenseCenter A" + vbCrLf
                SqlStr_1 &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" + vbCrLf
                SqlStr_1 &= "WHERE (EC.GN_Company_ID = @GN_Company_ID )" + vbCrLf
                ' Example: '05' matches expense centers coded '05', '05-1' and '05-1-2', but not
                ' '050'.
                SqlStr_1 &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_ExpenseCenter_ID_C + '-') + '%' )" + vbCrLf
                SqlStr_1 &= ";" + vbCrLf
                SqlStr_1 &= "SELECT A.* " + vbCrLf
                SqlStr_1 &= "INTO #AC_AccountTree" + vbCrLf
                SqlStr_1 &= "FROM AC_AccountTree A" + vbCrLf
                SqlStr_1 &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" + vbCrLf
                SqlStr_1 &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " + vbCrLf
                ' Unlike projects and expense centers, account tree rows are also filtered by
                ' financial year.
                SqlStr_1 &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                SqlStr_1 &= ";" + vbCrLf
                SqlStr_1 &= vbCrLf
                SqlStr_1 &= vbCrLf

                Dim SqlStr_2 As String = ""

                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "V2.AC_ExpenseCenter_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_ExpenseCenter_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.AC_AccountTree_ID_C" + vbCrLf
                SqlStr_2 &= ",V2.AC_AccountTree_ID_N" + vbCrLf
                SqlStr_2 &= ",V2.SumBed" + vbCrLf
                SqlStr_2 &= ",V2.SumBes" + vbCrLf
                SqlStr_2 &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" + vbCrLf
                SqlStr_2 &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "ECV.FullRowCode AS AC_ExpenseCenter_ID_C" + vbCrLf
                SqlStr_2 &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" + vbCrLf
                SqlStr_2 &= ",ATV.FullRowCode AS AC_AccountTree_ID_C" + vbCrLf
                SqlStr_2 &= ",ATV.FullRowName AS AC_AccountTree_ID_N" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBed) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.SumBes) AS SumBes" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBed) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(V1.MonBes) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM" + vbCrLf
                SqlStr_2 &= "(" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                ' Each detail row is attributed to the AC_AccountTree_ID stored on it. Amounts are
                ' not rolled up to parent nodes.
                SqlStr_2 &= "A.AC_AccountTree_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_ExpenseCenter_ID" + vbCrLf
                SqlStr_2 &= ",SUM(A.BedTot) AS SumBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) AS SumBes" + vbCrLf
                SqlStr_2 &= ",0 AS MonBed" + vbCrLf
                SqlStr_2 &= ",0 AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        SqlStr_2 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                SqlStr_2 &= "GROUP BY A.AC_AccountTree_ID,A.AC_ExpenseCenter_ID " + vbCrLf
                SqlStr_2 &= "UNION ALL" + vbCrLf
                SqlStr_2 &= "SELECT" + vbCrLf
                SqlStr_2 &= "A.AC_AccountTree_ID" + vbCrLf
                SqlStr_2 &= ",A.AC_ExpenseCenter_ID" + vbCrLf
                SqlStr_2 &= ",0 AS SumBed" + vbCrLf
                SqlStr_2 &= ",0 AS SumBes" + vbCrLf
                SqlStr_2 &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" + vbCrLf
                SqlStr_2 &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" + vbCrLf
                SqlStr_2 &= "FROM AC_DocD A" + vbCrLf
                SqlStr_2 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" + vbCrLf
                SqlStr_2 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
                SqlStr_2 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                Select Case SearchDocs_
                    Case 0 '0=SearchDocs.FDate
                        ' As in the other reports, the balance branch has no lower bound, so
                        ' earlier documents of the year feed MonBed and MonBes.
                        SqlStr_2 &= "AND (DH.FDate <= @FDate_2)" + vbCrLf
                    Case 1 '1=SearchDocs.DocNo
                        SqlStr_2 &= "AND (DH.DocNo <= @DocNo_2)" + vbCrLf
                    Case 2 '2=SearchDocs.All
                End Select
                SqlStr_2 &= "GROUP BY A.AC_AccountTree_ID,A.AC_ExpenseCenter_ID " + vbCrLf
                SqlStr_2 &= ")V1" + vbCrLf
                SqlStr_2 &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" + vbCrLf
                ' Both joins are inner joins, so a detail row needs both an expense center in the
                ' selected subtree and an account tree row of the current year.
                SqlStr_2 &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" + vbCrLf
                SqlStr_2 &= "GROUP BY " + vbCrLf
                SqlStr_2 &= "ATV.FullRowCode,ATV.FullRowName " + vbCrLf
                SqlStr_2 &= ",ECV.FullRowCode ,ECV.FullRowName " + vbCrLf
                SqlStr_2 &= ")V2" + vbCrLf
                SqlStr_2 &= vbCrLf
                SqlStr_2 &= vbCrLf

                Dim SqlStr_Main As String = ""

                SqlStr_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SqlStr_Main &= SqlStr_1 & vbCrLf

                SqlStr_Main &= "SELECT * FROM " + vbCrLf
                SqlStr_Main &= "(" & SqlStr_2 & ")Q" + vbCrLf
                SqlStr_Main &= "WHERE (1=1) " + vbCrLf
                ' Where_ is appended as text after WHERE (1=1). It can test AC_ExpenseCenter_ID_C,
                ' AC_AccountTree_ID_C, the sums or the balances of Q.
                SqlStr_Main &= Where_ & vbCrLf

                SqlStr_Main &= vbCrLf

                SqlConnection_.Open()

                With SelectCommand_
                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000

                    .CommandText = SqlStr_Main

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@FDate_2", FDate_2_)
                        .AddWithValue("@AC_ExpenseCenter_ID_C", AC_ExpenseCenter_ID_C_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@DocNo_2", DocNo_2_)
                    End With

                End With

                DAdapter.SelectCommand = SelectCommand_
                DAdapter.Fill(DS)

            Catch ex As SqlException
                Msg.ErrSql(Msg.GetFarsiException(ex))
                Return New DataTable
            Finally
                SelectCommand_.Dispose()
                DAdapter.Dispose()
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try

            ' The result has eight columns: expense center code and name, account tree code and
            ' name, SumBed, SumBes, MonBed and MonBes.
            Return DS.Tables(0)
        End Function

    End Class
End Namespace
