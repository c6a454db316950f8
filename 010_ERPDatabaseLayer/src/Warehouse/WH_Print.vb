Imports System.Data.SqlClient
Imports ERP_Common

Namespace Warehouse
    ''' <summary>
    ''' Builds read-only print queries for warehouse receipt, issue and request documents, one query
    ''' for a document header and one for its lines. Each function opens and closes its own
    ''' connection and filters on the current company from PublicVariables. Failures are recorded in
    ''' the shared PublicVariables.Err_ object. Most functions return the table with Persian display
    ''' captions set on its columns.
    ''' </summary>
    Public Class WH_Print
        ''' <summary>
        ''' Each catch block adds the method name to this prefix and stores the result in
        ''' Err_.ErrRutine, so the recorded error names the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Print."

        ''' <summary>
        ''' Returns the header row of an input (receipt) document whose RowID equals RowID_, with
        ''' its totals and lookup names. Where_ is added as raw SQL after "WHERE (1=1)" on the outer
        ''' query. It must therefore be empty or start with AND, and it can refer only to the column
        ''' aliases produced by the inner SELECT, such as Sum_TotalPrice or WH_Warehouse_ID_N.
        ''' </summary>
        Public Function WH_InputDocH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            ' All four objects are created before the Try so that the Finally block can dispose
            ' and close them on every exit path, including the early returns in the catch blocks.
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.FDate" & vbCrLf
                SQL_ &= ",A.DocNo" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",A.FDateInsert" & vbCrLf
                SQL_ &= ",A.FDateUpdate" & vbCrLf
                SQL_ &= ",A.FTimeInsert" & vbCrLf
                SQL_ &= ",A.FTimeUpdate" & vbCrLf
                SQL_ &= ",A.InsertServerDateTime" & vbCrLf
                SQL_ &= ",A.UpdateServerDateTime" & vbCrLf
                SQL_ &= ",A.RowUpdateVersion" & vbCrLf
                ' ISNULL turns a header with no qualifying lines into 0 instead of NULL. Example:
                ' three top-level lines priced 100, 250 and 50 give Sum_TotalPrice 400 and
                ' Count_DocD 3, and a header with no lines gives 0 and 0.
                SQL_ &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
                SQL_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
                ' The "_N" and "_C" aliases are the column names the caption block below looks up,
                ' so an alias changed here must also be changed there.
                SQL_ &= ",FIDHT.RowName AS WH_Fix_InputDocHType_ID_N" & vbCrLf
                SQL_ &= ",FIDHT_2.RowName AS WH_Fix_InputDocHType_2_ID_N" & vbCrLf
                SQL_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
                ' The stock clerk's display name comes through two joins: the header's
                ' WH_StockClerk_ID leads to WH_StockClerk, and that row's GN_Person_ID leads to
                ' the GN_Person row aliased P_SC.
                SQL_ &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
                SQL_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SQL_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM WH_InputDocH A " & vbCrLf
                ' This derived table sums TotalPrice and counts lines per header over all input
                ' documents of the company. The outer WHERE later keeps only the requested header.
                SQL_ &= "LEFT JOIN " & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT A.WH_InputDocH_ID" & vbCrLf
                SQL_ &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
                SQL_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
                SQL_ &= "FROM dbo.WH_InputDocD A" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Only top-level lines are aggregated. A row whose WH_InputDocD_ID is set points
                ' at a parent line (see the component count in WH_InputDocD), so leaving this
                ' filter out would add component prices and counts on top of their parent line.
                SQL_ &= "AND (A.WH_InputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "GROUP BY A.WH_InputDocH_ID" & vbCrLf
                SQL_ &= ")DD" & vbCrLf
                SQL_ &= "ON A.RowID = DD.WH_InputDocH_ID" & vbCrLf
                ' Every lookup is a LEFT JOIN, so a missing or dangling reference leaves that name
                ' column NULL instead of dropping the header row.
                SQL_ &= "LEFT JOIN WH_Fix_InputDocHType FIDHT ON A.WH_Fix_InputDocHType_ID = FIDHT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Fix_InputDocHType_2 FIDHT_2 ON A.WH_Fix_InputDocHType_2_ID = FIDHT_2.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' The company filter appears both here and inside the aggregate, and both use the
                ' same @GN_Company_ID parameter.
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.RowID = @RowID)" & vbCrLf
                SQL_ &= "" & vbCrLf
                Dim strSql_ As String = ""
                ' READ UNCOMMITTED lets this report read rows without waiting on locks held by
                ' open write transactions, at the cost of possibly showing uncommitted changes.
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The inner query is wrapped as derived table Q so the caller's Where_ can filter
                ' on computed aliases. The always-true "(1=1)" lets Where_ be appended as "AND
                ' ..." or left empty without changing the syntax.
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf
                ' The connection is opened only after the SQL text is complete. If Open throws,
                ' the Exception catch records it and the Finally skips Close because State is not
                ' Open.
                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    ' The company id comes from the global current-company object, so every call
                    ' is limited to the company selected in the application at that moment.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' RowID_ is a Long, so AddWithValue types the parameter as bigint.
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                dataAdapter_.SelectCommand = cmd
                ' Fill builds the table's columns from the result schema even when no row matches,
                ' so the caption block below still finds every column for an unknown RowID_.
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message
                ' ErrNumber is stored as text in the form "<VB
                ' Err.Number>/<SqlException.ErrorCode>".
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_InputDocH"
                Return dataTable_
            Catch Exc As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_InputDocH"
                Return dataTable_
            Finally
                ' Cleanup runs on success and after either catch block has returned.
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' Captions are set only after a successful fill. Item returns Nothing for an unknown
            ' name, so a caption line whose column is no longer selected fails here.
            With dataTable_.Columns
                .Item("FDate").Caption = "تاریخ رسید"
                .Item("DocNo").Caption = "شماره رسید"
                .Item("Sum_TotalPrice").Caption = "جمع مبلغ"
                .Item("Count_DocD").Caption = "تعداد اقلام رسید"
                .Item("WH_Fix_InputDocHType_ID_N").Caption = "نوع رسید"
                .Item("WH_Fix_InputDocHType_2_ID_N").Caption = "نحوه تحویل"
                .Item("WH_Warehouse_ID_N").Caption = "انبار"
                .Item("WH_StockClerk_ID_N").Caption = "انباردار"
                .Item("GN_Person_ID_C").Caption = "کد تحویل دهنده"
                .Item("GN_Person_ID_N").Caption = "نام تحویل دهنده"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("FDateInsert").Caption = "تاریخ ثبت رکورد"
                .Item("FDateUpdate").Caption = "تاریخ ویرایش رکورد"
                .Item("FTimeInsert").Caption = "زمان ثبت رکورد"
                .Item("FTimeUpdate").Caption = "زمان ویرایش رکورد"
                .Item("InsertServerDateTime").Caption = "تاریخ و زمان ثبت رکورد در سرور"
                .Item("UpdateServerDateTime").Caption = "تاریخ و زمان ویرایش رکورد در سرور"
                .Item("RowUpdateVersion").Caption = "نسخه رکورد"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With
            Return dataTable_
        End Function

        ''' <summary>
        ''' Returns the top-level lines of one input document. Each line carries the barcode from
        ''' the company's default coding system, lookup names and the number of component rows
        ''' beneath it. Where_ follows the same rules as in WH_InputDocH and applies to the aliases
        ''' of this inner SELECT.
        ''' </summary>
        Public Function WH_InputDocD(ByVal WH_InputDocH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                ' This SQL is sent ahead of the main SELECT in the same batch, so the variable it
                ' declares is in scope when the barcode join uses it.
                Dim SQL_CM_CodingSystems_ID As String = ""
                SQL_CM_CodingSystems_ID &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                ' If the company has no default coding system, the variable stays NULL, the
                ' barcode join condition never matches, and Barcode is NULL on every line. If
                ' several rows are marked default, the assignment keeps the value from one of
                ' them.
                SQL_CM_CodingSystems_ID &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL_CM_CodingSystems_ID &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL_CM_CodingSystems_ID &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "" & vbCrLf

                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.Quantity" & vbCrLf
                SQL_ &= ",A.UnitPrice" & vbCrLf
                SQL_ &= ",A.TotalPrice" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",GC.Barcode" & vbCrLf
                SQL_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SQL_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SQL_ &= ",GTNH.TechnicalNo" & vbCrLf
                ' This correlated count gives the number of rows that name this line as their
                ' parent through WH_InputDocD_ID. Example: a kit line with four component rows
                ' shows 4, and a plain line shows 0.
                SQL_ &= ",(SELECT COUNT(*) FROM WH_InputDocD DD WHERE (DD.WH_InputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SQL_ &= "FROM WH_InputDocD A " & vbCrLf
                SQL_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                ' The barcode join matches on both the good and the default coding system. A good
                ' with several codes in that system therefore appears once per code, and a good
                ' with none gets a NULL Barcode.
                SQL_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.WH_InputDocH_ID = @WH_InputDocH_ID)" & vbCrLf
                ' Component rows are excluded here; they show up only through the Count_DocD value
                ' of their parent line.
                SQL_ &= "AND (A.WH_InputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The batch runs in this order: the isolation setting, then the variable
                ' declaration and assignment, then the result query. Only the last statement
                ' returns rows, so Fill's table holds the detail lines.
                strSql_ &= SQL_CM_CodingSystems_ID & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf
                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The header id is the only document-specific parameter; @CM_CodingSystems_ID
                    ' is a local T-SQL variable and is not supplied from .NET.
                    .Parameters.AddWithValue("@WH_InputDocH_ID", WH_InputDocH_ID_)
                End With
                dataAdapter_.SelectCommand = cmd
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_InputDocD"
                Return dataTable_
            Catch Exc As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_InputDocD"
                Return dataTable_
            Finally
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' Caption names must match the aliases of the inner SELECT exactly; the component
            ' count reuses the alias Count_DocD.
            With dataTable_.Columns
                .Item("Quantity").Caption = "مقدار"
                .Item("UnitPrice").Caption = "بهای واحد"
                .Item("TotalPrice").Caption = "جمع مبلغ"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("Barcode").Caption = "بارکد"
                .Item("CM_Good_ID_N").Caption = "نام کالا"
                .Item("CM_MeasureUnit_ID_N").Caption = "واحد اندازه گیری"
                .Item("TechnicalNo").Caption = "شماره فنی"
                .Item("Count_DocD").Caption = "تعداد اجزاء مجموعه کالا"
            End With
            Return dataTable_
        End Function

        ''' <summary>
        ''' Returns the header of an output (issue) document with totals and lookup names. Unlike
        ''' the other functions, it fills a DataSet, sets no captions, and rethrows errors after
        ''' recording them. Where_ follows the same rules as in WH_InputDocH.
        ''' </summary>
        Public Function WH_OutputDocH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.FDate" & vbCrLf
                SQL_ &= ",A.DocNo" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",A.FDateInsert" & vbCrLf
                SQL_ &= ",A.FDateUpdate" & vbCrLf
                SQL_ &= ",A.FTimeInsert" & vbCrLf
                SQL_ &= ",A.FTimeUpdate" & vbCrLf
                SQL_ &= ",A.InsertServerDateTime" & vbCrLf
                SQL_ &= ",A.UpdateServerDateTime" & vbCrLf
                SQL_ &= ",A.RowUpdateVersion" & vbCrLf
                ' Same aggregate pattern as the input header: totals and counts cover top-level
                ' output lines only, and a header with no lines shows 0 and 0.
                SQL_ &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
                SQL_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
                SQL_ &= ",FODHT.RowName AS WH_Fix_OutputDocHType_ID_N" & vbCrLf
                SQL_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
                SQL_ &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
                SQL_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SQL_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM WH_OutputDocH A " & vbCrLf
                SQL_ &= "LEFT JOIN " & vbCrLf
                SQL_ &= "(" & vbCrLf
                ' This aggregate covers every output document of the company before the outer
                ' WHERE narrows the result to @RowID.
                SQL_ &= "SELECT A.WH_OutputDocH_ID" & vbCrLf
                SQL_ &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
                SQL_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
                SQL_ &= "FROM dbo.WH_OutputDocD A" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "GROUP BY A.WH_OutputDocH_ID" & vbCrLf
                SQL_ &= ")DD" & vbCrLf
                SQL_ &= "ON A.RowID = DD.WH_OutputDocH_ID" & vbCrLf
                ' Only the fixed output type is joined for the document type; the extended header
                ' query WH_OutputDocH_2 adds further lookups.
                SQL_ &= "LEFT JOIN WH_Fix_OutputDocHType FODHT ON A.WH_Fix_OutputDocHType_ID = FODHT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.RowID = @RowID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf

                ' Same execution sequence as the other functions: open, assign the command text,
                ' add the company and row parameters, then fill.
                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                da.SelectCommand = cmd
                ' Filling a DataSet creates a new table for the result set; its column captions
                ' default to the column names.
                da.Fill(ds)
            Catch SQLExc As SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocH"
                Throw
            Catch Exc As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocH"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' Tables(0) is the table Fill created for the final SELECT. This line is reached only
            ' when no exception occurred, because both catch blocks rethrow.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the top-level lines of one output document, like WH_InputDocD, plus the number
        ''' of the warehouse request each line fulfils. Errors are recorded and rethrown, no
        ''' captions are set, and Where_ follows the same rules as in the other functions.
        ''' </summary>
        Public Function WH_OutputDocD(ByVal WH_OutputDocH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                ' Same default-coding-system lookup as in the input lines; a missing default gives
                ' NULL barcodes.
                Dim SQL_CM_CodingSystems_ID As String = ""
                SQL_CM_CodingSystems_ID &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL_CM_CodingSystems_ID &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL_CM_CodingSystems_ID &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL_CM_CodingSystems_ID &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "" & vbCrLf

                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.Quantity" & vbCrLf
                SQL_ &= ",A.UnitPrice" & vbCrLf
                SQL_ &= ",A.TotalPrice" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",GC.Barcode" & vbCrLf
                SQL_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SQL_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SQL_ &= ",GTNH.TechnicalNo" & vbCrLf
                ' Counts child output rows whose WH_OutputDocD_ID points at this line, giving 0
                ' for a line without components.
                SQL_ &= ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                ' The request number is reached in two steps: the output line's
                ' WH_RequestFromWarehouseD_ID leads to the request line, and that line's header
                ' supplies DocNo. It is NULL for lines not tied to a request.
                SQL_ &= ",RFWH.DocNo AS RFWH_DocNo" & vbCrLf
                SQL_ &= "FROM WH_OutputDocD A " & vbCrLf
                SQL_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                ' Both request joins are LEFT JOINs, so lines without a request link are kept.
                SQL_ &= "LEFT JOIN WH_RequestFromWarehouseD RFWD ON A.WH_RequestFromWarehouseD_ID = RFWD.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_RequestFromWarehouseH RFWH ON RFWD.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.WH_OutputDocH_ID = @WH_OutputDocH_ID)" & vbCrLf
                ' Only top-level output lines are returned.
                SQL_ &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= SQL_CM_CodingSystems_ID & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_OutputDocH_ID", WH_OutputDocH_ID_)
                End With
                da.SelectCommand = cmd
                ' Fill places the rows of the final SELECT in the DataSet's first table.
                da.Fill(ds)
            Catch SQLExc As SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocD"
                Throw
            Catch Exc As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocD"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' Reached only on success; the table keeps its default captions.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the header of a warehouse request, including its RowID, with a line count, the
        ''' requesting organisational unit and the requesting person. Captions are set, and errors
        ''' are recorded in Err_ and returned as an uncaptioned table. Where_ follows the same rules
        ''' as in the other functions.
        ''' </summary>
        Public Function WH_RequestFromWarehouseH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.RowID" & vbCrLf
                SQL_ &= ",A.FDate" & vbCrLf
                SQL_ &= ",A.DocNo" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",A.FDateInsert" & vbCrLf
                SQL_ &= ",A.FDateUpdate" & vbCrLf
                SQL_ &= ",A.FTimeInsert" & vbCrLf
                SQL_ &= ",A.FTimeUpdate" & vbCrLf
                SQL_ &= ",A.InsertServerDateTime" & vbCrLf
                SQL_ &= ",A.UpdateServerDateTime" & vbCrLf
                SQL_ &= ",A.RowUpdateVersion" & vbCrLf
                ' Only a line count is computed here, with no price total. ISNULL makes a request
                ' without top-level lines show 0.
                SQL_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
                SQL_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
                ' The organisational unit is shown by its full code and full name, as stored in
                ' HO_OrganizationChart.
                SQL_ &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf
                SQL_ &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf
                ' The code is taken from the person/person-type link row itself, while the name is
                ' taken from GN_Person through that same link.
                SQL_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                SQL_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM WH_RequestFromWarehouseH A " & vbCrLf
                SQL_ &= "LEFT JOIN " & vbCrLf
                SQL_ &= "(" & vbCrLf
                ' Counts top-level request lines per request header for the company; component
                ' rows are left out.
                SQL_ &= "SELECT A.WH_RequestFromWarehouseH_ID" & vbCrLf
                SQL_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
                SQL_ &= "FROM dbo.WH_RequestFromWarehouseD A" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" & vbCrLf
                SQL_ &= "GROUP BY A.WH_RequestFromWarehouseH_ID" & vbCrLf
                SQL_ &= ")DD" & vbCrLf
                SQL_ &= "ON A.RowID = DD.WH_RequestFromWarehouseH_ID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbCrLf
                ' The requester is reached through GN_Person_GN_Fix_PersonType, and no person-type
                ' filter is applied here, unlike WH_OutputDocH_2.
                SQL_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' @RowID is matched against the request header's RowID.
                SQL_ &= "AND (A.RowID = @RowID)" & vbCrLf
                SQL_ &= "" & vbCrLf
                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping in Q lets Where_ filter on aliases such as HO_OrganizationChart_ID_N.
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf
                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                dataAdapter_.SelectCommand = cmd
                ' An unknown RowID_ yields an empty table that still has every column, so the
                ' caption block runs without error.
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_RequestFromWarehouseH"
                Return dataTable_
            Catch Exc As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_RequestFromWarehouseH"
                Return dataTable_
            Finally
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' This function also captions RowID, which it selects and the other header queries do
            ' not.
            With dataTable_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("FDate").Caption = "تاریخ درخواست"
                .Item("DocNo").Caption = "شماره درخواست"
                .Item("Count_DocD").Caption = "تعداد اقلام درخواست"
                .Item("WH_Warehouse_ID_N").Caption = "نام انبار"
                .Item("HO_OrganizationChart_ID_C").Caption = "کد واحد سازمانی درخواست کننده"
                .Item("HO_OrganizationChart_ID_N").Caption = "نام واحد سازمانی درخواست کننده"
                .Item("GN_Person_GN_Fix_PersonType_ID_C").Caption = "کد پرسنلی شخص درخواست کننده"
                .Item("GN_Person_ID_N").Caption = "نام شخص درخواست کننده"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
                .Item("FDateInsert").Caption = "تاریخ ثبت رکورد"
                .Item("FTimeInsert").Caption = "زمان ثبت رکورد"
                .Item("InsertServerDateTime").Caption = "تاریخ ثبت رکورد به میلادی"
                .Item("FDateUpdate").Caption = "تاریخ آخرین ویرایش رکورد"
                .Item("FTimeUpdate").Caption = "زمان آخرین ویرایش رکورد"
                .Item("UpdateServerDateTime").Caption = "زمان آخرین ویرایش رکورد به میلادی"
                .Item("RowUpdateVersion").Caption = "نسخه رکورد"
            End With
            Return dataTable_
        End Function

        ''' <summary>
        ''' Returns the top-level lines of one warehouse request. Each line carries its rejection
        ''' flag and reason, the barcode from the default coding system, its component count and the
        ''' quantity already issued against it. Where_ can filter on any of these aliases, for
        ''' example on NotAccepted_Bit or Sum_Delivered.
        ''' </summary>
        Public Function WH_RequestFromWarehouseD(ByVal WH_RequestFromWarehouseH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                ' Same default-coding-system variable as in the other detail queries; the barcode
                ' is NULL when no default exists.
                Dim SQL_CM_CodingSystems_ID As String = ""
                SQL_CM_CodingSystems_ID &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL_CM_CodingSystems_ID &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL_CM_CodingSystems_ID &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL_CM_CodingSystems_ID &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "" & vbCrLf

                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.RowID" & vbCrLf
                SQL_ &= ",A.Quantity" & vbCrLf
                SQL_ &= ",A.NotAcceptedReason" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                ' ISNULL maps a NULL rejection flag to 0, so filters and displays treat it as "not
                ' rejected".
                SQL_ &= ",ISNULL(A.NotAccepted,0) AS NotAccepted_Bit" & vbCrLf
                SQL_ &= ",GC.Barcode" & vbCrLf
                SQL_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SQL_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SQL_ &= ",GTNH.TechnicalNo" & vbCrLf
                ' Counts component rows that name this request line as their parent.
                SQL_ &= ",(SELECT COUNT(*) FROM WH_RequestFromWarehouseD DD WHERE (DD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                ' Sums Quantity over every output row linked to this request line, across all
                ' output documents. This subquery has no company or top-level filter, so any
                ' output row carrying this line's id is counted. Example: requested 10, issued 4
                ' on one document and 3 on another gives Sum_Delivered 7, and no issues gives 0.
                SQL_ &= ",(SELECT ISNULL(SUM(OPDD.Quantity),0) FROM WH_OutputDocD OPDD WHERE (OPDD.WH_RequestFromWarehouseD_ID = A.RowID)) AS Sum_Delivered" & vbCrLf
                SQL_ &= "FROM WH_RequestFromWarehouseD A " & vbCrLf
                SQL_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.WH_RequestFromWarehouseH_ID = @WH_RequestFromWarehouseH_ID)" & vbCrLf
                ' Only top-level request lines are returned; components appear through Count_DocD.
                SQL_ &= "AND (A.WH_RequestFromWarehouseD_ID IS NULL)" & vbCrLf
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The variable declaration comes before the SELECT so the barcode join can read
                ' it.
                strSql_ &= SQL_CM_CodingSystems_ID & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf
                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The header id limits the result to this request's lines, together with the
                    ' company filter.
                    .Parameters.AddWithValue("@WH_RequestFromWarehouseH_ID", WH_RequestFromWarehouseH_ID_)
                End With
                dataAdapter_.SelectCommand = cmd
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_RequestFromWarehouseD"
                Return dataTable_
            Catch Exc As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_RequestFromWarehouseD"
                Return dataTable_
            Finally
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' Captions cover all eleven selected columns, including the computed NotAccepted_Bit
            ' and Sum_Delivered.
            With dataTable_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("Quantity").Caption = "مقدار"
                .Item("NotAccepted_Bit").Caption = "تایید نشد"
                .Item("NotAcceptedReason").Caption = "دلیل عدم تایید"
                .Item("Barcode").Caption = "بارکد کالا"
                .Item("CM_Good_ID_N").Caption = "نام کالا"
                .Item("CM_MeasureUnit_ID_N").Caption = "واحد اندازه گیری کالا"
                .Item("TechnicalNo").Caption = "شماره فنی کالا"
                .Item("Count_DocD").Caption = "تعداد اجزاء مجموعه کالا"
                .Item("Sum_Delivered").Caption = "مقدار تحویل شده"
                .Item("RowDesc").Caption = "توضیحات"
            End With
            Return dataTable_
        End Function

        ''' <summary>
        ''' Returns an extended output document header: the fields of WH_OutputDocH plus the
        ''' destination, the receiving unit and person, the category, the accounting type and the
        ''' target warehouse. Unlike WH_OutputDocH, it returns a captioned DataTable and reports
        ''' errors through Err_ instead of rethrowing. Where_ follows the same rules as in the other
        ''' functions.
        ''' </summary>
        Public Function WH_OutputDocH_2(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.FDate" & vbCrLf
                SQL_ &= ",A.DocNo" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",A.FDateInsert" & vbCrLf
                SQL_ &= ",A.FDateUpdate" & vbCrLf
                SQL_ &= ",A.FTimeInsert" & vbCrLf
                SQL_ &= ",A.FTimeUpdate" & vbCrLf
                SQL_ &= ",A.InsertServerDateTime" & vbCrLf
                SQL_ &= ",A.UpdateServerDateTime" & vbCrLf
                SQL_ &= ",A.RowUpdateVersion" & vbCrLf
                ' Totals and line counts come from the same top-level-only aggregate over
                ' WH_OutputDocD as in WH_OutputDocH.
                SQL_ &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
                SQL_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
                SQL_ &= ",FODHT.RowName AS WH_Fix_OutputDocHType_ID_N" & vbCrLf
                SQL_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
                SQL_ &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
                SQL_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SQL_ &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                ' The destination label is taken from the Caption column of the fixed destination
                ' table, not from a RowName.
                SQL_ &= ",FODHD.Caption AS WH_Fix_OutputDocHDestination_ID_N" & vbCrLf
                SQL_ &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf
                SQL_ &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf
                ' These two columns describe the receiving person inside the unit and come from
                ' P_2. GN_Person_ID_C and GN_Person_ID_N come from the document's own
                ' GN_Person_ID.
                SQL_ &= ",P_2.RowCode AS Personnel_GN_Person_ID_C" & vbCrLf
                SQL_ &= ",P_2.RowName AS Personnel_GN_Person_ID_N" & vbCrLf
                SQL_ &= ",ODT.RowName AS WH_OutputDocHType_ID_N" & vbCrLf
                SQL_ &= ",ODTA.RowName AS WH_OutputDocHTypeAccounting_ID_N" & vbCrLf
                SQL_ &= ",WH_2.RowName AS WH_Warehouse_ID_To_N" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM WH_OutputDocH A " & vbCrLf
                SQL_ &= "LEFT JOIN " & vbCrLf
                SQL_ &= "(" & vbCrLf
                SQL_ &= "SELECT A.WH_OutputDocH_ID" & vbCrLf
                SQL_ &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
                SQL_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
                SQL_ &= "FROM dbo.WH_OutputDocD A" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "GROUP BY A.WH_OutputDocH_ID" & vbCrLf
                SQL_ &= ")DD" & vbCrLf
                SQL_ &= "ON A.RowID = DD.WH_OutputDocH_ID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Fix_OutputDocHType FODHT ON A.WH_Fix_OutputDocHType_ID = FODHT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                ' Each of these lookups is a LEFT JOIN, so a document that leaves a destination,
                ' unit, category or target warehouse empty still returns its row.
                SQL_ &= "LEFT JOIN WH_Fix_OutputDocHDestination FODHD ON A.WH_Fix_OutputDocHDestination_ID = FODHD.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbCrLf
                ' A person-type link matches only when its GN_Fix_PersonType_ID is 4; for any
                ' other link row, the Personnel_ columns come back NULL.
                SQL_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID AND PFPT.GN_Fix_PersonType_ID = 4" & vbCrLf
                SQL_ &= "LEFT JOIN GN_Person P_2 ON PFPT.GN_Person_ID = P_2.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_OutputDocHType ODT ON A.WH_OutputDocHType_ID = ODT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_OutputDocHTypeAccounting ODTA ON A.WH_OutputDocHTypeAccounting_ID = ODTA.RowID" & vbCrLf
                ' WH_Warehouse is joined a second time as WH_2, through WH_Warehouse_ID_To, so the
                ' target warehouse name does not clash with the source warehouse in WH.
                SQL_ &= "LEFT JOIN WH_Warehouse WH_2 ON A.WH_Warehouse_ID_To = WH_2.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Both the header filter and the inner aggregate use the current company's id.
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.RowID = @RowID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf

                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                dataAdapter_.SelectCommand = cmd
                ' A DataTable is filled directly here, so the caption block can run on it after
                ' success.
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocH"
                Return dataTable_
            Catch Exc As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocH"
                Return dataTable_
            Finally
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' The captions cover all 27 selected columns, and every name must match an alias in
            ' the SELECT above.
            With dataTable_.Columns
                .Item("FDate").Caption = "تاریخ حواله"
                .Item("DocNo").Caption = "شماره حواله"
                .Item("Sum_TotalPrice").Caption = "جمع مبلغ"
                .Item("Count_DocD").Caption = "تعداد اقلام رسید"
                .Item("WH_Fix_OutputDocHType_ID_N").Caption = "نوع حواله"
                .Item("WH_Warehouse_ID_N").Caption = "انبار"
                .Item("WH_StockClerk_ID_N").Caption = "انباردار"
                .Item("GN_Person_ID_C").Caption = "کد تحویل گیرنده برون سازمانی"
                .Item("GN_Person_ID_N").Caption = "نام تحویل گیرنده برون سازمانی"
                .Item("WH_Fix_OutputDocHDestination_ID_N").Caption = "مقصد حواله"
                .Item("HO_OrganizationChart_ID_C").Caption = "کد واحد تحویل گیرنده"
                .Item("HO_OrganizationChart_ID_N").Caption = "نام واحد تحویل گیرنده"
                .Item("Personnel_GN_Person_ID_C").Caption = "کد شخص تحویل گیرنده در واحد"
                .Item("Personnel_GN_Person_ID_N").Caption = "نام شخص تحویل گیرنده در واحد"
                .Item("WH_OutputDocHType_ID_N").Caption = "دسته بندی"
                .Item("WH_OutputDocHTypeAccounting_ID_N").Caption = "نوع حواله از نظر حسابداری"
                .Item("WH_Warehouse_ID_To_N").Caption = "انبار مقصد در انتقال به انبار دیگر"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("FDateInsert").Caption = "تاریخ ثبت رکورد"
                .Item("FDateUpdate").Caption = "تاریخ ویرایش رکورد"
                .Item("FTimeInsert").Caption = "زمان ثبت رکورد"
                .Item("FTimeUpdate").Caption = "زمان ویرایش رکورد"
                .Item("InsertServerDateTime").Caption = "تاریخ و زمان ثبت رکورد در سرور"
                .Item("UpdateServerDateTime").Caption = "تاریخ و زمان ویرایش رکورد در سرور"
                .Item("RowUpdateVersion").Caption = "نسخه رکورد"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With
            Return dataTable_
        End Function

        ''' <summary>
        ''' Returns the lines of an output document using the same query as WH_OutputDocD, but as a
        ''' captioned DataTable, with errors recorded in Err_ and not rethrown.
        ''' </summary>
        Public Function WH_OutputDocD_2(ByVal WH_OutputDocH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataTable_ As New DataTable
            Dim dataAdapter_ As New SqlDataAdapter
            Dim sqlConnection_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                ' The default-coding-system variable is declared and set before the main query, as
                ' in the other detail functions.
                Dim SQL_CM_CodingSystems_ID As String = ""
                SQL_CM_CodingSystems_ID &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SQL_CM_CodingSystems_ID &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SQL_CM_CodingSystems_ID &= "FROM CM_CodingSystems CS" & vbCrLf
                SQL_CM_CodingSystems_ID &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_CM_CodingSystems_ID &= "" & vbCrLf

                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.Quantity" & vbCrLf
                SQL_ &= ",A.UnitPrice" & vbCrLf
                SQL_ &= ",A.TotalPrice" & vbCrLf
                SQL_ &= ",A.RowDesc" & vbCrLf
                SQL_ &= ",GC.Barcode" & vbCrLf
                SQL_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SQL_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SQL_ &= ",GTNH.TechnicalNo" & vbCrLf
                SQL_ &= ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                ' The request number is NULL for output lines that do not reference a request
                ' line.
                SQL_ &= ",RFWH.DocNo AS RFWH_DocNo" & vbCrLf
                SQL_ &= "FROM WH_OutputDocD A " & vbCrLf
                SQL_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                ' The request line and its header are both LEFT JOINed, so unlinked output lines
                ' are kept.
                SQL_ &= "LEFT JOIN WH_RequestFromWarehouseD RFWD ON A.WH_RequestFromWarehouseD_ID = RFWD.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN WH_RequestFromWarehouseH RFWH ON RFWD.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
                SQL_ &= "WHERE (A.WH_OutputDocH_ID = @WH_OutputDocH_ID)" & vbCrLf
                ' Component rows are excluded and appear only as each parent's Count_DocD.
                SQL_ &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "" & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The batch order is the isolation setting, then the variable setup, then the
                ' final SELECT; only the last statement returns rows.
                strSql_ &= SQL_CM_CodingSystems_ID & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & SQL_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= "" & vbCrLf

                sqlConnection_.Open()
                cmd.Connection = sqlConnection_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The output header id and the company id are the only parameters sent from
                    ' .NET.
                    .Parameters.AddWithValue("@WH_OutputDocH_ID", WH_OutputDocH_ID_)
                End With
                dataAdapter_.SelectCommand = cmd
                dataAdapter_.Fill(dataTable_)
            Catch SQLExc As SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocD"
                Return dataTable_
            Catch Exc As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "WH_OutputDocD"
                Return dataTable_
            Finally
                cmd.Dispose()
                dataAdapter_.Dispose()
                If sqlConnection_.State = ConnectionState.Open Then sqlConnection_.Close()
            End Try
            ' RFWH_DocNo is captioned first here, but caption order has no effect on the table's
            ' column order, which follows the SELECT.
            With dataTable_.Columns
                .Item("RFWH_DocNo").Caption = "شماره درخواست مربوطه"
                .Item("Quantity").Caption = "مقدار"
                .Item("UnitPrice").Caption = "بهای واحد"
                .Item("TotalPrice").Caption = "جمع مبلغ"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("Barcode").Caption = "بارکد"
                .Item("CM_Good_ID_N").Caption = "نام کالا"
                .Item("CM_MeasureUnit_ID_N").Caption = "واحد اندازه گیری"
                .Item("TechnicalNo").Caption = "شماره فنی"
                .Item("Count_DocD").Caption = "تعداد اجزاء مجموعه کالا"
            End With
            Return dataTable_
        End Function

    End Class
End Namespace
