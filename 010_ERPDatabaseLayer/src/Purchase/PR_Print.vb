Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables

Namespace Purchase

    ''' <summary>
    ''' Each public function builds one SQL batch for one kind of purchasing document, either its
    ''' header or its lines, runs it on a new connection made from CnString, and returns the first
    ''' table that Fill loads. The functions share no instance state, only the constant below and
    ''' the imported CnString, CurrentCompanyInfo_ and Err_. A header function and its D counterpart
    ''' called with the same id return a document and its lines, because each D query selects lines
    ''' by the header id that the H query uses as RowID.
    ''' </summary>
    Public Class PR_Print

        ''' <summary>
        ''' Prefix for Err_.ErrRutine. Each Catch appends its own function name, so
        ''' "ERP_DatabaseLayer.Purchase.PR_Print." &amp; "PR_InvoiceD" gives
        ''' "ERP_DatabaseLayer.Purchase.PR_Print.PR_InvoiceD". The trailing dot is what separates
        ''' class and function in the result.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_Print."

#Region "Function PR_InvoiceH"

        ''' <summary>
        ''' Returns the PR_InvoiceH row with RowID_ in the current company, with its stored totals,
        ''' audit columns and the names of the inserting and updating users. Where_ is appended
        ''' unchanged to the outer query, so it must be empty or start with AND or OR, as in " AND
        ''' (PayableTot &gt; 0)". It can use only the column names the inner SELECT produces, such
        ''' as InsertedBy_N, not A.InsertedBy or columns left out of the list.
        ''' </summary>
        Public Function PR_InvoiceH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            ' These objects are declared outside Try so that Finally can dispose them and the
            ' Return after End Try can still reach Ds_.
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            ' Each call opens its own connection, and Finally closes it, so no connection is held
            ' between calls.
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                ' Qry_ becomes the derived table of the outer query, and each line ends with
                ' vbNewLine so the appended pieces never run together.
                Qry_ = ""
                Qry_ &= "SELECT A.FDate" & vbNewLine
                Qry_ &= ",A.DocNo" & vbNewLine
                Qry_ &= ",A.Conditions" & vbNewLine
                Qry_ &= ",A.DiscountPercent" & vbNewLine
                Qry_ &= ",A.DiscountTot" & vbNewLine
                Qry_ &= ",A.TaxPercent" & vbNewLine
                Qry_ &= ",A.TaxTot" & vbNewLine
                Qry_ &= ",A.CountDetail" & vbNewLine
                ' The Sum and Tot columns are read as they are stored on the header; nothing here
                ' adds them up from the lines, so a print shows whatever totals were last saved.
                Qry_ &= ",A.SumItemTot" & vbNewLine
                Qry_ &= ",A.SumDiscountItemTot" & vbNewLine
                Qry_ &= ",A.SumTaxItemTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceIncreaseTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceDecreaseTot" & vbNewLine
                Qry_ &= ",A.PayableTot" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                ' U1 and U2 are two aliases of SC_UserInfo, so the inserting and updating users
                ' each get their own name column. The AS names are required because both sources
                ' are RowName, and the derived table Q must not have duplicate column names. LEFT
                ' JOIN keeps the header when InsertedBy or UpdatedBy is null or matches no user,
                ' and the _N column is then null.
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Qry_ &= "FROM PR_InvoiceH A" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                ' The company and row filters sit inside the inner query, so Where_ only narrows
                ' rows that already belong to the current company. A RowID from another company
                ' gives an empty table, not an error.
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                ' SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED applies to the rest of this
                ' batch's session. The select does not wait on locks held by open writes, and it
                ' may see values those writes have not yet committed.
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                ' SQL Server requires an alias on a subquery in FROM, which is why the closing
                ' parenthesis is followed by Q.
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                ' Because (1=1) is always true, Where_ can always begin with AND. An empty Where_,
                ' or Nothing (which VB's & treats as an empty string), leaves every inner row in
                ' place.
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                ' The connection is opened before Fill. Fill leaves a connection it did not open
                ' itself still open, so closing it falls to Finally.
                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    ' The company id is read from CurrentCompanyInfo_ when the call runs, not when
                    ' the object is created. AddWithValue infers the SQL type from the .NET value,
                    ' so RowID_ as a Long is sent as bigint.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                ' The batch produces one result set, which becomes Tables(0). When no row matches,
                ' the table still comes back with its columns and zero rows.
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                ' For a SqlException, Err_ is filled in for the caller before the exception is
                ' rethrown. ErrNumber joins VB's Err.Number and the exception's ErrorCode with a
                ' slash into a single string.
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_InvoiceH"
                End With
                ' Throw with no argument rethrows the same exception with its original stack
                ' trace. The Return after End Try is then skipped, so the caller never gets a
                ' partial table.
                Throw
            Catch Ex_ As Exception

                ' In a Catch block, VB's Err object reflects the caught exception, so
                ' Err.Description and Err.Number describe Ex_. This branch has no ErrorCode, so
                ' ErrNumber holds only Err.Number.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_InvoiceH"
                End With
                Throw

            Finally

                ' Finally runs both after success and during the rethrow. Close is guarded by the
                ' state check because Open itself may have thrown and left the connection closed.
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            ' This line is reached only when Fill succeeded. The DataTable stays readable after
            ' the connection closes, since a DataSet holds its data without a live connection.
            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_InvoiceD"

        ''' <summary>
        ''' Returns the top-level lines of the invoice whose header id is PR_InvoiceH_ID_, with good
        ''' name, unit name, barcode, technical number and a count of child lines. Lines are chosen
        ''' by header id alone; the company id only selects which coding system supplies the
        ''' barcode.
        ''' </summary>
        Public Function PR_InvoiceD(ByVal PR_InvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                ' Unlike the header queries, Qry_ here is a preamble and not a subquery. A
                ' variable cannot be declared inside a derived table, so the DECLARE and its
                ' assignment run as separate statements before the outer SELECT in the same batch,
                ' which is the variable's scope.
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                ' If the company has no default coding system, the variable stays NULL, the
                ' CM_GoodCodes join never matches, and Barcode is null on every line. If several
                ' rows have IsDefault = 1, the assignment keeps the value from one of them, and
                ' the query sets no order for which one.
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.DiscountPercent" & vbNewLine
                SqlQuery_ &= ",A.DiscountTot" & vbNewLine
                SqlQuery_ &= ",A.TaxPercent" & vbNewLine
                SqlQuery_ &= ",A.TaxTot" & vbNewLine
                SqlQuery_ &= ",A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.UnitPrice" & vbNewLine
                SqlQuery_ &= ",A.TotalPrice" & vbNewLine
                SqlQuery_ &= ",A.PayableTot" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                ' The good and measure-unit names come through LEFT JOINs, so a line whose good or
                ' unit id is null or unmatched is still returned, with a null name.
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Count_DocD is a correlated subquery that counts the lines whose PR_InvoiceD_ID
                ' points at this line. For example, a line with RowID 40 and two rows carrying
                ' PR_InvoiceD_ID = 40 shows Count_DocD 2, and the filter at the end of this query
                ' keeps those two rows out of the list.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_InvoiceD DD WHERE (DD.PR_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_InvoiceD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                ' The coding-system condition is in the ON clause rather than the WHERE clause, so
                ' goods with no code in that system still appear. Each matching code row produces
                ' its own output row, so a good with two codes in the default system appears
                ' twice.
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine
                ' Only lines with no parent line are returned. Child lines show up only through
                ' their parent's Count_DocD.
                SqlQuery_ &= "AND (A.PR_InvoiceD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The preamble goes after SET and before the outer SELECT. A SELECT that only
                ' assigns a variable returns no result set, so Tables(0) is still the line list.
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The header id is bound to @PR_InvoiceH_ID, and @GN_Company_ID is used only
                    ' by the preamble. Neither query has an ORDER BY, so line order is not
                    ' guaranteed.
                    .Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_InvoiceD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_InvoiceD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_BeforeInvoiceH"

        ''' <summary>
        ''' Returns one PR_BeforeInvoiceH row for RowID_ in the current company. Besides totals and
        ''' audit data, it adds expiry fields, vendor and supplier codes and names, the captions of
        ''' the chosen discount and tax kinds, and the number and date of the linked purchase order.
        ''' </summary>
        Public Function PR_BeforeInvoiceH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "SELECT A.DocNo" & vbNewLine
                Qry_ &= ",A.FDate" & vbNewLine
                Qry_ &= ",A.Conditions" & vbNewLine
                Qry_ &= ",A.DiscountPercent" & vbNewLine
                Qry_ &= ",A.DiscountTot" & vbNewLine
                Qry_ &= ",A.TaxPercent" & vbNewLine
                Qry_ &= ",A.TaxTot" & vbNewLine
                ' ExpirationDays and ExpirationDate are both returned as stored. Neither is
                ' derived from the other or from FDate here.
                Qry_ &= ",A.ExpirationDays" & vbNewLine
                Qry_ &= ",A.ExpirationDate" & vbNewLine
                Qry_ &= ",A.CountDetail" & vbNewLine
                Qry_ &= ",A.SumItemTot" & vbNewLine
                Qry_ &= ",A.SumDiscountItemTot" & vbNewLine
                Qry_ &= ",A.SumTaxItemTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceIncreaseTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceDecreaseTot" & vbNewLine
                Qry_ &= ",A.PayableTot" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                ' The vendor code is RowCode of the GN_Person_GN_Fix_PersonType link row, while
                ' the name is RowName of the GN_Person reached through that row's GN_Person_ID.
                ' With the two chained LEFT JOINs, a missing link row makes both columns null, and
                ' a link row with no matching person leaves the code set and the name null.
                Qry_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
                Qry_ &= ",P_1.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
                ' The supplier uses the same two-step path through its own aliases, PFPT_2 and
                ' P_2, so the vendor and supplier joins do not overwrite each other.
                Qry_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
                Qry_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
                ' The discount and tax settings each point into PR_Fix_PercentOrPrice. Two
                ' aliases, FPOP_1 and FPOP_2, return a separate Caption for each.
                Qry_ &= ",FPOP_1.Caption AS PR_Fix_PercentOrPrice_ID_Discount_N" & vbNewLine
                Qry_ &= ",FPOP_2.Caption AS PR_Fix_PercentOrPrice_ID_Tax_N" & vbNewLine
                ' The purchase order's DocNo and FDate are renamed with a PR_PurchaseOrderH_
                ' prefix because the header selects its own DocNo and FDate, and the derived table
                ' Q rejects duplicate column names.
                Qry_ &= ",POH.DocNo AS PR_PurchaseOrderH_DocNo" & vbNewLine
                Qry_ &= ",POH.FDate AS PR_PurchaseOrderH_FDate" & vbNewLine
                Qry_ &= "FROM PR_BeforeInvoiceH A" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN PR_Fix_PercentOrPrice FPOP_1 ON A.PR_Fix_PercentOrPrice_ID_Discount = FPOP_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN PR_Fix_PercentOrPrice FPOP_2 ON A.PR_Fix_PercentOrPrice_ID_Tax = FPOP_2.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN PR_PurchaseOrderH POH ON A.PR_PurchaseOrderH_ID = POH.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_BeforeInvoiceH"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_BeforeInvoiceH"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_BeforeInvoiceD"

        ''' <summary>
        ''' Same shape as PR_InvoiceD, applied to PR_BeforeInvoiceD: it returns the top-level lines
        ''' of PR_BeforeInvoiceH_ID_, with the same price, discount and tax columns and the same
        ''' barcode lookup through the company's default coding system.
        ''' </summary>
        Public Function PR_BeforeInvoiceD(ByVal PR_BeforeInvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.DiscountPercent" & vbNewLine
                SqlQuery_ &= ",A.DiscountTot" & vbNewLine
                SqlQuery_ &= ",A.TaxPercent" & vbNewLine
                SqlQuery_ &= ",A.TaxTot" & vbNewLine
                SqlQuery_ &= ",A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.UnitPrice" & vbNewLine
                SqlQuery_ &= ",A.TotalPrice" & vbNewLine
                SqlQuery_ &= ",A.PayableTot" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Counts the PR_BeforeInvoiceD rows whose PR_BeforeInvoiceD_ID is this line's
                ' RowID. These child rows are kept out of the result by the IS NULL filter at the
                ' end of this query.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_BeforeInvoiceD DD WHERE (DD.PR_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_BeforeInvoiceD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & vbNewLine
                SqlQuery_ &= "AND (A.PR_BeforeInvoiceD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The coding-system preamble must stay ahead of the SELECT that reads
                ' @CM_CodingSystems_ID. If it is moved into SqlQuery_ or dropped, the batch fails
                ' with an undeclared variable.
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The parameter name must match @PR_BeforeInvoiceH_ID in SqlQuery_ exactly, or
                    ' SQL Server reports a missing parameter.
                    .Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_BeforeInvoiceD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_BeforeInvoiceD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_RequestForPurchaseH"

        ''' <summary>
        ''' Returns one PR_RequestForPurchaseH row for RowID_ in the current company. It has no
        ''' amount columns; instead it adds the warehouse name, the stock clerk's person code and
        ''' name, and the organization chart unit.
        ''' </summary>
        Public Function PR_RequestForPurchaseH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "SELECT A.DocNo" & vbNewLine
                Qry_ &= ",A.FDate" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Qry_ &= ",W.RowName AS WH_Warehouse_ID_N" & vbNewLine
                ' The person is reached from the header through WH_StockClerk and then GN_Person;
                ' SC itself contributes no column. Unlike the vendor columns in other functions,
                ' both the code and the name here come from GN_Person.
                Qry_ &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
                Qry_ &= ",P.RowName AS GN_Person_ID_N" & vbNewLine
                ' The full code and full name are read from HO_OrganizationChart as stored. They
                ' are null when HO_OrganizationChart_ID is null or matches nothing.
                Qry_ &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbNewLine
                Qry_ &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbNewLine
                Qry_ &= "FROM PR_RequestForPurchaseH A" & vbNewLine
                Qry_ &= "LEFT JOIN WH_Warehouse W ON A.WH_Warehouse_ID = W.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P ON SC.GN_Person_ID = P.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_RequestForPurchaseH"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_RequestForPurchaseH"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_RequestForPurchaseD"

        ''' <summary>
        ''' Returns the top-level lines of the purchase request PR_RequestForPurchaseH_ID_. In place
        ''' of discount and tax columns, it carries the date needed and the acceptance fields, and
        ''' it uses the same barcode lookup as the other D functions.
        ''' </summary>
        Public Function PR_RequestForPurchaseD(ByVal PR_RequestForPurchaseH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.UnitPrice" & vbNewLine
                SqlQuery_ &= ",A.TotalPrice" & vbNewLine
                SqlQuery_ &= ",A.FDateNeed" & vbNewLine
                ' NotAccepted, NotAcceptedReason and QuantityAccepted are returned as stored.
                ' Nothing here checks QuantityAccepted against Quantity or NotAccepted.
                SqlQuery_ &= ",A.NotAccepted" & vbNewLine
                SqlQuery_ &= ",A.NotAcceptedReason" & vbNewLine
                SqlQuery_ &= ",A.QuantityAccepted" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Counts the request lines that point at this line through
                ' PR_RequestForPurchaseD_ID. Those lines are themselves kept out by the IS NULL
                ' filter below.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_RequestForPurchaseD DD WHERE (DD.PR_RequestForPurchaseD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_RequestForPurchaseD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_RequestForPurchaseH_ID = @PR_RequestForPurchaseH_ID)" & vbNewLine
                SqlQuery_ &= "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@PR_RequestForPurchaseH_ID", PR_RequestForPurchaseH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_RequestForPurchaseD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_RequestForPurchaseD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_PurchaseOrderH"

        ''' <summary>
        ''' Returns one PR_PurchaseOrderH row for RowID_ in the current company, with Conditions,
        ''' audit data, and vendor and supplier codes and names resolved the same way as in
        ''' PR_BeforeInvoiceH. It has no totals or discount columns.
        ''' </summary>
        Public Function PR_PurchaseOrderH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "SELECT A.DocNo" & vbNewLine
                Qry_ &= ",A.FDate" & vbNewLine
                Qry_ &= ",A.Conditions" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                ' As elsewhere, the code comes from the link row and the name from GN_Person. The
                ' _C and _N columns can therefore be null independently when the link row has no
                ' matching person.
                Qry_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
                Qry_ &= ",P_1.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
                Qry_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
                Qry_ &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_Supplier_N" & vbNewLine
                Qry_ &= "FROM PR_PurchaseOrderH A" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_PurchaseOrderH"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_PurchaseOrderH"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_PurchaseOrderD"

        ''' <summary>
        ''' Returns the top-level lines of PR_PurchaseOrderH_ID_ with quantity, date needed,
        ''' description, names, barcode and technical number only. Since no price column is
        ''' selected, Where_ cannot filter on prices here.
        ''' </summary>
        Public Function PR_PurchaseOrderD(ByVal PR_PurchaseOrderH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.FDateNeed" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Counts the order lines whose PR_PurchaseOrderD_ID is this line's RowID.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_PurchaseOrderD DD WHERE (DD.PR_PurchaseOrderD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_PurchaseOrderD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_PurchaseOrderH_ID = @PR_PurchaseOrderH_ID)" & vbNewLine
                SqlQuery_ &= "AND (A.PR_PurchaseOrderD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' As in the other D functions, the company id is used only to pick the coding
                    ' system, and the lines are chosen by the order header id.
                    .Parameters.AddWithValue("@PR_PurchaseOrderH_ID", PR_PurchaseOrderH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_PurchaseOrderD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_PurchaseOrderD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_OrderToBuyH"

        ''' <summary>
        ''' Returns one PR_OrderToBuyH row for RowID_ in the current company, with its stored line
        ''' count and item total, audit data, the vendor, and the number and date of the linked
        ''' PR_BeforeInvoiceH.
        ''' </summary>
        Public Function PR_OrderToBuyH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "SELECT A.DocNo" & vbNewLine
                Qry_ &= ",A.FDate" & vbNewLine
                Qry_ &= ",A.Conditions" & vbNewLine
                ' CountDetail and SumItemTot are the header's stored values. They are not
                ' recounted from PR_OrderToBuyD here.
                Qry_ &= ",A.CountDetail" & vbNewLine
                Qry_ &= ",A.SumItemTot" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                ' Only the vendor role is joined. Its person alias is P rather than P_1, and the
                ' output column names follow the same _C and _N pattern used in the other header
                ' functions.
                Qry_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
                Qry_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Vendor_N" & vbNewLine
                ' The pre-invoice number and date are prefixed so they do not clash with this
                ' header's own DocNo and FDate inside Q.
                Qry_ &= ",BIH.DocNo AS PR_BeforeInvoiceH_DocNo" & vbNewLine
                Qry_ &= ",BIH.FDate AS PR_BeforeInvoiceH_FDate" & vbNewLine
                Qry_ &= "FROM PR_OrderToBuyH A" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN GN_Person P ON PFPT_1.GN_Person_ID = P.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN PR_BeforeInvoiceH BIH ON A.PR_BeforeInvoiceH_ID = BIH.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_OrderToBuyH"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_OrderToBuyH"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_OrderToBuyD"

        ''' <summary>
        ''' Returns the top-level lines of PR_OrderToBuyH_ID_ with quantity, unit price, total price
        ''' and description, plus the usual names, barcode and technical number.
        ''' </summary>
        Public Function PR_OrderToBuyD(ByVal PR_OrderToBuyH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.UnitPrice" & vbNewLine
                SqlQuery_ &= ",A.TotalPrice" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Counts the PR_OrderToBuyD rows that point at this line. Only lines with a null
                ' PR_OrderToBuyD_ID are listed.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_OrderToBuyD DD WHERE (DD.PR_OrderToBuyD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_OrderToBuyD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_OrderToBuyH_ID = @PR_OrderToBuyH_ID)" & vbNewLine
                SqlQuery_ &= "AND (A.PR_OrderToBuyD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@PR_OrderToBuyH_ID", PR_OrderToBuyH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_OrderToBuyD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_OrderToBuyD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_InvoiceReturnH"

        ''' <summary>
        ''' Returns one PR_InvoiceReturnH row for RowID_ in the current company. It uses the same
        ''' column list and user-name joins as PR_InvoiceH, but reads from the return header table.
        ''' </summary>
        Public Function PR_InvoiceReturnH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "SELECT A.FDate" & vbNewLine
                Qry_ &= ",A.DocNo" & vbNewLine
                Qry_ &= ",A.Conditions" & vbNewLine
                Qry_ &= ",A.DiscountPercent" & vbNewLine
                Qry_ &= ",A.DiscountTot" & vbNewLine
                Qry_ &= ",A.TaxPercent" & vbNewLine
                Qry_ &= ",A.TaxTot" & vbNewLine
                Qry_ &= ",A.CountDetail" & vbNewLine
                Qry_ &= ",A.SumItemTot" & vbNewLine
                Qry_ &= ",A.SumDiscountItemTot" & vbNewLine
                Qry_ &= ",A.SumTaxItemTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceIncreaseTot" & vbNewLine
                Qry_ &= ",A.SumInvoiceDecreaseTot" & vbNewLine
                Qry_ &= ",A.PayableTot" & vbNewLine
                Qry_ &= ",A.RowDesc" & vbNewLine
                Qry_ &= ",A.FDateInsert" & vbNewLine
                Qry_ &= ",A.FDateUpdate" & vbNewLine
                Qry_ &= ",A.FTimeInsert" & vbNewLine
                Qry_ &= ",A.FTimeUpdate" & vbNewLine
                Qry_ &= ",A.InsertServerDateTime" & vbNewLine
                Qry_ &= ",A.UpdateServerDateTime" & vbNewLine
                Qry_ &= ",A.RowUpdateVersion" & vbNewLine
                Qry_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Qry_ &= "FROM PR_InvoiceReturnH A" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                ' As in PR_InvoiceH, a RowID that belongs to another company yields an empty table
                ' rather than another company's return.
                Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "AND (A.RowID = @RowID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & Qry_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_InvoiceReturnH"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_InvoiceReturnH"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Ds_.Tables(0)

        End Function

#End Region

#Region "Function PR_InvoiceReturnD"

        ''' <summary>
        ''' Returns the top-level lines of the return PR_InvoiceReturnH_ID_. It has the same
        ''' columns, barcode lookup and child-line count as PR_InvoiceD, read from
        ''' PR_InvoiceReturnD.
        ''' </summary>
        Public Function PR_InvoiceReturnD(ByVal PR_InvoiceReturnH_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Qry_ As String

                Qry_ = ""
                Qry_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                Qry_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                Qry_ &= "FROM CM_CodingSystems CS" & vbNewLine
                Qry_ &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                Qry_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry_ &= "" & vbNewLine

                Dim SqlQuery_ As String

                SqlQuery_ = ""
                SqlQuery_ &= "SELECT A.DiscountPercent" & vbNewLine
                SqlQuery_ &= ",A.DiscountTot" & vbNewLine
                SqlQuery_ &= ",A.TaxPercent" & vbNewLine
                SqlQuery_ &= ",A.TaxTot" & vbNewLine
                SqlQuery_ &= ",A.Quantity" & vbNewLine
                SqlQuery_ &= ",A.UnitPrice" & vbNewLine
                SqlQuery_ &= ",A.TotalPrice" & vbNewLine
                SqlQuery_ &= ",A.PayableTot" & vbNewLine
                SqlQuery_ &= ",A.RowDesc" & vbNewLine
                SqlQuery_ &= ",GC.Barcode" & vbNewLine
                SqlQuery_ &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SqlQuery_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SqlQuery_ &= ",GTNH.TechnicalNo" & vbNewLine
                ' Counts the return lines whose PR_InvoiceReturnD_ID is this line's RowID. For
                ' example, a line with no child rows shows 0, not null, because COUNT(*) over no
                ' rows returns 0.
                SqlQuery_ &= ",(SELECT COUNT(*) FROM PR_InvoiceReturnD DD WHERE (DD.PR_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & vbNewLine
                SqlQuery_ &= "FROM PR_InvoiceReturnD A " & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SqlQuery_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine
                SqlQuery_ &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbNewLine
                ' Child return lines are left out here and appear only through their parent's
                ' Count_DocD.
                SqlQuery_ &= "AND (A.PR_InvoiceReturnD_ID IS NULL)" & vbNewLine
                SqlQuery_ &= "" & vbNewLine

                Dim SelectQry_ As String

                SelectQry_ = ""
                SelectQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SelectQry_ &= Qry_ & vbNewLine
                SelectQry_ &= "SELECT * FROM " & vbNewLine
                SelectQry_ &= "(" & SqlQuery_ & ")Q" & vbNewLine
                SelectQry_ &= "WHERE (1=1) " & vbNewLine
                SelectQry_ &= Where_ & vbNewLine
                SelectQry_ &= "" & vbNewLine

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = SelectQry_

                With Cm_

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)

                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)

            Catch Ex_ As SqlException
                With Err_
                    .ErrDesc = Ex_.Message
                    .ErrNumber = Err.Number & "/" & Ex_.ErrorCode
                    .ErrRutine = ClassFullName_ & "PR_InvoiceReturnD"
                End With
                Throw
            Catch Ex_ As Exception

                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "PR_InvoiceReturnD"
                End With
                Throw

            Finally

                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            ' As in every function here, the result is the first and only result set, which may
            ' have zero rows when the header has no top-level lines.
            Return Ds_.Tables(0)

        End Function

#End Region

    End Class

End Namespace
