Imports ERP_Common

Namespace Accounting
Partial Public Class AC_Reports

    ''' <summary>
    ''' Builds and runs one SQL batch that returns a row for each pair of an expense center in the
    ''' subtree of AC_ExpenseCenter_ID_C_ and a project of the current company. Each row carries
    ''' SumBed and SumBes over the selected documents and a running balance split into MonBed or
    ''' MonBes. SearchDocs_ chooses whether the FDate pair, the DocNo pair or neither limits the
    ''' documents. Company and financial year are read from PublicVariables, so both must be set
    ''' before the call.
    ''' </summary>
    Public Function GardeshProjectsInOneExpenseCenter(FDate_1_ As String, FDate_2_ As String, DocNo_1_ As Long, DocNo_2_ As Long, SearchDocs_ As ERP_Common.Enums.SearchDocs, AC_ExpenseCenter_ID_C_ As String, Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' The batch is built from three strings. SubPart stages lookup rows into temp tables,
            ' MainPart aggregates document lines and joins them to those tables, and WholePart
            ' wraps both with the isolation setting and the caller's filter. SubPart must come
            ' first because MainPart reads the tables it creates.
            Dim SubPart As String = Nothing

            SubPart = ""
            SubPart &= "SELECT A.* " & vbCrLf
            ' SELECT INTO creates a local temp table in this connection's session, and that table
            ' is gone when the session ends.
            SubPart &= "INTO #AC_ExpenseCenter" & vbCrLf
            SubPart &= "FROM AC_ExpenseCenter A" & vbCrLf
            ' The self-join on RowID pairs each row with itself, so the company test on EC filters
            ' A's own rows.
            SubPart &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" & vbCrLf
            SubPart &= "WHERE (EC.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            ' Adding '-' to both sides makes the LIKE match whole code segments. With
            ' @AC_ExpenseCenter_ID_C = '10', FullRowCode '10' becomes '10-' and '10-3' becomes
            ' '10-3-', and both match '10-%'. FullRowCode '100' becomes '100-' and is left out, so
            ' the chosen center and everything below it are staged.
            SubPart &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_ExpenseCenter_ID_C + '-') + '%' )" & vbCrLf
            SubPart &= ";" & vbCrLf

            SubPart &= "SELECT A.* " & vbCrLf
            ' All projects of the current company are staged with no code filter. Later, the inner
            ' join drops document lines whose project is not among them or is NULL.
            SubPart &= "INTO #AC_Project" & vbCrLf
            SubPart &= "FROM AC_Project A" & vbCrLf
            SubPart &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" & vbCrLf
            SubPart &= "WHERE (P.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            SubPart &= ";" & vbCrLf
            SubPart &= "" & vbCrLf
            SubPart &= "" & vbCrLf

            Dim MainPart As String = Nothing

            MainPart = ""
            ' The outer layer passes the totals through and clamps both balance columns at zero,
            ' so at most one of them is nonzero. For example, BedTot 500 and BesTot 200 give
            ' MonBed 300 and MonBes -300, which are shown as 300 and 0.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "V2.AC_ExpenseCenter_ID_C" & vbCrLf
            MainPart &= ",V2.AC_ExpenseCenter_ID_N" & vbCrLf
            MainPart &= ",V2.AC_Project_ID_C" & vbCrLf
            MainPart &= ",V2.AC_Project_ID_N" & vbCrLf
            MainPart &= ",V2.SumBed" & vbCrLf
            MainPart &= ",V2.SumBes" & vbCrLf
            MainPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            MainPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            ' V2 regroups V1 by the staged code and name, merging the two rows that the UNION ALL
            ' branches can produce for one pair.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            MainPart &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            MainPart &= ",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf
            MainPart &= ",PV.FullRowName AS AC_Project_ID_N" & vbCrLf
            MainPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            MainPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            MainPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            MainPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            ' The first branch sums BedTot and BesTot only over documents in the chosen range and
            ' puts zero in the balance columns.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_Project_ID" & vbCrLf
            MainPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            MainPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            MainPart &= ",0 AS MonBed" & vbCrLf
            MainPart &= ",0 AS MonBes" & vbCrLf

            ' A holds the document lines and DH their headers; the FDate and DocNo conditions test
            ' the header.
            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            ' With AllDocs, or any value not listed, no condition is added and the whole financial
            ' year is counted.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.FDate

                    ' BETWEEN includes both ends, so documents at exactly @FDate_1 or @FDate_2
                    ' count.
                    MainPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            MainPart &= "GROUP BY A.AC_Project_ID,A.AC_ExpenseCenter_ID " & vbCrLf

            ' The second branch fills only the balance columns and puts zeros in the sum columns,
            ' so each outer SUM takes its amount from one branch alone.
            MainPart &= "UNION ALL" & vbCrLf

            ' MonBed and MonBes are the same difference of the BedTot and BesTot totals taken in
            ' opposite directions.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_Project_ID" & vbCrLf
            MainPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            MainPart &= ",0 AS SumBed" & vbCrLf
            MainPart &= ",0 AS SumBes" & vbCrLf
            MainPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf

            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            Select Case SearchDocs_

                ' Only the upper bound is applied here, so the balance covers every document of
                ' the year up to @FDate_2 or @DocNo_2. For example, with DocNo 5 to 8, SumBed
                ' counts documents 5 to 8 but the balance counts 1 to 8.
                Case ERP_Common.Enums.SearchDocs.FDate

                    MainPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            ' Both branches group by the same two IDs, so a pair yields at most one row from each
            ' branch.
            MainPart &= "GROUP BY A.AC_Project_ID,A.AC_ExpenseCenter_ID " & vbCrLf

            MainPart &= ")V1" & vbCrLf

            ' These inner joins drop lines whose expense center is outside the staged subtree or
            ' whose project is not in #AC_Project.
            MainPart &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf
            MainPart &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" & vbCrLf

            ' Grouping is by code and name, not RowID, so staged rows that share both code and
            ' name have their amounts merged.
            MainPart &= "GROUP BY " & vbCrLf
            MainPart &= "PV.FullRowCode,PV.FullRowName " & vbCrLf
            MainPart &= ",ECV.FullRowCode ,ECV.FullRowName " & vbCrLf
            MainPart &= ")V2" & vbCrLf
            MainPart &= "" & vbCrLf
            MainPart &= "" & vbCrLf

            Dim WholePart As String = Nothing

            WholePart = ""
            ' READ UNCOMMITTED lets every later statement in this session read rows that other
            ' transactions have not committed yet.
            WholePart &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            WholePart &= SubPart & vbCrLf
            WholePart &= "SELECT * FROM " & vbCrLf
            ' Wrapping the main query as Q lets Where_ refer to output names such as
            ' AC_Project_ID_C or MonBed.
            WholePart &= "(" & MainPart & ")Q" & vbCrLf

            ' WHERE (1=1) lets Where_ begin with AND. Where_ is appended as written, so it must be
            ' valid SQL over Q's columns.
            WholePart &= "WHERE (1=1) " & vbCrLf
            WholePart &= Where_ & vbCrLf
            WholePart &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                ' The timeout is in seconds, so the client waits up to 2000 seconds before it
                ' gives up.
                .CommandTimeout = 2000

                .CommandText = WholePart


                ' Every parameter is added whatever SearchDocs_ is. The range parameters that the
                ' chosen branch does not use are sent but ignored.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                ' This value becomes part of the LIKE pattern, so a % or _ in it acts as a
                ' wildcard.
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID_C", AC_ExpenseCenter_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With
            DA.SelectCommand = Cmd
            ' Only row-returning statements add a table to DS. The SET and SELECT INTO statements
            ' add none, so Tables(0) holds the final SELECT.
            DA.Fill(DS)

        Catch SqlExc As SqlClient.SqlException
            ' Only SqlException is caught. The message is shown through the library's Farsi text,
            ' and callers then get a DataTable with no columns. Other exception types propagate
            ' once Finally has run.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            ' Finally runs after success and after the early Return, and it closes the connection
            ' only if Open succeeded.
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Reached only when no SqlException occurred.
        Return DS.Tables(0)

    End Function


    ''' <summary>
    ''' Works like GardeshProjectsInOneExpenseCenter, but pairs each expense center in the subtree
    ''' with the account float on each document line instead of a project. Float code and name come
    ''' from the float table's RowCode and RowName.
    ''' </summary>
    Public Function GardeshAccountFloatsInOneExpenseCenter(FDate_1_ As String, FDate_2_ As String, DocNo_1_ As Long, DocNo_2_ As Long, SearchDocs_ As ERP_Common.Enums.SearchDocs, AC_ExpenseCenter_ID_C_ As String, Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim SubPart As String = Nothing

            ' Only the expense-center subtree is staged; the float names come from a direct join
            ' to AC_AccountFloat.
            SubPart = ""
            SubPart &= "SELECT A.* " & vbCrLf
            SubPart &= "INTO #AC_ExpenseCenter" & vbCrLf
            SubPart &= "FROM AC_ExpenseCenter A" & vbCrLf
            SubPart &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" & vbCrLf
            SubPart &= "WHERE (EC.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            ' Uses the same segment-wise prefix match as the project report, so the chosen center
            ' and all centers below it are included.
            SubPart &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_ExpenseCenter_ID_C + '-') + '%' )" & vbCrLf
            SubPart &= ";" & vbCrLf

            SubPart &= "" & vbCrLf
            SubPart &= "" & vbCrLf

            Dim MainPart As String = Nothing

            MainPart = ""
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "V2.AC_ExpenseCenter_ID_C" & vbCrLf
            MainPart &= ",V2.AC_ExpenseCenter_ID_N" & vbCrLf
            MainPart &= ",V2.AC_AccountFloat_ID_C" & vbCrLf
            MainPart &= ",V2.AC_AccountFloat_ID_N" & vbCrLf
            MainPart &= ",V2.SumBed" & vbCrLf
            MainPart &= ",V2.SumBes" & vbCrLf
            ' Clamping at zero leaves only the side where the running balance is positive.
            MainPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            MainPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            MainPart &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            MainPart &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            MainPart &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            MainPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            MainPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            MainPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            MainPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            ' V1 is keyed by float and expense center; its first branch holds the in-range totals.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_AccountFloat_ID" & vbCrLf
            MainPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            MainPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            MainPart &= ",0 AS MonBed" & vbCrLf
            MainPart &= ",0 AS MonBes" & vbCrLf

            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            ' The same SearchDocs_ switch as the project report; AllDocs adds nothing.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.FDate

                    MainPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            MainPart &= "GROUP BY A.AC_AccountFloat_ID,A.AC_ExpenseCenter_ID " & vbCrLf

            MainPart &= "UNION ALL" & vbCrLf

            ' The balance branch again fills only MonBed and MonBes, so the outer SUMs merge
            ' cleanly with the range branch.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_AccountFloat_ID" & vbCrLf
            MainPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            MainPart &= ",0 AS SumBed" & vbCrLf
            MainPart &= ",0 AS SumBes" & vbCrLf
            MainPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf

            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            ' Upper bound only, so the balance starts from the first document of the financial
            ' year.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.FDate

                    MainPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            MainPart &= "GROUP BY A.AC_AccountFloat_ID,A.AC_ExpenseCenter_ID " & vbCrLf

            MainPart &= ")V1" & vbCrLf

            ' The inner join keeps only lines whose expense center is in the staged subtree.
            MainPart &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf
            ' This join has no company condition of its own; both branches already restrict lines
            ' to @GN_Company_ID. Lines with no matching float are dropped.
            MainPart &= "INNER JOIN AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" & vbCrLf

            ' Rows are grouped by float RowCode and RowName, so floats that share both have their
            ' amounts merged.
            MainPart &= "GROUP BY " & vbCrLf
            MainPart &= "AF.RowCode,AF.RowName " & vbCrLf
            MainPart &= ",ECV.FullRowCode ,ECV.FullRowName " & vbCrLf
            MainPart &= ")V2" & vbCrLf
            MainPart &= "" & vbCrLf
            MainPart &= "" & vbCrLf

            Dim WholePart As String = Nothing

            WholePart = ""
            WholePart &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            WholePart &= SubPart & vbCrLf
            WholePart &= "SELECT * FROM " & vbCrLf
            WholePart &= "(" & MainPart & ")Q" & vbCrLf

            WholePart &= "WHERE (1=1) " & vbCrLf
            ' Where_ can refer to columns such as AC_AccountFloat_ID_C or AC_ExpenseCenter_ID_N.
            WholePart &= Where_ & vbCrLf
            WholePart &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000

                .CommandText = WholePart


                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID_C", AC_ExpenseCenter_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With
            DA.SelectCommand = Cmd
            ' Tables(0) is again the final SELECT, because the single SELECT INTO in SubPart
            ' returns no rows.
            DA.Fill(DS)

        Catch SqlExc As SqlClient.SqlException
            ' Same handling as the other reports: the SQL error is shown and a DataTable with no
            ' columns is returned.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return DS.Tables(0)

    End Function


    ''' <summary>
    ''' For the account float whose RowCode equals AC_AccountFloat_ID_C_, returns one row per
    ''' account-tree node with that float's in-range SumBed and SumBes and its clamped running
    ''' balance. It uses the same two-branch aggregation as the expense-center reports.
    ''' </summary>
    Public Function GardeshAccountsInOneAccountFloat(FDate_1_ As String, FDate_2_ As String, DocNo_1_ As Long, DocNo_2_ As Long, SearchDocs_ As ERP_Common.Enums.SearchDocs, AC_AccountFloat_ID_C_ As String, Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim SubPart As String = Nothing

            SubPart = ""
            ' This is an exact match, not a prefix match. If several floats of the company share
            ' the code, all of them are staged, and their rows merge later when the names also
            ' match.
            SubPart &= "SELECT A.* " & vbCrLf
            SubPart &= "INTO #AC_AccountFloat" & vbCrLf
            SubPart &= "FROM AC_AccountFloat A" & vbCrLf
            SubPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            SubPart &= "AND (A.RowCode = @AC_AccountFloat_ID_C)" & vbCrLf
            SubPart &= ";" & vbCrLf


            ' Tree rows are staged for the current company and financial year. Lines whose tree
            ' node belongs to another year therefore find no match and are dropped.
            SubPart &= "SELECT A.* " & vbCrLf
            SubPart &= "INTO #AC_AccountTree" & vbCrLf
            SubPart &= "FROM AC_AccountTree A" & vbCrLf
            SubPart &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf
            SubPart &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            SubPart &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            SubPart &= ";" & vbCrLf
            SubPart &= "" & vbCrLf
            SubPart &= "" & vbCrLf

            Dim MainPart As String = Nothing

            MainPart = ""
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "V2.AC_AccountFloat_ID_C" & vbCrLf
            MainPart &= ",V2.AC_AccountFloat_ID_N" & vbCrLf
            MainPart &= ",V2.AC_AccountTree_ID_C" & vbCrLf
            MainPart &= ",V2.AC_AccountTree_ID_N" & vbCrLf
            MainPart &= ",V2.SumBed" & vbCrLf
            MainPart &= ",V2.SumBes" & vbCrLf
            MainPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            MainPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            MainPart &= "SELECT" & vbCrLf
            ' Float columns use RowCode and RowName, while tree columns use FullRowCode and
            ' FullRowName.
            MainPart &= "AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            MainPart &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            MainPart &= ",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            MainPart &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            MainPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            MainPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            MainPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            MainPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            MainPart &= "FROM" & vbCrLf
            MainPart &= "(" & vbCrLf
            ' V1 is keyed by tree node and float; in this first branch only the in-range sums are
            ' nonzero.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_AccountTree_ID" & vbCrLf
            MainPart &= ",A.AC_AccountFloat_ID" & vbCrLf
            MainPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            MainPart &= ",0 AS MonBed" & vbCrLf
            MainPart &= ",0 AS MonBes" & vbCrLf

            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            ' FDate or DocNo limits the in-range totals; AllDocs leaves the whole year.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.FDate

                    MainPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            MainPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_AccountFloat_ID " & vbCrLf

            MainPart &= "UNION ALL" & vbCrLf

            ' The balance branch puts zero in the sum columns and computes the difference of the
            ' BedTot and BesTot totals both ways.
            MainPart &= "SELECT" & vbCrLf
            MainPart &= "A.AC_AccountTree_ID" & vbCrLf
            MainPart &= ",A.AC_AccountFloat_ID" & vbCrLf
            MainPart &= ",0 AS SumBed" & vbCrLf
            MainPart &= ",0 AS SumBes" & vbCrLf
            MainPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            MainPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf

            MainPart &= "FROM AC_DocD A" & vbCrLf
            MainPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            MainPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf


            ' Upper bound only, so the balance runs from the start of the financial year.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.FDate

                    MainPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.DocNo

                    MainPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.AllDocs

            End Select

            MainPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_AccountFloat_ID " & vbCrLf

            MainPart &= ")V1" & vbCrLf

            ' These joins restrict results to lines posted to the staged float on tree nodes of
            ' the current year.
            MainPart &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf
            MainPart &= "INNER JOIN #AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" & vbCrLf

            ' Grouping by the tree's full code and name plus the float's code and name collapses
            ' the two branch rows into one.
            MainPart &= "GROUP BY " & vbCrLf
            MainPart &= "ATV.FullRowCode,ATV.FullRowName " & vbCrLf
            MainPart &= ",AF.RowCode ,AF.RowName " & vbCrLf
            MainPart &= ")V2" & vbCrLf
            MainPart &= "" & vbCrLf
            MainPart &= "" & vbCrLf

            Dim WholePart As String = Nothing

            WholePart = ""
            WholePart &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            WholePart &= SubPart & vbCrLf
            WholePart &= "SELECT * FROM " & vbCrLf
            WholePart &= "(" & MainPart & ")Q" & vbCrLf

            WholePart &= "WHERE (1=1) " & vbCrLf
            ' Where_ can refer to columns such as AC_AccountTree_ID_C or MonBes.
            WholePart &= Where_ & vbCrLf
            WholePart &= "" & vbCrLf

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000

                .CommandText = WholePart


                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                ' This value is compared with =, so wildcard characters in it have no special
                ' meaning.
                .Parameters.AddWithValue("@AC_AccountFloat_ID_C", AC_AccountFloat_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With
            DA.SelectCommand = Cmd
            DA.Fill(DS)

        Catch SqlExc As SqlClient.SqlException
            ' A SqlException is shown to the user and a DataTable with no columns is returned;
            ' Finally still releases the command, the adapter and the connection.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Tables(0) is the final SELECT, because the two SELECT INTO statements return no rows.
        Return DS.Tables(0)

    End Function


End Class
End Namespace
