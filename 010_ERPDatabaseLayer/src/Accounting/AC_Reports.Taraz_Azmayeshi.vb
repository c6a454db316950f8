Option Strict On
Imports System.Data.SqlClient

Namespace Accounting

    Partial Public Class AC_Reports

        ''' <summary>
        ''' نمایش ترازهای آزمایشی در آخرین سطح حساب
        '''  </summary>
        Public Function Taraz_Azmayeshi_LastLevel(ByVal FDate_1_ As String _
                                     , ByVal FDate_2_ As String _
                                     , ByVal DocNo_1_ As Long _
                                     , ByVal DocNo_2_ As Long _
                                     , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                                     , ByVal IsShow_AC_Fix_DocHType_2_ As Boolean _
                                     , ByVal IsShow_AC_Fix_DocHType_3_ As Boolean _
                                     , ByVal IsShow_AC_Fix_DocHType_4_ As Boolean _
                                     , ByVal Where_ As String _
                                     ) As DataTable

            ' The DataSet, adapter, connection and command are created outside the Try so that the
            ' Finally block can always dispose them and close the connection, whether the query
            ' succeeds or raises a SqlException.
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try

                ' This fragment holds only two line breaks and is spliced into MainSql ahead of
                ' the main SELECT, so it adds no statement to the batch.
                Dim Sql_AccountTreeView As String = ""
                Sql_AccountTreeView &= vbCrLf
                Sql_AccountTreeView &= vbCrLf

                ' SQL_1 is built from four UNION ALL branches that are each grouped by
                ' AC_AccountTree_ID. Each branch fills one pair of amount columns and leaves the
                ' other six at zero, so when the outer query sums per account, every column takes
                ' its value from exactly one branch.
                Dim SQL_1 As String = ""
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "V2.AC_AccountTree_ID AS RowID" & vbCrLf
                SQL_1 &= ",V2.AC_AccountTree_ID_C " & vbCrLf
                SQL_1 &= ",V2.AC_AccountTree_ID_N" & vbCrLf
                ' The clamp applies after the per-account sums in V2. For example, an account with
                ' MonBed = 300 and MonBes = -300 shows MonBed 300 and MonBes 0, so each row has a
                ' value on only one side of its balance.
                SQL_1 &= ",CASE WHEN V2.MonBed1 > 0 THEN V2.MonBed1 ELSE 0 END AS MonBed1" & vbCrLf '---ردیف مانده بدهکار سطر در سمت چپ
                SQL_1 &= ",CASE WHEN V2.MonBes1 > 0 THEN V2.MonBes1 ELSE 0 END AS MonBes1" & vbCrLf '---ردیف مانده بستانکار سطر در سمت چپ
                SQL_1 &= ",V2.SumBed1" & vbCrLf '----ردیف جمع بدهکار سطر در سمت چپ 
                SQL_1 &= ",V2.SumBes1" & vbCrLf '----ردیف جمع بستانکار سطر در سمت چپ
                SQL_1 &= ",V2.SumBed" & vbCrLf '----ردیف جمع بدهکار سطر در سمت راست
                SQL_1 &= ",V2.SumBes" & vbCrLf '----ردیف جمع بستانکار سطر در سمت راست
                SQL_1 &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf '--ردیف مانده بدهکار سطر در سمت راست
                SQL_1 &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf '--ردیف مانده بستانکار سطر در سمت راست
                ' AccountLevel is fixed at 0 here so that this result has the same columns as
                ' Taraz_Azmayeshi_Accounts, which reads the level from AC_AccountTree.RowLevel.
                SQL_1 &= ",0 AS AccountLevel" & vbCrLf
                SQL_1 &= ",V2.AC_Fix_RemainedType_ID" & vbCrLf
                SQL_1 &= "FROM" & vbCrLf
                SQL_1 &= "(" & vbCrLf
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "V1.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= ",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                SQL_1 &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                ' Accounts whose AC_Fix_RemainedType_ID is NULL, or that have no AC_AccountTree
                ' row because of the LEFT JOIN, report remained type 1.
                SQL_1 &= ",ISNULL(ATV.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
                SQL_1 &= ",SUM(V1.MonBed1) AS  MonBed1" & vbCrLf
                SQL_1 &= ",SUM(V1.MonBes1) AS MonBes1" & vbCrLf
                SQL_1 &= ",SUM(V1.SumBed1) AS SumBed1" & vbCrLf
                SQL_1 &= ",SUM(V1.SumBes1) AS SumBes1" & vbCrLf
                SQL_1 &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
                SQL_1 &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
                SQL_1 &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
                SQL_1 &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
                SQL_1 &= "FROM" & vbCrLf
                SQL_1 &= "(" & vbCrLf


                ' First branch: it sums gross debit and credit from documents whose header type is
                ' 2. This branch has no date or document-number range and ignores the three IsShow
                ' flags, so those rows always appear in MonBed1/MonBes1 for the whole financial
                ' year.
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot)  AS MonBed1" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot)  As MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A " & vbCrLf
                SQL_1 &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' The condition on DH in the WHERE clause drops detail rows whose header is
                ' missing, even though the join is a LEFT JOIN, because a NULL type never equals
                ' 2.
                SQL_1 &= "AND (DH.AC_Fix_DocHType_ID = 2) " & vbCrLf
                SQL_1 &= "GROUP BY A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf


                ' Second branch: it sums debit and credit of every header type except 2 inside the
                ' selected range, into SumBed1/SumBes1. Together with the first branch, this
                ' splits the type-2 amounts from everything else.
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 As MonBes1" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot) AS SumBed1" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A " & vbCrLf
                SQL_1 &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' The range clause and the IsShow exclusions below are appended after this fixed
                ' condition, so they narrow the same WHERE clause with further ANDs.
                SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2) " & vbCrLf
                ' The same Select Case logic is repeated in each branch, so the range must be
                ' changed in every branch to keep the columns consistent with each other.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    ' Any other SearchDocs value adds no range condition, so the branch covers
                    ' every document in the financial year.
                    Case Else

                End Select
                ' Each flag that is False removes one header type from this branch. All three
                ' flags may be False together, which leaves three separate <> conditions.
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf

                ' Third branch: it sums debit and credit of all header types, including 2 when
                ' IsShow_AC_Fix_DocHType_2_ is True, within the range, into SumBed/SumBes.
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 As MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A " & vbCrLf
                SQL_1 &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case Else

                End Select
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf


                ' Fourth branch: it computes the running balance from the start of the year up to
                ' the upper bound only. For example, debits of 500 and credits of 200 give MonBed
                ' 300 and MonBes -300 before the outer clamp.
                SQL_1 &= "SELECT" & vbCrLf
                SQL_1 &= "A.AC_AccountTree_ID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 As MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                ' The two expressions are exact negatives of each other, so at most one of them is
                ' positive. If debit equals credit, both are zero.
                SQL_1 &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A " & vbCrLf
                SQL_1 &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Only FDate_2 or DocNo_2 bounds this branch. Any earlier document still counts
                ' towards the closing balance, even when it falls before FDate_1 or DocNo_1.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case Else
                End Select
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY A.AC_AccountTree_ID" & vbCrLf
                ' V1 can hold up to four rows per account, one from each branch. The join and
                ' GROUP BY below collapse them into one row, which carries the account's full code
                ' and name.
                SQL_1 &= ")V1" & vbCrLf
                SQL_1 &= "LEFT JOIN AC_AccountTree ATV ON V1.AC_AccountTree_ID = ATV.RowID" & vbCrLf
                ' Grouping also on the AC_AccountTree columns is needed because they appear in the
                ' SELECT list. Each AC_AccountTree_ID still gives a single row, because it matches
                ' ATV.RowID.
                SQL_1 &= "GROUP BY V1.AC_AccountTree_ID , ATV.FullRowCode , ATV.FullRowName ,ATV.AC_Fix_RemainedType_ID" & vbCrLf
                SQL_1 &= ")V2" & vbCrLf
                SQL_1 &= "" & vbCrLf

                Dim MainSql As String = ""
                ' READ UNCOMMITTED lets the report read rows that other sessions have not yet
                ' committed, so its totals can include amounts that are later rolled back.
                MainSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                MainSql &= Sql_AccountTreeView & vbCrLf
                MainSql &= "SELECT * FROM " & vbCrLf
                ' The whole report is wrapped as derived table Q, so any condition the caller
                ' passes can filter on the final, already clamped columns by name.
                MainSql &= "(" & SQL_1 & ")Q" & vbCrLf
                ' WHERE (1=1) lets Where_ be appended as is. Where_ must therefore be empty or
                ' start with AND or OR, and it may refer only to columns of Q.
                MainSql &= "WHERE (1=1) " & vbCrLf
                MainSql &= Where_ & vbCrLf
                MainSql &= "" & vbCrLf

                ' The connection is opened explicitly and closed in Finally. Fill would otherwise
                ' open and close it by itself.
                cn.Open()
                Cmd.Connection = cn
                Cmd.CommandType = CommandType.Text
                ' CommandTimeout is measured in seconds, so this query may run for up to 2000
                ' seconds before it is cancelled.
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = MainSql
                With Cmd
                    ' Company and financial year come from shared global state, not from
                    ' parameters. The current company and year must be set before the call, and
                    ' the same values scope every branch.
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    ' All four range parameters are always supplied, even when SearchDocs_ leaves
                    ' some of them unreferenced. SQL Server ignores parameters that the batch text
                    ' does not use.
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ee As SqlException
                ' Only a SqlException is caught. It is shown to the user in Farsi, and the caller
                ' receives an empty DataTable with no columns. Any other exception propagates,
                ' after Finally has run.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ee))
                Return New DataTable
            Finally
                ' Disposal and close run on both the success path and the error path, including
                ' after the Return inside the Catch.
                Cmd.Dispose()
                Da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' On success the batch returns a single result set, which is Tables(0).
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' نمایش ترازهای آزمایشی در سطح حساب داده‌شده
        '''  </summary>
        Public Function Taraz_Azmayeshi_Accounts(ByVal FDate_1_ As String _
                                     , ByVal FDate_2_ As String _
                                     , ByVal DocNo_1_ As Long _
                                     , ByVal DocNo_2_ As Long _
                                     , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                                     , ByVal IsShow_AC_Fix_DocHType_2_ As Boolean _
                                     , ByVal IsShow_AC_Fix_DocHType_3_ As Boolean _
                                     , ByVal IsShow_AC_Fix_DocHType_4_ As Boolean _
                                     , ByVal AccountLevel_ As Integer _
                                     , ByVal AC_AccountTree_ID_ As Long _
                                     , ByVal Where_ As String _
                                     ) As DataTable

            ' Same resource pattern as in Taraz_Azmayeshi_LastLevel: the objects are declared
            ' outside the Try so that Finally can clean them up.
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try

                Dim SQL_1 As String = ""

                ' Unlike the last-level report, the outer select here aggregates and clamps V1
                ' directly, with no intermediate V2 layer. The result is the same: sums first,
                ' then negatives shown as 0.
                SQL_1 &= "SELECT V1.RowID" & vbCrLf
                SQL_1 &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                SQL_1 &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                ' AccountLevel here is the real RowLevel of the account that the amounts were
                ' rolled up into, not the constant 0 used by the last-level report.
                SQL_1 &= ",AT.RowLevel AS AccountLevel" & vbCrLf
                SQL_1 &= ",ISNULL(AT.AC_Fix_RemainedType_ID,1) AS AC_Fix_RemainedType_ID" & vbCrLf
                ' For example, if the three rows from V1 for one account give SUM(MonBes1) = -50,
                ' the column shows 0, because the clamp is applied to the total, not to each
                ' branch.
                SQL_1 &= ",CASE WHEN SUM(V1.MonBed1) > 0 THEN SUM(V1.MonBed1) ELSE 0 END AS MonBed1" & vbCrLf '---ردیف مانده بدهکار سطر در سمت چپ
                SQL_1 &= ",CASE WHEN SUM(V1.MonBes1) > 0 THEN SUM(V1.MonBes1) ELSE 0 END AS MonBes1" & vbCrLf '---ردیف مانده بستانکار سطر در سمت چپ
                SQL_1 &= ",SUM(V1.SumBed1) AS SumBed1" & vbCrLf '----ردیف جمع بدهکار سطر در سمت چپ 
                SQL_1 &= ",SUM(V1.SumBes1) AS SumBes1" & vbCrLf  '----ردیف جمع بستانکار سطر در سمت چپ
                SQL_1 &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf  '----ردیف جمع بدهکار سطر در سمت راست
                SQL_1 &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf  '----ردیف جمع بستانکار سطر در سمت راست
                SQL_1 &= ",CASE WHEN SUM(V1.MonBed) > 0 THEN SUM(V1.MonBed) ELSE 0 END AS MonBed" & vbCrLf '--ردیف مانده بدهکار سطر در سمت راست
                SQL_1 &= ",CASE WHEN SUM(V1.MonBes) > 0 THEN SUM(V1.MonBes) ELSE 0 END AS MonBes" & vbCrLf  '--ردیف مانده بستانکار سطر در سمت راست
                SQL_1 &= "FROM" & vbCrLf
                SQL_1 &= "(" & vbCrLf

                ' Each branch rolls detail lines up to an account at the requested level. Amounts
                ' are grouped by the AC_AccountTree row reached through the path table, not by the
                ' account posted on the detail line.
                SQL_1 &= "SELECT AT.RowID" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot)  AS MonBed1" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot)  AS MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A" & vbCrLf
                ' A detail line joins only when AC_AccountTreePath has an entry for its account at
                ' @RowLevel. Lines with no entry at that level are dropped from every branch,
                ' because all joins here are INNER.
                SQL_1 &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                ' AC_AccountTree_ID_RowLevel on the path row names the account at that level. Its
                ' RowID becomes the grouping key that the outer query joins back on.
                SQL_1 &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
                SQL_1 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Passing -1 disables this filter and keeps every account at the level. Any other
                ' value keeps only accounts whose AC_AccountTree_ID column equals it.
                SQL_1 &= "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf
                ' As in the last-level report, this first branch takes gross type-2 totals with no
                ' range and no IsShow flags.
                SQL_1 &= "AND (DH.AC_Fix_DocHType_ID = 2)" & vbCrLf
                SQL_1 &= "GROUP BY AT.RowID " & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf

                ' The second branch has the same non-type-2, in-range role as in the last-level
                ' report, but it is grouped by the rolled-up account.
                SQL_1 &= "SELECT AT.RowID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 AS MonBes1" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot) AS SumBed1" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
                SQL_1 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SQL_1 &= "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf
                SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                ' Apart from ByFDate and ByDocNo, every SearchDocs value, whether All or any
                ' other, leaves the branch unbounded within the year.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.All

                End Select
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY AT.RowID " & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf

                ' The third branch sums every shown header type within the range, into
                ' SumBed/SumBes.
                SQL_1 &= "SELECT AT.RowID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 AS MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                SQL_1 &= ",0 AS MonBed" & vbCrLf
                SQL_1 &= ",0 AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
                SQL_1 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SQL_1 &= "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.All

                End Select
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY AT.RowID " & vbCrLf
                SQL_1 &= "UNION ALL" & vbCrLf


                ' The fourth branch gives the signed balance up to the upper bound only. The outer
                ' CASE keeps whichever side is positive.
                SQL_1 &= "SELECT AT.RowID" & vbCrLf
                SQL_1 &= ",0 AS MonBed1" & vbCrLf
                SQL_1 &= ",0 AS MonBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed1" & vbCrLf
                SQL_1 &= ",0 AS SumBes1" & vbCrLf
                SQL_1 &= ",0 AS SumBed" & vbCrLf
                SQL_1 &= ",0 AS SumBes" & vbCrLf
                ' For example, debits of 1,000 and credits of 1,250 give MonBed -250 and MonBes
                ' 250, so the row shows a 250 credit balance.
                SQL_1 &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                SQL_1 &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                SQL_1 &= "FROM AC_DocD A" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbCrLf
                SQL_1 &= "INNER JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
                SQL_1 &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_1 &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SQL_1 &= "AND ((AT.AC_AccountTree_ID = @AC_AccountTree_ID) OR (@AC_AccountTree_ID = -1))" & vbCrLf
                ' Only the upper bound applies here, so balances carried from before FDate_1 or
                ' DocNo_1 are included.
                Select Case SearchDocs_
                    Case ERP_Common.Enums.SearchDocs.ByFDate
                        SQL_1 &= "AND (DH.FDate <=  @FDate_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.ByDocNo
                        SQL_1 &= "AND (DH.DocNo <=  @DocNo_2)" & vbCrLf
                    Case ERP_Common.Enums.SearchDocs.All
                End Select
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    SQL_1 &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                SQL_1 &= "GROUP BY AT.RowID " & vbCrLf


                ' V1 holds up to four rows per rolled-up account, one from each branch.
                SQL_1 &= ")V1" & vbCrLf

                ' This INNER JOIN adds the code, name, level and remained type. A RowID from V1
                ' always exists in AC_AccountTree, because each branch obtained it through the
                ' same join.
                SQL_1 &= "INNER JOIN AC_AccountTree AT ON V1.RowID = AT.RowID" & vbCrLf

                SQL_1 &= "GROUP BY V1.RowID ,AT.FullRowCode ,AT.FullRowName ,AT.RowLevel ,AT.AC_Fix_RemainedType_ID" & vbCrLf
                SQL_1 &= "" & vbCrLf
                SQL_1 &= "" & vbCrLf

                Dim MainSql As String = ""
                ' READ UNCOMMITTED again allows reading rows from uncommitted transactions.
                MainSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                MainSql &= "SELECT * FROM " & vbCrLf
                MainSql &= "(" & SQL_1 & ")Q" & vbCrLf
                MainSql &= "WHERE (1=1) " & vbCrLf
                ' Where_ follows WHERE (1=1) and filters on Q's columns, so it must be empty or
                ' start with AND or OR.
                MainSql &= Where_ & vbCrLf
                MainSql &= "" & vbCrLf

                cn.Open()
                Cmd.Connection = cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = MainSql
                Cmd.CommandTimeout = 2000
                With Cmd
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    ' AccountLevel_ selects which level of the path table the amounts roll up to.
                    ' A level with no path entries yields an empty result, not an error.
                    .Parameters.AddWithValue("@RowLevel", AccountLevel_)
                    ' Pass -1 here for every account at the level. Any other value filters on
                    ' AC_AccountTree.AC_AccountTree_ID.
                    .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ee As SqlException
                ' A SqlException is shown in Farsi and turned into an empty DataTable. The caller
                ' cannot tell this apart from a query that matched no rows except by the missing
                ' columns.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ee))
                Return New DataTable
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' Tables(0) is the single result set of the batch.
            Return Ds.Tables(0)
        End Function

        Public Function ___ViewDocD_AccountLastLevel(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable

            ' Same dispose-in-Finally structure as the two report methods above.
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                ' The batch first copies three lookup views into session temp tables, limited to
                ' the current company. The final SELECT then joins against these smaller copies
                ' instead of the full views.
                Dim Sql_Views As String = ""
                Sql_Views &= "SELECT A.* " & vbCrLf
                ' Only the account tree copy is also limited to the current financial year. Lines
                ' posted to accounts outside it get NULL code and name.
                Sql_Views &= "INTO #AC_AccountTree_View" & vbCrLf
                Sql_Views &= "FROM AC_AccountTree_View A" & vbCrLf
                Sql_Views &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf
                Sql_Views &= "WHERE (AT.GN_Company_ID = @GN_Company_ID) " & vbCrLf
                Sql_Views &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Sql_Views &= ";" & vbCrLf

                ' The expense centre copy is filtered by company only, with no financial year
                ' condition.
                Sql_Views &= "SELECT A.* " & vbCrLf
                Sql_Views &= "INTO #AC_ExpenseCenter_View" & vbCrLf
                Sql_Views &= "FROM AC_ExpenseCenter_View A" & vbCrLf
                Sql_Views &= "INNER JOIN AC_ExpenseCenter EC ON A.RowID = EC.RowID" & vbCrLf
                Sql_Views &= "WHERE (EC.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                Sql_Views &= ";" & vbCrLf

                ' The project copy is filtered by company only, like the expense centre copy.
                Sql_Views &= "SELECT A.* " & vbCrLf
                Sql_Views &= "INTO #AC_Project_View" & vbCrLf
                Sql_Views &= "FROM AC_Project_View A" & vbCrLf
                Sql_Views &= "INNER JOIN AC_Project P ON A.RowID = P.RowID" & vbCrLf
                Sql_Views &= "WHERE (P.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                Sql_Views &= ";" & vbCrLf
                Sql_Views &= "" & vbCrLf
                Sql_Views &= "" & vbCrLf

                Dim Sql_Select As String = ""
                ' A.* returns every column of AC_DocD, followed by the code and name pairs taken
                ' from the three temp tables and from AC_AccountFloat.
                Sql_Select &= "SELECT A.*" & vbCrLf
                Sql_Select &= ",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
                Sql_Select &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
                Sql_Select &= ",ECV.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
                Sql_Select &= ",ECV.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
                Sql_Select &= ",PV.FullRowCode AS AC_Project_ID_C" & vbCrLf
                Sql_Select &= ",PV.FullRowName AS AC_Project_ID_N" & vbCrLf
                Sql_Select &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
                Sql_Select &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
                Sql_Select &= "FROM AC_DocD A" & vbCrLf
                ' All four lookups are LEFT JOINs, so a detail line with no expense centre,
                ' project or float account is still returned, with NULL in the matching code and
                ' name columns.
                Sql_Select &= "LEFT JOIN #AC_AccountTree_View ATV ON A.AC_AccountTree_ID = ATV.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN #AC_ExpenseCenter_View ECV ON A.AC_ExpenseCenter_ID = ECV.RowID" & vbCrLf
                Sql_Select &= "LEFT JOIN #AC_Project_View PV ON A.AC_Project_ID = PV.RowID" & vbCrLf
                ' AC_AccountFloat is joined directly, not through a temp copy, and it contributes
                ' RowCode and RowName instead of the full-path columns.
                Sql_Select &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
                ' Only the lines of one document header are returned. Company and year are also
                ' checked, so a header ID from another company or year yields no rows.
                Sql_Select &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID )" & vbCrLf
                Sql_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
                Sql_Select &= "AND (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                Sql_Select &= "" & vbCrLf
                Sql_Select &= "" & vbCrLf


                ' The temp table statements come before the SELECT in the same batch and on the
                ' same connection, which is why the later joins can see #AC_AccountTree_View and
                ' the other copies.
                Dim MainSql As String = ""
                MainSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                MainSql &= Sql_Views & vbCrLf
                MainSql &= "SELECT * FROM " & vbCrLf
                MainSql &= "(" & Sql_Select & ")Q" & vbCrLf
                MainSql &= "WHERE (1=1) " & vbCrLf
                ' Where_ may test any column of Q, including every AC_DocD column from A.*. It
                ' must not contain its own ORDER BY, because one is appended right after it.
                MainSql &= Where_ & vbCrLf
                ' SortInDocH gives the display order of the lines within the document.
                MainSql &= "ORDER BY Q.SortInDocH ASC" & vbCrLf

                cn.Open()
                Cmd.Connection = cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000
                Cmd.CommandText = MainSql
                With Cmd
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    ' Only the header ID comes from the caller. Company and year come from the
                    ' shared current-context values, which must be set before the call.
                    .Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ee As SqlException
                ' On a SqlException the user sees a Farsi message and the caller gets an empty
                ' DataTable.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ee))
                Return New DataTable
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' The SELECT INTO statements return no result sets, so the detail rows are the first
            ' table, Tables(0).
            Return Ds.Tables(0)
        End Function

    End Class

End Namespace
