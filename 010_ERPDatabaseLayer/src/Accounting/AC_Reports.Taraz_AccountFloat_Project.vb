Option Strict On
Imports ERP_Common.Enums
Imports Welmevia_MR_SimpleExpressionBuilder
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Accounting
    Partial Public Class AC_Reports


#Region "Taraz_AccountFloat"
        ''' <summary>
        ''' Returns a trial balance per float account for the current company and financial year.
        ''' SumBed and SumBes are the debit and credit turnover inside the chosen range. MonBed and
        ''' MonBes are the balance over all of the year's details up to the range end, and only the
        ''' positive side is kept. AC_AccountTree_ID_ and AC_AccountFloatGroup_ID_ narrow the rows,
        ''' with -1 meaning no filter. MondehTypeMode_ keeps rows by balance state. On a
        ''' SqlException the error is reported and an empty table is returned.
        ''' </summary>
        Public Function Taraz_AccountFloat(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                               , ByVal SearchDocs_ As Enums.SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean _
                                               , ByVal AC_AccountFloatGroup_ID_ As Long, ByVal AC_AccountTree_ID_ As Long, ByVal MondehTypeMode_ As MondehTypeMode, ByVal Where_ As String) As DataTable

            ' Returned as it stands, so it stays empty when the query fails.
            Dim Dt_1 As New DataTable
            Dim Da_1 As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand

            Try

                ' The query nests, innermost first. Two UNION ALL branches each give one row per
                ' float account: the first carries turnover and the second carries balance. V1
                ' sums them per account, V2 clamps negative balances to zero, and V3 is joined to
                ' the account and group tables for codes and names.
                Dim Str_Select As String = ""
                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "V3.AC_AccountFloat_ID AS RowID" & vbCrLf
                Str_Select &= ",AFG.RowCode AS AC_AccountFloatGroup_ID_C" & vbCrLf
                Str_Select &= ",AFG.RowName AS AC_AccountFloatGroup_ID_N" & vbCrLf
                Str_Select &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
                Str_Select &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
                Str_Select &= ",V3.SumBed" & vbCrLf
                Str_Select &= ",V3.SumBes" & vbCrLf
                Str_Select &= ",V3.MonBed" & vbCrLf
                Str_Select &= ",V3.MonBes" & vbCrLf
                ' Constant empty text column, so the result always has LastTransactionFDate even
                ' though this query never fills it.
                Str_Select &= ",N'' AS LastTransactionFDate " & vbCrLf

                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf

                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "V2.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ",V2.SumBed" & vbCrLf
                Str_Select &= ",V2.SumBes" & vbCrLf
                ' Clamping keeps only the positive side. Example: debits of 500 and credits of 300
                ' give MonBed 200 and MonBes -200, which becomes 0. Equal totals give 0 on both
                ' sides.
                Str_Select &= ",CASE WHEN V2.MonBed > 0 THEN V2.MonBed ELSE 0 END AS MonBed" & vbCrLf
                Str_Select &= ",CASE WHEN V2.MonBes > 0 THEN V2.MonBes ELSE 0 END AS MonBes" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf
                Str_Select &= "SELECT" & vbCrLf
                Str_Select &= "V1.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
                Str_Select &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
                Str_Select &= ",SUM(V1.MonBed) AS MonBed" & vbCrLf
                Str_Select &= ",SUM(V1.MonBes) AS MonBes" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf
                ' First branch: turnover inside the range only. Its balance columns are 0 so they
                ' add nothing to the sums in V1.
                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "A.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                Str_Select &= ",0 AS MonBed" & vbCrLf
                Str_Select &= ",0 AS MonBes" & vbCrLf
                Str_Select &= "FROM AC_DocD A" & vbCrLf
                Str_Select &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Details without a float account are left out, so every result row belongs to one
                ' float account.
                Str_Select &= "AND (A.AC_AccountFloat_ID IS NOT NULL)" & vbCrLf

                ' -1 means all account tree nodes. Any other value limits both branches to details
                ' posted to that node, and the parameter is added either way.
                If AC_AccountTree_ID_ <> -1 Then
                    Str_Select &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                End If

                ' SearchBy_FDate compares the FDate text inclusively at both ends, and
                ' SearchBy_DocNo compares the number range. SearchBy_All, and any other value, add
                ' no range, so the turnover covers the whole financial year.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                ' A False flag drops documents whose header type is 2, 3 or 4. Because DH is a
                ' LEFT JOIN, a detail without a header has a NULL type, and the <> test then drops
                ' it too whenever any flag is False.
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY A.AC_AccountFloat_ID" & vbCrLf

                Str_Select &= "UNION ALL" & vbCrLf

                ' Second branch: balance. Only the upper bound applies (FDate_2 or DocNo_2), so
                ' every earlier detail of the financial year counts. MonBed and MonBes are the
                ' same difference with opposite signs.
                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "A.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ",0 AS SumBed" & vbCrLf
                Str_Select &= ",0 AS SumBes" & vbCrLf
                Str_Select &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                Str_Select &= "FROM AC_DocD A" & vbCrLf
                Str_Select &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Str_Select &= "AND (A.AC_AccountFloat_ID IS NOT NULL)" & vbCrLf

                If AC_AccountTree_ID_ <> -1 Then
                    Str_Select &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                End If

                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                ' Same type exclusions as the first branch; the two must match or turnover and
                ' balance would count different documents.
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY A.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ")V1" & vbCrLf
                ' Collapses the one or two rows per account from the UNION ALL. An account with a
                ' balance but no turnover in the range gets SumBed and SumBes of 0 from the
                ' balance branch.
                Str_Select &= "GROUP BY V1.AC_AccountFloat_ID" & vbCrLf
                Str_Select &= ")V2" & vbCrLf
                Str_Select &= ")V3" & vbCrLf
                Str_Select &= "LEFT JOIN AC_AccountFloat AF ON V3.AC_AccountFloat_ID = AF.RowID" & vbCrLf
                Str_Select &= "LEFT JOIN AC_AccountFloatGroup AFG ON AF.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
                ' -1 switches the group filter off inside SQL. With any other value, an account
                ' missing from AC_AccountFloat has a NULL group and is dropped.
                Str_Select &= "WHERE ((AF.AC_AccountFloatGroup_ID = @AC_AccountFloatGroup_ID) OR (@AC_AccountFloatGroup_ID = -1))" & vbCrLf

                ' Both balance columns are zero or positive after clamping. Their sum is therefore
                ' above 0 exactly when the account has any balance, and equal to 0 when it has
                ' none. نمایش_همه and any unlisted value add no filter.
                Select Case MondehTypeMode_
                    Case MondehTypeMode.نمایش_همه

                    Case MondehTypeMode.دارای_مانده_بدهکار_یا_بستانکار
                        Str_Select &= "AND ((V3.MonBed + V3.MonBes) > 0)" & vbCrLf
                    Case MondehTypeMode.دارای_مانده_بدهکار
                        Str_Select &= "AND (V3.MonBed > 0)" & vbCrLf
                    Case MondehTypeMode.دارای_مانده_بستانکار
                        Str_Select &= "AND (V3.MonBes > 0)" & vbCrLf
                    Case MondehTypeMode.بدون_مانده
                        Str_Select &= "AND ((V3.MonBed + V3.MonBes) = 0)" & vbCrLf
                End Select


                Str_Select &= vbCrLf

                Dim Str_ As String = ""
                ' Where_ is appended after WHERE (1=1), so it must be empty or start with AND or
                ' OR, and it can use the aliases above, such as AC_AccountFloat_ID_C or MonBed. No
                ' ORDER BY is added, so the row order is whatever the server returns.
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Str_ &= "SELECT * FROM " & vbCrLf
                Str_ &= "(" & Str_Select & ")Q" & vbCrLf
                Str_ &= "WHERE (1=1) " & vbCrLf
                Str_ &= Where_ & vbCrLf
                Str_ &= vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                ' 2000 seconds, about 33 minutes, before the client gives up on the query.
                Cm.CommandTimeout = 2000
                Cm.CommandText = Str_
                ' All eight parameters are added whatever branches were taken, and names missing
                ' from the text are ignored.
                With Cm
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@AC_AccountFloatGroup_ID", AC_AccountFloatGroup_ID_)
                    .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)

                End With

                Da_1.SelectCommand = Cm
                Da_1.Fill(Dt_1)


            Catch ex_SQL As SqlClient.SqlException

                ' Only SqlException is caught, and it is reported rather than rethrown. Other
                ' exceptions leave after the Finally block.
                Msg.ErrSql(Msg.GetFarsiException(ex_SQL))
            Finally
                Cm.Dispose()
                Da_1.Dispose()
                ' Closed only if Open succeeded.
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If

            End Try

            Return Dt_1
        End Function

#End Region

#Region "Taraz_Project_LastLevel"
        ''' <summary>
        ''' Returns a trial balance per project, for the projects that details are posted to. MonBed
        ''' and MonBes are the clamped balance over the year's details up to the range end, SumBed
        ''' and SumBes are the turnover inside the range, and RowLevel is always 0. Fills a DataSet
        ''' and returns its first table, or a new empty table when none was produced.
        ''' </summary>
        Public Function Taraz_Project_LastLevel(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                              , ByVal SearchDocs_ As Enums.SearchDocs, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal Where_ As String) As DataTable

            Dim Ds_1 As New DataSet
            Dim Da_1 As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand

            Try

                ' Unlike the float account report, balance and turnover are separate subqueries.
                ' V3 has one row per project with any detail up to the range end, and V4, joined
                ' by LEFT JOIN, adds the range turnover. The range always lies within everything
                ' up to its end, so each project with turnover also has a V3 row. A project with a
                ' balance but no turnover gets 0 from ISNULL.
                Dim Str_Select As String = ""
                Str_Select &= "SELECT" & vbCrLf
                Str_Select &= "V3.AC_Project_ID AS RowID" & vbCrLf
                Str_Select &= ",V3.AC_Project_ID_C" & vbCrLf
                Str_Select &= ",V3.AC_Project_ID_N" & vbCrLf
                Str_Select &= ",ISNULL(V4.SumBed,0) AS SumBed" & vbCrLf
                Str_Select &= ",ISNULL(V4.SumBes,0) AS SumBes" & vbCrLf
                Str_Select &= ",V3.MonBed" & vbCrLf
                Str_Select &= ",V3.MonBes" & vbCrLf
                Str_Select &= ",0 AS RowLevel" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf

                Str_Select &= "SELECT" & vbCrLf
                Str_Select &= "V2.AC_Project_ID" & vbCrLf
                ' The alias ATV refers to AC_Project here, so a detail whose project row is
                ' missing gets NULL code and name.
                Str_Select &= ",ATV.FullRowCode AS AC_Project_ID_C" & vbCrLf
                Str_Select &= ",ATV.FullRowName AS AC_Project_ID_N" & vbCrLf
                Str_Select &= ",V2.MonBed" & vbCrLf
                Str_Select &= ",V2.MonBes" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf


                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "V1.AC_Project_ID" & vbCrLf
                ' Example: debits of 1,000 and credits of 1,500 give MonBed -500, shown as 0, and
                ' MonBes 500.
                Str_Select &= ",CASE WHEN (V1.MonBed > 0) THEN V1.MonBed ELSE  0 END AS MonBed" & vbCrLf
                Str_Select &= ",CASE WHEN (V1.MonBes > 0) THEN V1.MonBes ELSE  0 END AS MonBes" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf

                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "A.AC_Project_ID" & vbCrLf
                Str_Select &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf
                Str_Select &= "FROM AC_DocD A" & vbCrLf
                Str_Select &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
                Str_Select &= "AND (A.AC_Project_ID IS NOT NULL)" & vbCrLf

                ' Balance side: upper bound only, inclusive. SearchBy_All and other values take
                ' the whole financial year.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate <= @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                ' These exclusions are repeated in the turnover subquery and must match. A detail
                ' without a header has a NULL type and is dropped whenever any flag is False.
                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY A.AC_Project_ID" & vbCrLf
                Str_Select &= ")V1" & vbCrLf
                Str_Select &= ")V2" & vbCrLf
                Str_Select &= "LEFT JOIN AC_Project ATV ON V2.AC_Project_ID = ATV.RowID" & vbCrLf
                Str_Select &= ")V3" & vbCrLf
                Str_Select &= "LEFT JOIN" & vbCrLf
                Str_Select &= "(" & vbCrLf
                Str_Select &= "SELECT " & vbCrLf
                Str_Select &= "A.AC_Project_ID" & vbCrLf
                Str_Select &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                Str_Select &= "FROM AC_DocD A" & vbCrLf
                Str_Select &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
                Str_Select &= "AND (A.AC_Project_ID IS NOT NULL) " & vbCrLf

                ' Turnover side: inclusive range at both ends.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY A.AC_Project_ID" & vbCrLf
                Str_Select &= ")V4 " & vbCrLf
                Str_Select &= "ON V3.AC_Project_ID = V4.AC_Project_ID" & vbCrLf

                Str_Select &= vbCrLf
                Str_Select &= vbCrLf


                Dim Str_ As String = ""
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Str_ &= "SELECT * FROM " & vbCrLf
                Str_ &= "(" & Str_Select & ")Q" & vbCrLf
                Str_ &= "WHERE (1=1) " & vbCrLf
                Str_ &= Where_ & vbCrLf
                Str_ &= vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandTimeout = 2000
                Cm.CommandText = Str_
                With Cm
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With

                Da_1.SelectCommand = Cm
                Da_1.Fill(Ds_1)


            Catch ex_SQL As SqlClient.SqlException

                Msg.ErrSql(Msg.GetFarsiException(ex_SQL))
            Finally
                Cm.Dispose()
                Da_1.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If

            End Try

            ' SET TRANSACTION returns no result set, so the first table holds the SELECT's rows.
            ' There is no table when Fill failed.
            If Ds_1.Tables.Count = 0 Then Return New DataTable
            Return Ds_1.Tables(0)
        End Function

#End Region

#Region "Taraz_Project"
        ''' <summary>
        ''' Rolls the trial balance up to the level RowLevel_. Each detail's project is matched to
        ''' AC_ProjectPath rows at that level and grouped by the project named in
        ''' AC_Project_ID_RowLevel. MonBed and MonBes are the balance up to the range end and SumBed
        ''' and SumBes the range turnover, both clamped or summed per grouped project.
        ''' AC_Project_ID_ = -1 includes every grouped project. Returns the first filled table, or
        ''' an empty one.
        ''' </summary>
        Public Function Taraz_Project(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal RowLevel_ As Integer, ByVal AC_Project_ID_ As Long _
                                     , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As Enums.SearchDocs _
                                     , ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal Where_ As String) As DataTable

            Dim Ds_1 As New DataSet
            Dim Da_1 As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlClient.SqlCommand

            Try

                ' Same UNION ALL of a balance branch and a turnover branch as in
                ' Taraz_AccountFloat, but here the clamping happens in the outer query after
                ' summing.
                Dim Str_Select As String = ""
                Str_Select &= "SELECT V1.RowID" & vbCrLf
                Str_Select &= ",P.FullRowCode AS AC_Project_ID_C" & vbCrLf
                Str_Select &= ",P.FullRowName AS AC_Project_ID_N" & vbCrLf
                ' Echoes the requested level on every row.
                Str_Select &= ",@RowLevel AS RowLevel " & vbCrLf
                Str_Select &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
                Str_Select &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
                ' V1 holds one balance row and at most one turnover row per project, and the
                ' turnover row's Mon columns are 0, so the sum is the balance. Example: a sum of
                ' -300 gives MonBed 0 and MonBes 300.
                Str_Select &= ",CASE WHEN SUM(V1.MonBed) > 0 THEN SUM(V1.MonBed) ELSE 0 END AS MonBed" & vbCrLf
                Str_Select &= ",CASE WHEN SUM(V1.MonBes) > 0 THEN SUM(V1.MonBes) ELSE 0 END AS MonBes" & vbCrLf
                Str_Select &= "FROM" & vbCrLf
                Str_Select &= "(" & vbCrLf

                Str_Select &= "SELECT P.RowID" & vbCrLf
                Str_Select &= ",0 AS SumBed" & vbCrLf
                Str_Select &= ",0 AS SumBes" & vbCrLf

                Str_Select &= ",SUM(A.BedTot) - SUM(A.BesTot) AS MonBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) - SUM(A.BedTot) AS MonBes" & vbCrLf

                Str_Select &= "FROM AC_DocD A" & vbCrLf
                ' A detail counts once for each AC_ProjectPath row matching its project at the
                ' level. Details with no such row, or whose level project is missing from
                ' AC_Project, are dropped by the INNER JOINs.
                Str_Select &= "INNER JOIN AC_ProjectPath PP ON A.AC_Project_ID = PP.AC_Project_ID AND PP.RowLevel = @RowLevel" & vbCrLf
                Str_Select &= "INNER JOIN AC_Project P ON PP.AC_Project_ID_RowLevel = P.RowID" & vbCrLf

                ' INNER JOIN, unlike the LEFT JOIN in the other reports, so details without a
                ' header never count, whatever the flags.
                Str_Select &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' The test is on the AC_Project_ID column of the grouped project P, not on the
                ' detail's own project.
                Str_Select &= "AND ((P.AC_Project_ID = @AC_Project_ID) OR (@AC_Project_ID = -1))" & vbCrLf


                ' Balance branch: inclusive upper bound only, so all earlier details of the
                ' financial year count.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate <= @FDate_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo <= @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY P.RowID" & vbCrLf

                Str_Select &= "UNION ALL" & vbCrLf

                ' Turnover branch with zero balance columns. It repeats the same joins and filters
                ' except for the range, which is inclusive at both ends.
                Str_Select &= "SELECT P.RowID" & vbCrLf
                Str_Select &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
                Str_Select &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
                Str_Select &= ",0 AS MonBed" & vbCrLf
                Str_Select &= ",0 AS MonBes" & vbCrLf
                Str_Select &= "FROM AC_DocD A" & vbCrLf
                Str_Select &= "INNER JOIN AC_ProjectPath PP ON A.AC_Project_ID = PP.AC_Project_ID AND PP.RowLevel = @RowLevel" & vbCrLf
                Str_Select &= "INNER JOIN AC_Project P ON PP.AC_Project_ID_RowLevel = P.RowID" & vbCrLf

                Str_Select &= "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Select &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Str_Select &= "AND ((P.AC_Project_ID = @AC_Project_ID) OR (@AC_Project_ID = -1))" & vbCrLf


                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchBy_FDate
                        Str_Select &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_DocNo
                        Str_Select &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2)" & vbCrLf
                    Case Enums.SearchDocs.SearchBy_All
                End Select

                If IsShow_AC_Fix_DocHType_2_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_3_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbCrLf
                End If
                If IsShow_AC_Fix_DocHType_4_ = False Then
                    Str_Select &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbCrLf
                End If
                Str_Select &= "GROUP BY P.RowID" & vbCrLf
                Str_Select &= ")V1" & vbCrLf
                ' AC_Project is joined again only to fetch FullRowCode and FullRowName. They
                ' appear in GROUP BY because they are not aggregated, which keeps one row per
                ' RowID as long as RowID matches a single AC_Project row.
                Str_Select &= "INNER JOIN AC_Project P ON V1.RowID = P.RowID" & vbCrLf
                Str_Select &= "GROUP BY V1.RowID ,P.FullRowCode ,P.FullRowName" & vbCrLf
                Str_Select &= vbCrLf


                Dim Str_ As String = ""
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Str_ &= "SELECT * FROM " & vbCrLf
                Str_ &= "(" & Str_Select & ")Q" & vbCrLf
                Str_ &= "WHERE (1=1) " & vbCrLf
                Str_ &= Where_ & vbCrLf
                Str_ &= vbCrLf
                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandTimeout = 2000
                Cm.CommandText = Str_
                ' @RowLevel and @AC_Project_ID are used in both branches. All eight parameters are
                ' added regardless of SearchDocs_.
                With Cm
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@RowLevel", RowLevel_)
                    .Parameters.AddWithValue("@AC_Project_ID", AC_Project_ID_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With

                Da_1.SelectCommand = Cm
                Da_1.Fill(Ds_1)


            Catch ex_SQL As SqlClient.SqlException

                ' Reported, not rethrown, so the caller gets an empty table instead of an
                ' exception.
                Msg.ErrSql(Msg.GetFarsiException(ex_SQL))
            Finally
                Cm.Dispose()
                Da_1.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If

            End Try

            ' No table exists when the query failed, so a new empty DataTable keeps the return
            ' value non-null.
            If Ds_1.Tables.Count = 0 Then Return New DataTable
            Return Ds_1.Tables(0)
        End Function
#End Region


    End Class

End Namespace
