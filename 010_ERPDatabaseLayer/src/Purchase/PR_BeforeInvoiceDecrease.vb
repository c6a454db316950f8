Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.math
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables

Namespace Purchase
''' <summary>
''' Stores the decrease rows (discounts or deductions) attached to one header of the
''' PR_BeforeInvoiceH_ID table and keeps that header's totals in step with them. Insert_ and Delete_
''' write through the caller's connection and transaction given to the constructor, then call
''' PR_BeforeInvoiceD.Update_SummurizeInHeader on the same transaction to recompute the header.
''' Lookups and selects open their own short-lived connections from CnString. Write and lookup
''' methods record failures in Err_ and return a sentinel (False or -1), while the two select
''' methods record the error and rethrow it.
''' </summary>
Public Class PR_BeforeInvoiceDecrease
    ''' <summary>
    ''' Prefix joined to the method name in Err_.ErrRutine, so a logged error names both class and
    ''' routine.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_BeforeInvoiceDecrease."
#Region "Table Defenition"

    ''' <summary>
    ''' The constants below are the table and column names handed to SQL_Builder and used in the
    ''' hand-written queries, so renaming a column in the database means changing it here.
    ''' </summary>
    Public Const TableName_ As String = "PR_BeforeInvoiceDecrease"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PR_BeforeInvoiceH_ID As String = "PR_BeforeInvoiceH_ID"
    Public Const PR_InvoiceDecreaseType_ID As String = "PR_InvoiceDecreaseType_ID"
    Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
    Public Const DecreasePercent As String = "DecreasePercent"
    Public Const DecreaseTot As String = "DecreaseTot"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "New"

    ''' <summary>
    ''' Set only by the two-argument constructor or the properties; Insert_ and Delete_ run their
    ''' commands on these, so both must be set before either is called.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor for writes so the insert or delete and the header recomputation commit
    ''' or roll back together with the caller's work.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the select and lookup
    ''' methods because they open their own connections.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Insert/ Delete"
    ''' <summary>
    ''' Returns True only when the row is inserted and the header summary is recomputed; on any
    ''' failure it returns False and leaves the details in Err_ rather than throwing.
    ''' </summary>
    Public Function Insert_(ByVal PR_BeforeInvoiceH_ID_ As Long _
                            , ByVal PR_InvoiceDecreaseType_ID_ As Long _
                            , ByVal PR_Fix_PercentOrPrice_ID_ As Integer _
                            , ByVal DecreasePercent_ As Decimal _
                            , ByVal DecreaseTot_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        ' Stays False on every exit path except the final assignment after a successful header
        ' update.
        Insert_ = False

        Dim Cmd As SqlCommand = New SqlCommand()
        Try
            ' Company, user, Farsi insert date and insert time come from session state, not from
            ' the caller, so they can't be overridden per row.
            Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
            Dim StrFDateInsert_ As String = FarsiDate.strFarsiDate
            Dim StrFTimeInsert_ As String = MyFormatTime()

            ' Build The Sql Statement
            Dim ColName_() = {GN_Company_ID _
                              , PR_BeforeInvoiceH_ID _
                              , PR_InvoiceDecreaseType_ID _
                              , PR_Fix_PercentOrPrice_ID _
                              , DecreasePercent _
                              , DecreaseTot _
                              , RowDesc _
                              , InsertedBy _
                              , FDateInsert _
                              , FTimeInsert _
                              , UniqueIdentifierValue _
                              }
            ' Paired by position with ColName_, so both arrays must keep the same order and length
            ' (11 entries); inserting a column in one array only would shift every later value
            ' into the wrong column.
            Dim ColValue_() = {CurrentCompanyID_ _
                               , PR_BeforeInvoiceH_ID_ _
                               , PR_InvoiceDecreaseType_ID_ _
                               , PR_Fix_PercentOrPrice_ID_ _
                               , DecreasePercent_ _
                               , DecreaseTot_ _
                               , RowDesc_ _
                               , CurrentUserID_ _
                               , StrFDateInsert_ _
                               , StrFTimeInsert_ _
                               , UniqueIdentifierValue_ _
                               }
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, ColName_, ColValue_)
            ' Binding to the caller's transaction is required because a command on a connection
            ' with an open transaction must be enlisted in it.
            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            Cmd.CommandTimeout = 300
            ' Runs the insert before the header update so the recomputed header summary includes
            ' the new row.
            Cmd.ExecuteNonQuery()

            ' Built on the same transaction and connection, so the recomputation sees the
            ' uncommitted insert and rolls back with it.
            Dim OBJ As New PR_BeforeInvoiceD(Me.Transaction_, Me.Connection_)
            Dim Res_ As Boolean = OBJ.Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_)
            ' GoTo leaves the Try, so the Finally block still disposes Cmd, and the result stays
            ' False.
            If Res_ = False Then GoTo ExitProc
            Insert_ = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
ExitProc:
    End Function


    ''' <summary>
    ''' Returns True only when the row is deleted and its header is recomputed; errors go to Err_
    ''' and give False.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False

        Dim Cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()
        Try

            ' Build The Sql Statement
            Dim ColName_() = {RowID}
            Dim ColValue_() As Object = {RowID_}
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, ColName_, ColValue_)
            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_
            Cmd.CommandTimeout = 300

            ' The header ID must be read before the delete runs, because afterwards the row that
            ' carries it no longer exists.
            Dim PR_BeforeInvoiceH_ID_ As Long = Get_PR_BeforeInvoiceH_ID(RowID_)
            ' A -1 means the lookup failed, so nothing is deleted and the method returns False.
            If PR_BeforeInvoiceH_ID_ = -1 Then GoTo ExitProc

            ' Only now is the delete executed, after the header ID is known to be usable.
            Cmd.ExecuteNonQuery()

            Dim OBJ As New PR_BeforeInvoiceD(Me.Transaction_, Me.Connection_)
            Dim Res_ As Boolean = OBJ.Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_)
            If Res_ = False Then GoTo ExitProc

            Delete_ = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()

        End Try
ExitProc:
    End Function
#End Region

#Region "Select"

    ''' <summary>
    ''' Returns the full row for one RowID; a RowID with no row gives an empty table rather than
    ''' Nothing.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        ' Declare
        Dim DS As New DataSet()
        Dim DA As New SqlDataAdapter()
        ' Opens its own connection, so it does not see or join the caller's transaction.
        Dim CN As New SqlConnection(CnString)
        Dim CMD As New SqlCommand()

        Try

            CN.Open()

            ' Build The Sql Statement
            CMD = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            ' atach The Sql Statement To Command
            CMD.Connection = CN
            CMD.CommandTimeout = 2000

            ' Values
            CMD.Parameters.AddWithValue("@" & RowID, RowID_)

            ' Loading....
            DA.SelectCommand = CMD
            DA.Fill(DS)

        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, errors here are logged and rethrown, so callers must
            ' handle the exception.
            Throw
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            CMD.Dispose()
            DA.Dispose()

            ' Closing in Finally returns the connection whether the fill succeeded or threw.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the decrease rows of one header with the display names of their decrease type and
    ''' fixed percent or price choice. Where_ is appended as raw SQL after WHERE (1=1), so it must
    ''' be empty or begin with AND, and may refer only to columns of the inner query Q, including
    ''' the _N aliases.
    ''' </summary>
    Public Function Select_All(ByVal PR_BeforeInvoiceH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim da As New SqlDataAdapter
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim CMD As New SqlClient.SqlCommand

        Try

            ' Empty, so the prepare string adds no row limit.
            Dim Str_Top As String = ""

            Dim SqlStr_Select As String = ""

            SqlStr_Select &= "SELECT A.*" & vbNewLine
            SqlStr_Select &= ",IDT.RowName AS PR_InvoiceDecreaseType_ID_N" & vbNewLine
            SqlStr_Select &= ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & vbNewLine
            SqlStr_Select &= "FROM PR_BeforeInvoiceDecrease A " & vbNewLine
            ' Inner joins mean a decrease row whose type or fixed percent or price ID has no
            ' matching lookup row is left out of the result.
            SqlStr_Select &= "INNER JOIN PR_InvoiceDecreaseType IDT ON A.PR_InvoiceDecreaseType_ID = IDT.RowID" & vbNewLine
            SqlStr_Select &= "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & vbNewLine
            SqlStr_Select &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & vbNewLine
            SqlStr_Select &= "" & vbNewLine

            Dim SqlStr_Prepare As String = ""
            ' READ UNCOMMITTED lets this read see rows still uncommitted in another transaction,
            ' such as one a caller is writing with Insert_.
            SqlStr_Prepare &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_Prepare &= "" & Str_Top & "" & vbNewLine

            ' Wrapping the select as subquery Q lets Where_ filter on the derived _N columns as
            ' well as the table's own.
            Dim SQLStr_Main As String = ""
            SQLStr_Main &= "SELECT * FROM " & vbNewLine
            SQLStr_Main &= "(" & SqlStr_Select & ")Q" & vbNewLine
            SQLStr_Main &= "WHERE (1=1) " & vbNewLine
            SQLStr_Main &= "" & Where_ & "" & vbNewLine
            SQLStr_Main &= "" & vbNewLine

            CN.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLStr_Main
            ' Values
            CMD.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)
            ' Loading....
            da.SelectCommand = cmd
            ' Only SQLStr_Main is sent; SqlStr_Prepare is built but not part of the command text,
            ' so the isolation setting above is not applied here.
            da.Fill(DS)

        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            CMD.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return DS.Tables(0)
    End Function

#End Region

#Region "Other"

    ''' <summary>
    ''' Finds which header a decrease row belongs to, using its own connection under READ
    ''' UNCOMMITTED so a row inserted in a still-open caller transaction is still found.
    ''' </summary>
    Public Function Get_PR_BeforeInvoiceH_ID(ByVal RowID_ As Long) As Long
        ' -1 is both the result kept when the query throws and the fallback passed to
        ' GetNumericValue for an empty result; Delete_ treats it as not found.
        Get_PR_BeforeInvoiceH_ID = -1

        Dim CN As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ &= "SELECT PR_BeforeInvoiceH_ID " & vbNewLine
            SqlStr_ &= "FROM PR_BeforeInvoiceDecrease A" & vbNewLine
            SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            CN.Open()
            cmd.Connection = Cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr_
            ' Values
            cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' Loading....
            Get_PR_BeforeInvoiceH_ID = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PR_BeforeInvoiceH_ID"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PR_BeforeInvoiceH_ID"
        Finally
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Totals DecreaseTot over every row of a header, for example rows of 150 and 50 give 200.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal PR_BeforeInvoiceH_ID_ As Long) As Decimal
        ' -1 is returned only when the query throws, since an empty header gives 0, which lets
        ' callers tell a failure from a header with no decreases.
        Get_Sum_DecreaseTot = -1

        Dim CN As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns the NULL that SUM gives over no rows into 0, so a header without
            ' decreases sums to 0.
            SqlStr_ &= "SELECT ISNULL(SUM(A.DecreaseTot),0) " & vbNewLine
            SqlStr_ &= "FROM PR_BeforeInvoiceDecrease A" & vbNewLine
            SqlStr_ &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            CN.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_
            ' Values
            Cmd.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)
            ' Loading....
            Get_Sum_DecreaseTot = GetNumericValue(Cmd.ExecuteScalar, 0)

        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Finally
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

    End Function

#End Region

End Class

End Namespace
