Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.StrUtils
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data
Imports System.Text.RegularExpressions

Namespace Accounting

Partial Public Class AC_Reports


#Region "AC_Reports - GardeshExpenseCenterInOneAccountTree"
    ''' <summary>
    ''' Reports turnover and balance per pair of account-tree node and expense center, for the
    ''' account-tree node whose FullRowCode is AC_AccountTree_ID_C_ and all nodes beneath it. The
    ''' period range goes to SumBed and SumBes, and the balance from the start of the financial year
    ''' to the end of the range goes to MonBed and MonBes.
    ''' </summary>
    Public Function GardeshExpenseCenterInOneAccountTree(ByVal FDate_1_ As String, _
                                                              ByVal FDate_2_ As String, _
                                                              ByVal DocNo_1_ As Int64, _
                                                              ByVal DocNo_2_ As Int64, _
                                                              ByVal SearchDocs_ As Enums.SearchDocs, _
                                                              ByVal AC_AccountTree_ID_C_ As String, _
                                                              ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim lcCnLocal As New SqlConnection(PublicVariables.CnString)
        Dim lcCmLocal As New SqlCommand
        Dim SelectPart As String
        Dim TempPart As String
        Dim mySelectQuery As String

        Try

            ' The temp tables are built in the same batch as the main query, because the # tables
            ' are visible only within the session of this connection.
            TempPart = ""
            TempPart &= "SELECT A.* " & vbCrLf
            TempPart &= "INTO #AC_AccountTree" & vbCrLf
            TempPart &= "FROM AC_AccountTree A" & vbCrLf
            TempPart &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf

            TempPart &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            TempPart &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' A '-' is appended to both FullRowCode and the parameter, so the prefix test stops at
            ' a segment boundary. Code 11 becomes '11-', which matches 11 and 11-03 but not 110.
            ' The node itself is included, so the result covers a whole subtree.
            TempPart &= "AND ((A.FullRowCode + '-') LIKE N'" & "'" & " + (@AC_AccountTree_ID_C + '-') + '%' )" & vbCrLf
            TempPart &= ";" & vbCrLf

            ' #AC_ExpenseCenter holds all expense centers of the current company and is used for
            ' labels and for filtering the join.
            TempPart &= "SELECT A.* " & vbCrLf
            TempPart &= "INTO #AC_ExpenseCenter" & vbCrLf
            TempPart &= "FROM AC_ExpenseCenter A" & vbCrLf
            TempPart &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" & vbCrLf
            TempPart &= "WHERE (EC.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            TempPart &= ";" & vbCrLf
            TempPart &= vbCrLf
            TempPart &= vbCrLf

            SelectPart = ""
            ' The outer select keeps the turnover sums and clamps each balance at zero, so a
            ' positive net debit appears only in MonBed and a positive net credit only in MonBes.
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "V2.AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_AccountTree_ID_N" & vbCrLf
            SelectPart &= ",V2.AC_ExpenseCenter_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_ExpenseCenter_ID_N" & vbCrLf
            SelectPart &= ",V2.SumBed" & vbCrLf
            SelectPart &= ",V2.SumBes" & vbCrLf
            ' Example: a node with Bed 300 and Bes 700 up to FDate_2 gets MonBed -400, which is
            ' clamped to 0, and MonBes 400.
            SelectPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            SelectPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf

            ' V2 sums the period and balance rows of each node and expense center pair, keyed on
            ' FullRowCode and FullRowName.
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            SelectPart &= ",ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            SelectPart &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            SelectPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            SelectPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf

            ' This is the period half. It sums Bed and Bes inside the requested range per tree
            ' node and expense center, with zero balances.
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            SelectPart &= ",0 AS MonBed" & vbCrLf
            SelectPart &= ",0 AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' The date mode uses inclusive BETWEEN on DH.FDate with string parameters, so they
            ' must match the column's stored format. The number mode uses inclusive DocNo bounds.
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                ' SearchNoDoc appends no condition, so both halves cover the whole financial year
                ' and MonBed equals SumBed minus SumBes.
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_ExpenseCenter_ID" & " " & vbCrLf
            SelectPart &= "UNION ALL" & vbCrLf
            ' This is the balance half. It uses only the upper bound, so it accumulates from the
            ' start of the year through the end of the range, and every pair found by the period
            ' half appears here as well.
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SelectPart &= ",0 AS SumBed" & vbCrLf
            SelectPart &= ",0 AS SumBes" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_ExpenseCenter_ID" & " " & vbCrLf

            SelectPart &= ")V1" & vbCrLf
            ' These inner joins restrict the result to the chosen subtree and to expense centers
            ' of the company. Detail rows outside either are dropped.
            SelectPart &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf
            SelectPart &= "INNER JOIN #AC_ExpenseCenter ECV ON V1.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf

            SelectPart &= "GROUP BY " & vbCrLf
            SelectPart &= "ATV.FullRowCode,ATV.FullRowName" & " " & vbCrLf
            SelectPart &= ",ECV.FullRowCode ,ECV.FullRowName" & " " & vbCrLf

            SelectPart &= ")V2" & vbCrLf
            SelectPart &= "" & vbCrLf
            SelectPart &= "" & vbCrLf

            mySelectQuery = ""
            ' READ UNCOMMITTED avoids waiting on writers' locks, but it may read uncommitted rows.
            mySelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            mySelectQuery &= TempPart & vbCrLf
            mySelectQuery &= "SELECT * FROM " & vbCrLf
            mySelectQuery &= "(" & SelectPart & ")Q" & vbCrLf
            mySelectQuery &= "WHERE (1=1) " & vbCrLf
            ' Where_ follows WHERE (1=1), so it has to be empty or begin with AND or OR, and it
            ' filters on the columns of Q.
            mySelectQuery &= Where_ & vbCrLf
            mySelectQuery &= "" & vbCrLf

            lcCnLocal.Open()
            lcCmLocal.Connection = lcCnLocal
            lcCmLocal.CommandType = CommandType.Text
            lcCmLocal.CommandTimeout = 2000
            lcCmLocal.CommandText = mySelectQuery

            With lcCmLocal
                ' The company and year come from shared public variables, which must be set before
                ' this call. All parameters are bound in every search mode.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@AC_AccountTree_ID_C", AC_AccountTree_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA.SelectCommand = lcCmLocal
            DA.Fill(DS)
        Catch SqlExc As SqlException
            ' A SqlException is reported through ErrSql and an empty table is returned. Finally
            ' still runs first and closes the connection.
            ErrSql(GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            lcCmLocal.Dispose()
            DA.Dispose()
            If lcCnLocal.State = ConnectionState.Open Then lcCnLocal.Close()
        End Try
        ' This is reached only after a successful Fill. The temp-table statements return no result
        ' sets, so Tables(0) is the final SELECT.
        Return DS.Tables(0)
    End Function
#End Region


#Region "AC_Reports - GardeshAccountFloatInOneAccountTree"
    ''' <summary>
    ''' Follows the same two-half turnover and balance query as
    ''' GardeshExpenseCenterInOneAccountTree, but pairs the nodes of the chosen subtree with
    ''' AC_AccountFloat rows instead of expense centers.
    ''' </summary>
    Public Function GardeshAccountFloatInOneAccountTree(ByVal FDate_1_ As String, _
                                                              ByVal FDate_2_ As String, _
                                                              ByVal DocNo_1_ As Int64, _
                                                              ByVal DocNo_2_ As Int64, _
                                                              ByVal SearchDocs_ As Enums.SearchDocs, _
                                                              ByVal AC_AccountTree_ID_C_ As String, _
                                                              ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim lcCnLocal As New SqlConnection(PublicVariables.CnString)
        Dim lcCmLocal As New SqlCommand
        Dim SelectPart As String
        Dim TempPart As String
        Dim mySelectQuery As String

        Try

            ' Only the account-tree subtree goes into a temp table here. It uses the same
            ' '-'-terminated prefix match, so the chosen node and its descendants are kept.
            TempPart = ""
            TempPart &= "SELECT A.* " & vbCrLf
            TempPart &= "INTO #AC_AccountTree" & vbCrLf
            TempPart &= "FROM AC_AccountTree A" & vbCrLf
            TempPart &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf

            TempPart &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            TempPart &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            TempPart &= "AND ((A.FullRowCode + '-') LIKE N'" & "'" & " + (@AC_AccountTree_ID_C + '-') + '%' )" & vbCrLf
            TempPart &= ";" & vbCrLf
            TempPart &= vbCrLf
            TempPart &= vbCrLf

            SelectPart = ""
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "V2.AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_AccountTree_ID_N" & vbCrLf
            SelectPart &= ",V2.AC_AccountFloat_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_AccountFloat_ID_N" & vbCrLf
            SelectPart &= ",V2.SumBed" & vbCrLf
            SelectPart &= ",V2.SumBes" & vbCrLf
            SelectPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            SelectPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            ' Float labels come from RowCode and RowName, while tree labels use FullRowCode and
            ' FullRowName.
            SelectPart &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            SelectPart &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            SelectPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            SelectPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_AccountFloat_ID" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            SelectPart &= ",0 AS MonBed" & vbCrLf
            SelectPart &= ",0 AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_AccountFloat_ID" & " " & vbCrLf
            SelectPart &= "UNION ALL" & vbCrLf
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_AccountFloat_ID" & vbCrLf
            SelectPart &= ",0 AS SumBed" & vbCrLf
            SelectPart &= ",0 AS SumBes" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_AccountFloat_ID" & " " & vbCrLf
            SelectPart &= ")V1" & vbCrLf
            SelectPart &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf
            ' AC_AccountFloat is joined directly instead of through a temp table. Company scoping
            ' comes from the detail rows in V1, which are already limited by @GN_Company_ID.
            SelectPart &= "INNER JOIN AC_AccountFloat AF ON V1.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            SelectPart &= "GROUP BY " & vbCrLf
            SelectPart &= "ATV.FullRowCode,ATV.FullRowName" & " " & vbCrLf
            SelectPart &= ",AF.RowCode ,AF.RowName" & " " & vbCrLf
            SelectPart &= ")V2" & vbCrLf
            SelectPart &= "" & vbCrLf
            SelectPart &= "" & vbCrLf

            mySelectQuery = ""
            mySelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            mySelectQuery &= TempPart & vbCrLf
            mySelectQuery &= "SELECT * FROM " & vbCrLf
            mySelectQuery &= "(" & SelectPart & ")Q" & vbCrLf
            mySelectQuery &= "WHERE (1=1) " & vbCrLf
            mySelectQuery &= Where_ & vbCrLf
            mySelectQuery &= "" & vbCrLf

            lcCnLocal.Open()
            lcCmLocal.Connection = lcCnLocal
            lcCmLocal.CommandType = CommandType.Text
            lcCmLocal.CommandTimeout = 2000
            lcCmLocal.CommandText = mySelectQuery

            With lcCmLocal
                .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@AC_AccountTree_ID_C", AC_AccountTree_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA.SelectCommand = lcCmLocal
            DA.Fill(DS)
        Catch SqlExc As SqlException
            ErrSql(GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            lcCmLocal.Dispose()
            DA.Dispose()
            If lcCnLocal.State = ConnectionState.Open Then lcCnLocal.Close()
        End Try
        Return DS.Tables(0)
    End Function
#End Region


#Region "AC_Reports - GardeshAccountsInOneProject"
    ''' <summary>
    ''' Reports turnover and balance per pair of project and account-tree node, for the project
    ''' whose FullRowCode is AC_Project_ID_C_ and its sub-projects. The nodes are limited to the
    ''' current company and financial year.
    ''' </summary>
    Public Function GardeshAccountsInOneProject(ByVal FDate_1_ As String, _
                                                  ByVal FDate_2_ As String, _
                                                  ByVal DocNo_1_ As Int64, _
                                                  ByVal DocNo_2_ As Int64, _
                                                  ByVal SearchDocs_ As Enums.SearchDocs, _
                                                  ByVal AC_Project_ID_C_ As String, _
                                                  ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim lcCnLocal As New SqlConnection(PublicVariables.CnString)
        Dim lcCmLocal As New SqlCommand
        Dim SelectPart As String
        Dim TempPart As String
        Dim mySelectQuery As String

        Try

            TempPart = ""
            TempPart &= "SELECT A.* " & vbCrLf
            TempPart &= "INTO #AC_Project" & vbCrLf
            TempPart &= "FROM AC_Project A" & vbCrLf
            TempPart &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" & vbCrLf
            TempPart &= "WHERE (P.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            ' Appending '-' to both sides limits the match to whole code segments. Project code 5
            ' keeps 5 and 5-2, but not 50.
            TempPart &= "AND ((A.FullRowCode + '-') LIKE N'" & "'" & " + (@AC_Project_ID_C + '-') + '%' )" & vbCrLf
            TempPart &= ";" & vbCrLf

            ' #AC_AccountTree holds every tree node of the current company and financial year.
            ' Detail rows whose node is outside that set are dropped by the later join.
            TempPart &= "SELECT A.* " & vbCrLf
            TempPart &= "INTO #AC_AccountTree" & vbCrLf
            TempPart &= "FROM AC_AccountTree A" & vbCrLf
            TempPart &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf

            TempPart &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
            TempPart &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            TempPart &= ";" & vbCrLf
            TempPart &= vbCrLf
            TempPart &= vbCrLf

            SelectPart = ""
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "V2.AC_Project_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_Project_ID_N" & vbCrLf
            SelectPart &= ",V2.AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",V2.AC_AccountTree_ID_N" & vbCrLf
            SelectPart &= ",V2.SumBed" & vbCrLf
            SelectPart &= ",V2.SumBes" & vbCrLf
            SelectPart &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
            SelectPart &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf

            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            SelectPart &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            SelectPart &= ",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf
            SelectPart &= ",PV.FullRowName AS AC_Project_ID_N" & vbCrLf
            SelectPart &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            SelectPart &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
            SelectPart &= "FROM" & vbCrLf
            SelectPart &= "(" & vbCrLf


            ' This is the period half, per tree node and project. The balance half after UNION ALL
            ' uses only the upper bound, so it runs from the start of the year through the end of
            ' the range.
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_Project_ID" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            SelectPart &= ",0 AS MonBed" & vbCrLf
            SelectPart &= ",0 AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_Project_ID" & " " & vbCrLf
            SelectPart &= "UNION ALL" & vbCrLf
            SelectPart &= "SELECT" & vbCrLf
            SelectPart &= "A.AC_AccountTree_ID" & vbCrLf
            SelectPart &= ",A.AC_Project_ID" & vbCrLf
            SelectPart &= ",0 AS SumBed" & vbCrLf
            SelectPart &= ",0 AS SumBes" & vbCrLf
            SelectPart &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            SelectPart &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            SelectPart &= "FROM AC_DocD A" & vbCrLf
            SelectPart &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelectPart &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchByDocDate
                    SelectPart &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                Case Enums.SearchDocs.SearchByDocNo
                    SelectPart &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                Case Enums.SearchDocs.SearchNoDoc
            End Select
            SelectPart &= "GROUP BY A.AC_AccountTree_ID,A.AC_Project_ID" & " " & vbCrLf
            SelectPart &= ")V1" & vbCrLf
            ' Joining #AC_Project restricts the result to the chosen project subtree. Joining
            ' #AC_AccountTree supplies the node labels.
            SelectPart &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" & vbCrLf
            SelectPart &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf

            ' Grouping by tree and project code and name merges the two halves, and it also merges
            ' any IDs that share the same code and name.
            SelectPart &= "GROUP BY " & vbCrLf
            SelectPart &= "ATV.FullRowCode,ATV.FullRowName" & " " & vbCrLf
            SelectPart &= ",PV.FullRowCode ,PV.FullRowName" & " " & vbCrLf

            SelectPart &= ")V2" & vbCrLf
            SelectPart &= "" & vbCrLf
            SelectPart &= "" & vbCrLf

            mySelectQuery = ""
            mySelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            mySelectQuery &= TempPart & vbCrLf
            mySelectQuery &= "SELECT * FROM " & vbCrLf
            mySelectQuery &= "(" & SelectPart & ")Q" & vbCrLf
            mySelectQuery &= "WHERE (1=1) " & vbCrLf
            mySelectQuery &= Where_ & vbCrLf
            mySelectQuery &= "" & vbCrLf

            lcCnLocal.Open()
            lcCmLocal.Connection = lcCnLocal
            lcCmLocal.CommandType = CommandType.Text
            lcCmLocal.CommandTimeout = 2000
            lcCmLocal.CommandText = mySelectQuery

            With lcCmLocal
                .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                ' @AC_Project_ID_C feeds the prefix match in #AC_Project. The date and number
                ' parameters are bound even when the search mode does not use them.
                .Parameters.AddWithValue("@AC_Project_ID_C", AC_Project_ID_C_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            DA.SelectCommand = lcCmLocal
            DA.Fill(DS)
        Catch SqlExc As SqlException
            ' Errors are reported through ErrSql, and an empty DataTable is returned after Finally
            ' closes the connection.
            ErrSql(GetFarsiException(SqlExc))
            Return New DataTable
        Finally
            lcCmLocal.Dispose()
            DA.Dispose()
            If lcCnLocal.State = ConnectionState.Open Then lcCnLocal.Close()
        End Try
        ' The final SELECT is the only result set, so it is always table 0 after a successful
        ' Fill.
        Return DS.Tables(0)
    End Function
#End Region


End Class

End Namespace
