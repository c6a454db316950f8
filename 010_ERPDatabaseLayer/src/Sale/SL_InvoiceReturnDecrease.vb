Imports ERP_Common

Namespace Sale
Public Class SL_InvoiceReturnDecrease
    ''' <summary>
    ''' Prefix joined with the method name and stored in PublicVariables.Err_.ErrRutine by every
    ''' catch block, so a logged error names the routine that failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceReturnDecrease."
    Public Const TableName_ As String = "SL_InvoiceReturnDecrease"

    ''' <summary>
    ''' Column-name constants. Insert_ and Delete_ pass them to the SQL builder as column names, so
    ''' each must match the SL_InvoiceReturnDecrease column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_InvoiceReturnH_ID As String = "SL_InvoiceReturnH_ID"
    Public Const SL_InvoiceDecreaseType_ID As String = "SL_InvoiceDecreaseType_ID"
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID"

    Public Const DecreasePercent As String = "DecreasePercent"
    Public Const DecreaseTot As String = "DecreaseTot"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns. Insert_ fills only InsertedBy, FDateInsert, FTimeInsert and
    ''' UniqueIdentifierValue. The Update, server-time and version columns are never written here.
    ''' </summary>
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
    ''' <summary>
    ''' Only Insert_ and Delete_ use this transaction and connection. The Select_ and Get_ methods
    ''' each open their own connection from PublicVariables.CnString, outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Share the caller's open transaction so the row change and the header summary refresh commit
    ''' or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing. Assign both properties before calling
    ''' Insert_ or Delete_. Otherwise ExecuteNonQuery throws, the catch records the error, and the
    ''' method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns True only when both the insert and the header summary refresh succeed. Any failure
    ''' records details in PublicVariables.Err_ and returns False. If the refresh fails, the
    ''' inserted row stays inside the caller's transaction, and the caller decides whether to roll
    ''' back.
    ''' </summary>
    Public Function Insert_(ByVal SL_InvoiceReturnH_ID_ As Int64, ByVal SL_InvoiceDecreaseType_ID_ As Int64, ByVal SL_Fix_PercentOrPrice_ID_ As Integer, ByVal DecreasePercent_ As Decimal, ByVal DecreaseTot_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' False is the default result for every early exit and for both catch blocks, since
        ' neither catch sets a return value.
        Insert_ = False
        Dim Command As New SqlClient.SqlCommand
        Try
            ' Company, user, date and time come from global state, not from parameters, so the
            ' caller cannot override the audit values.
            Dim CurrentCompanyID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim CurrentPDateStr_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CurrentTimeStr_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' VariablesNames and Values are paired by index: 11 names and 11 values. GN_Company_ID
            ' pairs with CurrentCompanyID, and InsertedBy pairs with CurrentUserID_. Adding a
            ' column means adding to both arrays at the same position.
            Dim VariablesNames() As Object = {GN_Company_ID, SL_InvoiceReturnH_ID, SL_InvoiceDecreaseType_ID, SL_Fix_PercentOrPrice_ID, DecreasePercent, DecreaseTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values() As Object = {CurrentCompanyID, SL_InvoiceReturnH_ID_, SL_InvoiceDecreaseType_ID_, SL_Fix_PercentOrPrice_ID_, DecreasePercent_, DecreaseTot_, RowDesc_, CurrentUserID_, CurrentPDateStr_, CurrentTimeStr_, UniqueIdentifierValue_}
            ' The builder returns a new command. It replaces the one created above, and the
            ' Finally block disposes this one.
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, VariablesNames, Values)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' 5 * 60 = 300 seconds.
            Command.CommandTimeout = 5 * 60
            Command.ExecuteNonQuery()
            ' Recalculates header totals for the return header after the new row is written, on
            ' the same transaction and connection so it can see the uncommitted insert.
            Dim OBJ_D As New SL_InvoiceReturnD(Transaction_, Connection_)
            If OBJ_D.Update_SummurizeInHeader(SL_InvoiceReturnH_ID_) = False Then
                Exit Function
            End If
            Return True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by RowID, then refreshes the totals of the header it belonged to. Returns
    ''' False if the header cannot be found, if the delete throws, or if the refresh fails.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim VariablesNames() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, VariablesNames, Values)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 5 * 60

            ' The header id must be read before the delete runs, because afterwards the row is
            ' gone and the header to refresh could not be found. This lookup runs on its own
            ' connection under READ UNCOMMITTED, not on Transaction_.
            Dim SL_InvoiceReturnH_ID_ As Int64 = Get_SL_InvoiceReturnH_ID(RowID_)
            ' A result of -1 means no header id was obtained, whether from a lookup error or from
            ' -1 being the fallback GetNumericValue was given. Nothing is deleted in that case.
            If SL_InvoiceReturnH_ID_ = -1 Then Exit Function

            Command.ExecuteNonQuery()
            Dim OBJ_D As New SL_InvoiceReturnD(Transaction_, Connection_)
            If OBJ_D.Update_SummurizeInHeader(SL_InvoiceReturnH_ID_) = False Then
                Exit Function
            End If
            Return True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table filled by the adapter, or Nothing when an exception is caught, since
    ''' no value is assigned in that path. The command timeout is 2000 seconds.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS As DataSet = New DataSet
        Dim DA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim CN As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            CN.Open()
            CMD = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            CMD.Connection = CN
            CMD.CommandTimeout = 2000
            CMD.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = CMD
            DA.Fill(DS)
            Return DS.Tables(0)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            CMD.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the decrease rows of one return header, with the display names of the decrease type
    ''' and the percent-or-price choice attached as the _N columns.
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceReturnH_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DS As DataSet = New DataSet
        Dim DA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim CN As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            Dim Select_Str As String = ""

            Dim FROM_Str As String = ""
            FROM_Str += "SELECT A.*" & vbCrLf
            FROM_Str += ",IDT.RowName AS SL_InvoiceDecreaseType_ID_N" & vbCrLf
            FROM_Str += ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" & vbCrLf

            FROM_Str += "FROM SL_InvoiceReturnDecrease A " & vbCrLf
            ' These are INNER JOINs, so a row whose SL_InvoiceDecreaseType_ID or
            ' SL_Fix_PercentOrPrice_ID has no match in its lookup table is left out of the result.
            FROM_Str += "INNER JOIN SL_InvoiceDecreaseType IDT ON A.SL_InvoiceDecreaseType_ID = IDT.RowID" & vbCrLf
            FROM_Str += "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf

            FROM_Str += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & vbCrLf
            FROM_Str += "" & vbCrLf


            Dim SQL_ As String = ""
            ' The isolation level is set on this command's own connection, so reads may include
            ' rows written by transactions that have not committed.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            ' Select_Str is empty here, so this line adds only a line break ahead of the outer
            ' SELECT.
            SQL_ += "" & Select_Str & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q, so Where_ can filter on the computed
            ' _N columns as well as on the base columns.
            SQL_ += "(" & FROM_Str & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or begin with
            ' AND. For example, "AND DecreasePercent > 0" keeps only percentage-based rows.
            SQL_ += "" & Where_ & vbCrLf
            SQL_ += "" & vbCrLf

            CN.Open()
            CMD.Connection = CN
            CMD.CommandTimeout = 2000
            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL_

            CMD.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)

            DA.SelectCommand = CMD
            DA.Fill(DS)
            Return DS.Tables(0)


        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            CMD.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the header id of one decrease row. The result stays -1 if an exception is caught.
    ''' </summary>
    Public Function Get_SL_InvoiceReturnH_ID(ByVal RowID_ As Int64) As Int64
        Get_SL_InvoiceReturnH_ID = -1
        Dim CN As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT SL_InvoiceReturnH_ID " & vbCrLf
            SQL_ += "FROM SL_InvoiceReturnDecrease A" & vbCrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            CN.Open()
            CMD.Connection = CN
            CMD.CommandTimeout = 2000
            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL_
            CMD.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar returns the first column of the first row. -1 is passed as the
            ' fallback for GetNumericValue, and the result is converted to Int64.
            Get_SL_InvoiceReturnH_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(CMD.ExecuteScalar, -1), Int64)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
        Finally
            CMD = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sums DecreaseTot over every row of one header. For example, rows of 1500 and 2500 give 4000.
    ''' A caught exception leaves the initial -1, so -1 distinguishes a failure from a genuine
    ''' total.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal SL_InvoiceReturnH_ID_ As Int64) As Decimal
        Get_Sum_DecreaseTot = -1
        Dim CN As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL that SUM yields over zero rows into 0, so a header with no
            ' decrease rows totals 0 rather than -1.
            SQL_ += "SELECT ISNULL(SUM(A.DecreaseTot),0) " & vbCrLf
            SQL_ += "FROM SL_InvoiceReturnDecrease A" & vbCrLf
            SQL_ += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & vbCrLf
            SQL_ += "" & vbCrLf

            CN.Open()
            CMD.Connection = CN
            ' No CommandTimeout is set here, unlike the other reads in this class, so the
            ' SqlCommand default applies.
            CMD.CommandType = CommandType.Text
            CMD.CommandText = SQL_
            CMD.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)

            Get_Sum_DecreaseTot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(CMD.ExecuteScalar, 0)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
        Finally
            CMD = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try
    End Function
End Class
End Namespace
