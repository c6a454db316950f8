Imports System.Data.SqlTypes
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL

Imports WelmeviaLibrary


Imports ERP_Common
Namespace Accounting
    ''' <summary>
    ''' Reads rows of the AC_Fix_AutoDoc table into DataTables. Each query method opens its own
    ''' SqlConnection from CnString for that one call, fills a DataSet, and closes the connection in
    ''' Finally whether the query succeeds or fails.
    ''' </summary>
    Public Class AC_Fix_AutoDoc
#Region "Class Level Declarations"
        ''' <summary>
        ''' Prefix for the routine name stored in Err_.ErrRutine. The failing method's name is
        ''' appended, giving for example
        ''' ERP_DatabaseLayer.Accounting.AC_Fix_AutoDoc.Select_By_RowID.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_Fix_AutoDoc."
        Public Const TableName_ As String = "AC_Fix_AutoDoc"

        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const Caption As String = "Caption"
        Public Const SortField As String = "SortField"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        Private Transaction_ As System.Data.SqlClient.SqlTransaction
        Private Connection_ As System.Data.SqlClient.SqlConnection
        Public Property Transaction() As System.Data.SqlClient.SqlTransaction
            Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
            Get
                Return Transaction_
            End Get
        End Property
        Public Property Connection() As System.Data.SqlClient.SqlConnection
            Set(ByVal Value As System.Data.SqlClient.SqlConnection)
                Connection_ = Value
            End Set
            Get
                Return Connection_
            End Get
        End Property
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()

        End Sub
#End Region

        ''' <summary>
        ''' Returns the AC_Fix_AutoDoc rows whose RowID equals RowID_. The SELECT command comes from
        ''' SQL_Builder and is given the table name and a ready-made filter string.
        ''' </summary>
        Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Cn.Open()
                ' The filter passed here is the text RowID=@RowID. The parameter added below must
                ' use exactly the same name, or the command fails with an undeclared-variable
                ' error.
                Cm = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & "=" & "@" & RowID)
                Cm.Connection = Cn
                ' Cm is only given its connection after the builder returns it, because the
                ' builder's command replaces the SqlCommand created at declaration.
                Cm.Parameters.AddWithValue("@" & RowID, RowID_)
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    ' Joins the VB error number with the SqlException error code. For example,
                    ' Err.Number 5 and ErrorCode 123 give the string "5/123".
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
' This assignment is reached only when no exception escaped. Fill creates Tables(0) even when no
' row matches, so an unknown RowID yields an empty table that still has its columns.
x:          Select_By_RowID = ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the auto-document rows of one system, ordered by SortField. Where_ lets the
        ''' caller add further conditions, and each row also carries the system's name.
        ''' </summary>
        Function Select_All(ByVal GN_Fix_Systems_ID_ As Integer, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Dim strQ As String = ""
                strQ &= "SELECT A.*" & vbCrLf
                strQ &= ",FS.RowName AS GN_Fix_Systems_ID_N" & vbCrLf
                strQ &= "FROM AC_Fix_AutoDoc A " & vbCrLf
                ' A LEFT JOIN keeps a row even when it has no matching GN_Fix_Systems row; in that
                ' case GN_Fix_Systems_ID_N is null.
                strQ &= "LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbCrLf
                ' The system filter sits inside the inner query. Rows whose GN_Fix_Systems_ID is
                ' null never equal the parameter, so they are never returned.
                strQ &= "WHERE (A.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbCrLf
                strQ &= "" & vbCrLf

                Dim strSQL As String = ""
                ' The SET statement returns no result set, so the rows of the following SELECT are
                ' what land in Tables(0). Under READ UNCOMMITTED the read does not wait on locks
                ' and can include uncommitted changes.
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as the derived table Q lets Where_ and ORDER BY refer to the
                ' alias GN_Fix_Systems_ID_N as if it were a plain column.
                strSQL &= "(" & strQ & ")Q" & vbCrLf
                strSQL &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended directly after WHERE (1=1), so any condition must begin with
                ' AND, for example "AND RowName LIKE N'A%'". An empty string or Nothing adds no
                ' filter, because VB concatenates Nothing as an empty string.
                strSQL &= Where_ & vbCrLf
                ' ORDER BY is placed on the outer query because SQL Server rejects ORDER BY inside
                ' a derived table that has no TOP.
                strSQL &= "ORDER BY SortField ASC " & vbCrLf
                strSQL &= "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strSQL
                With Cm
                    ' The only parameter is the system ID. Any value inside Where_ is plain text
                    ' and is not parameterised here.
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                End With
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
x:          Select_All = ds.Tables(0)
        End Function
    End Class


    ''' <summary>
    ''' Reads the AC_Fix_RemainedType lookup table. It uses the same connection, fill and error
    ''' pattern as AC_Fix_AutoDoc, but has no system filter and no joins.
    ''' </summary>
    Public Class AC_Fix_RemainedType
#Region "Class Level Declarations"
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_Fix_RemainedType."
        Public Const TableName_ As String = "AC_Fix_RemainedType"

        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        Private Transaction_ As System.Data.SqlClient.SqlTransaction
        Private Connection_ As System.Data.SqlClient.SqlConnection
        Public Property Transaction() As System.Data.SqlClient.SqlTransaction
            Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
            Get
                Return Transaction_
            End Get
        End Property
        Public Property Connection() As System.Data.SqlClient.SqlConnection
            Set(ByVal Value As System.Data.SqlClient.SqlConnection)
                Connection_ = Value
            End Set
            Get
                Return Connection_
            End Get
        End Property
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()

        End Sub
#End Region

        Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Cn.Open()
                Cm = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & "=" & "@" & RowID)
                Cm.Connection = Cn
                Cm.Parameters.AddWithValue("@" & RowID, RowID_)
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
x:          Select_By_RowID = ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns every AC_Fix_RemainedType row that passes the caller's Where_ text, ordered by
        ''' RowID. The command carries no parameters, so Where_ must not contain any @ names.
        ''' </summary>
        Function Select_All(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Dim strQ As String = ""
                strQ &= "SELECT A.*" & vbCrLf
                strQ &= "FROM AC_Fix_RemainedType A " & vbCrLf
                ' The inner WHERE (1 = 1) filters nothing; all narrowing of the result comes from
                ' Where_ on the outer query.
                strQ &= "WHERE (1 = 1)" & vbCrLf
                strQ &= "" & vbCrLf

                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT * FROM " & vbCrLf
                strSQL &= "(" & strQ & ")Q" & vbCrLf
                strSQL &= "WHERE (1=1) " & vbCrLf
                strSQL &= Where_ & vbCrLf
                strSQL &= "ORDER BY RowID ASC " & vbCrLf
                strSQL &= "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strSQL
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
x:          Select_All = ds.Tables(0)
        End Function
    End Class

    ''' <summary>
    ''' Builds the data for printing an accounting document: its header row and its detail lines.
    ''' Unlike the two classes above, SQL errors are reported through Msg and an empty table is
    ''' returned, instead of the exception being rethrown.
    ''' </summary>
    Public Class AC_Print
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Returns the AC_DocH header row with the given RowID, together with the names of the
        ''' users who inserted, updated and fixed it, and the name of its document type. Where_ must
        ''' start with AND, or be empty.
        ''' </summary>
        Public Function AC_DocH(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Dim strQ As String = ""
                strQ &= "SELECT A.*" & vbCrLf
                strQ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                strQ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                strQ &= ",U3.RowName AS FixedBy_N" & vbCrLf
                strQ &= ",DT.RowName AS AC_Fix_DocHType_ID_N" & vbCrLf
                strQ &= "FROM dbo.AC_DocH A" & vbCrLf
                strQ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                strQ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                strQ &= "LEFT JOIN SC_UserInfo U3 ON A.FixedBy = U3.RowID" & vbCrLf
                ' Every join is a LEFT JOIN, so a header whose user or type reference has no match
                ' is still returned, with null in the matching _N column.
                strQ &= "LEFT JOIN AC_Fix_DocHType DT ON A.AC_Fix_DocHType_ID = DT.RowID" & vbCrLf
                strQ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                ' The header is also limited to the current financial year and company. A RowID
                ' that belongs to another year or company therefore returns zero rows, not an
                ' error.
                strQ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                strQ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strQ &= "" & vbCrLf
                strQ &= "" & vbCrLf

                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT * FROM " & vbCrLf
                strSQL &= "(" & strQ & ")Q" & vbCrLf
                strSQL &= "WHERE (1=1) " & vbCrLf
                strSQL &= Where_ & vbCrLf
                strSQL &= "" & vbCrLf
                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strSQL
                With Cm
                    ' The year and company values are read from CurrentFinancialYearInfo_ and
                    ' CurrentCompanyInfo_ at call time, so they must be set before printing.
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                ' Only SqlException is caught. The error is passed through Msg.GetFarsiException
                ' to Msg.ErrSql, and a new DataTable with no columns is returned; Finally still
                ' closes the connection. Other exceptions propagate to the caller.
                Msg.ErrSql(Msg.GetFarsiException(SQLExc))
                Return New DataTable
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' On success this is the filled result set; zero matching rows still gives a table
            ' that has its columns.
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Returns the detail lines of one document header, limited to the current year and company
        ''' and sorted by SortInDocH. Each line is enriched with the codes and names of its account,
        ''' float account and float group, expense center, project, system, auto-document type, and
        ''' the account's ancestors at levels 1 to 4.
        ''' </summary>
        Public Function AC_DocD(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet()
            Dim da As New SqlDataAdapter()
            Dim Cn As New SqlConnection(CnString)
            Dim Cm As New SqlCommand
            Try
                Dim strQ As String = ""
                strQ &= "SELECT A.*" & vbCrLf
                strQ &= ",AT.FullRowCode AS AC_AccountTree_C" & vbCrLf
                strQ &= ",AT.FullRowName AS AC_AccountTree_N" & vbCrLf
                strQ &= ",AF.RowCode AS AC_AccountFloat_C" & vbCrLf
                strQ &= ",AF.RowName AS AC_AccountFloat_N" & vbCrLf
                strQ &= ",AFG.RowCode AS AC_AccountFloatGroup_C" & vbCrLf
                strQ &= ",AFG.RowName AS AC_AccountFloatGroup_N" & vbCrLf
                strQ &= ",EC.FullRowCode AS AC_ExpenseCenter_C" & vbCrLf
                strQ &= ",EC.FullRowName AS AC_ExpenseCenter_N" & vbCrLf
                strQ &= ",P.FullRowCode AS AC_Project_C" & vbCrLf
                strQ &= ",P.FullRowName AS AC_Project_N" & vbCrLf
                strQ &= ",FS.RowName AS GN_Fix_Systems_N" & vbCrLf
                strQ &= ",FAD.RowName AS AC_Fix_AutoDoc_N" & vbCrLf
                strQ &= ",AT1.FullRowCode AS AC_AccountTree_ID_RowLevel_1_C" & vbCrLf
                strQ &= ",AT1.FullRowName AS AC_AccountTree_ID_RowLevel_1_N" & vbCrLf
                strQ &= ",AT2.FullRowCode AS AC_AccountTree_ID_RowLevel_2_C" & vbCrLf
                strQ &= ",AT2.FullRowName AS AC_AccountTree_ID_RowLevel_2_N" & vbCrLf
                strQ &= ",AT3.FullRowCode AS AC_AccountTree_ID_RowLevel_3_C" & vbCrLf
                strQ &= ",AT3.FullRowName AS AC_AccountTree_ID_RowLevel_3_N" & vbCrLf
                strQ &= ",AT4.FullRowCode AS AC_AccountTree_ID_RowLevel_4_C" & vbCrLf
                strQ &= ",AT4.FullRowName AS AC_AccountTree_ID_RowLevel_4_N" & vbCrLf
                strQ &= "FROM AC_DocD A" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
                ' The float group is reached through the float account (AF), not through the
                ' detail row. A line with no float account therefore has null float-group columns
                ' as well.
                strQ &= "LEFT JOIN AC_AccountFloatGroup AFG ON AF.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_ExpenseCenter EC ON A.AC_ExpenseCenter_ID = EC.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_Project P ON A.AC_Project_ID = P.RowID" & vbCrLf
                strQ &= "LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_Fix_AutoDoc FAD ON A.AC_Fix_AutoDoc_ID = FAD.RowID" & vbCrLf
                ' For each level from 1 to 4, an AC_AccountTreePath row links the line's account
                ' to its tree node at that level, and a second join to AC_AccountTree supplies
                ' that node's FullRowCode and FullRowName. Where no path row exists for a level,
                ' that level's _C and _N columns are null, and the line is still returned.
                strQ &= "LEFT JOIN AC_AccountTreePath ATP1 ON A.AC_AccountTree_ID = ATP1.AC_AccountTree_ID" & _
                        " AND ATP1.RowLevel = 1" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTree AT1 ON ATP1.AC_AccountTree_ID_RowLevel = AT1.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTreePath ATP2 ON A.AC_AccountTree_ID = ATP2.AC_AccountTree_ID" & _
                        " AND ATP2.RowLevel = 2" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTree AT2 ON ATP2.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTreePath ATP3 ON A.AC_AccountTree_ID = ATP3.AC_AccountTree_ID" & _
                        " AND ATP3.RowLevel = 3" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTree AT3 ON ATP3.AC_AccountTree_ID_RowLevel = AT3.RowID" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTreePath ATP4 ON A.AC_AccountTree_ID = ATP4.AC_AccountTree_ID" & _
                        " AND ATP4.RowLevel = 4" & vbCrLf
                strQ &= "LEFT JOIN AC_AccountTree AT4 ON ATP4.AC_AccountTree_ID_RowLevel = AT4.RowID" & vbCrLf
                ' All three filters use parameters, so passing a header ID from another year or
                ' company returns no lines.
                strQ &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
                strQ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                strQ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strQ &= "" & vbCrLf

                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT * FROM " & vbCrLf
                strSQL &= "(" & strQ & ")Q" & vbCrLf
                strSQL &= "WHERE (1=1) " & vbCrLf
                strSQL &= Where_ & vbCrLf
                ' Sorting happens on the outer query, after Where_ is applied, so lines come out
                ' in their stored order within the document.
                strSQL &= "ORDER BY SortInDocH ASC" & vbCrLf
                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strSQL
                With Cm
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
                End With
                da.SelectCommand = Cm
                da.Fill(ds)
            Catch SQLExc As SqlException
                ' As in AC_DocH, a SQL failure is reported through Msg and yields an empty table
                ' without columns. The caller can tell this apart from a valid document with no
                ' lines, which returns a table that has columns but zero rows.
                Msg.ErrSql(Msg.GetFarsiException(SQLExc))
                Return New DataTable
            Finally
                Cm.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return ds.Tables(0)
        End Function

    End Class

End Namespace
