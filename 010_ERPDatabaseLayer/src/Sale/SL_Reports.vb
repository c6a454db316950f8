Imports ERP_Common
Imports ERP_Common.PublicVariables, ERP_Common.Enums
Imports System.Data.SqlClient
Imports ERP_DatabaseLayer.CommodityManagement
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Sale

    ''' <summary>
    ''' Runs read-only report queries over four kinds of sales detail rows and returns each result
    ''' as a DataTable. The four kinds are price list lines, before-invoice lines, invoice lines and
    ''' invoice return lines. Every method follows the same shape. A batch prefix looks up the
    ''' company's default coding system. An inner SELECT joins lookup tables and applies optional
    ''' filters. An outer wrapper applies the caller's extra condition text. The whole batch then
    ''' runs in one round trip on a fresh connection. Failures are recorded in Err_ before being
    ''' rethrown.
    ''' </summary>
    Public Class SL_Reports

#Region "Consts"
        ''' <summary>
        ''' Prefix joined with the method name to fill Err_.ErrRutine, so a recorded routine reads
        ''' like ERP_DatabaseLayer.Sale.SL_Reports.SL_PriceListD.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_Reports."

#End Region

#Region "SL_PriceListD"

        ''' <summary>
        ''' Returns one row per price list detail line with its good, unit, technical number,
        ''' category, header and sale center. Each Long ID argument set to -1 adds no filter for
        ''' that field; any other value adds an equality condition. SearchDocs_ chooses a date
        ''' range, a document-number range or neither. IsVoid_ chooses void headers, non-void
        ''' headers or both. Where_ is appended as written to the outer query, so it must be empty
        ''' or start with AND and use the column names produced by the inner SELECT.
        ''' </summary>
        Public Function SL_PriceListD(ByVal SL_SaleCenter_ID_ As Long, ByVal IsVoid_ As BolThreeState, _
                                      ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, _
                                      ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Long, ByVal Where_ As String) As DataTable

            ' DS_ is declared outside the Try so the Return after the Finally block can read it.
            ' That Return is only reached when Fill succeeded, because every Catch rethrows.
            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter
            Dim CN_ As New SqlConnection(CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                '-----SQL01
                Dim SQL01 As String = ""

                ' Runs first in the batch so @CM_CodingSystems_ID is set before the barcode join
                ' reads it. If the company has no default coding system, the variable stays NULL,
                ' the CM_GoodCodes join matches nothing and Barcode is NULL on every row. If
                ' several rows are marked default, the assignment keeps the value from one of
                ' them.
                SQL01 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL01 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL01 &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL01 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL01 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL01 &= "" & vbCrLf

                '-----SELECT
                Dim STR_SELECT As String = ""

                ' The _N and _C aliases are the names the outer WHERE and the caller's Where_ text
                ' see. Renaming one here breaks any Where_ that refers to it.
                STR_SELECT &= "SELECT A.RowID" & vbCrLf
                STR_SELECT &= ",A.QuantityFrom" & vbCrLf
                STR_SELECT &= ",A.QuantityTo" & vbCrLf
                STR_SELECT &= ",A.UnitPrice" & vbCrLf
                STR_SELECT &= ",A.RowDesc" & vbCrLf
                STR_SELECT &= ",GC.Barcode" & vbCrLf
                STR_SELECT &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                STR_SELECT &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                STR_SELECT &= ",GTNH.TechnicalNo" & vbCrLf
                STR_SELECT &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbCrLf
                STR_SELECT &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbCrLf
                STR_SELECT &= ",PLH.DocNo" & vbCrLf
                STR_SELECT &= ",PLH.FDate" & vbCrLf
                STR_SELECT &= ",PLH.IsVoid" & vbCrLf
                STR_SELECT &= ",PLH.FDateStart" & vbCrLf
                STR_SELECT &= ",PLH.RowDesc AS PLH_RowDesc" & vbCrLf
                STR_SELECT &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
                STR_SELECT &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf

                ' Every join is a LEFT JOIN, so a detail line is kept when its good, unit,
                ' technical number, category or sale center row is missing; those columns are then
                ' NULL. Conditions on PLH columns added to the WHERE below drop lines whose header
                ' row is missing, because a comparison with NULL is never true.
                STR_SELECT &= "FROM SL_PriceListD A " & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                ' The coding-system condition sits in the ON clause rather than the WHERE. A good
                ' with no code in the default system therefore still yields its line, with a NULL
                ' Barcode. A good with two codes in that system yields the line twice.
                STR_SELECT &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                ' The category is reached through the good rather than the detail line, so the
                ' category filter below follows the category currently set on the good.
                STR_SELECT &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_PriceListH PLH ON A.SL_PriceListH_ID = PLH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_SaleCenter SC ON PLH.SL_SaleCenter_ID = SC.RowID " & vbCrLf

                ' Rows are scoped to the session's current company, supplied later as
                ' @GN_Company_ID. SQL01 uses the same parameter for the coding-system lookup.
                STR_SELECT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' BETWEEN includes both ends, so DocNo_1_ = 10 and DocNo_2_ = 12 returns lines
                ' from documents 10, 11 and 12. Any other SearchDocs value adds no range
                ' condition, although all four range parameters are still sent. The date bounds
                ' are passed as strings and SQL Server compares them with PLH.FDate.
                Select Case SearchDocs_
                    Case SearchDocs.DatePeriod
                        STR_SELECT &= "AND (PLH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case SearchDocs.NumberPeriod
                        STR_SELECT &= "AND (PLH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                End Select

                ' -1 is the no-filter marker for every ID argument in this class. The matching
                ' parameter is added further down either way, so only this emitted text decides
                ' whether the value takes effect.
                If CM_Good_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                End If

                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbCrLf
                End If

                If SL_SaleCenter_ID_ <> -1 Then
                    STR_SELECT &= "AND (PLH.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
                End If

                ' The category filter matches code prefixes rather than IDs, so subcategories are
                ' included. The selected category's FullRowCode is read through
                ' CM_GoodCategory.Select_By_RowID. A line matches when its good's category code
                ' plus '-' starts with that code plus '-'. With code 01: category 01 gives '01-'
                ' LIKE '01-%' (match); 01-02 gives '01-02-' LIKE '01-%' (match); 011 gives '011-'
                ' LIKE '01-%' (no match). The '-' appended on both sides is what keeps 011 out.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim CM_GoodCategory_ As New CM_GoodCategory
                    Dim dt_Temp As DataTable = CM_GoodCategory_.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim Where_GoodCategory_ As String = ""

                    If dt_Temp.Rows.Count > 0 Then
                        Where_GoodCategory_ = GetStringValue(dt_Temp.Rows(0)("FullRowCode"), "")
                    End If

                    STR_SELECT &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbCrLf
                    ' This parameter is added inside the branch because it is needed only when the
                    ' category clause is emitted. The parameters shared by every call are added
                    ' after the command text is set.
                    CMD_.Parameters.AddWithValue("@GoodCategoryCode", Where_GoodCategory_.Trim)
                End If

                ' BolThreeState values other than Yes and No add no condition, so void and
                ' non-void headers are both returned.
                If IsVoid_ = BolThreeState.Yes Then
                    STR_SELECT &= "AND (PLH.IsVoid = 1)" & vbCrLf

                ElseIf IsVoid_ = BolThreeState.No Then
                    STR_SELECT &= "AND (PLH.IsVoid = 0)" & vbCrLf
                End If

                If SL_SaleCenter_ID_ <> -1 Then
                    STR_SELECT &= "AND (PLH.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
                End If

                STR_SELECT &= "" & vbCrLf

                '-----SQL02
                Dim SQL02 As String = ""

                ' The isolation level applies to this batch on this connection. The report reads
                ' without waiting on locks held by open transactions, so it can include rows from
                ' transactions that have not committed.
                SQL02 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL02 &= SQL01 & vbCrLf

                ' The inner query is wrapped as derived table Q so Where_ can filter on its
                ' aliased columns, for example CM_Good_ID_N or SL_SaleCenter_ID_C, rather than on
                ' base table columns.
                SQL02 &= "SELECT * FROM " & vbCrLf
                SQL02 &= "(" & STR_SELECT & ")Q" & vbCrLf

                ' (1=1) lets Where_ be empty or begin with AND without any check here. Its text
                ' becomes part of the command exactly as given.
                SQL02 &= "WHERE (1=1) " & vbCrLf
                SQL02 &= Where_ & vbCrLf

                SQL02 &= "" & vbCrLf
                SQL02 &= "" & vbCrLf

                ' The connection is opened before the adapter fills. Because it is already open,
                ' Fill leaves it open, and the Finally block closes it.
                CN_.Open()
                CMD_.Connection = CN_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SQL02
                ' CommandTimeout is in seconds, so a long report runs for roughly 33 minutes
                ' before the client stops waiting.
                CMD_.CommandTimeout = 2000
                With CMD_
                    ' AddWithValue infers the SQL type from the .NET value, so the Long IDs are
                    ' sent as bigint and the date strings as nvarchar. Parameters whose conditions
                    ' were not emitted are sent anyway and have no effect.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                End With

                ' The SET statement and the variable assignment in SQL01 return no result sets.
                ' The first table Fill creates is therefore the report query's, and it exists even
                ' when no rows match.
                DA_.SelectCommand = CMD_
                DA_.Fill(DS_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SL_PriceListD"
                End With
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SL_PriceListD"
                End With
                Throw
            Finally
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then
                    CN_.Close()
                End If
            End Try
            ' Tables(0) is the report result described above; this line runs only after a
            ' successful Fill.
            Return DS_.Tables(0)
        End Function

#End Region

#Region "SL_BeforeInvoiceD"

        ''' <summary>
        ''' Returns before-invoice detail lines that do not point at another before-invoice line.
        ''' Each row carries good, unit, technical number, category, header, customer, marketer,
        ''' sale center and delivery place. The -1 no-filter marker, SearchDocs_ and Where_ work as
        ''' in SL_PriceListD. There is no void filter here.
        ''' </summary>
        Public Function SL_BeforeInvoiceD(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, _
                                           ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Long, _
                                           ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, _
                                           ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter
            Dim CN_ As New SqlConnection(CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                '-----SQL01
                Dim SQL01 As String = ""

                ' Same default coding-system lookup as in SL_PriceListD. It must stay ahead of
                ' STR_SELECT in the batch because the barcode join reads the variable it sets.
                SQL01 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL01 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL01 &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL01 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL01 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL01 &= "" & vbCrLf

                '-----SELECT
                Dim STR_SELECT As String = ""

                STR_SELECT &= " SELECT A.RowID" & vbCrLf
                STR_SELECT &= ",A.DiscountPercent" & vbCrLf
                STR_SELECT &= ",A.DiscountTot" & vbCrLf
                STR_SELECT &= ",A.TaxPercent" & vbCrLf
                STR_SELECT &= ",A.TaxTot" & vbCrLf
                STR_SELECT &= ",A.Quantity" & vbCrLf
                STR_SELECT &= ",A.UnitPrice" & vbCrLf
                STR_SELECT &= ",A.TotalPrice" & vbCrLf
                STR_SELECT &= ",A.PayableTot" & vbCrLf
                STR_SELECT &= ",A.RowDesc" & vbCrLf
                STR_SELECT &= ",GC.Barcode" & vbCrLf
                STR_SELECT &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                STR_SELECT &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                STR_SELECT &= ",GTNH.TechnicalNo" & vbCrLf
                STR_SELECT &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbCrLf
                STR_SELECT &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbCrLf
                STR_SELECT &= ",BIH.DocNo" & vbCrLf
                STR_SELECT &= ",BIH.FDate" & vbCrLf
                ' Conditions, ExpirationDays and ExpirationDate come from the header and repeat on
                ' every line of the same document.
                STR_SELECT &= ",BIH.Conditions" & vbCrLf
                STR_SELECT &= ",BIH.ExpirationDays" & vbCrLf
                STR_SELECT &= ",BIH.ExpirationDate" & vbCrLf
                STR_SELECT &= ",BIH.RowDesc AS BIH_RowDesc" & vbCrLf
                ' The header stores customer and marketer as IDs of GN_Person_GN_Fix_PersonType
                ' link rows. The code comes from the link row and the name from the GN_Person it
                ' references, so each role needs two joins with its own aliases (PFPT_C/P_C and
                ' PFPT_M/P_M).
                STR_SELECT &= ",PFPT_C.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbCrLf
                STR_SELECT &= ",P_C.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" & vbCrLf
                STR_SELECT &= ",PFPT_M.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbCrLf
                STR_SELECT &= ",P_M.RowName AS GN_Person_GN_Fix_PersonType_ID_Marketer_N" & vbCrLf
                STR_SELECT &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
                STR_SELECT &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
                STR_SELECT &= ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbCrLf

                ' Count_DocD counts the before-invoice lines whose SL_BeforeInvoiceD_ID points
                ' back at this line. A line with two lines referring to it shows 2; a line with
                ' none shows 0.
                STR_SELECT &= ",(SELECT COUNT(*) FROM SL_BeforeInvoiceD DD WHERE (DD.SL_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf

                STR_SELECT &= "FROM SL_BeforeInvoiceD A " & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_BeforeInvoiceH BIH ON A.SL_BeforeInvoiceH_ID = BIH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_C ON BIH.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_C ON PFPT_C.GN_Person_ID = P_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_M ON BIH.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_M ON PFPT_M.GN_Person_ID = P_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_SaleCenter SC ON BIH.SL_SaleCenter_ID = SC.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_DeliveryPlace DP ON BIH.SL_DeliveryPlace_ID = DP.RowID" & vbCrLf

                STR_SELECT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Keeps only lines whose own SL_BeforeInvoiceD_ID is NULL. Together with
                ' Count_DocD, each returned line carries the number of lines that refer to it.
                STR_SELECT &= "AND (A.SL_BeforeInvoiceD_ID IS NULL)" & vbCrLf

                ' Range filters test header columns, so every line of a matching document is
                ' returned together.
                Select Case SearchDocs_
                    Case SearchDocs.DatePeriod
                        STR_SELECT &= "AND (BIH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                    Case SearchDocs.NumberPeriod
                        STR_SELECT &= "AND (BIH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                End Select


                If CM_Good_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                End If

                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbCrLf
                End If

                ' Customer and marketer filters compare the header's stored link-row IDs, not
                ' GN_Person IDs, so callers must pass the same kind of ID.
                If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                    STR_SELECT &= "AND (BIH.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                    STR_SELECT &= "AND (BIH.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbCrLf
                End If

                If SL_SaleCenter_ID_ <> -1 Then
                    STR_SELECT &= "AND (BIH.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
                End If

                ' A line whose header has no delivery place is excluded once this filter is set,
                ' since NULL never equals the parameter.
                If SL_DeliveryPlace_ID_ <> -1 Then
                    STR_SELECT &= "AND (BIH.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbCrLf
                End If

                ' Same prefix match on category codes as in SL_PriceListD: code 01 includes 01 and
                ' 01-02 but not 011.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim CM_GoodCategory_ As New CM_GoodCategory
                    Dim dt_Temp As DataTable = CM_GoodCategory_.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim Where_GoodCategory_ As String = ""

                    If dt_Temp.Rows.Count > 0 Then
                        Where_GoodCategory_ = GetStringValue(dt_Temp.Rows(0)("FullRowCode"), "")
                    End If

                    STR_SELECT &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbCrLf
                    CMD_.Parameters.AddWithValue("@GoodCategoryCode", Where_GoodCategory_.Trim)
                End If

                STR_SELECT &= "" & vbCrLf

                '-----SQL02
                Dim SQL02 As String = ""

                ' The isolation level, SQL01, the Q wrapper and the (1=1) anchor match
                ' SL_PriceListD, so Where_ uses the aliases listed in this method's inner SELECT.
                SQL02 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL02 &= SQL01 & vbCrLf

                SQL02 &= "SELECT * FROM " & vbCrLf
                SQL02 &= "(" & STR_SELECT & ")Q" & vbCrLf

                SQL02 &= "WHERE (1=1) " & vbCrLf
                SQL02 &= Where_ & vbCrLf

                SQL02 &= "" & vbCrLf
                SQL02 &= "" & vbCrLf

                CN_.Open()
                CMD_.Connection = CN_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SQL02
                ' Timeout in seconds, as in SL_PriceListD.
                CMD_.CommandTimeout = 2000
                With CMD_
                    ' Company ID comes from the shared session state, so results depend on which
                    ' company is current when the call is made.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                    .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                    .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                End With

                DA_.SelectCommand = CMD_
                ' The first result set of the batch is the report, as explained for SL_PriceListD.
                DA_.Fill(DS_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    ' Same combined error-number format as SL_PriceListD, tagged with this
                    ' method's name.
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SL_BeforeInvoiceD"
                End With
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SL_BeforeInvoiceD"
                End With
                Throw
            Finally
                ' Disposal and closing happen here whether Fill succeeded or threw.
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then
                    CN_.Close()
                End If
            End Try
            ' Reached only on success, because both Catch blocks rethrow.
            Return DS_.Tables(0)
        End Function

#End Region

#Region "SL_InvoiceD"

        ''' <summary>
        ''' Returns invoice detail lines that do not point at another invoice line, with the same
        ''' lookups as SL_BeforeInvoiceD but without expiration columns. Filters, the -1 no-filter
        ''' marker, SearchDocs_ and Where_ behave the same way, applied to the invoice header IH.
        ''' </summary>
        Public Function SL_InvoiceD(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, _
                                           ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Long, _
                                           ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, _
                                           ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter
            Dim CN_ As New SqlConnection(CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                '-----SQL01
                Dim SQL01 As String = ""

                ' Sets @CM_CodingSystems_ID for the barcode join below; it must precede STR_SELECT
                ' in the batch.
                SQL01 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL01 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL01 &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL01 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL01 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL01 &= "" & vbCrLf

                '-----SELECT
                Dim STR_SELECT As String = ""

                STR_SELECT &= "SELECT A.RowID" & vbCrLf
                STR_SELECT &= ",A.DiscountPercent" & vbCrLf
                STR_SELECT &= ",A.DiscountTot" & vbCrLf
                STR_SELECT &= ",A.TaxPercent" & vbCrLf
                STR_SELECT &= ",A.TaxTot" & vbCrLf
                STR_SELECT &= ",A.Quantity" & vbCrLf
                STR_SELECT &= ",A.UnitPrice" & vbCrLf
                STR_SELECT &= ",A.TotalPrice" & vbCrLf
                STR_SELECT &= ",A.PayableTot" & vbCrLf
                STR_SELECT &= ",A.RowDesc" & vbCrLf
                STR_SELECT &= ",GC.Barcode" & vbCrLf
                STR_SELECT &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                STR_SELECT &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                STR_SELECT &= ",GTNH.TechnicalNo" & vbCrLf
                STR_SELECT &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbCrLf
                STR_SELECT &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbCrLf
                STR_SELECT &= ",IH.DocNo" & vbCrLf
                STR_SELECT &= ",IH.FDate" & vbCrLf
                STR_SELECT &= ",IH.Conditions" & vbCrLf
                STR_SELECT &= ",IH.RowDesc AS IH_RowDesc" & vbCrLf
                STR_SELECT &= ",PFPT_C.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbCrLf
                STR_SELECT &= ",P_C.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" & vbCrLf
                STR_SELECT &= ",PFPT_M.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbCrLf
                STR_SELECT &= ",P_M.RowName AS GN_Person_GN_Fix_PersonType_ID_Marketer_N" & vbCrLf
                STR_SELECT &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
                STR_SELECT &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
                STR_SELECT &= ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbCrLf

                ' Count_DocD counts the invoice lines whose SL_InvoiceD_ID equals this line's
                ' RowID; for example, 3 means three invoice lines refer to this one.
                STR_SELECT &= ",(SELECT COUNT(*) FROM SL_InvoiceD DD WHERE (DD.SL_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf

                STR_SELECT &= "FROM SL_InvoiceD A " & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbCrLf
                ' Header columns, customer, marketer, sale center and delivery place all hang off
                ' IH. A line whose header is missing gets NULLs and is dropped by any header
                ' filter.
                STR_SELECT &= "LEFT JOIN SL_InvoiceH IH ON A.SL_InvoiceH_ID = IH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_C ON IH.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_C ON PFPT_C.GN_Person_ID = P_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_M ON IH.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_M ON PFPT_M.GN_Person_ID = P_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_SaleCenter SC ON IH.SL_SaleCenter_ID = SC.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_DeliveryPlace DP ON IH.SL_DeliveryPlace_ID = DP.RowID" & vbCrLf

                STR_SELECT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Limits rows to invoice lines whose SL_InvoiceD_ID is NULL, that is, lines that
                ' do not refer to another invoice line.
                STR_SELECT &= "AND (A.SL_InvoiceD_ID IS NULL)" & vbCrLf

                ' Inclusive ranges on the invoice header's FDate or DocNo; other SearchDocs values
                ' leave the range unfiltered.
                Select Case SearchDocs_
                    Case SearchDocs.DatePeriod
                        STR_SELECT &= "AND (IH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                    Case SearchDocs.NumberPeriod
                        STR_SELECT &= "AND (IH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                End Select


                If CM_Good_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                End If

                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                    STR_SELECT &= "AND (IH.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                    STR_SELECT &= "AND (IH.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbCrLf
                End If

                If SL_SaleCenter_ID_ <> -1 Then
                    STR_SELECT &= "AND (IH.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
                End If

                If SL_DeliveryPlace_ID_ <> -1 Then
                    STR_SELECT &= "AND (IH.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbCrLf
                End If

                ' Category prefix match as in SL_PriceListD, so choosing a parent category also
                ' returns lines whose goods sit in its subcategories.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim CM_GoodCategory_ As New CM_GoodCategory
                    Dim dt_Temp As DataTable = CM_GoodCategory_.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim Where_GoodCategory_ As String = ""

                    If dt_Temp.Rows.Count > 0 Then
                        Where_GoodCategory_ = GetStringValue(dt_Temp.Rows(0)("FullRowCode"), "")
                    End If

                    STR_SELECT &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbCrLf
                    CMD_.Parameters.AddWithValue("@GoodCategoryCode", Where_GoodCategory_.Trim)
                End If

                STR_SELECT &= "" & vbCrLf

                '-----SQL02
                Dim SQL02 As String = ""

                ' Same batch layout as the other reports: isolation level, coding-system lookup,
                ' inner query as Q, then the caller's Where_.
                SQL02 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL02 &= SQL01 & vbCrLf

                SQL02 &= "SELECT * FROM " & vbCrLf
                SQL02 &= "(" & STR_SELECT & ")Q" & vbCrLf

                SQL02 &= "WHERE (1=1) " & vbCrLf
                SQL02 &= Where_ & vbCrLf

                SQL02 &= "" & vbCrLf
                SQL02 &= "" & vbCrLf

                CN_.Open()
                CMD_.Connection = CN_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SQL02
                ' Timeout in seconds, as above.
                CMD_.CommandTimeout = 2000
                With CMD_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                    .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                    .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                End With

                DA_.SelectCommand = CMD_
                ' The report is the first and only result set of the batch.
                DA_.Fill(DS_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    ' SQL errors record both numbers joined by a slash, with this method's name as
                    ' the routine.
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SL_InvoiceD"
                End With
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SL_InvoiceD"
                End With
                Throw
            Finally
                ' Cleanup runs on every path; the connection is closed only if it reached the Open
                ' state.
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then
                    CN_.Close()
                End If
            End Try
            ' Reached only after Fill succeeded.
            Return DS_.Tables(0)
        End Function

#End Region

#Region "SL_InvoiceReturnD"

        ''' <summary>
        ''' Returns invoice return detail lines that do not point at another return line, with the
        ''' same lookups and filters as SL_InvoiceD, applied to the return header IRH. Each Long ID
        ''' of -1 means no filter. SearchDocs_ selects the header range, and Where_ is appended to
        ''' the outer query.
        ''' </summary>
        Public Function SL_InvoiceReturnD(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As SearchDocs, _
                                           ByVal CM_GoodCategory_ID_ As Long, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Long, _
                                           ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Long, _
                                           ByVal SL_SaleCenter_ID_ As Long, ByVal SL_DeliveryPlace_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter
            Dim CN_ As New SqlConnection(CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                '-----SQL01
                Dim SQL01 As String = ""

                ' Default coding-system lookup for the current company; the barcode join depends
                ' on it running first.
                SQL01 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL01 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL01 &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL01 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL01 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL01 &= "" & vbCrLf

                '-----SELECT
                Dim STR_SELECT As String = ""

                STR_SELECT &= "SELECT A.RowID" & vbCrLf
                STR_SELECT &= ",A.DiscountPercent" & vbCrLf
                STR_SELECT &= ",A.DiscountTot" & vbCrLf
                STR_SELECT &= ",A.TaxPercent" & vbCrLf
                STR_SELECT &= ",A.TaxTot" & vbCrLf
                STR_SELECT &= ",A.Quantity" & vbCrLf
                STR_SELECT &= ",A.UnitPrice" & vbCrLf
                STR_SELECT &= ",A.TotalPrice" & vbCrLf
                STR_SELECT &= ",A.PayableTot" & vbCrLf
                STR_SELECT &= ",A.RowDesc" & vbCrLf
                STR_SELECT &= ",GC.Barcode" & vbCrLf
                STR_SELECT &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                STR_SELECT &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                STR_SELECT &= ",GTNH.TechnicalNo" & vbCrLf
                STR_SELECT &= ",GCT.FullRowCode AS CM_GoodCategory_ID_C" & vbCrLf
                STR_SELECT &= ",GCT.FullRowName AS CM_GoodCategory_ID_N" & vbCrLf
                STR_SELECT &= ",IRH.DocNo" & vbCrLf
                STR_SELECT &= ",IRH.FDate" & vbCrLf
                STR_SELECT &= ",IRH.Conditions" & vbCrLf
                STR_SELECT &= ",IRH.RowDesc AS IRH_RowDesc" & vbCrLf
                STR_SELECT &= ",PFPT_C.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbCrLf
                STR_SELECT &= ",P_C.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" & vbCrLf
                STR_SELECT &= ",PFPT_M.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbCrLf
                STR_SELECT &= ",P_M.RowName AS GN_Person_GN_Fix_PersonType_ID_Marketer_N" & vbCrLf
                STR_SELECT &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
                STR_SELECT &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
                STR_SELECT &= ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbCrLf

                ' Count_DocD counts return lines whose SL_InvoiceReturnD_ID equals this line's
                ' RowID, so a returned line shows how many return lines refer to it.
                STR_SELECT &= ",(SELECT COUNT(*) FROM SL_InvoiceReturnD DD WHERE (DD.SL_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & vbCrLf

                STR_SELECT &= "FROM SL_InvoiceReturnD A " & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN CM_GoodCategory GCT ON G.CM_GoodCategory_ID = GCT.RowID" & vbCrLf
                ' All document-level columns and filters in this method go through IRH; lines
                ' without a matching header keep NULL header columns.
                STR_SELECT &= "LEFT JOIN SL_InvoiceReturnH IRH ON A.SL_InvoiceReturnH_ID = IRH.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_C ON IRH.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_C ON PFPT_C.GN_Person_ID = P_C.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_M ON IRH.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN GN_Person P_M ON PFPT_M.GN_Person_ID = P_M.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_SaleCenter SC ON IRH.SL_SaleCenter_ID = SC.RowID" & vbCrLf
                STR_SELECT &= "LEFT JOIN SL_DeliveryPlace DP ON IRH.SL_DeliveryPlace_ID = DP.RowID" & vbCrLf

                STR_SELECT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Only return lines whose SL_InvoiceReturnD_ID is NULL are reported.
                STR_SELECT &= "AND (A.SL_InvoiceReturnD_ID IS NULL)" & vbCrLf

                ' Inclusive range on the return header's FDate or DocNo; any other SearchDocs
                ' value adds no range.
                Select Case SearchDocs_
                    Case SearchDocs.DatePeriod
                        STR_SELECT &= "AND (IRH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                    Case SearchDocs.NumberPeriod
                        STR_SELECT &= "AND (IRH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                End Select


                If CM_Good_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                End If

                If CM_GoodTechnicalNoH_ID_ <> -1 Then
                    STR_SELECT &= "AND (A.CM_GoodTechnicalNoH_ID = @CM_GoodTechnicalNoH_ID)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                    STR_SELECT &= "AND (IRH.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                    STR_SELECT &= "AND (IRH.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbCrLf
                End If

                If SL_SaleCenter_ID_ <> -1 Then
                    STR_SELECT &= "AND (IRH.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
                End If

                If SL_DeliveryPlace_ID_ <> -1 Then
                    STR_SELECT &= "AND (IRH.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbCrLf
                End If

                ' Same category code prefix match as in the other reports: a parent category's
                ' code selects itself and its subcategories.
                If CM_GoodCategory_ID_ <> -1 Then
                    Dim CM_GoodCategory_ As New CM_GoodCategory
                    Dim dt_Temp As DataTable = CM_GoodCategory_.Select_By_RowID(CM_GoodCategory_ID_)
                    Dim Where_GoodCategory_ As String = ""

                    If dt_Temp.Rows.Count > 0 Then
                        Where_GoodCategory_ = GetStringValue(dt_Temp.Rows(0)("FullRowCode"), "")
                    End If

                    STR_SELECT &= "AND (GCT.FullRowCode + '-' LIKE @GoodCategoryCode + '-%')" & vbCrLf
                    CMD_.Parameters.AddWithValue("@GoodCategoryCode", Where_GoodCategory_.Trim)
                End If

                STR_SELECT &= "" & vbCrLf

                '-----SQL02
                Dim SQL02 As String = ""

                ' Same batch layout as the other reports, so Where_ refers to the aliases of this
                ' method's inner SELECT.
                SQL02 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL02 &= SQL01 & vbCrLf

                SQL02 &= "SELECT * FROM " & vbCrLf
                SQL02 &= "(" & STR_SELECT & ")Q" & vbCrLf

                SQL02 &= "WHERE (1=1) " & vbCrLf
                SQL02 &= Where_ & vbCrLf

                SQL02 &= "" & vbCrLf
                SQL02 &= "" & vbCrLf

                CN_.Open()
                CMD_.Connection = CN_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SQL02
                ' Timeout in seconds.
                CMD_.CommandTimeout = 2000
                With CMD_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_GoodTechnicalNoH_ID", CM_GoodTechnicalNoH_ID_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                    .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                    .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                    .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                End With

                DA_.SelectCommand = CMD_
                ' The report is the first result set filled into DS_.
                DA_.Fill(DS_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    ' SQL errors record both numbers joined by a slash, tagged SL_InvoiceReturnD.
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SL_InvoiceReturnD"
                End With
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SL_InvoiceReturnD"
                End With
                ' The exception is rethrown after Err_ is filled, so callers still receive it.
                Throw
            Finally
                ' Cleanup runs on success and failure alike.
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then
                    CN_.Close()
                End If
            End Try
            ' Returns the report table; reached only when no exception was raised.
            Return DS_.Tables(0)
        End Function

#End Region

    End Class

End Namespace
