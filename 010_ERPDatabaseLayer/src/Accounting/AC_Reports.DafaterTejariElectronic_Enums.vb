Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Accounting
 Partial Public Class AC_Reports

#Region "أ|عمومی"

  ''' <summary>
  ''' Returns a single-row table with the record count and the debit (BedTot) and credit (BesTot)
  ''' totals of AC_DocD rows for the current company and financial year. An ID argument of -1 leaves
  ''' that dimension unfiltered, and Where_ is applied to the aggregated row afterwards.
  ''' </summary>
  Public Function AC_DocD_Count_SumBed_SumBes _
  ( _
   ByVal AC_AccountTree_ID_ As Long _
   , ByVal AC_AccountFloat_ID_ As Long _
   , ByVal AC_ExpenseCenter_ID_ As Long _
   , ByVal AC_Project_ID_ As Long _
   , ByVal Where_ As String _
   ) _
   As DataTable

    ' The table is created before the Try, so the caller always gets a DataTable back; it is empty
    ' if the query fails.
    Dim dt As New DataTable
    Dim da As New SqlClient.SqlDataAdapter
    Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
    Dim cmd As New SqlClient.SqlCommand
    Try

      Dim SELECT_Q As String = ""
      SELECT_Q += "SELECT COUNT(A.RowID) AS COUNT_Records" & vbNewLine
      SELECT_Q += ",SUM(A.BedTot) AS SUM_BedTot" & vbNewLine
      SELECT_Q += ",SUM(A.BesTot) AS SUM_BesTot" & vbNewLine
      SELECT_Q += "FROM AC_DocD A" & vbNewLine
      SELECT_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      SELECT_Q += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
      ' -1 is the "no filter" marker. For example, passing 25 for the account and -1 for the rest
      ' limits the totals to account 25 only.
      If AC_AccountTree_ID_ <> -1 Then _
      SELECT_Q += "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbNewLine

      If AC_AccountFloat_ID_ <> -1 Then _
      SELECT_Q += "AND (A.AC_AccountFloat_ID = @AC_AccountFloat_ID)" & vbNewLine

      If AC_ExpenseCenter_ID_ <> -1 Then _
      SELECT_Q += "AND (A.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID)" & vbNewLine
      If AC_Project_ID_ <> -1 Then _
      SELECT_Q += "AND (A.AC_Project_ID = @AC_Project_ID)" & vbNewLine

      ' The aggregate is wrapped as a derived table Q so that Where_ can filter on COUNT_Records,
      ' SUM_BedTot or SUM_BesTot, which a plain WHERE on AC_DocD could not reference.
      Dim Q As String = ""
      ' READ UNCOMMITTED lets the totals include rows from transactions that have not committed
      ' yet.
      Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      Q += "SELECT * FROM " & vbNewLine
      Q += "(" & SELECT_Q & ")Q" & vbNewLine
      Q += "WHERE (1=1) " & vbNewLine
      ' Where_ is appended after "WHERE (1=1)", so it must be empty or start with AND/OR. It is
      ' inserted as raw SQL text, not as a parameter.
      Q += Where_ & vbNewLine
      Q += "" & vbNewLine

      cn.Open()

      cmd.Connection = cn
      cmd.CommandType = CommandType.Text
      cmd.CommandText = Q

      ' All six parameters are added every time, even when the -1 checks left their placeholders
      ' out of the SQL text.
      With cmd
        .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
        .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
        .Parameters.AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
        .Parameters.AddWithValue("@AC_ExpenseCenter_ID", AC_ExpenseCenter_ID_)
        .Parameters.AddWithValue("@AC_Project_ID", AC_Project_ID_)
      End With

      da.SelectCommand = cmd
      da.Fill(dt)

    Catch ex As SqlClient.SqlException
      ' Errors are not rethrown. They are recorded in the shared PublicVariables.Err_ object, and
      ' the caller receives an empty table, so callers must inspect Err_ to tell failure from "no
      ' rows".
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_
      End With
    Finally
      cmd.Dispose()
      da.Dispose()
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    Return dt
  End Function

#End Region

#Region "ب|مربوط به تهیه گزارشات"

#Region "گزارش دفتر تجاری الکترونیکی"
  ''' <summary>
  ''' Builds the ledger-style report rows: AC_DocD amounts summed per first-, second- and
  ''' third-level account path and per document date. Debit and credit totals come from separate
  ''' branches, amounts are divided by one million, and the final SQL text, with its values inlined,
  ''' is returned alongside the data table.
  ''' </summary>
  Public Function ReportDafaterTejariElectronic _
  ( _
   ByVal FDate_1_ As String _
   , ByVal FDate_2_ As String _
   , ByVal DocNo_1_ As Int64 _
   , ByVal DocNo_2_ As Int64 _
   , ByVal SearchDocs_ As Enums.SearchDocs _
   , ByVal Where_ As String _
   , ByVal SortFileds_ As String _
   ) _
   As ERP_Common.General.SelectOutPuts


    Dim out As New ERP_Common.General.SelectOutPuts
    Dim dt As New DataTable
    Dim da As New SqlClient.SqlDataAdapter
    Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
    Dim cmd As New SqlClient.SqlCommand
    Try

      Dim SELECT_Q As String = ""


      SELECT_Q += "SELECT V.RowID" & vbNewLine
      SELECT_Q += ", V.FullRowCode_1" & vbNewLine
      SELECT_Q += ", V.FullRowName_1" & vbNewLine

      ' Dashes are stripped from the level-2 and level-3 codes, so a code such as "10-02" is
      ' output as "1002"; the level-1 code keeps its dashes.
      SELECT_Q += ", REPLACE(V.FullRowCode_2, '-', '') AS FullRowCode_2" & vbNewLine
      SELECT_Q += ", V.FullRowName_2" & vbNewLine

      SELECT_Q += ", REPLACE(V.FullRowCode_3, '-', '') AS FullRowCode_3" & vbNewLine
      SELECT_Q += ", V.FullRowName_3 " & vbNewLine


      ' Totals are reported in millions. For example, a summed BedTot of 2,500,000 becomes 2.5.
      SELECT_Q += ", (V.BedTot / 1000000) AS BedTot" & vbNewLine
      SELECT_Q += ", (V.BesTot / 1000000) AS BesTot" & vbNewLine
      SELECT_Q += ", V.FDate" & vbNewLine

      SELECT_Q += "FROM" & vbNewLine
      SELECT_Q += "(" & vbNewLine


      ' First branch of the union: debit rows, i.e. detail lines whose credit amount is zero (see
      ' the BesTot = 0 filter below).
      SELECT_Q += "SELECT ATP_1.AC_AccountTree_ID_RowLevel AS RowID" & vbNewLine
      SELECT_Q += ", AT_1.FullRowCode AS FullRowCode_1" & vbNewLine
      SELECT_Q += ", AT_1.FullRowName AS FullRowName_1" & vbNewLine

      SELECT_Q += ", AT_2.FullRowCode AS FullRowCode_2" & vbNewLine
      SELECT_Q += ", AT_2.FullRowName AS FullRowName_2" & vbNewLine

      SELECT_Q += ", AT_3.FullRowCode AS FullRowCode_3" & vbNewLine
      SELECT_Q += ", AT_3.FullRowName AS FullRowName_3" & vbNewLine

      ' Amounts are cast to decimal(20,6) before SUM, so the sum and the later division by
      ' 1,000,000 are done in decimal arithmetic with six fractional digits.
      SELECT_Q += ", SUM(CAST(A.BedTot AS decimal(20,6))) AS BedTot" & vbNewLine
      SELECT_Q += ", SUM(CAST(A.BesTot AS decimal(20,6))) AS BesTot" & vbNewLine
      SELECT_Q += ", DH.FDate" & vbNewLine
      SELECT_Q += "FROM AC_DocD A" & vbNewLine
      ' These are LEFT JOINs, so a detail line whose account has no path entry at some level is
      ' still counted; that level's code and name come out NULL, and the line groups under the
      ' NULL values.
      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_1 ON A.AC_AccountTree_ID = ATP_1.AC_AccountTree_ID AND ATP_1.RowLevel = 1" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_1 ON ATP_1.AC_AccountTree_ID_RowLevel = AT_1.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_2 ON A.AC_AccountTree_ID = ATP_2.AC_AccountTree_ID AND ATP_2.RowLevel = 2" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_2 ON ATP_2.AC_AccountTree_ID_RowLevel = AT_2.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_3 ON A.AC_AccountTree_ID = ATP_3.AC_AccountTree_ID AND ATP_3.RowLevel = 3" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_3 ON ATP_3.AC_AccountTree_ID_RowLevel = AT_3.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
      SELECT_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      SELECT_Q += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

      ' Only the date and document-number modes add a range filter. Any other value, including the
      ' "all" case, leaves the company and year as the only restrictions.
      Select Case SearchDocs_
        Case Enums.SearchDocs.جستجوی_تاریخ
          SELECT_Q += "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
        Case Enums.SearchDocs.جستجوی_سریال_سند
          SELECT_Q += "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
        Case Enums.SearchDocs.جستجوی_همه
        Case Else
      End Select

      ' Restricting this branch to BesTot = 0 and the other branch to BedTot = 0 splits debit and
      ' credit lines. A line with both amounts zero matches both branches and adds zero to each.
      SELECT_Q += "AND (A.BesTot = 0)" & vbNewLine


      SELECT_Q += "GROUP BY ATP_1.AC_AccountTree_ID_RowLevel, AT_1.FullRowCode, AT_1.FullRowName, AT_2.FullRowCode, AT_2.FullRowName, AT_3.FullRowCode, AT_3.FullRowName, DH.FDate" & vbNewLine
      SELECT_Q += "" & vbNewLine
      ' UNION ALL keeps both branches' rows, so a path and date with both debit and credit lines
      ' yield two separate rows rather than one netted row.
      SELECT_Q += "UNION ALL" & vbNewLine
      SELECT_Q += "" & vbNewLine

      SELECT_Q += "SELECT ATP_1.AC_AccountTree_ID_RowLevel AS RowID" & vbNewLine
      SELECT_Q += ", AT_1.FullRowCode AS FullRowCode_1" & vbNewLine
      SELECT_Q += ", AT_1.FullRowName AS FullRowName_1" & vbNewLine

      SELECT_Q += ", AT_2.FullRowCode AS FullRowCode_2" & vbNewLine
      SELECT_Q += ", AT_2.FullRowName AS FullRowName_2" & vbNewLine

      SELECT_Q += ", AT_3.FullRowCode AS FullRowCode_3" & vbNewLine
      SELECT_Q += ", AT_3.FullRowName AS FullRowName_3" & vbNewLine

      SELECT_Q += ", SUM(CAST(A.BedTot AS decimal(20,6))) AS BedTot" & vbNewLine
      SELECT_Q += ", SUM(CAST(A.BesTot AS decimal(20,6))) AS BesTot" & vbNewLine
      SELECT_Q += ", DH.FDate" & vbNewLine
      SELECT_Q += "FROM AC_DocD A" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_1 ON A.AC_AccountTree_ID = ATP_1.AC_AccountTree_ID AND ATP_1.RowLevel = 1" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_1 ON ATP_1.AC_AccountTree_ID_RowLevel = AT_1.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_2 ON A.AC_AccountTree_ID = ATP_2.AC_AccountTree_ID AND ATP_2.RowLevel = 2" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_2 ON ATP_2.AC_AccountTree_ID_RowLevel = AT_2.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_AccountTreePath ATP_3 ON A.AC_AccountTree_ID = ATP_3.AC_AccountTree_ID AND ATP_3.RowLevel = 3" & vbNewLine
      SELECT_Q += "LEFT JOIN AC_AccountTree AT_3 ON ATP_3.AC_AccountTree_ID_RowLevel = AT_3.RowID" & vbNewLine

      SELECT_Q += "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
      SELECT_Q += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      SELECT_Q += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

      Select Case SearchDocs_
        Case Enums.SearchDocs.جستجوی_تاریخ
          SELECT_Q += "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
        Case Enums.SearchDocs.جستجوی_سریال_سند
          SELECT_Q += "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
        Case Enums.SearchDocs.جستجوی_همه
        Case Else
      End Select

      ' Second branch, mirroring the first: credit lines, those with a zero debit amount. It uses
      ' the same joins, filters and grouping, so both branches have identical column shapes for
      ' the union.
      SELECT_Q += "AND (A.BedTot = 0)" & vbNewLine

      SELECT_Q += "GROUP BY ATP_1.AC_AccountTree_ID_RowLevel, AT_1.FullRowCode, AT_1.FullRowName, AT_2.FullRowCode, AT_2.FullRowName, AT_3.FullRowCode, AT_3.FullRowName, DH.FDate" & vbNewLine
      SELECT_Q += ") V" & vbNewLine
      SELECT_Q += "" & vbNewLine

      Dim Q As String = ""
      Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      Q += "SELECT * FROM " & vbNewLine
      Q += "(" & SELECT_Q & ")Q" & vbNewLine
      Q += "WHERE (1=1) " & vbNewLine
      Q += Where_ & vbNewLine
      ' A caller-supplied sort list is used verbatim; otherwise rows are ordered by document date
      ' ascending.
      If SortFileds_.Trim.Length > 0 Then
        Q += "ORDER BY " & SortFileds_ & vbNewLine
      Else
        Q += "ORDER BY FDate ASC" & vbNewLine
      End If
      Q += "" & vbNewLine

      ' out.SELECT_ is a readable copy of the query. The parameter placeholders are replaced by
      ' literal values: dates are quoted and IDs and document numbers are inserted as plain
      ' numbers. The executed command uses real parameters instead.
      out.SELECT_ = Q
      out.SELECT_ &= vbNewLine
      out.SELECT_ &= vbNewLine

      ' The financial-year placeholder is replaced before the company placeholder. The placeholder
      ' names do not overlap, so the order does not change the result.
      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@AC_FinancialYear_ID", CStr(PublicVariables.CurrentFinancialYearInfo_.RowID)), "")
      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@GN_Company_ID", CStr(PublicVariables.CurrentCompanyInfo_.RowID)), "")

      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@FDate_1", "'" & FDate_1_ & "'"), "")
      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@FDate_2", "'" & FDate_2_ & "'"), "")

      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@DocNo_1", CStr(DocNo_1_)), "")
      out.SELECT_ = Validating.GetStringValue(out.SELECT_.Replace("@DocNo_2", CStr(DocNo_2_)), "")

      cn.Open()

      cmd.Connection = cn
      cmd.CommandType = CommandType.Text
      ' The timeout of 2000 seconds allows long-running reports over large ledgers; it is set
      ' twice with the same value.
      cmd.CommandTimeout = 2000
      cmd.CommandText = Q
      cmd.CommandTimeout = 2000

      ' The date and document-number parameters are always supplied, even in modes whose SQL does
      ' not reference them.
      With cmd
        .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
        .Parameters.AddWithValue("@FDate_1", FDate_1_)
        .Parameters.AddWithValue("@FDate_2", FDate_2_)
        .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
        .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
      End With

      da.SelectCommand = cmd
      da.Fill(dt)

    Catch ex As SqlClient.SqlException
      ' Only SqlException is caught here and reported through Msg; any other exception propagates
      ' to the caller after the Finally block runs.
      Msg.ErrSql(Msg.GetFarsiException(ex))
    Finally
      cmd.Dispose()
      da.Dispose()
      If cn.State = ConnectionState.Open Then cn.Close()
    End Try
    ' out.dt is assigned even after a caught SQL error, in which case it holds an empty or
    ' partially filled table while out.SELECT_ still holds the built query text.
    out.dt = dt
    Return out
  End Function

#End Region

#End Region

#Region "Enum"

  ''' <summary>
  ''' Declared inside AC_Reports, so other code refers to it as AC_Reports.DaftarKoGroupByMode;
  ''' nothing in this file reads it.
  ''' </summary>
  Public Enum DaftarKoGroupByMode
    تفکیک_تاریخ_روز_و_شماره_سند
    تفکیک_تاریخ_روز
    تفکیک_شماره_سند
    تفکیک_تاریخ_ماه
  End Enum

#Region " MondehTypeMode"
  ''' <summary>
  ''' Also nested in AC_Reports, and not referenced by either report method shown here.
  ''' </summary>
  Public Enum MondehTypeMode
    نمایش_همه
    دارای_مانده_بدهکار_یا_بستانکار
    دارای_مانده_بدهکار
    دارای_مانده_بستانکار
    بدون_مانده
  End Enum
#End Region


#End Region

 End Class
End Namespace
