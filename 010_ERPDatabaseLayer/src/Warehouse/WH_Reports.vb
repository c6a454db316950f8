Imports System.Data.SqlClient
Imports ERP_Common
Namespace Warehouse
    Public Class WH_Reports
        ''' <summary>
        ''' Prefix written into PublicVariables.Err_.ErrRutine with the method name appended. A
        ''' failure in Stock, for example, records "ERP_DatabaseLayer.Warehouse.WH_Reports.Stock",
        ''' so the string must be updated if the namespace or class is renamed.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Reports."

        ''' <summary>
        ''' Returns one row per good with its summed WH_Stock quantity for the current company. A
        ''' warehouse, good or category argument of -1 means "no filter on that field". With no
        ''' warehouse filter, quantities add up across warehouses. If good 7 holds 5 in warehouse 1
        ''' and 3 in warehouse 2, it reports 8 with -1, and 5 when warehouse 1 is passed. Where_ and
        ''' SortFileds_ are appended to the outer query and can name only Q's output columns.
        ''' </summary>
        Public Function Stock(ByVal WH_Warehouse_ID_ As Long, ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            ' Each call opens and closes its own connection from PublicVariables.CnString, so the
            ' class holds no state between calls and one instance can serve any number of reports.
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                ' Looks up the company's default coding system before the report query runs. If no
                ' CM_CodingSystems row has IsDefault = 1 for the company, the variable stays NULL,
                ' the barcode join below matches nothing, and Barcode comes back NULL without
                ' removing any rows. If several rows qualify, T-SQL assigns the variable from only
                ' one of them.
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                ' The good's id is exposed as RowID, so the outer Where_, the SortFileds_ and any
                ' consumer must use RowID, not CM_Good_ID, for this report.
                str_Select += "SELECT A.CM_Good_ID AS RowID" + vbNewLine
                ' ISNULL turns a group whose Stock values are all NULL into 0, so the column is
                ' never NULL for a returned row.
                str_Select += ",ISNULL(SUM(A.Stock),0) AS Stock" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",G.CanPurchase" + vbNewLine
                str_Select += ",G.CanSale" + vbNewLine
                str_Select += ",MU.RowName AS CM_MeasureUnit_ID_N" + vbNewLine
                str_Select += ",GCT.FullRowCode AS CM_GoodCategory_ID_C" + vbNewLine
                str_Select += ",GCT.FullRowName AS CM_GoodCategory_ID_N" + vbNewLine
                str_Select += ",FGT1.Caption AS CM_Fix_GoodType1_ID_N" + vbNewLine
                ' All joins are LEFT JOINs, so a WH_Stock row whose good, unit, category or type
                ' row is missing still counts toward the sum; only the looked-up names become
                ' NULL.
                str_Select += "FROM WH_Stock A" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON A.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU ON G.CM_MeasureUnit_ID_Main = MU.RowID" + vbNewLine
                ' The coding-system condition sits in the ON clause rather than in WHERE, so a
                ' good with no code in the default system keeps its row with a NULL Barcode
                ' instead of being dropped.
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_Fix_GoodType1 FGT1 ON G.CM_Fix_GoodType1_ID = FGT1.RowID" + vbNewLine
                ' The company condition is always present and comes from the session's current
                ' company, not from an argument, so a caller cannot widen the report to other
                ' companies through the typed parameters.
                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' The condition text is appended only for a real id, while the matching parameter
                ' is always added further down. An unused parameter is simply never referenced by
                ' the SQL text.
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If CM_Good_ID_ <> -1 Then
                    str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                ' Resolves the category id to its FullRowCode through
                ' CM_GoodCategory.Select_By_RowID. That lookup runs before this method opens its
                ' own connection. The code is then embedded in the SQL text rather than sent as a
                ' parameter.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim _Method As New CommodityManagement.CM_GoodCategory
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    ' Matches the chosen category and every category under it. For FullRowCode
                    ' "01-02", the pattern is "01-02-%". "01-02" plus "-" gives "01-02-" and
                    ' matches; "01-02-05-" matches; "01-020-" does not, because the appended
                    ' hyphen stops partial-number matches. Quotes are doubled so the code fits
                    ' inside the N'...' literal. A good whose category FullRowCode is NULL makes
                    ' the left side NULL and is excluded whenever this filter is active.
                    str_Select += "AND (GCT.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If
                ' Every non-aggregated output column must appear here for the query to compile. A
                ' good with more than one code row in the default coding system therefore forms
                ' one group per distinct Barcode.
                str_Select += "GROUP BY A.CM_Good_ID,GC.Barcode,G.RowName,G.CanPurchase,G.CanSale,MU.RowName,GCT.FullRowCode,GCT.FullRowName,FGT1.Caption" + vbNewLine
                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                ' READ UNCOMMITTED lets the report read rows that other transactions have not
                ' committed and avoids waiting on their locks. The setting stays in force for the
                ' rest of this batch on this connection.
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                ' Wrapping the inner query as derived table Q lets the caller filter and sort by
                ' the output aliases (such as CM_Good_ID_N or Stock) instead of the inner table
                ' aliases.
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                ' The fixed "WHERE (1=1)" lets Where_ be empty, or a chain of conditions each
                ' starting with AND, with no special case. Passing Nothing adds nothing, because
                ' VB string concatenation treats Nothing as an empty string.
                str_Exec += Where_ + vbNewLine
                ' SortFileds_ must not be Nothing, since Trim is called on it. An empty or blank
                ' value leaves the result without an ORDER BY, so row order is then unspecified.
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    ' CommandTimeout is in seconds, so the query may run for up to 2000 seconds
                    ' before SqlClient raises a timeout SqlException.
                    .CommandTimeout = 2000

                    ' AddWithValue infers the SQL type from the .NET value. The Long arguments go
                    ' out as bigint, and the company id goes out as whatever type its RowID
                    ' property has.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)

                End With
                da.SelectCommand = cmd_Select
                ' Only the report SELECT sends rows to the client. The SET statement and the
                ' variable-assigning SELECT produce no result set, so the report lands in
                ' ds.Tables(0).
                da.Fill(ds)
            Catch ex As SqlException
                ' For SQL errors, the message and a composite number of the form
                ' "Err.Number/ErrorCode" go into the shared PublicVariables.Err_ object before the
                ' exception is passed on. Anything that reads Err_ sees only the latest failure.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "Stock"
                End With
                ' The bare Throw rethrows the same exception with its stack trace intact, so
                ' callers still receive the SqlException after Err_ is filled.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    ' For non-SQL failures, such as a failing category lookup or a NULL
                    ' SortFileds_, the VB Err object supplies the description and number. Err_ is
                    ' filled before rethrowing.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "Stock"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                ' The connection is closed only if it reached the Open state. If the failure
                ' happened before cn.Open, there is nothing to close.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' Reached only when Fill succeeded, because both Catch blocks rethrow; on failure the
            ' caller gets the exception, not a table.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Builds a movement ledger for goods. It stacks receipt lines from WH_InputDocD over issue
        ''' lines from WH_OutputDocD in one result, each row carrying its date, document number,
        ''' quantity in or out, and prices. The good filter is switched by IsFilter_CM_Good_ID_,
        ''' unlike the -1 convention used here for warehouse and technical number. Receipts filter
        ''' their document numbers by DocNo_1_..DocNo_2_, and issues by DocNo_3_..DocNo_4_.
        ''' </summary>
        Public Function KardexKala(ByVal WH_Warehouse_ID_ As Long _
                                   , ByVal IsFilter_CM_Good_ID_ As Boolean, ByVal CM_Good_ID_ As Long _
                                   , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                   , ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                                   , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                   , ByVal DocNo_3_ As Long, ByVal DocNo_4_ As Long _
                                   , ByVal SearchDocs_ As Enums.SearchDocs _
                                   , ByVal IsShow_IsWithCollection_ As Boolean _
                                   , ByVal Where_ As String _
                                   , ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                ' First branch of the UNION ALL: receipt lines. Its column aliases name every
                ' column of the combined result.
                Dim str_Select_S1 As String = ""
                str_Select_S1 += "SELECT A.RowID" + vbNewLine
                ' SortType marks the branch: 1 for receipt rows, 2 for issue rows. The default
                ' ORDER BY uses it to place receipts before issues on the same date.
                str_Select_S1 += ",1 AS SortType" + vbNewLine
                ' A fixed Unicode label in DocType tells the two kinds of row apart for display.
                ' The issue branch supplies a different literal in the same position.
                str_Select_S1 += ",N'رسید' AS DocType" + vbNewLine
                str_Select_S1 += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select_S1 += ",IDH.FDate " + vbNewLine
                str_Select_S1 += ",IDH.DocNo " + vbNewLine
                str_Select_S1 += ",GC.Barcode" + vbNewLine
                str_Select_S1 += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select_S1 += ",GTNH.TechnicalNo" + vbNewLine
                str_Select_S1 += ",GTNH.RowDesc AS CM_GoodTechnicalNoH_ID_RowDesc" + vbNewLine
                str_Select_S1 += ",FIDHT.Caption AS WH_Fix_DocHType_ID_N" + vbNewLine
                ' Each row fills exactly one of Quantity_Input and Quantity_Output and puts 0 in
                ' the other. A running balance over the ordered rows is therefore the input column
                ' minus the output column.
                str_Select_S1 += ",A.Quantity AS Quantity_Input" + vbNewLine
                str_Select_S1 += ",0 AS Quantity_Output" + vbNewLine
                str_Select_S1 += ",MU1.RowName AS CM_MeasureUnit_ID_N" + vbNewLine
                str_Select_S1 += ",A.UnitPrice" + vbNewLine
                str_Select_S1 += ",A.TotalPrice" + vbNewLine
                str_Select_S1 += ",A.Quantity_Claculated " + vbNewLine
                str_Select_S1 += ",MU2.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine
                str_Select_S1 += ",A.UnitPrice_Claculated" + vbNewLine
                str_Select_S1 += ",A.TotalPrice_Claculated" + vbNewLine
                str_Select_S1 += ",A.RowDesc" + vbNewLine
                ' The flag is True when the line references another input line through
                ' WH_InputDocD_ID. CAST of the strings 'False' and 'True' to BIT gives 0 and 1.
                str_Select_S1 += ",CASE " + vbNewLine
                str_Select_S1 += "     WHEN A.WH_InputDocD_ID IS NULL THEN CAST('False' AS BIT) " + vbNewLine
                str_Select_S1 += "     ELSE CAST('True' AS BIT) " + vbNewLine
                str_Select_S1 += "END AS IsWithCollection " + vbNewLine
                str_Select_S1 += "FROM WH_InputDocD A" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_InputDocH IDH ON A.WH_InputDocH_ID = IDH.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_Fix_InputDocHType FIDHT ON IDH.WH_Fix_InputDocHType_ID = FIDHT.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_Warehouse W ON IDH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID = MU1.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Main = MU2.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine

                str_Select_S1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' When IsShow_IsWithCollection_ is False, only lines with no WH_InputDocD_ID
                ' remain, so every receipt row then has IsWithCollection = False. The same switch
                ' is applied to the issue branch.
                If IsShow_IsWithCollection_ = False Then
                    str_Select_S1 += "AND (A.WH_InputDocD_ID IS NULL)" + vbNewLine '--Condition
                End If
                ' The good condition depends on the Boolean alone. When the flag is True, the
                ' value of CM_Good_ID_ is used as given, even -1.
                If IsFilter_CM_Good_ID_ = True Then
                    str_Select_S1 += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select_S1 += "AND (IDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select_S1 += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                ' Only Date and DocNo add a range. BETWEEN is inclusive at both ends, so a DocNo
                ' range from 10 to 12 keeps documents 10, 11 and 12.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.Date
                        str_Select_S1 += "AND (IDH.FDate BETWEEN @FDate_1 AND @FDate_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNo
                        str_Select_S1 += "AND (IDH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbNewLine
                    ' DocNoAndDate, like any other SearchDocs value, appends no condition here, so
                    ' the receipt branch is then not limited by date or number.
                    Case Enums.SearchDocs.DocNoAndDate

                End Select

                Dim str_Select_S2 As String = ""
                ' UNION ALL keeps every row from both branches, duplicates included, and skips the
                ' de-duplication sort that a plain UNION would do.
                str_Select_S2 += "UNION ALL" + vbNewLine

                Dim str_Select_S3 As String = ""
                ' The issue branch gives almost no aliases, because a UNION takes its column names
                ' from the first SELECT. Columns here are matched purely by position, so any
                ' column added to or reordered in the receipt branch must be mirrored at the same
                ' position here.
                str_Select_S3 += "SELECT A.RowID" + vbNewLine
                ' The SortType value for issue rows.
                str_Select_S3 += ",2" + vbNewLine
                str_Select_S3 += ",N'حواله' " + vbNewLine
                str_Select_S3 += ",W.RowName" + vbNewLine
                str_Select_S3 += ",ODH.FDate " + vbNewLine
                str_Select_S3 += ",ODH.DocNo " + vbNewLine
                str_Select_S3 += ",GC.Barcode" + vbNewLine
                str_Select_S3 += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select_S3 += ",GTNH.TechnicalNo" + vbNewLine
                ' This position lines up with CM_GoodTechnicalNoH_ID_RowDesc in the receipt
                ' branch.
                str_Select_S3 += ",GTNH.RowDesc" + vbNewLine
                str_Select_S3 += ",FODHT.Caption " + vbNewLine
                str_Select_S3 += ",0" + vbNewLine
                ' The issue quantity sits in the Quantity_Output position, after the 0 that fills
                ' Quantity_Input.
                str_Select_S3 += ",A.Quantity  " + vbNewLine
                str_Select_S3 += ",MU1.RowName " + vbNewLine
                str_Select_S3 += ",A.UnitPrice" + vbNewLine
                str_Select_S3 += ",A.TotalPrice" + vbNewLine
                str_Select_S3 += ",A.Quantity_Claculated " + vbNewLine
                str_Select_S3 += ",MU2.RowName " + vbNewLine
                str_Select_S3 += ",A.UnitPrice_Claculated" + vbNewLine
                str_Select_S3 += ",A.TotalPrice_Claculated" + vbNewLine
                str_Select_S3 += ",A.RowDesc" + vbNewLine
                ' Here the flag reflects WH_OutputDocD_ID, the self-reference of the issue-line
                ' table, rather than the receipt-line column.
                str_Select_S3 += ",CASE " + vbNewLine
                str_Select_S3 += "     WHEN A.WH_OutputDocD_ID IS NULL THEN CAST('False' AS BIT) " + vbNewLine
                str_Select_S3 += "     ELSE CAST('True' AS BIT) " + vbNewLine
                str_Select_S3 += "END AS IsWithCollection " + vbNewLine
                str_Select_S3 += "FROM WH_OutputDocD A" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_OutputDocH ODH ON A.WH_OutputDocH_ID = ODH.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_Fix_OutputDocHType FODHT ON ODH.WH_Fix_OutputDocHType_ID = FODHT.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_Warehouse W ON ODH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID = MU1.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Main = MU2.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                ' The issue branch repeats the receipt branch's filters against the issue header
                ' (ODH). The warehouse and date conditions therefore apply to each document's own
                ' header.
                str_Select_S3 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine


                If IsShow_IsWithCollection_ = False Then
                    str_Select_S3 += "AND (A.WH_OutputDocD_ID IS NULL)" + vbNewLine '--Condition
                End If
                If IsFilter_CM_Good_ID_ = True Then
                    str_Select_S3 += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select_S3 += "AND (ODH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select_S3 += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                Select Case SearchDocs_
                    Case Enums.SearchDocs.Date
                        str_Select_S3 += "AND (ODH.FDate BETWEEN @FDate_1 AND @FDate_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNo
                        ' Issue documents use the separate range DocNo_3_ to DocNo_4_, so receipt
                        ' and issue numbering can be limited independently.
                        str_Select_S3 += "AND (ODH.DocNo BETWEEN @DocNo_3 AND @DocNo_4 )" + vbNewLine
                    Case Enums.SearchDocs.DocNoAndDate

                End Select
                str_Select_S3 += "" + vbNewLine


                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                ' The outer Where_ and ORDER BY apply to the combined rows, so a Where_ condition
                ' such as one on SortType can keep only receipts or only issues.
                str_Exec += "(" + str_Select_S1 + str_Select_S2 + str_Select_S3 + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                Else
                    ' With no sort given, rows come out by date, then receipts before issues on
                    ' the same date, then by line id. This makes the order deterministic for a
                    ' running balance.
                    str_Exec += "ORDER BY FDate ASC, SortType ASC, RowID ASC " + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                    ' Both date bounds are always sent as strings. They take effect only when
                    ' SearchDocs_ is Date, and are compared against the headers' FDate columns
                    ' under SQL Server's type rules.
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@DocNo_3", DocNo_3_)
                    .Parameters.AddWithValue("@DocNo_4", DocNo_4_)
                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "KardexKala"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "KardexKala"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists receipt lines (WH_InputDocD) with their header, warehouse, person, source
        ''' warehouse, category and stock-clerk details for the current company. Id arguments of -1
        ''' and SearchDocs_ values other than Date or DocNo add no condition.
        ''' </summary>
        Public Function WH_InputDocD(ByVal WH_Warehouse_ID_ As Long, ByVal GN_Person_ID_ As Long, ByVal WH_Warehouse_ID_From_ As Long _
                                     , ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                                     , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                     , ByVal SearchDocs_ As Enums.SearchDocs _
                                     , ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long _
                                     , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                     , ByVal WH_Fix_InputDocHType_ID_ As Integer, ByVal WH_Fix_InputDocHType_2_ID_ As Integer _
                                     , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                str_Select += "SELECT A.RowID" + vbNewLine
                str_Select += ",A.Quantity" + vbNewLine
                str_Select += ",A.Quantity_Claculated" + vbNewLine
                str_Select += ",A.UnitPrice" + vbNewLine
                str_Select += ",A.TotalPrice" + vbNewLine
                str_Select += ",A.RowDesc" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",MU1.RowName AS CM_MeasureUnit_ID_N" + vbNewLine
                str_Select += ",MU2.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine
                str_Select += ",GTNH.TechnicalNo" + vbNewLine

                str_Select += ",IDH.FDate" + vbNewLine
                str_Select += ",IDH.DocNo" + vbNewLine
                ' The header's RowDesc needs its own alias because A.RowDesc is already in the
                ' list. Column names inside derived table Q must be unique, so two columns both
                ' named RowDesc would make the batch fail.
                str_Select += ",IDH.RowDesc AS IDH_RowDesc" + vbNewLine
                str_Select += ",FIDHT.Caption AS WH_Fix_InputDocHType_ID_N" + vbNewLine
                str_Select += ",FIDHT2.Caption AS WH_Fix_InputDocHType_2_ID_N" + vbNewLine
                str_Select += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select += ",PSC.RowName AS SC_GN_Person_ID_N" + vbNewLine
                str_Select += ",P.RowCode AS GN_Person_ID_C" + vbNewLine
                str_Select += ",P.RowName AS GN_Person_ID_N" + vbNewLine
                str_Select += ",WF.RowName AS WH_Warehouse_ID_From_N" + vbNewLine


                str_Select += ",GCT.FullRowCode AS CM_GoodCategory_ID_C" + vbNewLine
                str_Select += ",GCT.FullRowName AS CM_GoodCategory_ID_N" + vbNewLine

                ' Correlated count of the lines whose WH_InputDocD_ID points at this line. It is 0
                ' when none do, and is computed once per returned row.
                str_Select += ",(SELECT COUNT(*) FROM WH_InputDocD DD WHERE (DD.WH_InputDocD_ID = A.RowID)) AS Count_DocD" + vbNewLine

                str_Select += "FROM WH_InputDocD A " + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID = MU1.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Main = MU2.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine

                str_Select += "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" + vbNewLine

                ' Receipt header joins are LEFT JOINs. Without the header filters below, a line
                ' whose header row is missing still appears with NULL header fields.
                str_Select += "LEFT JOIN WH_InputDocH IDH ON A.WH_InputDocH_ID = IDH.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_InputDocHType FIDHT ON IDH.WH_Fix_InputDocHType_ID = FIDHT.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_InputDocHType_2 FIDHT2 ON IDH.WH_Fix_InputDocHType_2_ID = FIDHT2.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON IDH.WH_Warehouse_ID = W.RowID" + vbNewLine
                ' The stock clerk's name comes through two joins, from WH_StockClerk to GN_Person.
                ' PSC and P are separate aliases of GN_Person because the document's own person is
                ' joined as well.
                str_Select += "LEFT JOIN WH_StockClerk SC ON IDH.WH_StockClerk_ID = SC.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person PSC ON SC.GN_Person_ID = PSC.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person P ON IDH.GN_Person_ID = P.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse WF ON IDH.WH_Warehouse_ID_From = WF.RowID" + vbNewLine


                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Only lines without a WH_InputDocD_ID are listed. Lines that point at another
                ' line are left out of the rows and show up only in Count_DocD.
                str_Select += "AND (A.WH_InputDocD_ID IS NULL)" + vbNewLine
                Select Case SearchDocs_
                    Case Enums.SearchDocs.Date
                        str_Select += "AND (IDH.FDate BETWEEN @FDate_1 AND @FDate_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNo
                        str_Select += "AND (IDH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbNewLine
                    ' DocNoAndDate appends no range, the same as passing any value other than Date
                    ' or DocNo.
                    Case Enums.SearchDocs.DocNoAndDate

                End Select
                If CM_Good_ID_ <> -1 Then
                    str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (IDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                ' The two document-type ids are Integer, but -1 still means "no filter", exactly
                ' as for the Long ids.
                If WH_Fix_InputDocHType_ID_ <> -1 Then
                    str_Select += "AND (IDH.WH_Fix_InputDocHType_ID = @WH_Fix_InputDocHType_ID)" + vbNewLine
                End If
                If WH_Fix_InputDocHType_2_ID_ <> -1 Then
                    str_Select += "AND (IDH.WH_Fix_InputDocHType_2_ID = @WH_Fix_InputDocHType_2_ID)" + vbNewLine
                End If
                If GN_Person_ID_ <> -1 Then
                    str_Select += "AND (IDH.GN_Person_ID = @GN_Person_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_From_ <> -1 Then
                    str_Select += "AND (IDH.WH_Warehouse_ID_From = @WH_Warehouse_ID_From)" + vbNewLine
                End If
                ' Category filtering resolves the id to its FullRowCode and matches the whole
                ' subtree with the same hyphen-bounded LIKE pattern as Stock.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim _Method As New CommodityManagement.CM_GoodCategory
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    str_Select += "AND (GCT.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If

                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@WH_Warehouse_ID_From", WH_Warehouse_ID_From_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    ' The category id is sent as a parameter, but the SQL text never references
                    ' it, because the category condition is embedded as its resolved code.
                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)

                    .Parameters.AddWithValue("@WH_Fix_InputDocHType_ID", WH_Fix_InputDocHType_ID_)
                    .Parameters.AddWithValue("@WH_Fix_InputDocHType_2_ID", WH_Fix_InputDocHType_2_ID_)
                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "WH_InputDocD"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "WH_InputDocD"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists issue lines (WH_OutputDocD) with header, destination, person, organization-chart,
        ''' person-type, target-warehouse and category details. Each id of -1 disables its
        ''' condition. The category and organization-chart arguments each select a whole subtree by
        ''' FullRowCode prefix.
        ''' </summary>
        Public Function WH_OutputDocD(ByVal WH_Warehouse_ID_ As Long, ByVal GN_Person_ID_ As Long, ByVal WH_Warehouse_ID_To_ As Long _
                                     , ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                                     , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                     , ByVal SearchDocs_ As Enums.SearchDocs _
                                     , ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long _
                                     , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                     , ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal WH_Fix_OutputDocHDestination_ID_ As Integer _
                                     , ByVal HO_OrganizationChart_ID_ As Long _
                                     , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                     , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                str_Select += "SELECT A.RowID" + vbNewLine
                str_Select += ",A.Quantity" + vbNewLine
                str_Select += ",A.Quantity_Claculated" + vbNewLine
                str_Select += ",A.UnitPrice" + vbNewLine
                str_Select += ",A.TotalPrice" + vbNewLine
                str_Select += ",A.RowDesc" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",MU1.RowName AS CM_MeasureUnit_ID_N" + vbNewLine
                str_Select += ",MU2.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine
                str_Select += ",GTNH.TechnicalNo" + vbNewLine

                str_Select += ",ODH.FDate" + vbNewLine
                str_Select += ",ODH.DocNo" + vbNewLine
                ' Aliased so it does not collide with A.RowDesc inside derived table Q.
                str_Select += ",ODH.RowDesc AS ODH_RowDesc" + vbNewLine
                str_Select += ",FODHT.Caption AS WH_Fix_OutputDocHType_ID_N" + vbNewLine
                str_Select += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select += ",PSC.RowName AS SC_GN_Person_ID_N" + vbNewLine
                str_Select += ",FODHD.Caption AS WH_Fix_OutputDocHDestination_ID_N" + vbNewLine
                str_Select += ",P.RowCode AS GN_Person_ID_C" + vbNewLine
                str_Select += ",P.RowName AS GN_Person_ID_N" + vbNewLine
                str_Select += ",OC.FullRowCode AS HO_OrganizationChart_ID_C" + vbNewLine
                str_Select += ",OC.FullRowName AS HO_OrganizationChart_ID_N" + vbNewLine
                ' GN_Person_GN_Fix_PersonType_ID_C is the code from the link row PFPT. The _N name
                ' is taken from the person that the link row points to, through the separate alias
                ' PPFPT.
                str_Select += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbNewLine
                str_Select += ",PPFPT.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbNewLine
                str_Select += ",WT.RowName AS WH_Warehouse_ID_To_N" + vbNewLine


                str_Select += ",GCT.FullRowCode AS CM_GoodCategory_ID_C" + vbNewLine
                str_Select += ",GCT.FullRowName AS CM_GoodCategory_ID_N" + vbNewLine

                ' Correlated count of issue lines whose WH_OutputDocD_ID references this line.
                str_Select += ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" + vbNewLine

                str_Select += "FROM WH_OutputDocD A " + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID = MU1.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Main = MU2.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine

                str_Select += "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" + vbNewLine

                str_Select += "LEFT JOIN WH_OutputDocH ODH ON A.WH_OutputDocH_ID = ODH.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_OutputDocHType FODHT ON ODH.WH_Fix_OutputDocHType_ID = FODHT.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON ODH.WH_Warehouse_ID = W.RowID" + vbNewLine
                ' GN_Person is joined three times, as PSC, P and PPFPT, for the stock clerk, the
                ' document's own person and the person behind the person-type link. Each needs its
                ' own alias.
                str_Select += "LEFT JOIN WH_StockClerk SC ON ODH.WH_StockClerk_ID = SC.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person PSC ON SC.GN_Person_ID = PSC.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_OutputDocHDestination FODHD ON ODH.WH_Fix_OutputDocHDestination_ID = FODHD.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person P ON ODH.GN_Person_ID = P.RowID" + vbNewLine
                str_Select += "LEFT JOIN HO_OrganizationChart OC ON ODH.HO_OrganizationChart_ID = OC.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON ODH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person PPFPT ON PFPT.GN_Person_ID = PPFPT.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse WT ON ODH.WH_Warehouse_ID_To = WT.RowID" + vbNewLine

                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Restricts the list to issue lines with no WH_OutputDocD_ID, matching the
                ' top-level-only rule of the receipt list.
                str_Select += "AND (A.WH_OutputDocD_ID IS NULL)" + vbNewLine
                Select Case SearchDocs_
                    Case Enums.SearchDocs.Date
                        str_Select += "AND (ODH.FDate BETWEEN @FDate_1 AND @FDate_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNo
                        str_Select += "AND (ODH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNoAndDate

                End Select
                If CM_Good_ID_ <> -1 Then
                    str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (ODH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If WH_Fix_OutputDocHType_ID_ <> -1 Then
                    str_Select += "AND (ODH.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" + vbNewLine
                End If
                If WH_Fix_OutputDocHDestination_ID_ <> -1 Then
                    str_Select += "AND (ODH.WH_Fix_OutputDocHDestination_ID = @WH_Fix_OutputDocHDestination_ID)" + vbNewLine
                End If
                ' The person-type link id is a Long and filters the header column directly.
                ' Organization-chart filtering is separate and handled by FullRowCode below.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    str_Select += "AND (ODH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbNewLine
                End If
                If GN_Person_ID_ <> -1 Then
                    str_Select += "AND (ODH.GN_Person_ID = @GN_Person_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_To_ <> -1 Then
                    str_Select += "AND (ODH.WH_Warehouse_ID_To = @WH_Warehouse_ID_To)" + vbNewLine
                End If
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim _Method As New CommodityManagement.CM_GoodCategory
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    str_Select += "AND (GCT.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If
                ' The organization-chart id resolves through HO_OrganizationChart.Select_By_RowID.
                ' Its Dim names match the category block's, which is allowed because each If block
                ' has its own scope.
                If HO_OrganizationChart_ID_ <> -1 Then
                    Dim _Method As New HumanAndOrganization.HO_OrganizationChart
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(HO_OrganizationChart_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    ' Same subtree rule as the category filter, applied to OC.FullRowCode. For
                    ' code "3-1", units "3-1" and "3-1-4" match, while "3-10" does not, because
                    ' "3-10-" does not begin with "3-1-".
                    str_Select += "AND (OC.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If

                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    ' Parameters for every optional filter are always sent; only those whose
                    ' condition text was appended are referenced.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@WH_Warehouse_ID_To", WH_Warehouse_ID_To_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)

                    .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", WH_Fix_OutputDocHType_ID_)
                    .Parameters.AddWithValue("@WH_Fix_OutputDocHDestination_ID", WH_Fix_OutputDocHDestination_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "WH_OutputDocD"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "WH_OutputDocD"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists warehouse request lines with request header, warehouse, organization-chart,
        ''' person-type and category details. It adds how much of each line has been issued so far.
        ''' There is no plain person argument; persons are filtered only through
        ''' GN_Person_GN_Fix_PersonType_ID_.
        ''' </summary>
        Public Function WH_RequestFromWarehouseD(ByVal WH_Warehouse_ID_ As Long _
                                     , ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                                     , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                                     , ByVal SearchDocs_ As Enums.SearchDocs _
                                     , ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long _
                                     , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                     , ByVal HO_OrganizationChart_ID_ As Long _
                                     , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                     , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                str_Select += "SELECT A.RowID" + vbNewLine
                str_Select += ",A.Quantity" + vbNewLine
                str_Select += ",A.Quantity_Claculated" + vbNewLine
                str_Select += ",A.NotAcceptedReason" + vbNewLine
                str_Select += ",A.RowDesc" + vbNewLine
                ' NotAccepted can be NULL, and ISNULL maps that to 0, so NotAccepted_Bit is always
                ' 0 or 1 for consumers.
                str_Select += ",ISNULL(A.NotAccepted,0) AS NotAccepted_Bit" + vbNewLine
                str_Select += ",RFWH.FDate" + vbNewLine
                str_Select += ",RFWH.DocNo" + vbNewLine
                str_Select += ",RFWH.RowDesc AS RFWH_RowDesc" + vbNewLine
                str_Select += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select += ",OC.FullRowCode AS HO_OrganizationChart_ID_C" + vbNewLine
                str_Select += ",OC.FullRowName AS HO_OrganizationChart_ID_N" + vbNewLine
                str_Select += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" + vbNewLine
                str_Select += ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",MU1.RowName AS CM_MeasureUnit_ID_N" + vbNewLine
                str_Select += ",MU2.RowName AS CM_MeasureUnit_ID_Main_N  " + vbNewLine
                str_Select += ",GTNH.TechnicalNo" + vbNewLine

                str_Select += ",GCT.FullRowCode AS CM_GoodCategory_ID_C" + vbNewLine
                str_Select += ",GCT.FullRowName AS CM_GoodCategory_ID_N" + vbNewLine

                ' Number of request lines that reference this line through
                ' WH_RequestFromWarehouseD_ID.
                str_Select += ",(SELECT COUNT(*) FROM WH_RequestFromWarehouseD DD WHERE (DD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Count_DocD" + vbNewLine

                ' Total quantity over all issue lines linked to this request line. A request line
                ' issued in two parts of 4 and 6 shows 10; one with no linked issue lines shows 0
                ' because of ISNULL. The sum uses Quantity as entered on the issue lines, not
                ' Quantity_Claculated.
                str_Select += ",(SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Sum_Delivered" + vbNewLine
                str_Select += "FROM WH_RequestFromWarehouseD A " + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU1 ON A.CM_MeasureUnit_ID = MU1.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU2 ON A.CM_MeasureUnit_ID_Main = MU2.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine

                str_Select += "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" + vbNewLine

                ' Request header joins are LEFT JOINs, so the header, warehouse and
                ' organization-chart columns are NULL when the corresponding row is missing.
                str_Select += "LEFT JOIN WH_RequestFromWarehouseH RFWH ON A.WH_RequestFromWarehouseH_ID = RFWH.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON RFWH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select += "LEFT JOIN HO_OrganizationChart OC ON RFWH.HO_OrganizationChart_ID = OC.RowID" + vbNewLine
                str_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RFWH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" + vbNewLine
                ' The person's name reaches the request through the person-type link row (PFPT),
                ' not through a direct person column on the header.
                str_Select += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" + vbNewLine

                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Only lines without a parent request line are listed; referencing lines are
                ' reflected only in Count_DocD.
                str_Select += "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" + vbNewLine
                Select Case SearchDocs_
                    Case Enums.SearchDocs.Date
                        str_Select += "AND (RFWH.FDate BETWEEN @FDate_1 AND @FDate_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNo
                        str_Select += "AND (RFWH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" + vbNewLine
                    Case Enums.SearchDocs.DocNoAndDate

                End Select
                If CM_Good_ID_ <> -1 Then
                    str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                End If
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (RFWH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                ' Filters on the header's person-type link id when it is not -1.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    str_Select += "AND (RFWH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" + vbNewLine
                End If
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim _Method As New CommodityManagement.CM_GoodCategory
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    str_Select += "AND (GCT.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If
                ' Organization-chart subtree filter on OC.FullRowCode, resolved through
                ' HO_OrganizationChart.Select_By_RowID, with the same hyphen-bounded prefix as the
                ' other tree filters.
                If HO_OrganizationChart_ID_ <> -1 Then
                    Dim _Method As New HumanAndOrganization.HO_OrganizationChart
                    Dim dt_Category As DataTable = _Method.Select_By_RowID(HO_OrganizationChart_ID_)
                    Dim FullRowCode_Category As String = ""
                    If dt_Category.Rows.Count > 0 Then
                        FullRowCode_Category = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_Category.Rows(0)("FullRowCode"), "")
                    End If
                    str_Select += "AND (OC.FullRowCode + '-' LIKE N'" + FullRowCode_Category.Trim.Replace("'", "''") + "-%')" + vbNewLine
                End If

                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)

                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "WH_RequestFromWarehouseD"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "WH_RequestFromWarehouseD"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the quantity balance of one good in one warehouse for the current company: the
        ''' total Quantity_Claculated received minus the total issued. There is no -1 convention
        ''' here; both ids are always applied as given. Receipts of 10 and 5 with an issue of 4 give
        ''' 15 - 4 = 11.
        ''' </summary>
        Public Function Get_Stock_Claculated(ByVal CM_Good_ID_ As Long, ByVal WH_Warehouse_ID_ As Long) As Decimal
            ' Starts at 0. If any step fails, the catch blocks do not rethrow, so the caller
            ' receives this 0.
            Dim _Result As Decimal = 0

            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd_ExecuteScalar As New SqlCommand

            Try
                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                ' The outer query subtracts the two sums that V2 has collapsed into a single row,
                ' so ExecuteScalar sees exactly one value.
                str_Exec += "SELECT V2.SUM_Input - V2.SUM_Output " + vbNewLine
                str_Exec += "FROM " + vbNewLine
                str_Exec += "(" + vbNewLine

                ' V holds exactly two rows, one with the input total and one with the output
                ' total. Summing both columns merges them into one row: for 15 in and 4 out, V is
                ' (15,0) and (0,4), and V2 is (15,4).
                str_Exec += "SELECT SUM(V.SUM_Input) AS SUM_Input , SUM(V.SUM_Output) AS SUM_Output" + vbNewLine
                str_Exec += "FROM " + vbNewLine
                str_Exec += "(" + vbNewLine

                ' An aggregate without GROUP BY returns one row even when nothing matches, and
                ' ISNULL makes that row 0 rather than NULL. Each branch therefore always
                ' contributes a number.
                str_Exec += "SELECT ISNULL(SUM(A.Quantity_Claculated),0) AS SUM_Input" + vbNewLine
                str_Exec += ",0 AS SUM_Output" + vbNewLine
                str_Exec += "FROM WH_InputDocD A" + vbNewLine
                ' The INNER JOIN drops lines whose header is missing, since the warehouse is known
                ' only from the header. No WH_InputDocD_ID condition is applied, so lines that
                ' reference another line are counted too.
                str_Exec += "INNER JOIN WH_InputDocH WIDH ON A.WH_InputDocH_ID = WIDH.RowID" + vbNewLine

                str_Exec += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Exec += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                str_Exec += "AND (WIDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine

                ' UNION ALL keeps both single-row results even when they are equal. A plain UNION
                ' would merge (0,0) with (0,0), though the final difference would still be 0.
                str_Exec += "UNION ALL" + vbNewLine

                str_Exec += "SELECT 0 AS SUM_Input" + vbNewLine
                str_Exec += ",ISNULL(SUM(A.Quantity_Claculated),0) AS SUM_Output" + vbNewLine
                str_Exec += "FROM WH_OutputDocD A" + vbNewLine
                str_Exec += "INNER JOIN WH_OutputDocH WODH ON A.WH_OutputDocH_ID = WODH.RowID" + vbNewLine

                str_Exec += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Exec += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                ' The issue side takes its warehouse from the issue header, so stock moved out of
                ' this warehouse is subtracted here whatever its destination.
                str_Exec += "AND (WODH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine

                str_Exec += ")V" + vbNewLine
                str_Exec += ")V2" + vbNewLine
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_ExecuteScalar
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)

                    ' ExecuteScalar returns the single difference. GetNumericValue is given 0 as
                    ' its default argument and produces the Decimal result.
                    _Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0D)
                End With
            Catch ex As SqlException
                ' Unlike the table-returning methods, these catch blocks only record the error in
                ' PublicVariables.Err_ and do not rethrow. A failed query is indistinguishable
                ' from a zero balance unless the caller inspects Err_.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "Get_Stock_Claculated"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "Get_Stock_Claculated"
                End With
            Finally
                ' The command reference is cleared rather than disposed; the connection is closed
                ' if it was opened.
                cmd_ExecuteScalar = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return _Result
        End Function

        ''' <summary>
        ''' Returns every distinct (good, warehouse) pair that appears on any receipt or issue line
        ''' of the current company. Where_ is appended to the outer query and can test only the
        ''' CM_Good_ID and WH_Warehouse_ID columns.
        ''' </summary>
        Public Function CM_Good_IDs(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Select As String = ""
                ' The warehouse comes from the receipt header through an INNER JOIN, so lines
                ' without a header contribute no pair.
                str_Select += "SELECT A.CM_Good_ID, WIDH.WH_Warehouse_ID" + vbNewLine
                str_Select += "FROM WH_InputDocD A" + vbNewLine
                str_Select += "INNER JOIN WH_InputDocH WIDH ON A.WH_InputDocH_ID = WIDH.RowID" + vbNewLine
                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' GROUP BY leaves one row per pair within the receipt branch.
                str_Select += "GROUP BY A.CM_Good_ID, WIDH.WH_Warehouse_ID" + vbNewLine
                ' Plain UNION removes pairs that occur in both branches. A good both received into
                ' and issued from warehouse 3 is listed once.
                str_Select += "UNION " + vbNewLine
                str_Select += "SELECT A.CM_Good_ID, WODH.WH_Warehouse_ID" + vbNewLine
                str_Select += "FROM WH_OutputDocD A" + vbNewLine
                str_Select += "INNER JOIN WH_OutputDocH WODH ON A.WH_OutputDocH_ID = WODH.RowID" + vbNewLine
                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Select += "GROUP BY A.CM_Good_ID, WODH.WH_Warehouse_ID" + vbNewLine
                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                ' There is no ORDER BY, so pair order is unspecified.
                str_Exec += Where_ + vbNewLine
                str_Exec += "" + vbNewLine
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "CM_Good_IDs"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "CM_Good_IDs"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the (good, warehouse) pairs stored in WH_Stock for the current company, as
        ''' stored and without any de-duplication or ordering. Where_ filters on those two columns.
        ''' </summary>
        Public Function CM_Good_IDs_From_WH_Stock(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Select As String = ""
                ' Only the two key columns are read; stock quantities are not returned.
                str_Select += "SELECT A.CM_Good_ID, A.WH_Warehouse_ID" + vbNewLine
                str_Select += "FROM WH_Stock A" + vbNewLine
                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine

                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                ' Where_ is the only filter besides the company, with the same AND-prefixed
                ' convention as the other reports.
                str_Exec += Where_ + vbNewLine

                str_Exec += "" + vbNewLine
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "CM_Good_IDs_From_WH_Stock"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "CM_Good_IDs_From_WH_Stock"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function
#Region "Table FIFO ==================================================================================="
        ''' <summary>
        ''' Returns the receipt lines of one good, oldest first, each with calculated quantity and
        ''' prices and two extra columns set to zeroed defaults. Warehouse, technical number and the
        ''' two date bounds are optional. The good id is always applied, so -1 matches no real good
        ''' rather than all goods.
        ''' </summary>
        Public Function FIFO_Table(ByVal WH_Warehouse_ID_ As Long _
                                   , ByVal CM_Good_ID_ As Long _
                                   , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                   , ByVal IsFilterFDate_1_ As Boolean, ByVal FDate_1_ As String _
                                   , ByVal IsFilterFDate_2_ As Boolean, ByVal FDate_2_ As String _
                                   , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                ' RowID here is the receipt line's own id and serves as the tie-breaker in the
                ' default ordering.
                str_Select += "SELECT A.RowID" + vbNewLine
                str_Select += ",IDH.FDate" + vbNewLine
                str_Select += ",IDH.DocNo" + vbNewLine
                str_Select += ",FIDHT.Caption AS WH_Fix_DocHType_ID_N" + vbNewLine
                str_Select += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                ' The raw warehouse id is returned alongside its name, so rows from different
                ' warehouses can be told apart when no warehouse filter is given.
                str_Select += ",IDH.WH_Warehouse_ID" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",GTNH.TechnicalNo" + vbNewLine
                str_Select += ",GTNH.RowDesc AS CM_GoodTechnicalNoH_ID_RowDesc" + vbNewLine
                str_Select += ",A.Quantity_Claculated" + vbNewLine
                str_Select += ",MU.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine
                str_Select += ",A.UnitPrice_Claculated" + vbNewLine
                str_Select += ",A.TotalPrice_Claculated" + vbNewLine


                ' A float column fixed at 0 for every row. The SQL only creates it and never fills
                ' it, so the returned DataTable has a numeric Quantity_OutPut column from the
                ' start.
                str_Select += ",CAST(0 AS float) AS Quantity_OutPut" + vbNewLine
                ' A bit column fixed at False for every row, created in the result without any
                ' table source.
                str_Select += ",CAST('False' AS bit) AS IsUsed" + vbNewLine

                str_Select += "FROM WH_InputDocD A" + vbNewLine
                str_Select += "LEFT JOIN WH_InputDocH IDH ON A.WH_InputDocH_ID = IDH.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_InputDocHType FIDHT ON IDH.WH_Fix_InputDocHType_ID = FIDHT.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON IDH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" + vbNewLine

                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Only receipt lines without a WH_InputDocD_ID are listed, so lines that point at
                ' another line never form separate entries.
                str_Select += "AND (A.WH_InputDocD_ID IS NULL)" + vbNewLine
                ' Always appended, unlike the optional filters below.
                str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (IDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                ' Each date bound is switched by its own Boolean and is inclusive. With only the
                ' first flag set, every receipt on or after FDate_1_ is returned.
                If IsFilterFDate_1_ = True Then
                    str_Select += "AND (IDH.FDate >= @FDate_1)" + vbNewLine
                End If
                If IsFilterFDate_2_ = True Then
                    str_Select += "AND (IDH.FDate <= @FDate_2)" + vbNewLine
                End If
                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                Else
                    ' The default order is oldest date first, then ascending line id. Receipts on
                    ' the same date keep a fixed order, which lets the earliest lines be consumed
                    ' first.
                    str_Exec += "ORDER BY FDate ASC, RowID ASC" + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "FIFO_Table"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "FIFO_Table"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Returns the total calculated quantity issued for one good, optionally limited by
        ''' warehouse, technical number and an inclusive date range. The filters have the same
        ''' meaning as in FIFO_Table, but they apply to issue headers instead of receipt headers.
        ''' </summary>
        Public Function Get_SUM_WH_OutputDocD_Quantity_Claculated(ByVal WH_Warehouse_ID_ As Long _
                                                                  , ByVal CM_Good_ID_ As Long _
                                                                  , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                                                                  , ByVal IsFilterFDate_1_ As Boolean, ByVal FDate_1_ As String _
                                                                  , ByVal IsFilterFDate_2_ As Boolean, ByVal FDate_2_ As String) As Decimal
            Dim _Result As Decimal = 0

            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd_ExecuteScalar As New SqlCommand

            Try
                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                ' SUM over no rows gives NULL. Nothing in the SQL replaces it, so turning it into
                ' a number is left to GetNumericValue.
                str_Exec += "SELECT SUM(A.Quantity_Claculated) " + vbNewLine

                str_Exec += "FROM WH_OutputDocD A" + vbNewLine
                ' The LEFT JOIN matters only while no header filter is active. Once the warehouse
                ' or a date bound is applied, a line without a header fails that condition and
                ' drops out.
                str_Exec += "LEFT JOIN WH_OutputDocH ODH ON A.WH_OutputDocH_ID = ODH.RowID" + vbNewLine

                str_Exec += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Only issue lines without a WH_OutputDocD_ID are summed, matching the top-level
                ' rule that FIFO_Table and LIFO_Table apply to receipts.
                str_Exec += "AND (A.WH_OutputDocD_ID IS NULL)" + vbNewLine
                str_Exec += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Exec += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Exec += "AND (ODH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                ' Both bounds are inclusive. Issues dated exactly FDate_1_ or FDate_2_ are part of
                ' the sum.
                If IsFilterFDate_1_ = True Then
                    str_Exec += "AND (ODH.FDate >= @FDate_1)" + vbNewLine
                End If
                If IsFilterFDate_2_ = True Then
                    str_Exec += "AND (ODH.FDate <= @FDate_2)" + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_ExecuteScalar
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    ' GetNumericValue is given 0 as its default argument and produces the Decimal
                    ' returned.
                    _Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0D)
                End With
            Catch ex As SqlException
                ' As in Get_Stock_Claculated, failures are recorded in Err_ and swallowed, and the
                ' method returns 0.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "Get_SUM_WH_OutputDocD_Quantity_Claculated"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "Get_SUM_WH_OutputDocD_Quantity_Claculated"
                End With
            Finally
                cmd_ExecuteScalar = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return _Result
        End Function


#End Region

#Region "Table LIFO ==================================================================================="
        ''' <summary>
        ''' Returns the same receipt rows and columns as FIFO_Table, with the same mandatory good
        ''' filter and zeroed Quantity_OutPut and IsUsed columns. Only the default ordering differs:
        ''' when SortFileds_ is blank, the newest receipt comes first.
        ''' </summary>
        Public Function LIFO_Table(ByVal WH_Warehouse_ID_ As Long _
                           , ByVal CM_Good_ID_ As Long _
                           , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                           , ByVal IsFilterFDate_1_ As Boolean, ByVal FDate_1_ As String _
                           , ByVal IsFilterFDate_2_ As Boolean, ByVal FDate_2_ As String _
                           , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select As String = ""
                str_Select += "SELECT A.RowID" + vbNewLine
                str_Select += ",IDH.FDate" + vbNewLine
                str_Select += ",IDH.DocNo" + vbNewLine
                str_Select += ",FIDHT.Caption AS WH_Fix_DocHType_ID_N" + vbNewLine
                str_Select += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select += ",IDH.WH_Warehouse_ID" + vbNewLine
                str_Select += ",GC.Barcode" + vbNewLine
                str_Select += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select += ",GTNH.TechnicalNo" + vbNewLine
                str_Select += ",GTNH.RowDesc AS CM_GoodTechnicalNoH_ID_RowDesc" + vbNewLine
                str_Select += ",A.Quantity_Claculated" + vbNewLine
                str_Select += ",MU.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine
                str_Select += ",A.UnitPrice_Claculated" + vbNewLine
                str_Select += ",A.TotalPrice_Claculated" + vbNewLine


                str_Select += ",CAST(0 AS float) AS Quantity_OutPut" + vbNewLine
                str_Select += ",CAST('False' AS bit) AS IsUsed" + vbNewLine

                str_Select += "FROM WH_InputDocD A" + vbNewLine
                str_Select += "LEFT JOIN WH_InputDocH IDH ON A.WH_InputDocH_ID = IDH.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Fix_InputDocHType FIDHT ON IDH.WH_Fix_InputDocHType_ID = FIDHT.RowID" + vbNewLine
                str_Select += "LEFT JOIN WH_Warehouse W ON IDH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" + vbNewLine


                str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Same top-level-only rule as FIFO_Table: lines that reference another receipt
                ' line are left out.
                str_Select += "AND (A.WH_InputDocD_ID IS NULL)" + vbNewLine
                str_Select += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select += "AND (IDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                ' Date bounds work as in FIFO_Table: each is controlled by its own flag and is
                ' inclusive.
                If IsFilterFDate_1_ = True Then
                    str_Select += "AND (IDH.FDate >= @FDate_1)" + vbNewLine
                End If
                If IsFilterFDate_2_ = True Then
                    str_Select += "AND (IDH.FDate <= @FDate_2)" + vbNewLine
                End If

                str_Select += "" + vbNewLine

                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                str_Exec += "(" + str_Select + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                Else
                    ' Newest date first, and within a date the highest line id first. This is the
                    ' exact reverse of FIFO_Table's default order.
                    str_Exec += "ORDER BY FDate DESC, RowID DESC" + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "LIFO_Table"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "LIFO_Table"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)
        End Function


#End Region
#Region "Table AVCO ==================================================================================="
        ''' <summary>
        ''' Returns one good's receipts and issues in a single dated list. Receipts fill the input
        ''' quantity and price columns, issues fill only the output quantity, and every price on the
        ''' output side and every balance column is 0. Filters match FIFO_Table and apply to each
        ''' branch's own header.
        ''' </summary>
        Public Function AVCO_Table(ByVal WH_Warehouse_ID_ As Long _
                           , ByVal CM_Good_ID_ As Long _
                           , ByVal CM_GoodTechnicalNoH_ID_ As Long _
                           , ByVal IsFilterFDate_1_ As Boolean, ByVal FDate_1_ As String _
                           , ByVal IsFilterFDate_2_ As Boolean, ByVal FDate_2_ As String _
                           , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim ds As New DataSet
            Dim cmd_Select As New SqlCommand
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)

            Try
                Dim str_Declare As String = ""
                str_Declare += "DECLARE @CM_CodingSystems_ID AS INT" + vbNewLine
                str_Declare += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbNewLine
                str_Declare += "FROM CM_CodingSystems CS" + vbNewLine
                str_Declare += "WHERE (CS.IsDefault = 1)" + vbNewLine
                str_Declare += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                str_Declare += "" + vbNewLine

                Dim str_Select_S1 As String = ""
                str_Select_S1 += "SELECT A.RowID" + vbNewLine
                ' SortType 1 marks receipts. With the default ORDER BY, a receipt is listed before
                ' any issue on the same date.
                str_Select_S1 += ",1 AS SortType" + vbNewLine
                ' A fixed Unicode label distinguishes receipt rows; the issue branch supplies a
                ' different literal in this position.
                str_Select_S1 += ",N'رسید' AS DocType" + vbNewLine
                str_Select_S1 += ",IDH.FDate" + vbNewLine
                str_Select_S1 += ",IDH.DocNo" + vbNewLine
                str_Select_S1 += ",FIDHT.Caption AS WH_Fix_DocHType_ID_N" + vbNewLine
                str_Select_S1 += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                ' Each branch returns its own header's warehouse id, so with no warehouse filter
                ' the rows of different warehouses are interleaved by date.
                str_Select_S1 += ",IDH.WH_Warehouse_ID" + vbNewLine
                str_Select_S1 += ",GC.Barcode" + vbNewLine
                str_Select_S1 += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select_S1 += ",GTNH.TechnicalNo" + vbNewLine
                str_Select_S1 += ",GTNH.RowDesc AS CM_GoodTechnicalNoH_ID_RowDesc" + vbNewLine

                str_Select_S1 += ",MU.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine

                ' The receipt's calculated quantity, unit price and total go into the _Input
                ' columns.
                str_Select_S1 += ",A.Quantity_Claculated AS Quantity_Claculated_Input" + vbNewLine
                str_Select_S1 += ",A.UnitPrice_Claculated AS UnitPrice_Claculated_Input" + vbNewLine
                str_Select_S1 += ",A.TotalPrice_Claculated AS TotalPrice_Claculated_Input" + vbNewLine

                ' Output columns are 0 on receipt rows, so each row has values on only one side.
                str_Select_S1 += ",CAST(0 AS float) AS Quantity_Claculated_Output" + vbNewLine
                str_Select_S1 += ",CAST(0 AS float) AS UnitPrice_Claculated_Output" + vbNewLine
                str_Select_S1 += ",CAST(0 AS float) AS TotalPrice_Claculated_Output" + vbNewLine

                ' The balance columns are created as float 0 on every row of both branches. The
                ' SQL declares them but never computes them.
                str_Select_S1 += ",CAST(0 AS float) AS Quantity_Claculated_Balance" + vbNewLine
                str_Select_S1 += ",CAST(0 AS float) AS UnitPrice_Claculated_Balance" + vbNewLine
                str_Select_S1 += ",CAST(0 AS float) AS TotalPrice_Claculated_Balance" + vbNewLine


                str_Select_S1 += "FROM WH_InputDocD A" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_InputDocH IDH ON A.WH_InputDocH_ID = IDH.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_Fix_InputDocHType FIDHT ON IDH.WH_Fix_InputDocHType_ID = FIDHT.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN WH_Warehouse W ON IDH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine
                str_Select_S1 += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" + vbNewLine

                str_Select_S1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Receipts are restricted to lines without a WH_InputDocD_ID, as in FIFO_Table.
                str_Select_S1 += "AND (A.WH_InputDocD_ID IS NULL)" + vbNewLine
                str_Select_S1 += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select_S1 += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select_S1 += "AND (IDH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If IsFilterFDate_1_ = True Then
                    str_Select_S1 += "AND (IDH.FDate >= @FDate_1)" + vbNewLine
                End If
                If IsFilterFDate_2_ = True Then
                    str_Select_S1 += "AND (IDH.FDate <= @FDate_2)" + vbNewLine
                End If


                Dim str_Select_S2 As String = ""
                str_Select_S2 += "UNION ALL" + vbNewLine

                Dim str_Select_S3 As String = ""
                str_Select_S3 += "SELECT A.RowID" + vbNewLine
                ' Positional columns: SortType 2 and then the label literal. Their names come from
                ' the receipt branch because of the UNION ALL.
                str_Select_S3 += ",2" + vbNewLine
                str_Select_S3 += ",N'حواله' " + vbNewLine
                str_Select_S3 += ",ODH.FDate" + vbNewLine
                str_Select_S3 += ",ODH.DocNo" + vbNewLine
                ' Aliases in this branch are ignored, since a UNION uses the first SELECT's names.
                ' The column still lines up by position with WH_Fix_DocHType_ID_N.
                str_Select_S3 += ",FODHT.Caption AS WH_Fix_DocHType_ID_N" + vbNewLine
                str_Select_S3 += ",W.RowName AS WH_Warehouse_ID_N" + vbNewLine
                str_Select_S3 += ",ODH.WH_Warehouse_ID" + vbNewLine
                str_Select_S3 += ",GC.Barcode" + vbNewLine
                str_Select_S3 += ",G.RowName AS CM_Good_ID_N" + vbNewLine
                str_Select_S3 += ",GTNH.TechnicalNo" + vbNewLine
                str_Select_S3 += ",GTNH.RowDesc AS CM_GoodTechnicalNoH_ID_RowDesc" + vbNewLine

                str_Select_S3 += ",MU.RowName AS CM_MeasureUnit_ID_Main_N" + vbNewLine

                ' Input columns are 0 on issue rows, so summing an input column over the result
                ' counts receipts only.
                str_Select_S3 += ",CAST(0 AS float) AS Quantity_Claculated_Input" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS UnitPrice_Claculated_Input" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS TotalPrice_Claculated_Input" + vbNewLine

                ' Only the issued quantity is taken from the line. Its prices are not read from
                ' the table and stay 0 in both output price columns.
                str_Select_S3 += ",A.Quantity_Claculated AS Quantity_Claculated_Output" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS UnitPrice_Claculated_Output" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS TotalPrice_Claculated_Output" + vbNewLine

                str_Select_S3 += ",CAST(0 AS float) AS Quantity_Claculated_Balance" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS UnitPrice_Claculated_Balance" + vbNewLine
                str_Select_S3 += ",CAST(0 AS float) AS TotalPrice_Claculated_Balance" + vbNewLine


                str_Select_S3 += "FROM WH_OutputDocD A" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_OutputDocH ODH ON A.WH_OutputDocH_ID = ODH.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_Fix_OutputDocHType FODHT ON ODH.WH_Fix_OutputDocHType_ID = FODHT.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN WH_Warehouse W ON ODH.WH_Warehouse_ID = W.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbNewLine
                str_Select_S3 += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbNewLine

                str_Select_S3 += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID_Main = MU.RowID" + vbNewLine

                str_Select_S3 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
                ' Issues are restricted to lines without a WH_OutputDocD_ID, so lines that
                ' reference another issue line are left out.
                str_Select_S3 += "AND (A.WH_OutputDocD_ID IS NULL)" + vbNewLine
                str_Select_S3 += "AND (A.CM_Good_ID = @CM_Good_ID)" + vbNewLine
                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    str_Select_S3 += "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" + vbNewLine
                End If
                If WH_Warehouse_ID_ <> -1 Then
                    str_Select_S3 += "AND (ODH.WH_Warehouse_ID = @WH_Warehouse_ID)" + vbNewLine
                End If
                If IsFilterFDate_1_ = True Then
                    str_Select_S3 += "AND (ODH.FDate >= @FDate_1)" + vbNewLine
                End If
                If IsFilterFDate_2_ = True Then
                    str_Select_S3 += "AND (ODH.FDate <= @FDate_2)" + vbNewLine
                End If


                Dim str_Exec As String = ""
                str_Exec += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
                str_Exec += str_Declare + vbNewLine
                str_Exec += "SELECT * FROM " + vbNewLine
                ' Receipts and issues are combined with UNION ALL, so every row of both branches
                ' is kept.
                str_Exec += "(" + str_Select_S1 + str_Select_S2 + str_Select_S3 + ")Q" + vbNewLine
                str_Exec += "WHERE (1=1) " + vbNewLine
                str_Exec += Where_ + vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_Exec += "ORDER BY " + SortFileds_ + vbNewLine
                Else
                    ' The default order is date, then receipts before issues on the same date,
                    ' then line id. For a receipt of 10 and an issue of 4 on one day, the receipt
                    ' row comes first.
                    str_Exec += "ORDER BY FDate ASC, SortType ASC, RowID ASC " + vbNewLine
                End If
                str_Exec += "" + vbNewLine


                cn.Open()
                With cmd_Select
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = str_Exec
                    .CommandTimeout = 2000

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                End With
                da.SelectCommand = cmd_Select
                da.Fill(ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ + "AVCO_Table"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ + "AVCO_Table"

                End With
                Throw
            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' Returned only after a successful Fill; any failure has already been rethrown with
            ' Err_ filled.
            Return ds.Tables(0)
        End Function


#End Region

    End Class
End Namespace
