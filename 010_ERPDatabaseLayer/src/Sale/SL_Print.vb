Option Strict Off
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Namespace Sale
''' <summary>
''' Each function follows one pattern: it builds an inner SELECT for one sale document type, wraps
''' it as derived table Q, appends the caller's Where_ text, fills a new DataSet over a fresh
''' connection and returns its first table. The ...H functions return the header of one document,
''' chosen by RowID_ and the current company. The ...D functions return the line rows of the header
''' whose id they receive. A report therefore calls a header function and the matching detail
''' function with the same document RowID.
''' </summary>
Public Class SL_Print

#Region " Class Member Declarations "
    ''' <summary>
    ''' Prefix for Err_.ErrRutine. Each catch block appends its own function name, so a failure in
    ''' SL_InvoiceH records "ERP_DatabaseLayer.Sale.SL_Print.SL_InvoiceH".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_Print."

#End Region

#Region "Print Invoice"
    ''' <summary>
    ''' Returns the header of one sales invoice, with lookup captions and user names in place of the
    ''' foreign key ids. Where_ is appended after "WHERE (1=1)" on the outer query, so it must be
    ''' empty or start with AND/OR. It can use only the output column names of the inner select,
    ''' such as DocNo or TP_Fix_SendStatus_ID_N. RowID is not among them, so Where_ cannot filter on
    ''' it.
    ''' </summary>
    Function SL_InvoiceH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        ' The connection is created here but opened only inside Try. The Finally block can then
        ' test its State to decide whether Close is needed.
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            ' The inner query carries the fixed filters (company and RowID) and the joins. The
            ' outer wrapper in _Select applies the caller's extra conditions to its result.
            Dim query_ As String = ""
            query_ += "SELECT A.FDate" + vbCrLf
            query_ += ",A.DocNo" + vbCrLf
            query_ += ",A.Conditions" + vbCrLf
            query_ += ",A.DiscountPercent" + vbCrLf
            query_ += ",A.DiscountTot" + vbCrLf
            query_ += ",A.TaxPercent" + vbCrLf
            query_ += ",A.TaxTot" + vbCrLf
            query_ += ",A.CountDetail" + vbCrLf
            query_ += ",A.SumItemTot" + vbCrLf
            query_ += ",A.SumDiscountItemTot" + vbCrLf
            query_ += ",A.SumTaxItemTot" + vbCrLf
            query_ += ",A.SumInvoiceIncreaseTot" + vbCrLf
            query_ += ",A.SumInvoiceDecreaseTot" + vbCrLf
            query_ += ",A.PayableTot" + vbCrLf
            query_ += ",A.TaxPayer_taxid" + vbCrLf
            query_ += ",A.RowDesc" + vbCrLf
            query_ += ",A.FDateInsert" + vbCrLf
            query_ += ",A.FDateUpdate" + vbCrLf
            query_ += ",A.FTimeInsert" + vbCrLf
            query_ += ",A.FTimeUpdate" + vbCrLf
            query_ += ",A.InsertServerDateTime" + vbCrLf
            query_ += ",A.UpdateServerDateTime" + vbCrLf
            query_ += ",A.RowUpdateVersion" + vbCrLf
            'Foreign Keys
            query_ += ",INTY.Caption AS TP_Fix_inty_ID_N" + vbCrLf
            ' The TP_Fix_* tables hold lookup rows; the invoice stores their RowIDs. Only the
            ' Caption is returned, under an alias ending in _N, so the report shows text rather
            ' than ids.
            query_ += ",INP.Caption AS TP_Fix_inp_ID_N" + vbCrLf
            query_ += ",INS.Caption AS TP_Fix_ins_ID_N" + vbCrLf
            query_ += ",TPFSS.Caption AS TP_Fix_SendStatus_ID_N" + vbCrLf
            ' SC_UserInfo is joined twice under different aliases: U1 resolves the inserting user
            ' and U2 the last updating user. Both resolve to RowName.
            query_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            query_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            ' Every join below is a LEFT JOIN. The invoice row is still returned when a lookup id
            ' is NULL or points to no row, and only the matching _N column comes back NULL.
            query_ += "FROM SL_InvoiceH A" + vbCrLf
            'Foreign Keys
            query_ += "LEFT JOIN TP_Fix_inty INTY ON A.TP_Fix_inty_ID = INTY.RowID" + vbCrLf
            ' INP and INS follow the same pattern as INTY: each resolves one TP_Fix_* id on the
            ' invoice to its Caption.
            query_ += "LEFT JOIN TP_Fix_inp INP ON A.TP_Fix_inp_ID = INP.RowID" + vbCrLf
            query_ += "LEFT JOIN TP_Fix_ins INS ON A.TP_Fix_ins_ID = INS.RowID" + vbCrLf
            query_ += "LEFT JOIN TP_Fix_SendStatus TPFSS ON A.TP_Fix_SendStatus_ID = TPFSS.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            'Return Data
            query_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' Both values are bound parameters rather than concatenated text. AddWithValue infers
            ' their SQL types from the .NET values, so the Long RowID_ becomes a bigint parameter.
            query_ += "AND (A.RowID = @RowID)" + vbCrLf
            query_ += "" + vbCrLf

            Dim _Select As String = ""
            ' This SET applies to the whole batch on this connection. The SELECT reads without
            ' waiting on other transactions' locks and can see rows those transactions have not
            ' committed yet.
            _Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            _Select += "SELECT * FROM " + vbCrLf
            ' The derived table must be closed and aliased (Q) before the outer WHERE can refer to
            ' its columns by their output names.
            _Select += "(" + query_ + ")Q" + vbCrLf
            _Select += "WHERE (1=1) " + vbCrLf
            ' Where_ is concatenated as raw SQL text. With Nothing or "", VB string concatenation
            ' leaves only the line break, and the outer filter reduces to WHERE (1=1). For
            ' example, passing "AND PayableTot > 0" keeps the header only when its PayableTot is
            ' positive.
            _Select += Where_ + vbCrLf
            _Select += "" + vbCrLf

            ' Open is inside Try. A failure to connect therefore goes through the catch blocks and
            ' records Err_ like a query failure.
            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = _Select
                ' CurrentCompanyInfo_.RowID scopes the query to the active company. A RowID
                ' belonging to another company yields an empty table rather than an error.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' Fill opens no connection of its own here because the connection is already open.
            ' Each result set of the batch becomes a table. The SET statement returns no rows, so
            ' the SELECT is Tables(0).
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            ' Err_ is filled before rethrowing, so code higher up can read a description, number
            ' and routine name for the failure.
            With Err_
                .ErrDesc = SqlEx.Message
                ' ErrNumber joins the VB Err.Number, which the catch sets from the exception, with
                ' SqlException.ErrorCode, separated by "/".
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_InvoiceH")
            End With
            ' A bare Throw rethrows the same exception with its original stack trace. The function
            ' therefore never returns a partial table on failure.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_InvoiceH")
            End With
            Throw
        Finally
            ' Finally runs on success and on failure. The command and adapter are disposed, and
            ' the connection is closed only if Open had succeeded.
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' This is reached only when Fill succeeded. When no header matches, Fill still adds a
        ' table with the query's columns and zero rows, so Tables(0) exists and is empty.
        Return iDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the line items of one invoice, given the header RowID, ordered by line RowID. It
    ''' returns only top-level lines: rows whose SL_InvoiceD_ID is NULL. Each line carries
    ''' Count_DocD, the number of rows in the same table that point to it through SL_InvoiceD_ID.
    ''' </summary>
    Function SL_InvoiceD(ByVal SL_InvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            ' Looks up the company's default coding system once per call into a T-SQL variable.
            ' The barcode join below can then compare against a single value. If no default row
            ' exists, the variable stays NULL; if several exist, the assignment SELECT keeps the
            ' value from the last row it processes.
            Dim Declare_q As String = ""
            Declare_q += "DECLARE @CM_CodingSystems_ID AS INT" + vbCrLf
            Declare_q += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbCrLf
            Declare_q += "FROM CM_CodingSystems CS" + vbCrLf
            Declare_q += "WHERE (CS.IsDefault = 1)" + vbCrLf
            Declare_q += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Declare_q += "" + vbCrLf


            ' The inner select holds the joins and the header filter. The outer query in Query_
            ' applies Where_ and the ordering.
            Dim _Select As String = ""
            _Select += "SELECT A.RowID" + vbCrLf
            _Select += ",A.DiscountPercent" + vbCrLf
            _Select += ",A.DiscountTot" + vbCrLf
            _Select += ",A.TaxPercent" + vbCrLf
            _Select += ",A.TaxTot" + vbCrLf
            _Select += ",A.Quantity" + vbCrLf
            _Select += ",A.UnitPrice" + vbCrLf
            _Select += ",A.TotalPrice" + vbCrLf
            _Select += ",A.PayableTot" + vbCrLf
            _Select += ",A.RowDesc" + vbCrLf
            ' Barcode comes from CM_GoodCodes, restricted to the default coding system. With a
            ' NULL coding system id, the join condition never matches and Barcode is NULL on every
            ' line.
            _Select += ",GC.Barcode" + vbCrLf
            _Select += ",G.RowName AS CM_Good_ID_N" + vbCrLf
            _Select += ",MU.RowName AS CM_MeasureUnit_ID_N" + vbCrLf
            _Select += ",GTNH.TechnicalNo" + vbCrLf
            ' This correlated subquery counts the sub-rows attached to each line. For example, a
            ' line with RowID 10 and two rows whose SL_InvoiceD_ID = 10 gets Count_DocD = 2, and
            ' those two rows are themselves excluded by the IS NULL filter.
            _Select += ",(SELECT COUNT(*) FROM SL_InvoiceD DD WHERE (DD.SL_InvoiceD_ID = A.RowID)) AS Count_DocD" + vbCrLf
            _Select += "FROM SL_InvoiceD A " + vbCrLf
            _Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbCrLf
            ' The join matches on both good and coding system. If a good has more than one code in
            ' that coding system, its invoice line appears once per code.
            _Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbCrLf
            _Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" + vbCrLf
            _Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbCrLf
            _Select += "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" + vbCrLf
            ' Keeps only rows not attached to another line, so sub-rows are reported through
            ' Count_DocD rather than listed.
            _Select += "AND (A.SL_InvoiceD_ID IS NULL)" + vbCrLf
            _Select += "" + vbCrLf

            Dim Query_ As String = ""
            Query_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' The DECLARE and the variable-assigning SELECT produce no result set. The detail
            ' SELECT that follows is therefore the first table Fill creates.
            Query_ += Declare_q + vbCrLf
            Query_ += "SELECT * FROM " + vbCrLf
            Query_ += "(" + _Select + ")Q" + vbCrLf
            Query_ += "WHERE (1=1) " + vbCrLf
            Query_ += Where_ + vbCrLf
            ' This ORDER BY applies to the outer query, where RowID is an output column of Q.
            ' Lines come back in ascending RowID regardless of Where_.
            Query_ += "ORDER BY RowID ASC" + vbCrLf
            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = Query_
                ' @GN_Company_ID is used only by the coding system lookup in Declare_q. The detail
                ' rows themselves are filtered by the header id alone.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                ' Same error recording as the header functions. Only the routine name differs, so
                ' Err_ tells which detail query failed.
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_InvoiceD")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_InvoiceD")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' Tables(0) is the detail result. An invoice with no top-level lines returns an empty
        ' table with the detail columns.
        Return iDataSet.Tables(0)
    End Function
#End Region

    ''' <summary>
    ''' Returns the header of one price list with its sale center code and name and the inserting
    ''' and updating user names. It is filtered by RowID_ and the current company, plus any Where_
    ''' conditions on the output columns.
    ''' </summary>
    Function SL_PriceListH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            Dim query_ As String = ""
            query_ += "SELECT A.FDate" + vbCrLf
            query_ += ",A.DocNo" + vbCrLf
            query_ += ",A.FDateStart" + vbCrLf
            query_ += ",A.IsVoid" + vbCrLf
            query_ += ",A.RowDesc" + vbCrLf
            query_ += ",A.FDateInsert" + vbCrLf
            query_ += ",A.FDateUpdate" + vbCrLf
            query_ += ",A.FTimeInsert" + vbCrLf
            query_ += ",A.FTimeUpdate" + vbCrLf
            query_ += ",A.InsertServerDateTime" + vbCrLf
            query_ += ",A.UpdateServerDateTime" + vbCrLf
            query_ += ",A.RowUpdateVersion" + vbCrLf
            ' SL_SaleCenter is joined once and supplies both RowCode (_C alias) and RowName (_N
            ' alias).
            query_ += ",SC.RowCode AS SL_SaleCenter_ID_C" + vbCrLf
            query_ += ",SC.RowName AS SL_SaleCenter_ID_N" + vbCrLf
            query_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            query_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            query_ += "FROM SL_PriceListH A" + vbCrLf
            ' This LEFT JOIN keeps price lists whose SL_SaleCenter_ID is NULL; they return NULL
            ' sale center columns.
            query_ += "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            'Return Data
            query_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' The header filter lives inside Q. Where_ can only narrow this single row further,
            ' for example "AND IsVoid = 0" to drop a voided list.
            query_ += "AND (A.RowID = @RowID)" + vbCrLf
            query_ += "" + vbCrLf

            Dim _Select As String = ""
            _Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            _Select += "SELECT * FROM " + vbCrLf
            _Select += "(" + query_ + ")Q" + vbCrLf
            _Select += "WHERE (1=1) " + vbCrLf
            ' Where_ is applied after the derived table. It must use output names such as
            ' SL_SaleCenter_ID_C rather than the inner aliases A or SC.
            _Select += Where_ + vbCrLf
            _Select += "" + vbCrLf

            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = _Select
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' The SET statement returns no rows, so the price list header is the only result set
            ' and lands in Tables(0).
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_PriceListH")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_PriceListH")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' The table has zero or more rows matching both the company and RowID_ filters.
        Return iDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns every detail row of one price list, with quantity range, unit price, and the good's
    ''' barcode, name, measure unit and technical number. Unlike the invoice detail functions, it
    ''' applies no parent-row filter and no ORDER BY, so row order is whatever the server returns.
    ''' </summary>
    Function SL_PriceListD(ByVal SL_PriceListH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            ' This is the same default coding system lookup the invoice details use. Its result
            ' decides which CM_GoodCodes row supplies Barcode.
            Dim Declare_q As String = ""
            Declare_q += "DECLARE @CM_CodingSystems_ID AS INT" + vbCrLf
            Declare_q += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbCrLf
            Declare_q += "FROM CM_CodingSystems CS" + vbCrLf
            Declare_q += "WHERE (CS.IsDefault = 1)" + vbCrLf
            Declare_q += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Declare_q += "" + vbCrLf


            Dim _Select As String = ""
            ' QuantityFrom and QuantityTo are returned as stored; no check that they form a valid
            ' range is made here.
            _Select += "SELECT A.QuantityFrom" + vbCrLf
            _Select += ",A.QuantityTo" + vbCrLf
            _Select += ",A.UnitPrice" + vbCrLf
            _Select += ",A.RowDesc" + vbCrLf
            _Select += ",GC.Barcode" + vbCrLf
            _Select += ",G.RowName AS CM_Good_ID_N" + vbCrLf
            _Select += ",MU.RowName AS CM_MeasureUnit_ID_N" + vbCrLf
            _Select += ",GTNH.TechnicalNo" + vbCrLf
            _Select += "FROM SL_PriceListD A " + vbCrLf
            _Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbCrLf
            ' A good with several codes in the default coding system produces one output row per
            ' code for the same price list line.
            _Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbCrLf
            _Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" + vbCrLf
            _Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbCrLf
            ' The only fixed filter is the parent price list id. Company scoping reaches this
            ' query only through the coding system lookup.
            _Select += "WHERE (A.SL_PriceListH_ID = @SL_PriceListH_ID)" + vbCrLf
            _Select += "" + vbCrLf

            Dim Query_ As String = ""
            Query_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Query_ += Declare_q + vbCrLf
            Query_ += "SELECT * FROM " + vbCrLf
            Query_ += "(" + _Select + ")Q" + vbCrLf
            Query_ += "WHERE (1=1) " + vbCrLf
            ' Where_ can filter on output columns such as UnitPrice or CM_Good_ID_N, for example
            ' "AND UnitPrice > 0".
            Query_ += Where_ + vbCrLf
            Query_ += "" + vbCrLf
            ' Open happens after the whole batch text is built. A failure in string building would
            ' skip Open, and Finally would see a closed connection.
            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = Query_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The parameter name must match @SL_PriceListH_ID in _Select, or the server
                ' rejects the batch with an undeclared variable error.
                .Parameters.AddWithValue("@SL_PriceListH_ID", SL_PriceListH_ID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_PriceListD")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_PriceListD")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' When Fill succeeded, this is the detail result; an empty price list gives an empty
        ' table.
        Return iDataSet.Tables(0)
    End Function


    ''' <summary>
    ''' Returns the header of one pre-invoice document. It includes expiration fields and lookups
    ''' for sale center, delivery place, discount and tax captions, customer and marketer code and
    ''' name, and the inserting and updating users.
    ''' </summary>
    Function SL_BeforeInvoiceH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            Dim query_ As String = ""
            query_ += "SELECT A.DocNo" + vbCrLf
            query_ += ",A.FDate" + vbCrLf
            query_ += ",A.Conditions" + vbCrLf
            query_ += ",A.DiscountPercent" + vbCrLf
            query_ += ",A.DiscountTot" + vbCrLf
            query_ += ",A.TaxPercent" + vbCrLf
            query_ += ",A.TaxTot" + vbCrLf
            query_ += ",A.ExpirationDays" + vbCrLf
            query_ += ",A.ExpirationDate" + vbCrLf
            query_ += ",A.CountDetail" + vbCrLf
            query_ += ",A.SumItemTot" + vbCrLf
            query_ += ",A.SumDiscountItemTot" + vbCrLf
            query_ += ",A.SumTaxItemTot" + vbCrLf
            query_ += ",A.SumInvoiceIncreaseTot" + vbCrLf
            query_ += ",A.SumInvoiceDecreaseTot" + vbCrLf
            query_ += ",A.PayableTot" + vbCrLf
            query_ += ",A.RowDesc" + vbCrLf
            query_ += ",A.FDateInsert" + vbCrLf
            query_ += ",A.FDateUpdate" + vbCrLf
            query_ += ",A.FTimeInsert" + vbCrLf
            query_ += ",A.FTimeUpdate" + vbCrLf
            query_ += ",A.InsertServerDateTime" + vbCrLf
            query_ += ",A.UpdateServerDateTime" + vbCrLf
            query_ += ",A.RowUpdateVersion" + vbCrLf
            'Foreign Keys
            query_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            query_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            ' SL_SaleCenter is read once, yielding both its code and its name.
            query_ += ",SC.RowCode AS SL_SaleCenter_ID_C" + vbCrLf
            query_ += ",SC.RowName AS SL_SaleCenter_ID_N" + vbCrLf
            query_ += ",DP.RowName AS SL_DeliveryPlace_ID_N" + vbCrLf
            ' PR_Fix_PercentOrPrice is joined twice under different aliases. FPOP_1 resolves the
            ' discount setting and FPOP_2 the tax setting, each to its Caption.
            query_ += ",FPOP_1.Caption AS PR_Fix_PercentOrPrice_ID_Discount_N" + vbCrLf
            query_ += ",FPOP_2.Caption AS PR_Fix_PercentOrPrice_ID_Tax_N" + vbCrLf
            ' Customer and marketer are each resolved in two steps. The stored id points to a
            ' GN_Person_GN_Fix_PersonType row, which supplies RowCode. That row's GN_Person_ID
            ' then leads to GN_Person for RowName.
            query_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" + vbCrLf
            query_ += ",P_1.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" + vbCrLf
            query_ += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" + vbCrLf
            query_ += ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_Marketer_N" + vbCrLf
            query_ += "FROM SL_BeforeInvoiceH A" + vbCrLf
            query_ += "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" + vbCrLf
            query_ += "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" + vbCrLf
            ' The header columns joined here are SL_Fix_PercentOrPrice_ID_Discount and
            ' SL_Fix_PercentOrPrice_ID_Tax, matched against PR_Fix_PercentOrPrice rows.
            query_ += "LEFT JOIN PR_Fix_PercentOrPrice FPOP_1 ON A.SL_Fix_PercentOrPrice_ID_Discount = FPOP_1.RowID" + vbCrLf
            query_ += "LEFT JOIN PR_Fix_PercentOrPrice FPOP_2 ON A.SL_Fix_PercentOrPrice_ID_Tax = FPOP_2.RowID" + vbCrLf
            query_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" + vbCrLf
            ' This join depends on PFPT_1. If the customer link row is missing, both the customer
            ' code and the customer name are NULL.
            query_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" + vbCrLf
            query_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" + vbCrLf
            ' This mirrors the customer chain for the marketer through PFPT_2 and P_2.
            query_ += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            'Return Data
            query_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' The company and RowID filters sit inside Q. Where_ cannot widen the result beyond
            ' this document, only narrow it.
            query_ += "AND (A.RowID = @RowID)" + vbCrLf
            query_ += "" + vbCrLf

            Dim _Select As String = ""
            _Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            _Select += "SELECT * FROM " + vbCrLf
            _Select += "(" + query_ + ")Q" + vbCrLf
            _Select += "WHERE (1=1) " + vbCrLf
            ' Where_ may use any output column, including the alias names, for example "AND
            ' SL_SaleCenter_ID_C = '01'".
            _Select += Where_ + vbCrLf
            _Select += "" + vbCrLf

            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = _Select
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' This is a single result set after the SET statement, so Tables(0) is the header
            ' table.
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_BeforeInvoiceH")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_BeforeInvoiceH")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' The table holds zero or more rows, and it is empty when the document is missing or
        ' belongs to another company.
        Return iDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the top-level lines of one pre-invoice, given the header id, each with its sub-row
    ''' count. Unlike SL_InvoiceD, it does not select the line RowID and applies no ORDER BY. Row
    ''' order is therefore not fixed by the query, and Where_ cannot filter on RowID.
    ''' </summary>
    Function SL_BeforeInvoiceD(ByVal SL_BeforeInvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            ' This is the default coding system lookup for this company. It runs in the same
            ' batch, so the variable is visible to the barcode join below.
            Dim Declare_q As String = ""
            Declare_q += "DECLARE @CM_CodingSystems_ID AS INT" + vbCrLf
            Declare_q += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbCrLf
            Declare_q += "FROM CM_CodingSystems CS" + vbCrLf
            Declare_q += "WHERE (CS.IsDefault = 1)" + vbCrLf
            Declare_q += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Declare_q += "" + vbCrLf


            Dim _Select As String = ""
            _Select += "SELECT A.DiscountPercent" + vbCrLf
            _Select += ",A.DiscountTot" + vbCrLf
            _Select += ",A.TaxPercent" + vbCrLf
            _Select += ",A.TaxTot" + vbCrLf
            _Select += ",A.Quantity" + vbCrLf
            _Select += ",A.UnitPrice" + vbCrLf
            _Select += ",A.TotalPrice" + vbCrLf
            _Select += ",A.PayableTot" + vbCrLf
            _Select += ",A.RowDesc" + vbCrLf
            _Select += ",GC.Barcode" + vbCrLf
            _Select += ",G.RowName AS CM_Good_ID_N" + vbCrLf
            _Select += ",MU.RowName AS CM_MeasureUnit_ID_N" + vbCrLf
            _Select += ",GTNH.TechnicalNo" + vbCrLf
            ' Count_DocD counts SL_BeforeInvoiceD rows whose SL_BeforeInvoiceD_ID equals this
            ' line's RowID. A line with no sub-rows gets 0.
            _Select += ",(SELECT COUNT(*) FROM SL_BeforeInvoiceD DD WHERE (DD.SL_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" + vbCrLf
            _Select += "FROM SL_BeforeInvoiceD A " + vbCrLf
            _Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbCrLf
            ' The barcode join is limited to the default coding system. Lines whose good has no
            ' code there return a NULL Barcode.
            _Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbCrLf
            _Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" + vbCrLf
            _Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbCrLf
            _Select += "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" + vbCrLf
            ' Sub-rows are hidden here. They show up only as the Count_DocD figure on their parent
            ' line.
            _Select += "AND (A.SL_BeforeInvoiceD_ID IS NULL)" + vbCrLf
            _Select += "" + vbCrLf

            Dim Query_ As String = ""
            Query_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' Declare_q goes between the SET statement and the main SELECT. The variable must be
            ' declared and assigned before the query that reads it.
            Query_ += Declare_q + vbCrLf
            Query_ += "SELECT * FROM " + vbCrLf
            Query_ += "(" + _Select + ")Q" + vbCrLf
            Query_ += "WHERE (1=1) " + vbCrLf
            Query_ += Where_ + vbCrLf
            Query_ += "" + vbCrLf
            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = Query_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' Both parameters are needed in this batch. @GN_Company_ID feeds the coding system
                ' lookup, and @SL_BeforeInvoiceH_ID feeds the line filter.
                .Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' The assignment SELECT in Declare_q produces no result set, so the line rows are the
            ' first table.
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_BeforeInvoiceD")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_BeforeInvoiceD")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' When Fill succeeded, this is the filtered pre-invoice lines, possibly empty.
        Return iDataSet.Tables(0)
    End Function


    ''' <summary>
    ''' Returns the header of one sales return invoice: its amounts, totals, audit fields, and the
    ''' names of the inserting and updating users. No other lookup tables are joined for this
    ''' document type.
    ''' </summary>
    Function SL_InvoiceReturnH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            Dim query_ As String = ""
            query_ += "SELECT A.FDate" + vbCrLf
            query_ += ",A.DocNo" + vbCrLf
            query_ += ",A.Conditions" + vbCrLf
            query_ += ",A.DiscountPercent" + vbCrLf
            query_ += ",A.DiscountTot" + vbCrLf
            query_ += ",A.TaxPercent" + vbCrLf
            query_ += ",A.TaxTot" + vbCrLf
            query_ += ",A.CountDetail" + vbCrLf
            query_ += ",A.SumItemTot" + vbCrLf
            query_ += ",A.SumDiscountItemTot" + vbCrLf
            query_ += ",A.SumTaxItemTot" + vbCrLf
            query_ += ",A.SumInvoiceIncreaseTot" + vbCrLf
            query_ += ",A.SumInvoiceDecreaseTot" + vbCrLf
            query_ += ",A.PayableTot" + vbCrLf
            query_ += ",A.RowDesc" + vbCrLf
            query_ += ",A.FDateInsert" + vbCrLf
            query_ += ",A.FDateUpdate" + vbCrLf
            query_ += ",A.FTimeInsert" + vbCrLf
            query_ += ",A.FTimeUpdate" + vbCrLf
            query_ += ",A.InsertServerDateTime" + vbCrLf
            query_ += ",A.UpdateServerDateTime" + vbCrLf
            ' RowUpdateVersion is returned as stored alongside the audit dates and times.
            query_ += ",A.RowUpdateVersion" + vbCrLf
            'Foreign Keys
            query_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            query_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            ' The two user joins below are LEFT JOINs, so a header with unknown InsertedBy or
            ' UpdatedBy still comes back with NULL names.
            query_ += "FROM SL_InvoiceReturnH A" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            query_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            'Return Data
            query_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            ' The document must belong to the current company; otherwise the result is empty.
            query_ += "AND (A.RowID = @RowID)" + vbCrLf
            query_ += "" + vbCrLf

            Dim _Select As String = ""
            _Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            _Select += "SELECT * FROM " + vbCrLf
            _Select += "(" + query_ + ")Q" + vbCrLf
            _Select += "WHERE (1=1) " + vbCrLf
            ' Extra conditions from the caller apply to Q's output columns, for example "AND
            ' CountDetail > 0".
            _Select += Where_ + vbCrLf
            _Select += "" + vbCrLf

            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = _Select
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' The SET statement yields no rows, so the header SELECT fills Tables(0).
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_InvoiceReturnH")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_InvoiceReturnH")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' The returned table has the header columns and zero or more rows.
        Return iDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the top-level lines of one return invoice with their sub-row counts, ordered by line
    ''' RowID. Its structure matches SL_InvoiceD, over the SL_InvoiceReturnD table and its
    ''' SL_InvoiceReturnD_ID self-reference.
    ''' </summary>
    Function SL_InvoiceReturnD(ByVal SL_InvoiceReturnH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim iDataSet As New DataSet()
        Dim iDataAdapter As New SqlClient.SqlDataAdapter()
        Dim iSqlConnection As New SqlClient.SqlConnection(CnString)
        Dim iSqlCmdSelect As New SqlClient.SqlCommand()
        Try
            ' Resolves the company's default coding system for the barcode join. A company without
            ' one gets NULL barcodes on all lines.
            Dim Declare_q As String = ""
            Declare_q += "DECLARE @CM_CodingSystems_ID AS INT" + vbCrLf
            Declare_q += "SELECT @CM_CodingSystems_ID = CS.RowID" + vbCrLf
            Declare_q += "FROM CM_CodingSystems CS" + vbCrLf
            Declare_q += "WHERE (CS.IsDefault = 1)" + vbCrLf
            Declare_q += "AND (CS.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Declare_q += "" + vbCrLf

            Dim _Select As String = ""
            ' A.RowID is selected so that the outer ORDER BY and any Where_ condition can refer to
            ' it.
            _Select += "SELECT A.RowID" + vbCrLf
            _Select += ",A.DiscountPercent" + vbCrLf
            _Select += ",A.DiscountTot" + vbCrLf
            _Select += ",A.TaxPercent" + vbCrLf
            _Select += ",A.TaxTot" + vbCrLf
            _Select += ",A.Quantity" + vbCrLf
            _Select += ",A.UnitPrice" + vbCrLf
            _Select += ",A.TotalPrice" + vbCrLf
            _Select += ",A.PayableTot" + vbCrLf
            _Select += ",A.RowDesc" + vbCrLf
            _Select += ",GC.Barcode" + vbCrLf
            _Select += ",G.RowName AS CM_Good_ID_N" + vbCrLf
            _Select += ",MU.RowName AS CM_MeasureUnit_ID_N" + vbCrLf
            _Select += ",GTNH.TechnicalNo" + vbCrLf
            ' Each line's count covers rows pointing to it through SL_InvoiceReturnD_ID. For
            ' example, a returned line with one attached row shows Count_DocD = 1.
            _Select += ",(SELECT COUNT(*) FROM SL_InvoiceReturnD DD WHERE (DD.SL_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" + vbCrLf
            _Select += "FROM SL_InvoiceReturnD A " + vbCrLf
            _Select += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" + vbCrLf
            _Select += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" + vbCrLf
            _Select += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" + vbCrLf
            _Select += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" + vbCrLf
            _Select += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" + vbCrLf
            ' Keeps only parent lines; attached rows are counted above rather than listed.
            _Select += "AND (A.SL_InvoiceReturnD_ID IS NULL)" + vbCrLf
            _Select += "" + vbCrLf

            Dim Query_ As String = ""
            Query_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Query_ += Declare_q + vbCrLf
            Query_ += "SELECT * FROM " + vbCrLf
            Query_ += "(" + _Select + ")Q" + vbCrLf
            Query_ += "WHERE (1=1) " + vbCrLf
            Query_ += Where_ + vbCrLf
            ' The ordering follows Where_, so the caller's text must not end with its own ORDER BY
            ' clause.
            Query_ += "ORDER BY RowID ASC" + vbCrLf
            iSqlConnection.Open()
            With iSqlCmdSelect
                .Connection = iSqlConnection
                .CommandType = CommandType.Text
                .CommandText = Query_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The Long header id is bound as a parameter that matches @SL_InvoiceReturnH_ID in
                ' the inner select.
                .Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)
            End With
            iDataAdapter.SelectCommand = iSqlCmdSelect
            ' Only the final SELECT returns rows, so it becomes Tables(0).
            iDataAdapter.Fill(iDataSet)
        Catch SqlEx As SqlException
            With Err_
                .ErrDesc = SqlEx.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlEx.ErrorCode
                .ErrRutine = (ClassFullName_ & "SL_InvoiceReturnD")
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = (ClassFullName_ & "SL_InvoiceReturnD")
            End With
            Throw
        Finally
            iSqlCmdSelect.Dispose()
            iDataAdapter.Dispose()
            If iSqlConnection.State = ConnectionState.Open Then
                iSqlConnection.Close()
            End If
        End Try
        ' When Fill succeeded, this is the ordered list of return lines, empty when the header has
        ' none.
        Return iDataSet.Tables(0)
    End Function

End Class
End Namespace
