Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums

Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaValidation.Converting

Imports ERP_DatabaseLayer.CommodityManagement
Imports ERP_DatabaseLayer.HumanAndOrganization

Namespace Purchase
''' <summary>
''' Report queries over the purchase detail tables. Each public function builds one T-SQL batch as
''' text, runs it on a new connection opened from CnString, and returns the first table that
''' SqlDataAdapter.Fill produces. All six share one pattern. An ID argument of -1 turns its filter
''' off. SearchDocs_ chooses a date range, a document-number range or no range on the header. The
''' caller's Where_ text is appended to an outer query, so it can test the result's column aliases.
''' </summary>
Public Class PR_Reports


#Region "Constants"
    ''' <summary>
    ''' Prefix that each catch block joins to the function name to fill Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Purchase.PR_Reports.PR_InvoiceD". Renaming a function or class means
    ''' changing these literals as well.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_Reports."
#End Region


#Region "PR_RequestForPurchaseD"
    ''' <summary>
    ''' Returns request-for-purchase detail rows of the current company, joined to the good,
    ''' barcode, unit, technical number, category, header, warehouse, stock clerk and organization
    ''' chart. Filters on warehouse, good, technical number, category and organization chart are
    ''' each skipped when the argument is -1. Where_ is placed after the outer WHERE (1=1). When it
    ''' is not empty it must start with AND, and it can use any alias of the select list.
    ''' </summary>
    Public Function PR_RequestForPurchaseD _
   (
    ByVal WH_Warehouse_ID_ As Int64 _
    , ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal HO_OrganizationChart_ID_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        ' The four objects are declared outside Try so that Finally can release them and the
        ' Return after End Try can reach DS_.
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            ' The batch first stores the company's default coding system in @CM_CodingSystems_ID.
            ' A SELECT that only assigns variables returns no result set, so the report query
            ' below is still Tables(0). If no CM_CodingSystems row has IsDefault = 1 for the
            ' company, the variable stays NULL, the barcode join matches nothing and Barcode comes
            ' back NULL. If several rows qualify, the variable takes one of them.
            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            Sql_Select &= ",A.QuantityAccepted" & vbNewLine
            Sql_Select &= ",A.UnitPrice" & vbNewLine
            Sql_Select &= ",A.TotalPrice" & vbNewLine
            Sql_Select &= ",A.FDateNeed" & vbNewLine
            ' Maps a NULL flag to 0, so NotAccepted_Bit is never NULL in the returned table.
            Sql_Select &= ",ISNULL(A.NotAccepted,0) AS NotAccepted_Bit" & vbNewLine
            Sql_Select &= ",A.NotAcceptedReason" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",RFPH.FDate" & vbNewLine
            Sql_Select &= ",RFPH.DocNo" & vbNewLine
            ' Header columns that share a name with a detail column are given aliases, because the
            ' column names inside the derived table Q must be unique.
            Sql_Select &= ",RFPH.RowDesc AS RFPH_RowDesc " & vbNewLine
            Sql_Select &= ",W.RowName AS WH_Warehouse_ID_N" & vbNewLine
            Sql_Select &= ",PSC.RowName AS WH_StockClerk_ID_N" & vbNewLine
            Sql_Select &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C  " & vbNewLine
            Sql_Select &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbNewLine
            ' A correlated count of rows in the same table whose PR_RequestForPurchaseD_ID holds
            ' this row's RowID. Together with the IS NULL condition below, the report lists only
            ' rows that point at no other row, each with the number of rows that point at it. For
            ' example, a row referenced by two others shows Count_DocD = 2, and those two rows are
            ' not listed.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_RequestForPurchaseD DD WHERE (DD.PR_RequestForPurchaseD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            ' Every join is LEFT, so a detail row stays even when a looked-up row is absent, and
            ' the columns from that lookup come back NULL. The barcode join is limited to the
            ' default coding system. If a good has two codes in that system, its detail row
            ' appears twice.
            Sql_From &= "FROM PR_RequestForPurchaseD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            ' The category is reached through the good rather than the detail row, so category
            ' columns and the category filter follow the good's current category.
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN PR_RequestForPurchaseH RFPH ON A.PR_RequestForPurchaseH_ID = RFPH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN WH_Warehouse W ON RFPH.WH_Warehouse_ID = W.RowID" & vbNewLine
            ' The stock clerk's display name comes from GN_Person through
            ' WH_StockClerk.GN_Person_ID and is returned as WH_StockClerk_ID_N.
            Sql_From &= "LEFT JOIN WH_StockClerk SC ON RFPH.WH_StockClerk_ID = SC.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person PSC ON SC.GN_Person_ID = PSC.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN HO_OrganizationChart OC ON RFPH.HO_OrganizationChart_ID = OC.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            ' Company scoping is applied to the detail row. The joined header and lookup rows are
            ' not checked against the company.
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Where &= "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbNewLine

            ' FDate adds an inclusive range on the header date, and DocNo adds an inclusive range
            ' on the header number. All, or any other value, adds no range. For example, DocNo_1_
            ' = 100 and DocNo_2_ = 120 keeps both 100 and 120, and a lower bound above the upper
            ' bound matches nothing. Rows without a header drop out under either range, because
            ' NULL BETWEEN is never true.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    ' FDate_1_ and FDate_2_ are bound as strings, so SQL Server compares them
                    ' under its type rules against the column's type.
                    Sql_Where &= "AND (RFPH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (RFPH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            ' -1 is the "no filter" value. Any other value, 0 included, adds an equality test, so
            ' 0 keeps only rows whose CM_Good_ID is 0.
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            If WH_Warehouse_ID_ <> -1 Then
                Sql_Where &= "AND (RFPH.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
            End If
            ' The category filter works on code prefixes. It reads the category's FullRowCode,
            ' trims it, and appends '-' to both sides of the LIKE, so the category and all codes
            ' below it match, but a sibling code with the same leading characters does not. For
            ' example, with code 01-02, the values 01-02- and 01-02-07- match 01-02-%, and 01-020-
            ' does not. Goods without a category give NULL and are excluded. If the ID is not
            ' found, the code is empty and the pattern becomes -%.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                ' This parameter is added to Cm_ before the command text is set. The parameter
                ' collection keeps it, and SQL Server binds parameters by name, so the order of
                ' adding does not matter.
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If
            ' The same prefix rule is applied to the header's organization chart code. It matches
            ' the chosen unit and every unit whose code extends it with '-'. Rows whose header has
            ' no organization chart are excluded.
            If HO_OrganizationChart_ID_ <> -1 Then
                Dim HO_OrganizationChart_DB As New HO_OrganizationChart
                Dim DT_HO_OrganizationChart As DataTable = HO_OrganizationChart_DB.Select_By_RowID(HO_OrganizationChart_ID_)
                Dim OrganizationChartCode As String = ""
                If DT_HO_OrganizationChart.Rows.Count > 0 Then
                    OrganizationChartCode = GetStringValue(DT_HO_OrganizationChart.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@OrganizationChartCode", OrganizationChartCode.Trim)
                Sql_Where &= "AND (OC.FullRowCode + '-' LIKE @OrganizationChartCode + '-%')" & vbNewLine
            End If

            ' Only adds a newline. The inner WHERE is complete at this point.
            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            ' Under READ UNCOMMITTED the following statements of the batch read without waiting
            ' for locks held by other transactions, and they may return changes those transactions
            ' have not committed.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            ' The inner query is wrapped as derived table Q so that Where_ can test output aliases
            ' such as CM_Good_ID_N or Count_DocD. Those aliases are not visible in the inner
            ' WHERE.
            Sql_ &= "SELECT * FROM " & vbNewLine
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            ' WHERE (1=1) gives the caller's text a clause to attach to. An empty Where_ leaves
            ' the query unchanged. Otherwise the text is inserted verbatim and should read like
            ' AND Count_DocD = 0.
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            ' The connection is opened before Fill, so Fill uses it as it is and leaves it open.
            ' Finally closes it.
            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                ' CommandTimeout is in seconds, so the batch may run for up to 2000 seconds before
                ' the client gives up.
                .CommandTimeout = 2000
                ' The same @GN_Company_ID drives both the default coding system lookup and the
                ' detail filter, so both refer to CurrentCompanyInfo_.RowID.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' Every filter parameter is bound whether or not its condition was appended. SQL
                ' Server accepts parameters that the text never references, so a -1 value simply
                ' sits unused. AddWithValue infers bigint from Int64 and nvarchar from String.
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
            End With
            DA_.SelectCommand = Cm_
            ' Fill adds one table per result set. Only the final SELECT returns rows.
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            ' Records the SQL error text, and the VB Err.Number joined to SqlException.ErrorCode
            ' with a slash. Throw then rethrows the same exception with its stack trace. Err_
            ' keeps only the most recent failure, because each catch block overwrites it.
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_RequestForPurchaseD"
            Throw
        Catch ex As Exception
            ' Any other exception, including one from the category or organization chart lookups,
            ' is recorded from the VB Err object before being rethrown.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_RequestForPurchaseD"
            Throw
        Finally
            ' The command and adapter are disposed on every path. The connection is closed only
            ' when it is Open, so a failure inside Cn_.Open skips Close.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Reached only after Fill succeeded, because both catch blocks rethrow. Tables(0) then
        ' exists even if it has no rows.
        Return DS_.Tables(0)
    End Function
#End Region


#Region "PR_PurchaseOrderD"
    ''' <summary>
    ''' Returns purchase order detail rows of the current company, built the same way as
    ''' PR_RequestForPurchaseD. There is no warehouse or organization chart filter. Instead,
    ''' optional vendor and supplier filters test the header, and header Conditions is returned. -1
    ''' again disables a filter, and Where_ must start with AND when it is not empty.
    ''' </summary>
    Public Function PR_PurchaseOrderD _
   (
    ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            ' Same default coding system lookup as above. With no default system for the company,
            ' Barcode is NULL for every row.
            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            Sql_Select &= ",A.FDateNeed" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",POH.FDate" & vbNewLine
            Sql_Select &= ",POH.DocNo" & vbNewLine
            Sql_Select &= ",POH.Conditions" & vbNewLine
            ' Renamed so that it does not clash with A.RowDesc inside derived table Q.
            Sql_Select &= ",POH.RowDesc AS POH_RowDesc" & vbNewLine
            ' Vendor and supplier are each joined through their own alias of
            ' GN_Person_GN_Fix_PersonType and GN_Person, because the same tables are joined twice.
            ' The _C column is the link row's RowCode, and the _N column is the person's RowName.
            Sql_Select &= ",PFPT_V.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            Sql_Select &= ",P_V.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
            Sql_Select &= ",PFPT_S.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            Sql_Select &= ",P_S.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
            ' Counts rows of PR_PurchaseOrderD whose PR_PurchaseOrderD_ID points at this row. Only
            ' rows with that column NULL are listed.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_PurchaseOrderD DD WHERE (DD.PR_PurchaseOrderD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            Sql_From &= "FROM PR_PurchaseOrderD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            ' The header join is LEFT, but the range, vendor and supplier filters test POH
            ' columns. Any of them therefore removes rows that have no header.
            Sql_From &= "LEFT JOIN PR_PurchaseOrderH POH ON A.PR_PurchaseOrderH_ID = POH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_V ON POH.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_V ON PFPT_V.GN_Person_ID = P_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_S ON POH.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_S.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_S ON PFPT_S.GN_Person_ID = P_S.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Where &= "AND (A.PR_PurchaseOrderD_ID IS NULL)" & vbNewLine

            ' Same inclusive date or document-number range as in PR_RequestForPurchaseD, applied
            ' to the purchase order header.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    Sql_Where &= "AND (POH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (POH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            ' The vendor argument is compared with the header's GN_Person_GN_Fix_PersonType row
            ' ID, not with a GN_Person ID. The caller must pass the link row's RowID.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                Sql_Where &= "AND (POH.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            ' The supplier filter follows the same rule on the supplier link row. Both filters can
            ' be active together, and then both must match.
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                Sql_Where &= "AND (POH.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If
            ' The category prefix match is the same as in PR_RequestForPurchaseD. For example,
            ' category 05 keeps 05-01 but not 051.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If

            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            ' Same READ UNCOMMITTED batch and wrapping in Q, so the caller's Where_ can refer to
            ' aliases such as GN_Person_GN_Fix_PersonType_ID_Vendor_N.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .CommandTimeout = 2000
                ' No @WH_Warehouse_ID is bound here, because this query has no warehouse
                ' condition.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                ' Both person parameters are bound even when they are -1, and then their
                ' conditions are absent from the text.
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
            End With
            DA_.SelectCommand = Cm_
            ' The single returned table is the outer SELECT over Q.
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            Err_.ErrDesc = SqlExp.Message
            ' The routine name recorded in Err_ is this function's name.
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_PurchaseOrderD"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_PurchaseOrderD"
            Throw
        Finally
            ' Same cleanup order: command, then adapter, then the connection if it is open.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Only reached when Fill succeeded.
        Return DS_.Tables(0)
    End Function
#End Region


#Region "PR_BeforeInvoiceD"
    ''' <summary>
    ''' Returns pre-invoice detail rows with discount, tax, payable and price amounts, plus vendor
    ''' and supplier from the header. The filters, the -1 rule, the SearchDocs ranges and the Where_
    ''' rule are the same as in PR_PurchaseOrderD.
    ''' </summary>
    Public Function PR_BeforeInvoiceD _
   (
    ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            ' The amount columns are read as stored, and the query computes none of them.
            Sql_Select &= ",A.DiscountPercent" & vbNewLine
            Sql_Select &= ",A.DiscountTot" & vbNewLine
            Sql_Select &= ",A.TaxPercent" & vbNewLine
            Sql_Select &= ",A.TaxTot" & vbNewLine
            Sql_Select &= ",A.UnitPrice" & vbNewLine
            Sql_Select &= ",A.TotalPrice" & vbNewLine
            Sql_Select &= ",A.PayableTot" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",BIH.FDate" & vbNewLine
            Sql_Select &= ",BIH.DocNo" & vbNewLine
            Sql_Select &= ",BIH.Conditions" & vbNewLine
            ' Header description under its own alias, because A.RowDesc is already in the select
            ' list.
            Sql_Select &= ",BIH.RowDesc AS BIH_RowDesc " & vbNewLine
            Sql_Select &= ",PFPT_V.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            Sql_Select &= ",P_V.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
            Sql_Select &= ",PFPT_S.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            Sql_Select &= ",P_S.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
            ' Counts rows of PR_BeforeInvoiceD that point at this row through
            ' PR_BeforeInvoiceD_ID. Those pointing rows are themselves excluded by the IS NULL
            ' condition.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_BeforeInvoiceD DD WHERE (DD.PR_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            Sql_From &= "FROM PR_BeforeInvoiceD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            ' Vendor and supplier come from this header, so both are NULL when the header row is
            ' absent.
            Sql_From &= "LEFT JOIN PR_BeforeInvoiceH BIH ON A.PR_BeforeInvoiceH_ID = BIH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_V ON BIH.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_V ON PFPT_V.GN_Person_ID = P_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_S ON BIH.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_S.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_S ON PFPT_S.GN_Person_ID = P_S.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Keeps only rows whose PR_BeforeInvoiceD_ID is NULL.
            Sql_Where &= "AND (A.PR_BeforeInvoiceD_ID IS NULL)" & vbNewLine

            ' An FDate or DocNo range on BIH. With All, rows are not limited by header values.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    Sql_Where &= "AND (BIH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (BIH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            ' Compares link-row IDs, as in PR_PurchaseOrderD.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                Sql_Where &= "AND (BIH.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                Sql_Where &= "AND (BIH.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If
            ' Category prefix filter as above. An unknown category ID yields an empty code and the
            ' pattern -%.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If

            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            ' The batch has the same shape: isolation level, variable lookup, derived table Q,
            ' then WHERE (1=1) followed by Where_.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .CommandTimeout = 2000
                ' The company parameter feeds both the coding system lookup and the detail filter.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
            End With
            DA_.SelectCommand = Cm_
            ' Fill returns the outer SELECT only, because the variable assignment produces no
            ' result set.
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            Err_.ErrDesc = SqlExp.Message
            ' Error details are recorded under this function's name, then the exception is
            ' rethrown.
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_BeforeInvoiceD"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_BeforeInvoiceD"
            Throw
        Finally
            ' Cleanup runs whether Fill succeeded or threw.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Tables(0) holds the report rows.
        Return DS_.Tables(0)
    End Function
#End Region


#Region "PR_OrderToBuyD"
    ''' <summary>
    ''' Returns order-to-buy detail rows with unit and total price, filtered as in the other
    ''' reports. The header here carries only a vendor, so there is no supplier argument, join or
    ''' column. Where_ must start with AND when it is not empty.
    ''' </summary>
    Public Function PR_OrderToBuyD _
   (
    ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Same default coding system lookup. A missing default leaves Barcode NULL.
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            Sql_Select &= ",A.UnitPrice" & vbNewLine
            Sql_Select &= ",A.TotalPrice" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",OTBH.FDate" & vbNewLine
            Sql_Select &= ",OTBH.DocNo" & vbNewLine
            Sql_Select &= ",OTBH.Conditions" & vbNewLine
            Sql_Select &= ",OTBH.RowDesc AS OTBH_RowDesc" & vbNewLine
            ' The vendor code is the link row's RowCode, and the vendor name is the person's
            ' RowName.
            Sql_Select &= ",PFPT_V.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            Sql_Select &= ",P_V.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
            ' Counts rows of PR_OrderToBuyD whose PR_OrderToBuyD_ID points at this row.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_OrderToBuyD DD WHERE (DD.PR_OrderToBuyD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            Sql_From &= "FROM PR_OrderToBuyD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            ' Header join. Filters on OTBH columns exclude rows that have no header.
            Sql_From &= "LEFT JOIN PR_OrderToBuyH OTBH ON A.PR_OrderToBuyH_ID = OTBH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_V ON OTBH.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_V ON PFPT_V.GN_Person_ID = P_V.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Only rows that point at no other order-to-buy row are listed.
            Sql_Where &= "AND (A.PR_OrderToBuyD_ID IS NULL)" & vbNewLine

            ' Inclusive FDate or DocNo range on OTBH. All adds none.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    Sql_Where &= "AND (OTBH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (OTBH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            ' Matches the header's vendor link-row ID. -1 disables the filter.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                Sql_Where &= "AND (OTBH.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            ' Category code prefix match, the same as in the other reports.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If

            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            ' Same READ UNCOMMITTED batch, so rows from transactions that are not yet committed
            ' can appear in the result.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .CommandTimeout = 2000
                ' The company ID comes from CurrentCompanyInfo_ and is read when the query runs.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                ' Only the vendor person parameter exists for this report.
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
            End With
            DA_.SelectCommand = Cm_
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            Err_.ErrDesc = SqlExp.Message
            ' SqlException details are joined with a slash before rethrowing.
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_OrderToBuyD"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_OrderToBuyD"
            Throw
        Finally
            ' The command and adapter are disposed, and the connection is closed if it is open.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Reached only after a successful Fill.
        Return DS_.Tables(0)
    End Function
#End Region


#Region "PR_InvoiceD"
    ''' <summary>
    ''' Returns purchase invoice detail rows with discount, tax, payable and price amounts, plus
    ''' vendor and supplier from the invoice header. The -1 filters, the SearchDocs ranges, the
    ''' category prefix match and the Where_ rule are the same as in PR_BeforeInvoiceD.
    ''' </summary>
    Public Function PR_InvoiceD _
   (
    ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            ' Default coding system lookup for the current company. NULL when none is marked
            ' default.
            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.DiscountPercent" & vbNewLine
            Sql_Select &= ",A.DiscountTot" & vbNewLine
            Sql_Select &= ",A.TaxPercent" & vbNewLine
            Sql_Select &= ",A.TaxTot" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            Sql_Select &= ",A.UnitPrice" & vbNewLine
            Sql_Select &= ",A.TotalPrice" & vbNewLine
            Sql_Select &= ",A.PayableTot" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",IH.FDate" & vbNewLine
            Sql_Select &= ",IH.DocNo" & vbNewLine
            Sql_Select &= ",IH.Conditions" & vbNewLine
            ' Header description under a separate alias, to keep names unique in Q.
            Sql_Select &= ",IH.RowDesc AS IH_RowDesc" & vbNewLine
            Sql_Select &= ",PFPT_V.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            Sql_Select &= ",P_V.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
            Sql_Select &= ",PFPT_S.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            Sql_Select &= ",P_S.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
            ' Counts rows of PR_InvoiceD whose PR_InvoiceD_ID holds this row's RowID.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_InvoiceD DD WHERE (DD.PR_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            Sql_From &= "FROM PR_InvoiceD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            ' Invoice header join. Date, number, vendor and supplier filters all test IH.
            Sql_From &= "LEFT JOIN PR_InvoiceH IH ON A.PR_InvoiceH_ID = IH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_V ON IH.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_V ON PFPT_V.GN_Person_ID = P_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_S ON IH.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_S.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_S ON PFPT_S.GN_Person_ID = P_S.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Rows that reference another invoice detail row are left out.
            Sql_Where &= "AND (A.PR_InvoiceD_ID IS NULL)" & vbNewLine

            Select Case SearchDocs_
                Case SearchDocs.FDate
                    ' Inclusive date range. Both bounds are string parameters.
                    Sql_Where &= "AND (IH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (IH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            ' Vendor filter on the link-row ID stored in the header.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                Sql_Where &= "AND (IH.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            ' Supplier filter on the header's supplier link-row ID.
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                Sql_Where &= "AND (IH.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If
            ' Category prefix filter. A good whose category code is NULL never matches.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If

            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            ' Same batch assembly. Where_ is inserted verbatim after WHERE (1=1).
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .CommandTimeout = 2000
                ' Parameters are bound for every filter, used or not.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
            End With
            DA_.SelectCommand = Cm_
            ' Fill runs the whole batch, and the rows from Q become Tables(0).
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            ' Records the failure under PR_InvoiceD and rethrows.
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_InvoiceD"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_InvoiceD"
            Throw
        Finally
            ' Releases the command and adapter, and closes an open connection.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Tables(0) exists only when Fill completed.
        Return DS_.Tables(0)
    End Function
#End Region


#Region "PR_InvoiceReturnD"
    ''' <summary>
    ''' Returns purchase invoice return detail rows with the same columns and filters as
    ''' PR_InvoiceD, read from the PR_InvoiceReturnD and PR_InvoiceReturnH tables.
    ''' </summary>
    Public Function PR_InvoiceReturnD _
   (
    ByVal FDate_1_ As String _
    , ByVal FDate_2_ As String _
    , ByVal DocNo_1_ As Int64 _
    , ByVal DocNo_2_ As Int64 _
    , ByVal SearchDocs_ As SearchDocs _
    , ByVal CM_GoodCategory_ID_ As Int64 _
    , ByVal CM_Good_ID_ As Int64 _
    , ByVal CM_GoodTechnicalNoH_ID_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 _
    , ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64 _
    , ByVal Where_ As String _
    ) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand
        Try

            ' Same coding system lookup that feeds the barcode join.
            Dim Sql_Declare As String = ""
            Sql_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
            Sql_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
            Sql_Declare &= "FROM CM_CodingSystems CS" & vbNewLine
            Sql_Declare &= "WHERE (CS.IsDefault = 1)" & vbNewLine
            Sql_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Declare &= "" & vbNewLine


            Dim Sql_Select As String = ""
            Sql_Select &= "SELECT A.RowID" & vbNewLine
            Sql_Select &= ",A.DiscountPercent" & vbNewLine
            Sql_Select &= ",A.DiscountTot" & vbNewLine
            Sql_Select &= ",A.TaxPercent" & vbNewLine
            Sql_Select &= ",A.TaxTot" & vbNewLine
            Sql_Select &= ",A.Quantity" & vbNewLine
            Sql_Select &= ",A.UnitPrice" & vbNewLine
            Sql_Select &= ",A.TotalPrice" & vbNewLine
            Sql_Select &= ",A.PayableTot" & vbNewLine
            Sql_Select &= ",A.RowDesc" & vbNewLine
            Sql_Select &= ",GC.Barcode" & vbNewLine
            Sql_Select &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
            Sql_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
            Sql_Select &= ",GTNH.TechnicalNo" & vbNewLine
            Sql_Select &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbNewLine
            Sql_Select &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbNewLine
            Sql_Select &= ",IRH.FDate" & vbNewLine
            Sql_Select &= ",IRH.DocNo" & vbNewLine
            Sql_Select &= ",IRH.Conditions" & vbNewLine
            ' Return header description under its own alias, so it does not clash with A.RowDesc.
            Sql_Select &= ",IRH.RowDesc AS IRH_RowDesc" & vbNewLine
            Sql_Select &= ",PFPT_V.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            Sql_Select &= ",P_V.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
            Sql_Select &= ",PFPT_S.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            Sql_Select &= ",P_S.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
            ' Counts rows of PR_InvoiceReturnD whose PR_InvoiceReturnD_ID points at this row.
            Sql_Select &= ",(SELECT COUNT(*) FROM PR_InvoiceReturnD DD WHERE (DD.PR_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & vbNewLine

            Dim Sql_From As String = ""
            Sql_From &= "FROM PR_InvoiceReturnD A " & vbNewLine
            Sql_From &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbNewLine
            ' Return header join. Vendor and supplier are read from IRH.
            Sql_From &= "LEFT JOIN PR_InvoiceReturnH IRH ON A.PR_InvoiceReturnH_ID = IRH.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_V ON IRH.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_V ON PFPT_V.GN_Person_ID = P_V.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_S ON IRH.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_S.RowID" & vbNewLine
            Sql_From &= "LEFT JOIN GN_Person P_S ON PFPT_S.GN_Person_ID = P_S.RowID" & vbNewLine

            Dim Sql_Where As String = ""
            Sql_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Keeps only rows whose PR_InvoiceReturnD_ID is NULL.
            Sql_Where &= "AND (A.PR_InvoiceReturnD_ID IS NULL)" & vbNewLine

            ' Inclusive FDate or DocNo range on IRH. With All, header values do not limit the
            ' rows.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    Sql_Where &= "AND (IRH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    Sql_Where &= "AND (IRH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.All
            End Select
            If CM_Good_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbNewLine
            End If
            If CM_GoodTechnicalNoH_ID_ <> -1 Then
                Sql_Where &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbNewLine
            End If
            ' Vendor and supplier filters compare GN_Person_GN_Fix_PersonType row IDs held in the
            ' return header.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                Sql_Where &= "AND (IRH.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                Sql_Where &= "AND (IRH.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If
            ' Category prefix filter. A category ID that is not found leaves the code empty and
            ' the pattern -%.
            If CM_GoodCategory_ID_ <> -1 Then
                Dim CM_GoodCategory_DB As New CM_GoodCategory
                Dim DT_GoodCategory As DataTable = CM_GoodCategory_DB.Select_By_RowID(CM_GoodCategory_ID_)
                Dim GoodCategoryCode As String = ""
                If DT_GoodCategory.Rows.Count > 0 Then
                    GoodCategoryCode = GetStringValue(DT_GoodCategory.Rows(0).Item("FullRowCode"), "")
                End If
                Cm_.Parameters.AddWithValue("@GoodCategoryCode", GoodCategoryCode.Trim)
                Sql_Where &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbNewLine
            End If

            Sql_Where &= "" & vbNewLine


            Dim Sql_ As String

            Sql_ = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= Sql_Declare & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            ' Q allows Where_ to test output aliases such as IRH_RowDesc or Count_DocD.
            Sql_ &= "(" & Sql_Select & Sql_From & Sql_Where & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "" & vbNewLine
            Sql_ &= "" & vbNewLine


            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .CommandTimeout = 2000
                ' Same company parameter for the coding system lookup and the detail filter.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
            End With
            DA_.SelectCommand = Cm_
            ' The final SELECT's rows become Tables(0).
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            ' Records the failure under PR_InvoiceReturnD and rethrows.
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "PR_InvoiceReturnD"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "PR_InvoiceReturnD"
            Throw
        Finally
            ' Cleanup runs on success and on failure.
            Cm_.Dispose()
            DA_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Returned only after a successful Fill.
        Return DS_.Tables(0)
    End Function
#End Region


End Class
End Namespace
