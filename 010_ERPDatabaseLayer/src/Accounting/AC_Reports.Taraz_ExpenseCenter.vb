Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables

Namespace Accounting
    Partial Public Class AC_Reports


        ''' <summary>
        ''' Builds one row per expense center used in the current company and financial year. SumBed
        ''' and SumBes are summed over the chosen range, and MonBed and MonBes hold the balance up
        ''' to the range's end. The SQL is built as text: V1 to V3 compute the balance and attach
        ''' the center's full code and name, and V4 computes the range sums. V3 is the left side of
        ''' the final join, so a center with a balance but no movement inside the range still
        ''' appears, with zero sums. RowLevel is always 0 in this result.
        ''' </summary>
        Public Function Taraz_ExpenseCenter_LastLevel _
        ( _
            FDate_1_ As String _
            , FDate_2_ As String _
            , DocNo_1_ As Long _
            , DocNo_2_ As Long _
            , SearchDocs_ As SearchDocs _
            , IsShow_AC_Fix_DocHType_2_ As Boolean _
            , IsShow_AC_Fix_DocHType_3_ As Boolean _
            , IsShow_AC_Fix_DocHType_4_ As Boolean _
            , Where_ As String _
        ) As DataTable

            ' Fill puts the result in Ds. The command, adapter and connection are released in
            ' Finally whether the query succeeds or throws.
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim SQL_ As String = ""
                SQL_ &= "SELECT" & vbCrLf
                SQL_ &= "V3.AC_ExpenseCenter_ID AS RowID" & vbCrLf
                SQL_ &= ",V3.AC_ExpenseCenter_ID_C" & vbCrLf
                SQL_ &= ",V3.AC_ExpenseCenter_ID_N" & vbCrLf
                ' V4 may have no row for a center that had no movement inside the range, so its
                ' sums default to 0 here instead of null.
                SQL_ &= ",ISNULL(V4.SumBed,0) AS SumBed" & vbCrLf
                SQL_ &= ",ISNULL(V4.SumBes,0) AS SumBes" & vbCrLf
                SQL_ &= ",V3.MonBed" & vbCrLf
                SQL_ &= ",V3.MonBes" & vbCrLf
                SQL_ &= ",0 AS RowLevel" & vbCrLf

                SQL_ &= "FROM" & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT" & vbCrLf
                SQL_ &= "V2.AC_ExpenseCenter_ID" & vbCrLf
                SQL_ &= ",ATV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
                SQL_ &= ",ATV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
                SQL_ &= ",V2.MonBed" & vbCrLf
                SQL_ &= ",V2.MonBes" & vbCrLf

                SQL_ &= "FROM" & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT " & vbCrLf
                SQL_ &= "V1.AC_ExpenseCenter_ID" & vbCrLf
                ' At most one of MonBed and MonBes ends up positive. Example: a BedTot sum of 500
                ' and a BesTot sum of 200 give MonBed 300 and MonBes -300, and MonBes becomes 0.
                SQL_ &= ",CASE WHEN (V1.MonBed > 0) THEN V1.MonBed ELSE  0 END AS MonBed" & vbCrLf
                SQL_ &= ",CASE WHEN (V1.MonBes > 0) THEN V1.MonBes ELSE  0 END AS MonBes" & vbCrLf
                SQL_ &= "FROM" & vbCrLf
                SQL_ &= "(" & vbCrLf
                ' V1 nets all BedTot against all BesTot per expense center. Only the upper bound
                ' of the range applies to it, so documents before the range start count toward the
                ' balance.
                SQL_ &= "SELECT " & vbCrLf
                SQL_ &= "A.AC_ExpenseCenter_ID" & vbCrLf
                ' The same net is kept in both directions so the next level can clamp each at
                ' zero.
                SQL_ &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                SQL_ &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                SQL_ &= "FROM AC_DocD A" & vbCrLf
                ' Header columns are tested below. Once a date, number or type condition is added,
                ' detail lines without a matching header fail it and drop out even though the join
                ' is LEFT.
                SQL_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
                ' Lines with no expense center are ignored, so only centers that were used appear.
                SQL_ &= "AND (A.AC_ExpenseCenter_ID IS NOT NULL)" & vbCrLf
                ' ByDate keeps headers dated on or before FDate_2_, and ByDocNo keeps those
                ' numbered up to DocNo_2_. All, and any other value, add no condition.
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL_ &= "AND (DH.FDate <= @FDate_2 )" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL_ &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                ' Each flag left False removes headers with that AC_Fix_DocHType_ID. The same
                ' three checks are repeated for V4, so both halves see the same set of document
                ' types.
                If (IsShow_AC_Fix_DocHType_2_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_3_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_4_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_ &= "GROUP BY A.AC_ExpenseCenter_ID" & vbCrLf
                SQL_ &= ")V1" & vbCrLf
                SQL_ &= ")V2" & vbCrLf
                ' The LEFT JOIN keeps a center id even when it has no AC_ExpenseCenter row; its
                ' code and name are then null.
                SQL_ &= "LEFT JOIN AC_ExpenseCenter ATV ON V2.AC_ExpenseCenter_ID = ATV.RowID" & vbCrLf
                SQL_ &= ")V3" & vbCrLf

                ' V4 holds plain sums of BedTot and BesTot per center inside the range, with both
                ' bounds applied.
                SQL_ &= "LEFT JOIN" & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT " & vbCrLf
                SQL_ &= "A.AC_ExpenseCenter_ID" & vbCrLf
                SQL_ &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                SQL_ &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                SQL_ &= "FROM AC_DocD A" & vbCrLf
                SQL_ &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
                SQL_ &= "AND (A.AC_ExpenseCenter_ID IS NOT NULL)" & vbCrLf
                ' Every document this range filter keeps also passes the upper-bound filter of V1,
                ' so every center in V4 also exists in V3 and the left join loses no movement.
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                If (IsShow_AC_Fix_DocHType_2_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_3_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_4_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_ &= "GROUP BY A.AC_ExpenseCenter_ID" & vbCrLf
                SQL_ &= ")V4 " & vbCrLf
                SQL_ &= "ON V3.AC_ExpenseCenter_ID = V4.AC_ExpenseCenter_ID" & vbCrLf

                SQL_ &= "" & vbCrLf
                SQL_ &= "" & vbCrLf

                ' The report is wrapped in derived table Q so Where_ can filter on its output
                ' columns, such as RowID, AC_ExpenseCenter_ID_C or MonBed. Where_ follows WHERE
                ' (1=1), so it must be empty or start with AND.
                Dim Str_SQL As String
                Str_SQL = ""
                ' READ UNCOMMITTED lets the read run without shared locks, so the totals can
                ' include rows that other transactions have not yet committed.
                Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_SQL &= "SELECT * FROM " & vbCrLf
                Str_SQL &= "(" & SQL_ & ")Q" & vbCrLf
                Str_SQL &= "WHERE (1=1) " & vbCrLf
                Str_SQL &= Where_ & vbCrLf
                Str_SQL &= "" & vbCrLf
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                ' CommandTimeout is in seconds.
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = Str_SQL
                ' Company and financial year come from PublicVariables, so the current company and
                ' year must be set before calling. All six parameters are added whichever branches
                ' were taken; the text references only the ones it needs.
                With Cmd
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
                Return New DataTable
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' After a successful Fill, the single SELECT always yields one table, possibly with no
            ' rows.
            Return Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Reports balances rolled up to tree level RowLevel_. Each detail line's center is mapped
        ''' through AC_ExpenseCenterPath to the center that the path row for that level names, and
        ''' rows are grouped by that center. Two branches are stacked with UNION ALL: one holds the
        ''' balance up to the range end and the other the sums inside the range, each with zeros in
        ''' the other's columns. They are then added per center, so each center gives one row.
        ''' Passing -1 as AC_ExpenseCenter_ID_ skips the center filter.
        ''' </summary>
        Public Function Taraz_ExpenseCenter _
        ( _
            FDate_1_ As String _
            , FDate_2_ As String _
            , DocNo_1_ As Long _
            , DocNo_2_ As Long _
            , SearchDocs_ As SearchDocs _
            , IsShow_AC_Fix_DocHType_2_ As Boolean _
            , IsShow_AC_Fix_DocHType_3_ As Boolean _
            , IsShow_AC_Fix_DocHType_4_ As Boolean _
            , RowLevel_ As Integer _
            , AC_ExpenseCenter_ID_ As Long _
            , Where_ As String _
        ) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim SQL_ As String
                SQL_ = ""
                SQL_ &= "SELECT V1.RowID" & vbCrLf
                SQL_ &= ",EC.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
                SQL_ &= ",EC.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
                ' RowLevel echoes the argument, so every row carries the level it was computed at.
                SQL_ &= ",@RowLevel AS RowLevel " & vbCrLf
                SQL_ &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
                SQL_ &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
                ' Clamping happens after the branches are added. The range branch contributes 0 to
                ' MonBed and MonBes, so the clamp acts on the balance alone. Example: balance
                ' MonBed 300 and MonBes -300, plus range SumBed 120 and SumBes 40, give one row
                ' with SumBed 120, SumBes 40, MonBed 300 and MonBes 0.
                SQL_ &= ",CASE WHEN SUM(V1.MonBed) > 0 THEN SUM(V1.MonBed) ELSE 0 END AS MonBed" & vbCrLf
                SQL_ &= ",CASE WHEN SUM(V1.MonBes) > 0 THEN SUM(V1.MonBes) ELSE 0 END AS MonBes" & vbCrLf
                SQL_ &= "FROM" & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT EC.RowID" & vbCrLf
                SQL_ &= ",0 AS SumBed" & vbCrLf
                SQL_ &= ",0 AS SumBes" & vbCrLf
                SQL_ &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                SQL_ &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                SQL_ &= "FROM AC_DocD A" & vbCrLf
                ' Only lines whose center has a path row at @RowLevel take part. Lines whose
                ' center lacks one are dropped by this inner join.
                SQL_ &= "INNER JOIN AC_ExpenseCenterPath ECP ON A.AC_ExpenseCenter_ID = ECP.AC_ExpenseCenter_ID AND ECP.RowLevel = @RowLevel" & vbCrLf
                SQL_ &= "INNER JOIN AC_ExpenseCenter EC ON ECP.AC_ExpenseCenter_ID_RowLevel = EC.RowID" & vbCrLf
                ' The header join is INNER here, so detail lines without a header are excluded
                ' even when no date, number or type filter is added.
                SQL_ &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' The filter tests the AC_ExpenseCenter_ID column of the rolled-up center's row,
                ' not the detail line's own center. A value of -1 makes the condition always true.
                SQL_ &= "AND ((EC.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID) OR (@AC_ExpenseCenter_ID = -1))" & vbCrLf
                ' This is the balance branch: only the upper bound applies, with the same rules as
                ' in Taraz_ExpenseCenter_LastLevel.
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL_ &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL_ &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                If (IsShow_AC_Fix_DocHType_2_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_3_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_4_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_ &= "GROUP BY EC.RowID" & vbCrLf
                ' This is the range branch: both bounds apply, and it uses the same type
                ' exclusions so both branches cover the same document types.
                SQL_ &= "UNION ALL" & vbCrLf
                SQL_ &= "SELECT EC.RowID" & vbCrLf
                SQL_ &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                SQL_ &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                SQL_ &= ",0 AS MonBed" & vbCrLf
                SQL_ &= ",0 AS MonBes" & vbCrLf
                SQL_ &= "FROM AC_DocD A" & vbCrLf
                SQL_ &= "INNER JOIN AC_ExpenseCenterPath ECP ON A.AC_ExpenseCenter_ID = ECP.AC_ExpenseCenter_ID AND ECP.RowLevel = @RowLevel" & vbCrLf
                SQL_ &= "INNER JOIN AC_ExpenseCenter EC ON ECP.AC_ExpenseCenter_ID_RowLevel = EC.RowID" & vbCrLf
                SQL_ &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SQL_ &= "AND ((EC.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID) OR (@AC_ExpenseCenter_ID = -1))" & vbCrLf
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                If (IsShow_AC_Fix_DocHType_2_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_3_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If (IsShow_AC_Fix_DocHType_4_ = False) Then
                    SQL_ &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_ &= "GROUP BY EC.RowID" & vbCrLf
                SQL_ &= ")V1" & vbCrLf
                ' Code and name are attached after the branches are combined. Grouping by RowID
                ' alone would not allow selecting them, so they are added to the GROUP BY.
                SQL_ &= "INNER JOIN AC_ExpenseCenter EC ON V1.RowID = EC.RowID" & vbCrLf
                SQL_ &= "GROUP BY V1.RowID ,EC.FullRowCode ,EC.FullRowName" & vbCrLf

                SQL_ &= "" & vbCrLf
                SQL_ &= "" & vbCrLf

                ' Where_ filters the grouped rows through Q and must start with AND, as in the
                ' method above.
                Dim Str_SQL As String
                Str_SQL = ""
                Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_SQL &= "SELECT * FROM " & vbCrLf
                Str_SQL &= "(" & SQL_ & ")Q" & vbCrLf
                Str_SQL &= "WHERE (1=1) " & vbCrLf
                Str_SQL &= Where_ & vbCrLf
                Str_SQL &= "" & vbCrLf
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = Str_SQL
                With Cmd
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    ' @RowLevel is used in both path joins and in the select list;
                    ' @AC_ExpenseCenter_ID is used in both branch filters.
                    .Parameters.AddWithValue("@RowLevel", RowLevel_)
                    .Parameters.AddWithValue("@AC_ExpenseCenter_ID", AC_ExpenseCenter_ID_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch SqlExp As SqlException
                ' On a SqlException, an empty DataTable is returned after ErrSql reports the
                ' error.
                ErrSql(GetFarsiException(SqlExp))
                Return New DataTable
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Lists, for one branch of the account tree and every project, SumBed and SumBes inside
        ''' the range and the clamped balance up to the range end. There is one row per account code
        ''' and name and project code and name. It runs as a single batch: the first statements copy
        ''' the matching accounts and the company's projects into temp tables, and the final SELECT
        ''' joins against them, so both parts must stay in one command text. No document-type
        ''' exclusions are applied.
        ''' </summary>
        Public Function GardeshProjectInOneAccountTree _
        ( _
            FDate_1_ As String _
            , FDate_2_ As String _
            , DocNo_1_ As Long _
            , DocNo_2_ As Long _
            , SearchDocs_ As SearchDocs _
            , AC_AccountTree_ID_C_ As String _
            , Where_ As String _
        ) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim SQL_ As String
                SQL_ = ""
                ' #AC_AccountTree receives the current company's and year's accounts whose
                ' FullRowCode equals AC_AccountTree_ID_C_ or lies under it.
                SQL_ &= "SELECT A.* " & vbCrLf
                SQL_ &= "INTO #AC_AccountTree" & vbCrLf
                SQL_ &= "FROM AC_AccountTree A" & vbCrLf
                SQL_ &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf
                SQL_ &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
                SQL_ &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' A '-' is appended to both codes so the prefix matches only at code boundaries.
                ' Example: for '1-2' the pattern is '1-2-%'. It matches '1-2-' and '1-2-5-' but
                ' not '1-20-'.
                SQL_ &= "AND ((A.FullRowCode + '-') LIKE N'' + (@AC_AccountTree_ID_C + '-') + '%' )" & vbCrLf
                SQL_ &= ";" & vbCrLf
                ' #AC_Project holds every project of the current company, with no financial-year
                ' condition.
                SQL_ &= "SELECT A.* " & vbCrLf
                SQL_ &= "INTO #AC_Project" & vbCrLf
                SQL_ &= "FROM AC_Project A" & vbCrLf
                SQL_ &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" & vbCrLf
                SQL_ &= "WHERE (P.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                SQL_ &= ";" & vbCrLf

                SQL_ &= "" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim SQL2_ As String
                SQL2_ = ""
                SQL2_ &= "SELECT" & vbCrLf
                SQL2_ &= "V2.AC_AccountTree_ID_C" & vbCrLf
                SQL2_ &= ",V2.AC_AccountTree_ID_N" & vbCrLf
                SQL2_ &= ",V2.AC_Project_ID_C" & vbCrLf
                SQL2_ &= ",V2.AC_Project_ID_N" & vbCrLf
                SQL2_ &= ",V2.SumBed" & vbCrLf
                SQL2_ &= ",V2.SumBes" & vbCrLf
                SQL2_ &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
                SQL2_ &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
                SQL2_ &= "FROM" & vbCrLf
                SQL2_ &= "(" & vbCrLf
                SQL2_ &= "SELECT" & vbCrLf
                SQL2_ &= "ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                SQL2_ &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                SQL2_ &= ",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf
                SQL2_ &= ",PV.FullRowName AS AC_Project_ID_N" & vbCrLf
                SQL2_ &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
                SQL2_ &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
                SQL2_ &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
                SQL2_ &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
                SQL2_ &= "FROM" & vbCrLf
                SQL2_ &= "(" & vbCrLf
                ' This is the range branch: per account and project, it sums inside the range and
                ' leaves the balance columns at 0.
                SQL2_ &= "SELECT" & vbCrLf
                SQL2_ &= "A.AC_AccountTree_ID" & vbCrLf
                SQL2_ &= ",A.AC_Project_ID" & vbCrLf
                SQL2_ &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                SQL2_ &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                SQL2_ &= ",0 AS MonBed" & vbCrLf
                SQL2_ &= ",0 AS MonBes" & vbCrLf
                SQL2_ &= "FROM AC_DocD A" & vbCrLf
                SQL2_ &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL2_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL2_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Both bounds are applied; All, and any other value, add no condition.
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL2_ &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL2_ &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                SQL2_ &= "GROUP BY A.AC_AccountTree_ID,A.AC_Project_ID " & vbCrLf
                ' This is the balance branch: per account and project, it nets BedTot against
                ' BesTot up to the range end, with range sums at 0.
                SQL2_ &= "UNION ALL" & vbCrLf
                SQL2_ &= "SELECT" & vbCrLf
                SQL2_ &= "A.AC_AccountTree_ID" & vbCrLf
                SQL2_ &= ",A.AC_Project_ID" & vbCrLf
                SQL2_ &= ",0 AS SumBed" & vbCrLf
                SQL2_ &= ",0 AS SumBes" & vbCrLf
                SQL2_ &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                SQL2_ &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                SQL2_ &= "FROM AC_DocD A" & vbCrLf
                SQL2_ &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL2_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL2_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Select Case SearchDocs_
                    Case SearchDocs.ByDate
                        SQL2_ &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                    Case SearchDocs.ByDocNo
                        SQL2_ &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case SearchDocs.All

                    Case Else

                End Select
                SQL2_ &= "GROUP BY A.AC_AccountTree_ID,A.AC_Project_ID " & vbCrLf
                SQL2_ &= ")V1" & vbCrLf
                ' These inner joins keep only accounts in the chosen subtree. Lines with a null
                ' AC_Project_ID, or a project outside the company, drop out.
                SQL2_ &= "INNER JOIN #AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf
                SQL2_ &= "INNER JOIN #AC_Project PV ON V1.AC_Project_ID = PV.RowID" & vbCrLf
                ' Rows are grouped by the display code and name of account and project, so the two
                ' branches merge into one row per pair.
                SQL2_ &= "GROUP BY " & vbCrLf
                SQL2_ &= "ATV.FullRowCode,ATV.FullRowName " & vbCrLf
                SQL2_ &= ",PV.FullRowCode ,PV.FullRowName " & vbCrLf
                SQL2_ &= ")V2" & vbCrLf

                SQL2_ &= "" & vbCrLf
                SQL2_ &= "" & vbCrLf

                Dim Str_SQL As String
                Str_SQL = ""
                Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The temp-table statements come before the final SELECT in the same batch,
                ' because the SELECT reads them.
                Str_SQL &= SQL_ & vbCrLf
                Str_SQL &= "SELECT * FROM " & vbCrLf
                Str_SQL &= "(" & SQL2_ & ")Q" & vbCrLf
                Str_SQL &= "WHERE (1=1) " & vbCrLf
                Str_SQL &= Where_ & vbCrLf
                Str_SQL &= "" & vbCrLf
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = Str_SQL
                With Cmd
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_C", AC_AccountTree_ID_C_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch SqlExp As SqlException
                ' On a SqlException, an empty DataTable is returned after ErrSql reports the
                ' error. Other exception types propagate.
                ErrSql(GetFarsiException(SqlExp))
                Return New DataTable
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function

    End Class
End Namespace
