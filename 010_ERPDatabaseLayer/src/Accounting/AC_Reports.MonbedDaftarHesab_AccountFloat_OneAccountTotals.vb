Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation.Replace
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Accounting
    Partial Public Class AC_Reports


#Region "Old Recovery Codes"

#Region "Old Recovery From DB"
#Region "Old RecoveryForm DB 2"

        ''' <summary>
        ''' Returns debit minus credit for one floating account in the current company. A positive
        ''' result means the debits are larger. The total can be narrowed to one account-tree branch
        ''' and cut off at a date or document number. All SQL is built as text and then run as a
        ''' single scalar query.
        ''' </summary>
        Public Function MonbedDaftarHesab_AccountFloat(ByVal AC_AccountFloat_ID_ As Int64, ByVal AC_AccountTree_ID_ As Int64, ByVal FDate_1_ As String, ByVal DocNo_1_ As Int64, ByVal SearchDocs_ As Enums.SearchDocs, ByVal CalculateCuurentDateOrCurrentDocNo_ As Boolean, ByVal IsShowAllAC_FinancialYear_ As Boolean, ByVal Where_ As String) As Decimal
            ' The function name holds the result, so any error caught below leaves it at 0. The
            ' caller cannot tell a failed query from a zero balance without checking Err_.
            MonbedDaftarHesab_AccountFloat = 0
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim SqlCom As New SqlClient.SqlCommand
            Try
                Dim StrQuery As String = ""

                'پیدا کردن سطح در صورتی که سطح انتخاب شود
                If AC_AccountTree_ID_ > -1 Then
                    ' @RowLevel is declared only when a tree node is given. The ATP join that uses
                    ' it is added under the same condition, so the variable always exists whenever
                    ' it is referenced.
                    StrQuery &= "DECLARE @RowLevel AS TINYINT" & vbNewLine
                    ' The node's level is looked up inside the batch from the same parameter that
                    ' the ancestor filter matches later. One argument therefore drives both the
                    ' level and the branch.
                    StrQuery &= "SELECT @RowLevel = A.RowLevel FROM AC_AccountTree A WHERE (A.RowID = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                End If
                StrQuery &= "" & vbNewLine

                Dim StrSelect As String = ""
                ' Each SUM is wrapped in ISNULL so that an empty match yields 0 - 0 = 0 instead of
                ' NULL. For example, rows with BedTot 500 and BesTot 200 give MonBed 300.
                StrSelect &= "SELECT ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0) AS MonBed" & vbNewLine
                StrSelect &= "FROM AC_DocD A" & vbNewLine
                ' The header join is needed only for the FDate or DocNo bounds added below. Once
                ' such a bound is added, rows without a matching header compare against NULL and
                ' drop out.
                StrSelect &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                If AC_AccountTree_ID_ > -1 Then
                    ' The join is limited to the path row at the selected node's level, so each
                    ' detail row pairs with its single ancestor at that level. The filter added
                    ' below then keeps only rows whose ancestor is the selected node.
                    StrSelect &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID = A.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                End If

                StrSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                ' Passing True removes the year condition, so the balance spans every financial
                ' year of the current company.
                If IsShowAllAC_FinancialYear_ = False Then
                    StrSelect &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                End If

                StrSelect &= "AND (A.AC_AccountFloat_ID = @AC_AccountFloat_ID)" & vbNewLine

                'تصمیم گیری در مورد سطح
                If AC_AccountTree_ID_ > -1 Then
                    ' For example, if the selected node is ID 15 at level 2, a detail row posted
                    ' to a level-4 account whose level-2 ancestor is 15 is kept. Rows under other
                    ' level-2 nodes are excluded.
                    StrSelect &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                End If

                'سرچ رکورد جلو تر یا عقب تر بر اساس تاریخ یا شماره سند
                Select Case SearchDocs_
                    ' Any SearchDocs value other than these two adds no bound, so all matching
                    ' documents are summed.
                    Case Enums.SearchDocs.ByFDate
                        ' True includes the given date or document (<=). False stops just before
                        ' it (<), which gives the balance carried into it. For example, with
                        ' documents 10, 11 and 12 and DocNo_1_ = 11, True sums 10 and 11, while
                        ' False sums only 10.
                        If CalculateCuurentDateOrCurrentDocNo_ Then
                            StrSelect &= "AND (DH.FDate <= @FDate_1 )" & vbNewLine
                        Else
                            StrSelect &= "AND (DH.FDate < @FDate_1 )" & vbNewLine
                        End If
                    Case Enums.SearchDocs.ByDocNo
                        If CalculateCuurentDateOrCurrentDocNo_ Then
                            StrSelect &= "AND (DH.DocNo <= @DocNo_1 )" & vbNewLine
                        Else
                            StrSelect &= "AND (DH.DocNo < @DocNo_1 )" & vbNewLine
                        End If
                End Select


                StrSelect &= "" & vbNewLine


                Dim StrS As String = ""
                ' Dirty reads are enabled for this batch. The totals do not wait on locks held by
                ' concurrent writers and may include uncommitted rows.
                StrS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrS &= StrQuery & vbNewLine
                ' The aggregate is wrapped as derived table Q so that Where_ filters the single
                ' computed MonBed row, not the detail rows.
                StrS &= "SELECT * FROM " & vbNewLine
                StrS &= "(" & StrSelect & ")Q" & vbNewLine
                ' Where_ follows WHERE (1=1), so it must begin with AND or OR. An empty Where_
                ' adds no condition. If Where_ rejects the row, ExecuteScalar receives no row.
                StrS &= "WHERE (1=1) " & vbNewLine
                StrS &= Where_ & vbNewLine
                StrS &= "" & vbNewLine
                StrS &= "" & vbNewLine

                Cn.Open()

                With SqlCom
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    ' The timeout is in seconds, so a long report query can run for about half an
                    ' hour before failing.
                    .CommandTimeout = 2000
                    .CommandText = StrS
                    With .Parameters
                        ' Every parameter is added whatever branches were taken, so the SQL text
                        ' can reference any of them. Company and year come from the shared current
                        ' values, not from the arguments.
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@FDate_1", FDate_1_)
                        .AddWithValue("@DocNo_1", DocNo_1_)
                        .AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
                        ' The same ID feeds both the @RowLevel lookup and the ancestor match,
                        ' keeping the two consistent.
                        .AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    End With
                    ' ExecuteScalar returns the first column of the first row, which is MonBed,
                    ' and GetNumericValue is given 0 as its second argument.
                    MonbedDaftarHesab_AccountFloat = GetNumericValue(.ExecuteScalar, 0)

                End With

            Catch SqlExp As SqlClient.SqlException
                ' SQL errors are recorded into Err_ and not rethrown. ErrNumber joins the VB error
                ' number and the SqlException code with a slash.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.MonbedDaftarHesab_AccountFloat"
                End With
            Catch Exp As Exception
                ' Any other exception is recorded the same way from the VB Err object, and the
                ' function still returns 0.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.MonbedDaftarHesab_AccountFloat"
                End With
            Finally
                ' This runs on success and on failure. The connection is closed only if Open
                ' succeeded.
                SqlCom.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function

#End Region

#End Region


#End Region

#Region "Public Function Get_SumBedTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal TableWhere_ As String) As Decimal"

        ''' <summary>
        ''' Returns the total debits (BedTot) posted in the current company and year to the given
        ''' tree node and every account below it. The node's level is looked up in .NET before the
        ''' query runs, not inside the SQL batch as in MonbedDaftarHesab_AccountFloat.
        ''' </summary>
        Public Function Get_SumBedTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal TableWhere_ As String) As Decimal
            ' Stays 0 when no rows match or when an error is caught below.
            Get_SumBedTot_OneAccountAnyLevel = 0
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim SqlCom As New SqlClient.SqlCommand
            Try

                Dim StrQuery As String = ""

                StrQuery &= "" & vbNewLine

                Dim StrSelect As String = ""
                StrSelect &= "SELECT ISNULL(SUM(A.BedTot),0) AS SumBedTot" & vbNewLine
                StrSelect &= "FROM AC_DocD A" & vbNewLine
                StrSelect &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                ' The RowLevel condition keeps one path row per detail line: its ancestor at the
                ' selected node's level.
                StrSelect &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                ' AT is joined on that ancestor, not on the posted account, so columns from AT in
                ' TableWhere_ describe the selected branch node.
                StrSelect &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine

                StrSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                StrSelect &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine


                ' Testing an ATP column in WHERE makes the LEFT JOIN act as an inner join. Detail
                ' rows with no path row at that level are dropped.
                StrSelect &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                ' TableWhere_ sits inside the inner query, before aggregation, so it can filter on
                ' columns of A, DH, ATP and AT. It must start with AND. Unlike Where_ in
                ' MonbedDaftarHesab_AccountFloat, it does not filter the summed result.
                StrSelect &= TableWhere_ & vbNewLine

                Dim StrS As String = ""
                StrS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrS &= StrQuery & vbNewLine
                ' The outer WHERE (1=1) has no extra conditions here, so wrapping in Q does not
                ' change the single aggregated row.
                StrS &= "SELECT * FROM " & vbNewLine
                StrS &= "(" & StrSelect & ")Q" & vbNewLine
                StrS &= "WHERE (1=1) " & vbNewLine
                StrS &= "" & vbNewLine

                Cn.Open()

                With SqlCom
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrS
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        Dim AC_AccountTree As New AC_AccountTree
                        ' A new AC_AccountTree instance is created on each call just to read the
                        ' node's level. That value must equal the level at which
                        ' AC_AccountTreePath stores this node as an ancestor, or no rows match.
                        Dim _RowLevel As Int32 = AC_AccountTree.Get_RowLevel(AC_AccountTree_ID_)
                        .AddWithValue("@RowLevel", _RowLevel)
                        .AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    End With
                    ' The result is read from the scalar SumBedTot column, with 0 passed as the
                    ' second argument of GetNumericValue.
                    Get_SumBedTot_OneAccountAnyLevel = GetNumericValue(.ExecuteScalar, 0)

                End With

            Catch SqlExp As SqlClient.SqlException
                ' Errors are swallowed into Err_ as in the other report functions, leaving the
                ' result at 0.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_SumBedTot_OneAccountAnyLevel"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_SumBedTot_OneAccountAnyLevel"
                End With
            Finally
                SqlCom.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function
#End Region

#Region "Public Function Get_SumBesTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal TableWhere_ As String) As Decimal"

        ''' <summary>
        ''' Mirrors Get_SumBedTot_OneAccountAnyLevel but totals credits (BesTot) for the node's
        ''' branch in the current company and year. Calling both with the same arguments gives the
        ''' two sides of the branch balance.
        ''' </summary>
        Public Function Get_SumBesTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal TableWhere_ As String) As Decimal
            Get_SumBesTot_OneAccountAnyLevel = 0
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim SqlCom As New SqlClient.SqlCommand
            Try
                Dim StrQuery As String = ""

                StrQuery &= "" & vbNewLine

                Dim StrSelect As String = ""
                ' ISNULL turns an empty branch into 0 instead of NULL.
                StrSelect &= "SELECT ISNULL(SUM(A.BesTot),0) AS SumBesTot" & vbNewLine
                StrSelect &= "FROM AC_DocD A" & vbNewLine
                StrSelect &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine

                StrSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                StrSelect &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine


                ' This ancestor filter is what restricts the sum to the branch. The level placed
                ' into @RowLevel below must match the node's own level.
                StrSelect &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                ' TableWhere_ is applied to detail rows before summing and must begin with AND.
                StrSelect &= TableWhere_ & vbNewLine

                Dim StrS As String = ""
                StrS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrS &= StrQuery & vbNewLine
                StrS &= "SELECT * FROM " & vbNewLine
                StrS &= "(" & StrSelect & ")Q" & vbNewLine
                StrS &= "WHERE (1=1) " & vbNewLine
                StrS &= "" & vbNewLine

                Cn.Open()

                With SqlCom
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrS
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        Dim AC_AccountTree As New AC_AccountTree
                        ' The level lookup happens before the query runs, on each call.
                        Dim _RowLevel As Int32 = AC_AccountTree.Get_RowLevel(AC_AccountTree_ID_)
                        .AddWithValue("@RowLevel", _RowLevel)
                        .AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    End With
                    Get_SumBesTot_OneAccountAnyLevel = GetNumericValue(.ExecuteScalar, 0)

                End With

            Catch SqlExp As SqlClient.SqlException
                ' Failures are recorded in Err_ and the function returns 0.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_SumBesTot_OneAccountAnyLevel"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_SumBesTot_OneAccountAnyLevel"
                End With
            Finally
                SqlCom.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function

#End Region

#Region "Public Function Get_MonBedTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal TableWhere_ As String) As Decimal"

        ''' <summary>
        ''' Returns debit minus credit for a tree node's branch in the current company and year.
        ''' Each of three document header types can be left out of the totals. A positive value
        ''' means the branch has more debits than credits.
        ''' </summary>
        Public Function Get_MonBedTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal TableWhere_ As String) As Decimal
            Get_MonBedTot_OneAccountAnyLevel = 0
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim SqlCom As New SqlClient.SqlCommand
            Try
                Dim StrQuery As String = ""

                StrQuery &= "" & vbNewLine

                Dim StrSelect As String = ""
                ' For example, a branch with BedTot 500 and BesTot 800 returns -300. The inner
                ' ISNULLs keep an empty branch at 0.
                StrSelect &= "SELECT (ISNULL(SUM(A.BedTot),0) - ISNULL(SUM(A.BesTot),0)) AS MonBed " & vbNewLine
                StrSelect &= "FROM AC_DocD A" & vbNewLine
                StrSelect &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine

                StrSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                StrSelect &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                StrSelect &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                'نمایش اسناد سیستمی خاص
                If IsShow_AC_Fix_DocHType_2_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbNewLine
                ' Each flag that is False excludes one header type. For example, flags True,
                ' False, True drop only type 3. Because these are <> tests, once any flag is
                ' False, rows whose header type is NULL or that have no header are also excluded.
                If IsShow_AC_Fix_DocHType_3_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbNewLine
                If IsShow_AC_Fix_DocHType_4_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbNewLine
                ' TableWhere_ is appended after the type filters inside the inner query and must
                ' begin with AND.
                StrSelect &= TableWhere_ & vbNewLine

                Dim StrS As String = ""
                StrS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrS &= StrQuery & vbNewLine
                StrS &= "SELECT * FROM " & vbNewLine
                StrS &= "(" & StrSelect & ")Q" & vbNewLine
                StrS &= "WHERE (1=1) " & vbNewLine
                StrS &= "" & vbNewLine

                Cn.Open()

                With SqlCom
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrS
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        Dim AC_AccountTree As New AC_AccountTree
                        ' The node's level is read in .NET and passed in as @RowLevel, so the SQL
                        ' batch does not look it up itself.
                        Dim _RowLevel As Int32 = AC_AccountTree.Get_RowLevel(AC_AccountTree_ID_)
                        .AddWithValue("@RowLevel", _RowLevel)
                        .AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    End With
                    ' The single MonBed value comes back through ExecuteScalar and GetNumericValue
                    ' with 0 as the second argument.
                    Get_MonBedTot_OneAccountAnyLevel = GetNumericValue(.ExecuteScalar, 0)

                End With

            Catch SqlExp As SqlClient.SqlException
                ' Errors are stored in Err_ and not rethrown, so 0 is returned.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_MonBedTot_OneAccountAnyLevel"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_MonBedTot_OneAccountAnyLevel"
                End With
            Finally
                SqlCom.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function

#End Region

#Region "Public Function Get_MonBesTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal TableWhere_ As String) As Decimal"

        ''' <summary>
        ''' Same as Get_MonBedTot_OneAccountAnyLevel but credit minus debit. For identical
        ''' arguments, the result is that function's value with the sign flipped.
        ''' </summary>
        Public Function Get_MonBesTot_OneAccountAnyLevel(ByVal AC_AccountTree_ID_ As Int64, ByVal IsShow_AC_Fix_DocHType_2_ As Boolean, ByVal IsShow_AC_Fix_DocHType_3_ As Boolean, ByVal IsShow_AC_Fix_DocHType_4_ As Boolean, ByVal TableWhere_ As String) As Decimal
            Get_MonBesTot_OneAccountAnyLevel = 0
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim SqlCom As New SqlClient.SqlCommand
            Try
                Dim StrQuery As String = ""

                StrQuery &= "" & vbNewLine

                Dim StrSelect As String = ""
                ' For example, BesTot 800 and BedTot 500 give MonBes 300.
                StrSelect &= "SELECT (ISNULL(SUM(A.BesTot),0) - ISNULL(SUM(A.BedTot),0)) AS MonBes " & vbNewLine
                StrSelect &= "FROM AC_DocD A" & vbNewLine
                StrSelect &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                StrSelect &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine

                StrSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                StrSelect &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                StrSelect &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine
                'نمایش اسناد سیستمی خاص
                If IsShow_AC_Fix_DocHType_2_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 2)" & vbNewLine
                ' A False flag removes that header type from the totals. Once any flag is False,
                ' rows with a NULL type or no header are also dropped, because they fail the <>
                ' comparison.
                If IsShow_AC_Fix_DocHType_3_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 3)" & vbNewLine
                If IsShow_AC_Fix_DocHType_4_ = False Then StrSelect &= "AND (DH.AC_Fix_DocHType_ID <> 4)" & vbNewLine
                ' Extra caller conditions filter detail rows before aggregation and must start
                ' with AND.
                StrSelect &= TableWhere_ & vbNewLine

                Dim StrS As String = ""
                StrS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrS &= StrQuery & vbNewLine
                StrS &= "SELECT * FROM " & vbNewLine
                StrS &= "(" & StrSelect & ")Q" & vbNewLine
                StrS &= "WHERE (1=1) " & vbNewLine
                StrS &= "" & vbNewLine

                Cn.Open()

                With SqlCom
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = StrS
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        Dim AC_AccountTree As New AC_AccountTree
                        ' The level must match how AC_AccountTreePath records this node as an
                        ' ancestor, otherwise the filter matches nothing and the result is 0.
                        Dim _RowLevel As Int32 = AC_AccountTree.Get_RowLevel(AC_AccountTree_ID_)
                        .AddWithValue("@RowLevel", _RowLevel)
                        .AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_)
                    End With
                    ' The credit-side balance is read as a scalar, with 0 passed as the second
                    ' argument of GetNumericValue.
                    Get_MonBesTot_OneAccountAnyLevel = GetNumericValue(.ExecuteScalar, 0)

                End With

            Catch SqlExp As SqlClient.SqlException
                ' Exceptions are logged into Err_ with this routine's name and swallowed.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_MonBesTot_OneAccountAnyLevel"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.Get_MonBesTot_OneAccountAnyLevel"
                End With
            Finally
                ' Cleanup runs on every path. The connection is closed only when it reached the
                ' Open state.
                SqlCom.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function

#End Region

    End Class
End Namespace
