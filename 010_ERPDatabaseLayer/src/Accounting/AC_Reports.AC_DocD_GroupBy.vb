Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums

Namespace Accounting


    Partial Public Class AC_Reports


#Region "AC_DocD GroupBy"

        ''' <summary>
        ''' Runs SELECT-only summary queries over AC_DocD rows and returns each result as a
        ''' DataTable of SUM(BedTot) and SUM(BesTot). The sums are grouped by financial year, by
        ''' AC_AccountTree_ID, by the level-1 or level-2 account that AC_AccountTreePath gives for
        ''' each row's account, or by system. Every method builds a grouped query, wraps it as
        ''' derived table Q so the caller's Where_ and SortFileds_ can use Q's column names, then
        ''' opens a new connection, binds parameters and fills the table. Company and financial year
        ''' are read from shared PublicVariables objects, so these must be set before any call.
        ''' Failures are not rethrown: they are written to PublicVariables.Err_ and the table is
        ''' still returned.
        ''' </summary>
        Public Function AC_AutoDoc_AC_DocD_GroupBy_FinancialYear(
                                           GN_Fix_Systems_ID_ As Integer,
                                           AC_Fix_AutoDoc_ID_ As Integer,
                                           Where_ As String,
                                           SortFileds_ As String) As DataTable
            ' The table is created before Try so it can still be returned when the query fails.
            ' The connection string is read from PublicVariables.CnString each time the method is
            ' called.
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm As New SqlCommand()

            Try
                Dim QuerySTR As String = ""

                ' This inner query groups by financial year across the whole company. Unlike the
                ' other methods here, it is not limited to the current financial year.
                QuerySTR &= "SELECT " & vbNewLine
                QuerySTR &= "A.AC_FinancialYear_ID" & vbNewLine
                QuerySTR &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                QuerySTR &= ",SUM(A.BedTot) AS SumBedTot" & vbNewLine
                QuerySTR &= ",SUM(A.BesTot) AS SumBesTot" & vbNewLine
                QuerySTR &= "FROM AC_DocD A" & vbNewLine
                ' Only FY supplies a selected column and only FAD is used in a filter. The H, AT,
                ' AF and FS joins add no column to this result.
                QuerySTR &= "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN GN_Fix_Systems FS ON FAD.GN_Fix_Systems_ID = FS.RowID" & vbNewLine
                QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                ' The value -1 turns this filter off. Because the test is on FAD, a row with no
                ' matching AC_Fix_AutoDoc row has a null FAD.GN_Fix_Systems_ID. Such a row is
                ' therefore dropped whenever this filter is active: a value of 5 keeps only rows
                ' that reach system 5 through their AC_Fix_AutoDoc row.
                If GN_Fix_Systems_ID_ <> -1 Then
                    QuerySTR &= "AND (FAD.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbNewLine
                End If

                ' The value -1 also turns this filter off; any other value keeps only rows with
                ' that AC_Fix_AutoDoc_ID. The two filters can be combined.
                If AC_Fix_AutoDoc_ID_ <> -1 Then
                    QuerySTR &= "AND (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
                End If

                ' FY.RowName has to appear in the GROUP BY for SQL Server to allow it in the
                ' select list next to the aggregates.
                QuerySTR &= "GROUP BY A.AC_FinancialYear_ID, FY.RowName" & vbNewLine


                Dim str_SqlCmd As String = ""

                ' Under READ UNCOMMITTED the sums can include rows written by transactions that
                ' have not yet committed.
                str_SqlCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                str_SqlCmd &= "SELECT * FROM " & vbNewLine
                ' Wrapping the grouped query as Q lets Where_ and SortFileds_ refer to output
                ' names such as SumBedTot or AC_FinancialYear_ID_N. It also lets Where_ filter on
                ' the sums, much as a HAVING clause would.
                str_SqlCmd &= "(" & QuerySTR & ")Q" & vbNewLine
                ' WHERE (1=1) keeps the command valid when Where_ is empty. A non-empty Where_
                ' must begin with AND or OR, for example "AND SumBedTot > 0", and is inserted into
                ' the command text as it stands.
                str_SqlCmd &= "WHERE (1=1) " & vbNewLine
                str_SqlCmd &= Where_ & vbNewLine
                ' SortFileds_ must not be Nothing because Trim is called on it. A blank value
                ' falls back to ordering by AC_FinancialYear_ID.
                If SortFileds_.Trim.Length > 0 Then
                    str_SqlCmd &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    str_SqlCmd &= "ORDER BY AC_FinancialYear_ID ASC" & vbNewLine
                End If
                str_SqlCmd &= vbNewLine

                ' The connection is opened here, so Fill leaves it open afterwards and the Finally
                ' block is what closes it.
                cn.Open()

                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str_SqlCmd

                With cm
                    ' All three parameters are bound even when a -1 value left their placeholders
                    ' out of the SQL; parameters the text does not reference are not used by the
                    ' query.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                    .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                End With
                da.SelectCommand = cm
                ' Fill adds one row for each financial year that has AC_DocD rows for the current
                ' company and passes the filters.
                da.Fill(dt)

            Catch SqlExp As SqlException
                ' SQL errors are recorded in the shared Err_ object instead of being raised.
                ' ErrNumber joins the VB error number and the SqlException ErrorCode with a slash,
                ' which sets these entries apart from the general case below.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message()
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear"
                End With

            Catch Exp As Exception
                ' Every other failure is recorded the same way, with only the VB error number.
                ' This includes a null CurrentCompanyInfo_ or a Nothing SortFileds_, both of which
                ' fail inside the Try.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear"
                End With

            Finally
                ' The command and the adapter are disposed in every case. If Open failed, the
                ' connection is not Open, so no close is attempted.
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try

            ' The table is returned whether or not an error occurred, so an empty table can mean
            ' either no matching rows or a failure recorded in PublicVariables.Err_.
            Return dt
        End Function

        ''' <summary>
        ''' Sums BedTot and BesTot for each AC_AccountTree_ID within the current financial year and
        ''' returns each account's FullRowCode and FullRowName beside the sums. Where_ and
        ''' SortFileds_ follow the same rules as in the method above.
        ''' </summary>
        Public Function AC_AutoDoc_AC_DocD_GroupBy_AccountTree(
                               GN_Fix_Systems_ID_ As Integer,
                               AC_Fix_AutoDoc_ID_ As Integer,
                                           Where_ As String,
                                           SortFileds_ As String) As DataTable
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm As New SqlCommand()

            Try
                Dim QuerySTR As String = ""

                QuerySTR &= "SELECT " & vbNewLine
                QuerySTR &= "A.AC_FinancialYear_ID" & vbNewLine
                QuerySTR &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                QuerySTR &= ",A.AC_AccountTree_ID" & vbNewLine
                QuerySTR &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
                QuerySTR &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
                QuerySTR &= ",SUM(A.BedTot) AS SumBedTot" & vbNewLine
                QuerySTR &= ",SUM(A.BesTot) AS SumBesTot" & vbNewLine
                QuerySTR &= "FROM AC_DocD A" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN GN_Fix_Systems FS ON FAD.GN_Fix_Systems_ID = FS.RowID" & vbNewLine
                QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' The year is fixed to PublicVariables.CurrentFinancialYearInfo_, so every result
                ' row carries the same AC_FinancialYear_ID.
                QuerySTR &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

                If GN_Fix_Systems_ID_ <> -1 Then
                    QuerySTR &= "AND (FAD.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbNewLine
                End If

                If AC_Fix_AutoDoc_ID_ <> -1 Then
                    QuerySTR &= "AND (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
                End If

                ' Every selected non-aggregate column is listed here so that the code and name
                ' columns are allowed. Each group is one account ID within the year.
                QuerySTR &= "GROUP BY A.AC_FinancialYear_ID, FY.RowName, A.AC_AccountTree_ID, AT.FullRowCode, AT.FullRowName " & vbNewLine


                Dim str_SqlCmd As String = ""

                str_SqlCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                str_SqlCmd &= "SELECT * FROM " & vbNewLine
                str_SqlCmd &= "(" & QuerySTR & ")Q" & vbNewLine
                str_SqlCmd &= "WHERE (1=1) " & vbNewLine
                str_SqlCmd &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_SqlCmd &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    ' All rows share one year, so this default order leaves the order of accounts
                    ' unspecified. Pass a SortFileds_ value such as AC_AccountTree_ID_C to order
                    ' them by code.
                    str_SqlCmd &= "ORDER BY AC_FinancialYear_ID ASC" & vbNewLine
                End If
                str_SqlCmd &= vbNewLine

                cn.Open()

                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str_SqlCmd

                With cm
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' This value is read from shared state at call time, so changing the current
                    ' year before the call changes which year is summed.
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                    .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                End With
                da.SelectCommand = cm
                ' A row with a null AC_AccountTree_ID falls into a group of its own, with null
                ' code and name.
                da.Fill(dt)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message()
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_AccountTree"
                End With

            Catch Exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_AccountTree"
                End With

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try

            Return dt
        End Function

        ''' <summary>
        ''' Sums BedTot and BesTot per level-1 account taken from AC_AccountTreePath for the current
        ''' financial year. From each pair of sums it also derives MonBed and MonBes.
        ''' </summary>
        Public Function AC_AutoDoc_AC_DocD_GroupBy_Kol_AccountTree(
                               GN_Fix_Systems_ID_ As Integer,
                               AC_Fix_AutoDoc_ID_ As Integer,
                                           Where_ As String,
                                           SortFileds_ As String) As DataTable
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm As New SqlCommand()

            Try
                Dim QuerySTR As String = ""

                ' The outer layer V2 turns any non-positive difference into 0, so at most one of
                ' MonBed and MonBes is non-zero for a group. V2.* also passes the unclamped
                ' MonBed1 and MonBes1 through to the result.
                QuerySTR &= "SELECT" & vbNewLine
                QuerySTR &= "V2.*" & vbNewLine
                QuerySTR &= ",CASE WHEN (V2.MonBed1 > 0) THEN V2.MonBed1 ELSE  0 END AS MonBed" & vbNewLine
                QuerySTR &= ",CASE WHEN (V2.MonBes1 > 0) THEN V2.MonBes1 ELSE  0 END AS MonBes" & vbNewLine
                QuerySTR &= "FROM" & vbNewLine
                QuerySTR &= "(" & vbNewLine
                QuerySTR &= "SELECT" & vbNewLine
                QuerySTR &= "V1.*" & vbNewLine
                ' V1 subtracts the sums in both directions. With SumBedTot 500 and SumBesTot 300,
                ' MonBed1 is 200 and MonBes1 is -200, which V2 turns into MonBed 200 and MonBes 0.
                ' Equal sums give 0 for both.
                QuerySTR &= ",V1.SumBedTot - V1.SumBesTot AS MonBed1" & vbNewLine
                QuerySTR &= ",V1.SumBesTot - V1.SumBedTot AS MonBes1" & vbNewLine
                QuerySTR &= "FROM" & vbNewLine
                QuerySTR &= "(" & vbNewLine
                QuerySTR &= "SELECT " & vbNewLine
                QuerySTR &= "A.AC_FinancialYear_ID" & vbNewLine
                QuerySTR &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                QuerySTR &= ",ATP.AC_AccountTree_ID_RowLevel" & vbNewLine
                QuerySTR &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
                QuerySTR &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
                QuerySTR &= ",SUM(A.BedTot) AS SumBedTot" & vbNewLine
                QuerySTR &= ",SUM(A.BesTot) AS SumBesTot" & vbNewLine
                QuerySTR &= "FROM AC_DocD A" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                ' The RowLevel = 1 test sits in the join rather than in WHERE, so rows whose
                ' account has no level-1 path row are still kept. All such rows fall into a single
                ' group whose AC_AccountTree_ID_RowLevel, code and name are null.
                QuerySTR &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbNewLine
                ' AT is joined on ATP.AC_AccountTree_ID_RowLevel, not on the row's own account, so
                ' the code and name shown belong to the level-1 account.
                QuerySTR &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN GN_Fix_Systems FS ON FAD.GN_Fix_Systems_ID = FS.RowID" & vbNewLine
                QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                QuerySTR &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

                If GN_Fix_Systems_ID_ <> -1 Then
                    QuerySTR &= "AND (FAD.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbNewLine
                End If

                If AC_Fix_AutoDoc_ID_ <> -1 Then
                    QuerySTR &= "AND (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
                End If

                ' The grouping key is the level-1 account, so every row that maps to the same
                ' level-1 account adds into the same result row. V1 and V2 close here.
                QuerySTR &= "GROUP BY A.AC_FinancialYear_ID, FY.RowName, ATP.AC_AccountTree_ID_RowLevel, AT.FullRowCode, AT.FullRowName  " & vbNewLine
                QuerySTR &= ")V1 " & vbNewLine
                QuerySTR &= ")V2 " & vbNewLine


                Dim str_SqlCmd As String = ""

                str_SqlCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                str_SqlCmd &= "SELECT * FROM " & vbNewLine
                str_SqlCmd &= "(" & QuerySTR & ")Q" & vbNewLine
                str_SqlCmd &= "WHERE (1=1) " & vbNewLine
                str_SqlCmd &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_SqlCmd &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    ' As in the method above, all rows share the current year, so pass SortFileds_
                    ' for a predictable account order.
                    str_SqlCmd &= "ORDER BY AC_FinancialYear_ID ASC" & vbNewLine
                End If
                str_SqlCmd &= vbNewLine

                cn.Open()

                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str_SqlCmd

                With cm
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                    .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                End With
                da.SelectCommand = cm
                da.Fill(dt)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message()
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_Kol_AccountTree"
                End With

            Catch Exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_Kol_AccountTree"
                End With

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try

            Return dt
        End Function

        ''' <summary>
        ''' Works like the level-1 method, but groups by the level-2 account from
        ''' AC_AccountTreePath. It returns only SumBedTot and SumBesTot, with no MonBed or MonBes
        ''' columns.
        ''' </summary>
        Public Function AC_AutoDoc_AC_DocD_GroupBy_Moeen_AccountTree(
                               GN_Fix_Systems_ID_ As Integer,
                               AC_Fix_AutoDoc_ID_ As Integer,
                                           Where_ As String,
                                           SortFileds_ As String) As DataTable
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm As New SqlCommand()

            Try
                Dim QuerySTR As String = ""

                QuerySTR &= "SELECT " & vbNewLine
                QuerySTR &= "A.AC_FinancialYear_ID" & vbNewLine
                QuerySTR &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                QuerySTR &= ",ATP.AC_AccountTree_ID_RowLevel" & vbNewLine
                QuerySTR &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
                QuerySTR &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
                QuerySTR &= ",SUM(A.BedTot) AS SumBedTot" & vbNewLine
                QuerySTR &= ",SUM(A.BesTot) AS SumBesTot" & vbNewLine
                QuerySTR &= "FROM AC_DocD A" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                ' RowLevel = 2 selects the level-2 path row. Accounts that lack such a row collect
                ' into one group with null level-2 fields.
                QuerySTR &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 2" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN GN_Fix_Systems FS ON FAD.GN_Fix_Systems_ID = FS.RowID" & vbNewLine
                QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                QuerySTR &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine

                If GN_Fix_Systems_ID_ <> -1 Then
                    QuerySTR &= "AND (FAD.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbNewLine
                End If

                If AC_Fix_AutoDoc_ID_ <> -1 Then
                    QuerySTR &= "AND (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
                End If

                ' There is no V1/V2 wrapping here, so Where_ can only refer to the columns
                ' selected by this query.
                QuerySTR &= "GROUP BY A.AC_FinancialYear_ID, FY.RowName, ATP.AC_AccountTree_ID_RowLevel, AT.FullRowCode, AT.FullRowName  " & vbNewLine

                Dim str_SqlCmd As String = ""

                str_SqlCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                str_SqlCmd &= "SELECT * FROM " & vbNewLine
                str_SqlCmd &= "(" & QuerySTR & ")Q" & vbNewLine
                str_SqlCmd &= "WHERE (1=1) " & vbNewLine
                str_SqlCmd &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_SqlCmd &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    str_SqlCmd &= "ORDER BY AC_FinancialYear_ID ASC" & vbNewLine
                End If
                str_SqlCmd &= vbNewLine

                cn.Open()

                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str_SqlCmd

                With cm
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                    .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                End With
                da.SelectCommand = cm
                da.Fill(dt)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message()
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_Moeen_AccountTree"
                End With

            Catch Exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_AutoDoc_AC_DocD_GroupBy_FinancialYear_Moeen_AccountTree"
                End With

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try

            Return dt
        End Function


        ''' <summary>
        ''' Sums BedTot and BesTot per system for current-year rows whose account maps to
        ''' AC_AccountTree_ID_RowLevel_ at level RowLevel_. The rows can also be limited to a date
        ''' range or a DocNo range chosen by SearchDocs_.
        ''' </summary>
        Public Function AC_DocD_GroupBy_AccountTree_System(
            AC_AccountTree_ID_RowLevel_ As Long,
            RowLevel_ As Integer,
            FDate_1_ As String,
            FDate_2_ As String,
            DocNo_1_ As Long,
            DocNo_2_ As Long,
            SearchDocs_ As Enums.SearchDocs,
            Where_ As String,
            SortFileds_ As String) As DataTable

            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try
                Dim QuerySTR As String = ""
                Dim str_SqlCmd As String

                QuerySTR &= "SELECT " & vbNewLine
                ' Grouping uses the GN_Fix_Systems_ID stored on the AC_DocD row itself, not the
                ' value reached through AC_Fix_AutoDoc as in the methods above.
                QuerySTR &= "A.GN_Fix_Systems_ID" & vbNewLine
                QuerySTR &= ",FS.RowName AS GN_Fix_Systems_ID_N" & vbNewLine
                QuerySTR &= ",SUM(A.BedTot) AS SumBedTot" & vbNewLine
                QuerySTR &= ",SUM(A.BesTot) AS SumBesTot" & vbNewLine
                QuerySTR &= "FROM AC_DocD A" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
                ' The level is a parameter here, so a RowLevel_ of 1 or 2 uses the same path
                ' mapping as the level-specific methods.
                QuerySTR &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = @RowLevel" & vbNewLine
                QuerySTR &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine
                QuerySTR &= "LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbNewLine
                QuerySTR &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                QuerySTR &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
                ' Testing the mapped account in WHERE drops the rows that the LEFT JOIN kept
                ' without a path row. Only accounts whose path row at RowLevel_ equals
                ' AC_AccountTree_ID_RowLevel_ are summed.
                QuerySTR &= "AND (ATP.AC_AccountTree_ID_RowLevel = @AC_AccountTree_ID_RowLevel)" & vbNewLine

                ' ByDate and ByDocNo add a range that includes both ends: DocNo_1_ 10 to DocNo_2_
                ' 20 includes documents 10 and 20, while a reversed range such as 20 to 10 matches
                ' nothing. ByAll, and any value without a Case here, adds no range.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDate
                        QuerySTR &= "AND (DH.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                    Case Enums.SearchDocs.ByDocNo
                        QuerySTR &= "AND (DH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                    Case Enums.SearchDocs.ByAll
                End Select

                QuerySTR &= "GROUP BY A.GN_Fix_Systems_ID, FS.RowName " & vbNewLine

                str_SqlCmd = ""

                str_SqlCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                str_SqlCmd &= "SELECT * FROM " & vbNewLine
                str_SqlCmd &= "(" & QuerySTR & ")Q" & vbNewLine
                str_SqlCmd &= "WHERE (1=1) " & vbNewLine
                str_SqlCmd &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    str_SqlCmd &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    ' The default order is by system ID, which is the grouping key.
                    str_SqlCmd &= "ORDER BY GN_Fix_Systems_ID ASC" & vbNewLine
                End If
                str_SqlCmd &= vbNewLine

                cn.Open()

                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str_SqlCmd

                With cm
                    ' Both range pairs are bound whatever SearchDocs_ is. The pair the SQL does
                    ' not reference has no effect, so callers can pass any values for it.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_RowLevel", AC_AccountTree_ID_RowLevel_)
                    .Parameters.AddWithValue("@RowLevel", RowLevel_)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With
                da.SelectCommand = cm
                da.Fill(dt)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message()
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_DocD_GroupBy_AccountTree_System"
                End With

            Catch Exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.AC_DocD_GroupBy_AccountTree_System"
                End With

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try

            ' As in the other methods, callers must check PublicVariables.Err_, because a failed
            ' query still returns the table.
            Return dt

        End Function

#End Region

    End Class


End Namespace
