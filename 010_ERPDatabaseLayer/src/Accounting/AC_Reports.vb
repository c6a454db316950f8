Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports ERP_Common.PublicVariables
Imports ERP_Common
Imports ERP_DatabaseLayer.General.Functions
Namespace Accounting
#Region " 1flength=80 "
Partial Public Class AC_Reports
    ''' <summary>
    ''' Runs two summary queries over AC_DocD lines joined to AC_DocH headers and the AC_AccountTree
    ''' hierarchy. For each account they return the BedTot and BesTot sums inside a date or
    ''' document-number range, together with the net accumulated up to the range end. Each method
    ''' builds a nested SELECT as text, appends filter clauses chosen by its flags, and wraps the
    ''' result as derived table Q so the caller's Where_ fragment and sort list can name its output
    ''' columns; it then binds parameters and fills a DataSet. Company, financial year and user come
    ''' from the shared CurrentCompanyInfo_, CurrentFinancialYearInfo_ and CurrentUserInfo_ objects,
    ''' which must be populated before either call. Taraz_1 reports each account that appears on
    ''' document lines, while Taraz_2 rolls lines up to their ancestor account at a chosen tree
    ''' level.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_Reports."
    ''' <summary>
    ''' Returns one row per account that has document lines up to the range end. Only the bounds
    ''' matching SearchDocs_ are used, and SearchDocs.All applies no date or number bound to either
    ''' subquery. An AC_AccountGroup_ID_ of -1 disables the group filter. Where_ is appended
    ''' verbatim after WHERE (1=1), so it must be empty or start with AND. SortFileds_ must not be
    ''' Nothing, because it is trimmed before the length check and only SqlException is caught.
    ''' </summary>
    Public Function Taraz_1(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, _
                            ByVal SearchDocs_ As Enums.SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal IsShow_AC_Fix_AccountType_8_ As Boolean _
                            , ByVal AC_AccountGroup_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim SqlConnection1 As New SqlClient.SqlConnection(CnString)
        Dim SqlCommand1 As New SqlClient.SqlCommand
        Dim Col As DataColumn
        Dim Selectcommand As String
        Dim Sqlstr As String
        Dim dt As DataTable
        Dim FromWhere As String
        Try

            ' Query layers: V1 nets each account's lines up to the range end, V2 splits that net
            ' into two non-negative columns, V3 adds the account's code, name and remained type,
            ' and V4 supplies the in-range sums that are joined on by account.
            FromWhere = ""
            FromWhere = FromWhere & "SELECT" & vbCrLf
            FromWhere = FromWhere & "V3.AC_AccountTree_ID AS RowID" & vbCrLf
            FromWhere = FromWhere & ",V3.AC_AccountTree_ID_C" & vbCrLf
            FromWhere = FromWhere & ",V3.AC_AccountTree_ID_N" & vbCrLf
            FromWhere = FromWhere & ",ISNULL(V4.SumBed,0) AS SumBed" & vbCrLf
            FromWhere = FromWhere & ",ISNULL(V4.SumBes,0) AS SumBes" & vbCrLf
            ' Negative differences are shown as 0, so at most one of SumBedMinusSumBes and
            ' SumBesMinusSumBed is non-zero. An account with no in-range lines gets NULL from the
            ' LEFT JOIN; the comparison is then not true, so the ELSE branch runs and ISNULL turns
            ' the NULL into 0.
            FromWhere = FromWhere & ",CASE WHEN V4.SumBedMinusSumBes < 0 THEN 0" & vbCrLf
            FromWhere = FromWhere & "ELSE ISNULL(V4.SumBedMinusSumBes,0)" & vbCrLf
            FromWhere = FromWhere & "END AS SumBedMinusSumBes" & vbCrLf
            FromWhere = FromWhere & ",CASE WHEN V4.SumBesMinusSumBed < 0 THEN 0" & vbCrLf
            FromWhere = FromWhere & "ELSE ISNULL(V4.SumBesMinusSumBed,0)" & vbCrLf
            FromWhere = FromWhere & "END AS SumBesMinusSumBed" & vbCrLf
            FromWhere = FromWhere & ",V3.MonBed" & vbCrLf
            FromWhere = FromWhere & ",V3.MonBes" & vbCrLf
            ' Rows here carry a constant level of 0, whereas Taraz_2 returns the level account's
            ' real RowLevel.
            FromWhere = FromWhere & ",0 AS AccountLevel" & vbCrLf
            FromWhere = FromWhere & ",V3.AC_Fix_RemainedType_ID" & vbCrLf
            FromWhere = FromWhere & "FROM" & vbCrLf
            FromWhere = FromWhere & "(" & vbCrLf
            FromWhere = FromWhere & "SELECT" & vbCrLf
            FromWhere = FromWhere & "V2.AC_AccountTree_ID" & vbCrLf
            FromWhere = FromWhere & ",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            FromWhere = FromWhere & ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            ' An account whose remained type is NULL is reported as type 1.
            FromWhere = FromWhere & ",ISNULL(ATV.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
            FromWhere = FromWhere & ",V2.MonBed" & vbCrLf
            FromWhere = FromWhere & ",V2.MonBes" & vbCrLf
            FromWhere = FromWhere & "FROM" & vbCrLf
            FromWhere = FromWhere & "(" & vbCrLf
            FromWhere = FromWhere & "SELECT " & vbCrLf
            FromWhere = FromWhere & "V1.AC_AccountTree_ID" & vbCrLf
            ' Example: lines up to the range end totalling BedTot 500 and BesTot 200 give MonBed
            ' 300 and MonBes -300; the CASE turns the -300 into 0, so only one balance column
            ' carries the net.
            FromWhere = FromWhere & ",CASE WHEN (V1.MonBed > 0) THEN V1.MonBed ELSE  0 END AS MonBed" & vbCrLf
            FromWhere = FromWhere & ",CASE WHEN (V1.MonBes > 0) THEN V1.MonBes ELSE  0 END AS MonBes" & vbCrLf
            FromWhere = FromWhere & "FROM" & vbCrLf
            FromWhere = FromWhere & "(" & vbCrLf
            FromWhere = FromWhere & "SELECT " & vbCrLf
            FromWhere = FromWhere & "A.AC_AccountTree_ID" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            FromWhere = FromWhere & "FROM AC_DocD A" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            FromWhere = FromWhere & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
            ' Only the upper bound is applied here, so lines before the range start still count
            ' toward MonBed and MonBes.
            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    FromWhere = FromWhere & "AND (DH.FDate <= @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo
                    FromWhere = FromWhere & "AND (DH.DocNo <= @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.All
            End Select

            ' Each flag left False removes documents of that header type. The same three
            ' exclusions are repeated in V4, so the balance and the in-range totals cover the same
            ' document types.
            If IsShow_AC_Fix_DocHType_2_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_3_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_4_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If

            ' Grouping by account means V3 holds only accounts with at least one matching line;
            ' accounts without lines never appear in the result.
            FromWhere = FromWhere & "GROUP BY A.AC_AccountTree_ID" & vbCrLf
            FromWhere = FromWhere & ")V1" & vbCrLf
            FromWhere = FromWhere & ")V2" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTree ATV ON V2.AC_AccountTree_ID = ATV.RowID" & vbCrLf
            FromWhere = FromWhere & ")V3" & vbCrLf
            ' The LEFT JOIN keeps accounts whose only lines fall before the range start, so they
            ' still show their balance, with zero in-range totals.
            FromWhere = FromWhere & "LEFT JOIN" & vbCrLf
            FromWhere = FromWhere & "(" & vbCrLf
            FromWhere = FromWhere & "SELECT " & vbCrLf
            FromWhere = FromWhere & "A.AC_AccountTree_ID" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BedTot) AS SumBed" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BesTot) AS SumBes" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BedTot) - SUM(A.BesTot) AS SumBedMinusSumBes" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BesTot) - SUM(A.BedTot) AS SumBesMinusSumBed" & vbCrLf
            FromWhere = FromWhere & "FROM AC_DocD A" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            FromWhere = FromWhere & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    ' Both bounds apply here, giving sums inside the requested range. Continuing
                    ' the earlier example, in-range lines of BedTot 100 and BesTot 250 give SumBed
                    ' 100, SumBes 250, SumBedMinusSumBes 0 and SumBesMinusSumBed 150.
                    FromWhere = FromWhere & "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo
                    FromWhere = FromWhere & "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.All
            End Select
            If IsShow_AC_Fix_DocHType_2_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_3_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_4_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If
            FromWhere = FromWhere & "GROUP BY A.AC_AccountTree_ID" & vbCrLf
            FromWhere = FromWhere & ")V4 " & vbCrLf
            FromWhere = FromWhere & "ON V3.AC_AccountTree_ID = V4.AC_AccountTree_ID" & vbCrLf

            ' The path row at RowLevel 1 links each account to its level-1 ancestor, whose account
            ' group drives the group and account-type filters below. Because these joins are LEFT,
            ' they neither add nor remove rows on their own.
            FromWhere = FromWhere & "LEFT JOIN AC_AccountTreePath ATP_Kol ON V3.AC_AccountTree_ID = ATP_Kol.AC_AccountTree_ID AND ATP_Kol.RowLevel = 1" & vbCrLf
            FromWhere = FromWhere & "LEFT JOIN AC_AccountTree AT_Kol ON ATP_Kol.AC_AccountTree_ID_RowLevel = AT_Kol.RowID" & vbCrLf
            FromWhere = FromWhere & "LEFT JOIN AC_AccountGroup AG_Kol ON AT_Kol.AC_AccountGroup_ID = AG_Kol.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (1=1)" & vbCrLf

            ' This compares a column from the LEFT-joined ancestor, so whenever a group is chosen,
            ' accounts lacking a level-1 path or ancestor yield NULL and drop out.
            If AC_AccountGroup_ID_ <> -1 Then
                FromWhere = FromWhere & "AND (AT_Kol.AC_AccountGroup_ID = @AC_AccountGroup_ID)" & vbCrLf
            End If

            ' When the flag is False, accounts whose level-1 group has AC_Fix_AccountType_ID 6 are
            ' removed. Accounts with no group row are removed as well, because NULL <> 6 is not
            ' true.
            If IsShow_AC_Fix_AccountType_8_ = False Then
                FromWhere = FromWhere & "AND (AG_Kol.AC_Fix_AccountType_ID <> 6)" & vbCrLf
            End If
            ' When IsRestricted(1, False) returns True, only the accounts listed for the current
            ' user in SC_UserInfoRestrictedAccountTree are kept; the user id is bound below as
            ' @SC_UserInfo_ID.
            If IsRestricted(1, False) = True Then
                FromWhere = FromWhere & "AND (V3.AC_AccountTree_ID IN (SELECT UIRAT.AC_AccountTree_ID FROM SC_UserInfoRestrictedAccountTree UIRAT WHERE (UIRAT.SC_UserInfo_ID = @SC_UserInfo_ID) ))" & vbCrLf
            End If

            FromWhere = FromWhere & "" & vbCrLf
            ' READ UNCOMMITTED lets the report read without waiting on locks held by open
            ' transactions, but it may then see document lines that are not yet committed.
            Selectcommand = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Selectcommand = Selectcommand & "SELECT * FROM " & vbCrLf
            Selectcommand = Selectcommand & "(" & FromWhere & ")Q" & vbCrLf
            ' WHERE (1=1) gives Where_ a clause to attach its AND conditions to. Wrapping the
            ' query as Q lets that fragment and the sort list use output names such as SumBed or
            ' AC_AccountTree_ID_C.
            Selectcommand = Selectcommand & "WHERE (1=1) " & vbCrLf
            Selectcommand = Selectcommand & Where_ & vbCrLf

            ' A blank or whitespace-only sort list falls back to ordering by account code.
            If SortFileds_.Trim.Length > 0 Then
                Selectcommand = Selectcommand & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Selectcommand = Selectcommand & "ORDER BY AC_AccountTree_ID_C ASC" & vbCrLf
            End If
            Selectcommand = Selectcommand & "" & vbCrLf

            SqlConnection1.Open()
            SqlCommand1.Connection = SqlConnection1
            SqlCommand1.CommandType = CommandType.Text
            ' The timeout is in seconds, so the query can run for about 33 minutes before failing.
            SqlCommand1.CommandTimeout = 2000
            SqlCommand1.CommandText = Selectcommand

            ' Every parameter is bound on each call, even when the chosen flags leave it out of
            ' the SQL text; SQL Server accepts such unused parameters. The FDate values are passed
            ' as strings.
            With SqlCommand1
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", CurrentUserInfo_.RowID)
                .Parameters.AddWithValue("@AC_AccountGroup_ID", AC_AccountGroup_ID_)
            End With

            da.SelectCommand = SqlCommand1
            ' Fill leaves the already-open connection open and puts the result set into the first
            ' table of ds.
            da.Fill(ds)
        Catch SqlExp As SqlException
            ' SQL errors are converted by GetFarsiException, passed to ErrSql and not rethrown
            ' here. If ErrSql returns, execution continues to the return below, where ds may hold
            ' no table. Exceptions of any other type propagate after the Finally block runs.
            ErrSql(GetFarsiException(SqlExp))
        Finally
            SqlCommand1.Dispose()
            da.Dispose()
            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        ' A failed query yields a new DataTable with no columns rather than Nothing, so callers
        ' should not assume the report columns exist.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns one row per account at tree level RowLevel_, found through AC_AccountTreePath, with
    ''' the lines of all its descendant accounts summed into it. An AC_AccountTree_ID_ or
    ''' AC_AccountGroup_ID_ of -1 disables that filter; the range, flag, Where_ and sort parameters
    ''' behave as in Taraz_1.
    ''' </summary>
    Public Function Taraz_2(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, _
                            ByVal SearchDocs_ As Enums.SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal IsShow_AC_Fix_AccountType_8_ As Boolean _
                            , ByVal RowLevel_ As Integer, ByVal AC_AccountGroup_ID_ As Long, ByVal AC_AccountTree_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim SqlConnection1 As New SqlClient.SqlConnection(CnString)
        Dim SqlCommand1 As New SqlClient.SqlCommand
        Dim Col As DataColumn
        Dim Selectcommand As String
        Dim Sqlstr As String
        Dim dt As DataTable
        Dim FromWhere As String
        Try

            FromWhere = ""
            ' The outer query merges the two UNION ALL branches of V1: one branch carries the net
            ' up to the range end and the other the in-range totals, so each level account has up
            ' to two V1 rows, which are summed here.
            FromWhere = FromWhere & "SELECT V1.RowID" & vbCrLf
            FromWhere = FromWhere & ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            FromWhere = FromWhere & ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            FromWhere = FromWhere & ",AT.RowLevel AS AccountLevel" & vbCrLf
            FromWhere = FromWhere & ",ISNULL(AT.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
            FromWhere = FromWhere & ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            FromWhere = FromWhere & ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            ' Clamping happens after the branches are summed. For example, a level account whose
            ' children net to BedTot 450 and BesTot 400 up to the range end gets MonBed 50 and
            ' MonBes -50, and the -50 is shown as 0.
            FromWhere = FromWhere & ",CASE WHEN SUM(V1.MonBed) > 0 THEN SUM(V1.MonBed) ELSE 0 END AS MonBed" & vbCrLf
            FromWhere = FromWhere & ",CASE WHEN SUM(V1.MonBes) > 0 THEN SUM(V1.MonBes) ELSE 0 END AS MonBes" & vbCrLf

            ' The same clamping applies to the in-range difference: SumBed 120 and SumBes 80 give
            ' 40 here and 0 in SumBesMinusSumBed.
            FromWhere = FromWhere & ",CASE WHEN (SUM(V1.SumBed) - SUM(V1.SumBes)) < 0 THEN 0" & vbCrLf
            FromWhere = FromWhere & "ELSE (SUM(V1.SumBed) - SUM(V1.SumBes))" & vbCrLf
            FromWhere = FromWhere & "END AS SumBedMinusSumBes" & vbCrLf

            FromWhere = FromWhere & ",CASE WHEN (SUM(V1.SumBes) - SUM(V1.SumBed)) < 0 THEN 0" & vbCrLf
            FromWhere = FromWhere & "ELSE (SUM(V1.SumBes) - SUM(V1.SumBed))" & vbCrLf
            FromWhere = FromWhere & "END AS SumBesMinusSumBed" & vbCrLf
            FromWhere = FromWhere & "FROM" & vbCrLf
            FromWhere = FromWhere & "(" & vbCrLf
            ' The first branch nets all lines up to the range end and fixes the in-range columns
            ' at 0, so the outer SUM does not count those lines twice.
            FromWhere = FromWhere & "SELECT AT.RowID" & vbCrLf
            FromWhere = FromWhere & ",0 AS SumBed" & vbCrLf
            FromWhere = FromWhere & ",0 AS SumBes" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
            FromWhere = FromWhere & "FROM AC_DocD A" & vbCrLf
            ' The path row at @RowLevel maps each posted account to its ancestor at that level.
            ' Lines whose account has no path row at that level are dropped by the INNER JOIN.
            FromWhere = FromWhere & "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            FromWhere = FromWhere & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' This filters on the level account's AC_AccountTree_ID column; binding -1 makes the
            ' OR true for every row.
            FromWhere = FromWhere & "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf

            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    FromWhere = FromWhere & "AND (DH.FDate <= @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo
                    FromWhere = FromWhere & "AND (DH.DocNo <= @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.All
            End Select
            If IsShow_AC_Fix_DocHType_2_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_3_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_4_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If
            FromWhere = FromWhere & "GROUP BY AT.RowID " & vbCrLf
            ' UNION ALL keeps both branch rows even when their values coincide; a plain UNION
            ' would merge such rows and lose amounts from the outer SUM.
            FromWhere = FromWhere & "UNION ALL" & vbCrLf
            ' The second branch holds in-range totals only, with both balance columns at 0. It
            ' repeats the first branch's joins and filters, adding the lower range bound.
            FromWhere = FromWhere & "SELECT AT.RowID" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BedTot) AS SumBed" & vbCrLf
            FromWhere = FromWhere & ",SUM(A.BesTot) AS SumBes" & vbCrLf
            FromWhere = FromWhere & ",0 AS MonBed" & vbCrLf
            FromWhere = FromWhere & ",0 AS MonBes" & vbCrLf
            FromWhere = FromWhere & "FROM AC_DocD A" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            FromWhere = FromWhere & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            FromWhere = FromWhere & "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.FDate
                    FromWhere = FromWhere & "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.DocNo
                    FromWhere = FromWhere & "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.All
            End Select
            If IsShow_AC_Fix_DocHType_2_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_3_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
            End If
            If IsShow_AC_Fix_DocHType_4_ = False Then
                FromWhere = FromWhere & "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
            End If
            FromWhere = FromWhere & "GROUP BY AT.RowID " & vbCrLf
            FromWhere = FromWhere & ")V1" & vbCrLf
            ' Unlike Taraz_1, these joins are INNER, so a level account with no level-1 path,
            ' ancestor or account group is dropped regardless of the flags.
            FromWhere = FromWhere & "INNER JOIN AC_AccountTree AT ON V1.RowID = AT.RowID" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTreePath ATP_Kol ON V1.RowID = ATP_Kol.AC_AccountTree_ID AND ATP_Kol.RowLevel = 1" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountTree AT_Kol ON ATP_Kol.AC_AccountTree_ID_RowLevel = AT_Kol.RowID" & vbCrLf
            FromWhere = FromWhere & "INNER JOIN AC_AccountGroup AG_Kol ON AT_Kol.AC_AccountGroup_ID = AG_Kol.RowID" & vbCrLf
            FromWhere = FromWhere & "WHERE (1=1)" & vbCrLf

            If AC_AccountGroup_ID_ <> -1 Then
                FromWhere = FromWhere & "AND (AT_Kol.AC_AccountGroup_ID = @AC_AccountGroup_ID)" & vbCrLf
            End If

            If IsShow_AC_Fix_AccountType_8_ = False Then
                FromWhere = FromWhere & "AND (AG_Kol.AC_Fix_AccountType_ID <> 6)" & vbCrLf
            End If
            ' V1.RowID is the level account, so the restriction list is matched against ancestors
            ' at RowLevel_ rather than against the posted accounts.
            If IsRestricted(1, False) = True Then
                FromWhere = FromWhere & "AND (V1.RowID IN (SELECT UIRAT.AC_AccountTree_ID FROM SC_UserInfoRestrictedAccountTree UIRAT WHERE (UIRAT.SC_UserInfo_ID = @SC_UserInfo_ID) ))" & vbCrLf
            End If
            ' The descriptive columns are grouped along with RowID so they can be selected next to
            ' the SUMs; because they come from the single AT row joined on RowID, this adds no
            ' extra groups.
            FromWhere = FromWhere & "GROUP BY V1.RowID ,AT.FullRowCode ,AT.FullRowName ,AT.RowLevel ,AT.AC_Fix_RemainedType_ID" & vbCrLf

            Selectcommand = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Selectcommand = Selectcommand & "SELECT * FROM " & vbCrLf
            Selectcommand = Selectcommand & "(" & FromWhere & ")Q" & vbCrLf
            Selectcommand = Selectcommand & "WHERE (1=1) " & vbCrLf
            Selectcommand = Selectcommand & Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                Selectcommand = Selectcommand & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Selectcommand = Selectcommand & "ORDER BY AC_AccountTree_ID_C ASC" & vbCrLf
            End If
            Selectcommand = Selectcommand & "" & vbCrLf

            SqlConnection1.Open()
            SqlCommand1.Connection = SqlConnection1
            SqlCommand1.CommandType = CommandType.Text
            SqlCommand1.CommandTimeout = 2000
            SqlCommand1.CommandText = Selectcommand

            With SqlCommand1
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                ' @RowLevel and @AC_AccountTree_ID are bound only in this method; the other
                ' parameters match Taraz_1.
                .Parameters.AddWithValue("@RowLevel", RowLevel_)
                .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                .Parameters.AddWithValue("@AC_AccountGroup_ID", AC_AccountGroup_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", CurrentUserInfo_.RowID)
            End With

            da.SelectCommand = SqlCommand1
            da.Fill(ds)
        Catch SqlExp As SqlException
            ' Error handling matches Taraz_1: the converted message goes to ErrSql, and control
            ' falls through to the return below.
            ErrSql(GetFarsiException(SqlExp))
        Finally
            SqlCommand1.Dispose()
            da.Dispose()
            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        ' When no table was filled, an empty DataTable with no columns is returned.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

End Class
#End Region

End Namespace
