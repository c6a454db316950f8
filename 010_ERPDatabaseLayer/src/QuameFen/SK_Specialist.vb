Imports System.Data.SqlClient
Imports System.Data
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.SMSHapBody.SMSHapBody_Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Namespace QuameFen
''' <summary>
''' Reads and writes rows of the SK_Specialist table for the company held in CurrentCompanyInfo_,
''' stamping audit columns from CurrentUserInfo_ and the current Farsi date and time. Insert_,
''' Update_ and Delete_ run on the Connection and Transaction supplied by the caller, so those must
''' be set, and the connection open, before any write. They report failure by filling Err_ and
''' returning False. The select and lookup methods each open and close their own connection from
''' CnString, outside that transaction. CanEdit and CanDelete build on Select_By_RowID to check that
''' a row still exists before the caller edits or removes it.
''' </summary>
Public Class SK_Specialist

#Region "Class Fields"
    ''' <summary>
    ''' Prefix joined with a method name into Err_.ErrRutine, so each recorded error names the
    ''' method that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Specialist."
    Public Const TableName_ As String = "SK_Specialist"

    ''' <summary>
    ''' Column-name constants. The write methods pass them in Values arrays, matched by position to
    ''' the values in ParamValues.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
    Public Const IsActive As String = "IsActive"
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

#Region "SqlTransaction & SqlConnection"

    ''' <summary>
    ''' Owned by the caller. The class never opens, commits or closes this transaction or the
    ''' connection below; it only attaches them to write commands.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return (Transaction_)
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, so they must be assigned before calling
    ''' Insert_, Update_ or Delete_. The select methods do not use them.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one row for the current company and returns True only when at least one row was
    ''' written. Any exception is caught, recorded in Err_, and gives False. IsActive,
    ''' RowUpdateVersion and InsertServerDateTime are not in the column list, so this insert does
    ''' not write them.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal SC_UserInfo_ID_ As Object, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim bln_Return_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' -1 marks "no linked user" and is stored as NULL. For example, passing -1 writes NULL
            ' in SC_UserInfo_ID, while 42 is written as 42.
            If SC_UserInfo_ID_ = -1 Then
                SC_UserInfo_ID_ = System.DBNull.Value
            End If

            ' Company and inserting user come from the shared current-session objects, not from
            ' parameters. Every inserted row is therefore filed under the session's current
            ' company.
            Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Int32 = CurrentUserInfo_.RowID

            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' The two arrays must keep the same length and order, because the Nth column name
            ' receives the Nth value. Adding a column means adding to both arrays at the same
            ' index.
            Dim Values() As Object = {GN_Company_ID, RowName, SC_UserInfo_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim ParamValues() As Object = {GN_Company_ID_, RowName_, SC_UserInfo_ID_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Values, ParamValues)

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected row count. A count of 0 leaves the result False
            ' with nothing written to Err_.
            If Cmd.ExecuteNonQuery() > 0 Then
                bln_Return_ = True
            End If

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure alike. Connection_ and Transaction_ stay with the caller
            ' and are not disposed here.
            Cmd.Dispose()
        End Try
        Return bln_Return_
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row with RowID_, plus the update audit columns. The row
    ''' is found by ID alone, with no company filter. Like Insert_, it catches exceptions into Err_
    ''' and returns False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal SC_UserInfo_ID_ As Object, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim bln_Return_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            If SC_UserInfo_ID_ = -1 Then
                SC_UserInfo_ID_ = System.DBNull.Value
            End If

            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values are SQL expressions tagged with the <<Sql_Keyword>> prefix for
            ' Build_Update_Command, not plain data. One reads the server clock with GETDATE(), and
            ' the other is RowUpdateVersion + 1.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Values() As Object = {RowName, SC_UserInfo_ID, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ParamValues() As Object = {RowName_, SC_UserInfo_ID_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' Only the filter text naming @RowID is passed to the builder. The value for @RowID is
            ' added below with AddWithValue.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Values, ParamValues, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd.ExecuteNonQuery() > 0 Then
                bln_Return_ = True
            End If

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try
        Return bln_Return_
    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_, matched on ID alone. It returns False both when
    ''' nothing matched and when an exception was caught into Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim bln_Return_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Columns() As Object = {RowID}
            Dim ParamValues() As Object = {RowID_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns, ParamValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery() > 0 Then
                bln_Return_ = True
            End If

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
        Return bln_Return_
    End Function

    ''' <summary>
    ''' Reads every column of one row on a fresh connection from CnString, not on Transaction.
    ''' Unlike the write methods, it records the error in Err_ and then rethrows. The returned table
    ''' is empty when no row has that ID, and CanEdit and CanDelete rely on this.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim dst_Return_ As New DataSet
        Dim Adapter As New SqlDataAdapter
        Dim CnSql As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            CnSql.Open()
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = CnSql
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Adapter.SelectCommand = Cmd
            ' Fill creates one table per result set, so for this single SELECT the result is
            ' Tables(0).
            Adapter.Fill(dst_Return_)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd.Dispose()
            Adapter.Dispose()
            If CnSql.State = ConnectionState.Open Then CnSql.Close()
        End Try
        Return dst_Return_.Tables(0)
    End Function


    ''' <summary>
    ''' Returns the current company's rows with three display names added from SC_UserInfo:
    ''' SC_UserInfo_ID_N, InsertedBy_N and UpdatedBy_N. IsActive_ narrows on the flag. Where_ is
    ''' appended as raw SQL to the outer query, so it must be empty or begin with AND or OR.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim dst_Return_ As New DataSet
        Dim Adapter As New SqlDataAdapter
        Dim CnSql As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim IsActiveWhere_ As String = ""
            ' For example, Enums.IsActive.Yes adds "and (A.IsActive=1)" to the inner filter. All
            ' adds nothing, so active and inactive rows both come back.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveWhere_ = ""
                Case Enums.IsActive.Yes
                    IsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActiveWhere_ = "and (A.IsActive=0)"
            End Select


            Dim strSQLInner_ As String = ""
            strSQLInner_ &= "SELECT A.*" & Environment.NewLine
            strSQLInner_ &= ",U3.RowName AS SC_UserInfo_ID_N" & Environment.NewLine
            strSQLInner_ &= ",U1.RowName AS InsertedBy_N" & Environment.NewLine
            strSQLInner_ &= ",U2.RowName AS UpdatedBy_N" & Environment.NewLine
            strSQLInner_ &= "FROM SK_Specialist A " & Environment.NewLine
            ' LEFT JOINs keep rows whose user, inserter or updater is NULL or has no match, giving
            ' a NULL name instead of dropping the row. Each join needs its own alias because
            ' SC_UserInfo is read three times.
            strSQLInner_ &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID = U3.RowID" & Environment.NewLine
            strSQLInner_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Environment.NewLine
            strSQLInner_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Environment.NewLine
            ' (1=1) lets every following clause, including IsActiveWhere_, start with AND.
            strSQLInner_ &= "WHERE (1=1)" & Environment.NewLine
            strSQLInner_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & Environment.NewLine
            strSQLInner_ &= IsActiveWhere_ & Environment.NewLine

            Dim strSQL_ As String = ""
            ' READ UNCOMMITTED lets the query read rows that other transactions have not yet
            ' committed, without waiting on their locks.
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Environment.NewLine
            strSQL_ &= "SELECT * FROM " & Environment.NewLine
            ' Wrapping the join as derived table Q lets Where_ filter on the computed _N columns
            ' by name. For example, "AND (UpdatedBy_N IS NULL)" works here but could not refer to
            ' A alone.
            strSQL_ &= "(" & strSQLInner_ & ")Q" & Environment.NewLine
            strSQL_ &= "WHERE (1=1) " & Environment.NewLine
            strSQL_ &= Where_ & Environment.NewLine
            strSQL_ &= "" & Environment.NewLine

            CnSql.Open()
            Cmd.Connection = CnSql

            '****************************************

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strSQL_

            '****************************************

            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            '****************************************

            Adapter.SelectCommand = Cmd
            Adapter.Fill(dst_Return_)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Adapter.Dispose()
            If CnSql.State = ConnectionState.Open Then CnSql.Close()
        End Try
        Return dst_Return_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row in the current company has this name in any of three forms:
    ''' as given, and as returned by Validating.GetFarsi and Validating.GetArabic. The row with
    ''' RowID_ is excluded so a row being edited does not clash with itself. If only row 5 holds the
    ''' name, passing 5 gives a count of 0 and True, while passing 6 gives 1 and False. After an
    ''' error it returns False and fills Err_.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean

        Dim bln_Return_ As Boolean = False

        Dim CnSql As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Environment.NewLine
            strSQL_ &= "SELECT COUNT(*) " & Environment.NewLine
            strSQL_ &= "FROM SK_Specialist A" & Environment.NewLine
            strSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Environment.NewLine
            strSQL_ &= "AND ((A.RowName = @RowName)" & Environment.NewLine
            strSQL_ &= "OR (A.RowName = @RowName_Farsi)" & Environment.NewLine
            strSQL_ &= "OR (A.RowName = @RowName_Arabic))" & Environment.NewLine
            strSQL_ &= "AND (A.RowID <> @RowID)" & Environment.NewLine
            strSQL_ &= "" & Environment.NewLine

            CnSql.Open()
            Cmd.Connection = CnSql
            ' CommandTimeout is in seconds, so 2000 allows over half an hour before the command is
            ' abandoned.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strSQL_

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar returns the COUNT(*) value, with 0 passed to GetNumericValue as the
            ' fallback.
            Dim intTemp_ As Int64 = Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            If intTemp_ = 0 Then
                bln_Return_ = True
            Else
                bln_Return_ = False
            End If

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' Cmd is released by dropping the reference. The connection opened above is closed
            ' here whether or not the query succeeded.
            Cmd = Nothing
            If CnSql.State = ConnectionState.Open Then CnSql.Close()
        End Try

        Return bln_Return_

    End Function

    ''' <summary>
    ''' Looks up the name of one row by ID, without a company filter. ExecuteScalar yields Nothing
    ''' when no row matches, and "" is passed to GetStringValue as the fallback. An error leaves the
    ''' initial "" as the result.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Int64) As String

        Dim str_Return_ As String = ""

        Dim CnSql As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Environment.NewLine
            strSQL_ &= "SELECT A.RowName " & Environment.NewLine
            strSQL_ &= "FROM SK_Specialist A" & Environment.NewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & Environment.NewLine
            strSQL_ &= "" & Environment.NewLine

            CnSql.Open()
            Cmd.Connection = CnSql
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strSQL_

            With Cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            str_Return_ = Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Finally
            Cmd = Nothing
            If CnSql.State = ConnectionState.Open Then CnSql.Close()
        End Try

        Return str_Return_

    End Function

    ''' <summary>
    ''' Finds the specialist row linked to a user account, across all companies. The result starts
    ''' at -1, which is also the fallback passed to GetNumericValue, and an error leaves it at -1.
    ''' If several rows point to the same user, TOP (1) without ORDER BY returns one of them with no
    ''' fixed choice.
    ''' </summary>
    Public Function Get_RowID_By_SC_UserInfo_ID(ByVal SC_UserInfo_ID_ As Int64) As Int64

        Dim int_Return_ As Int64 = -1

        Dim CnSql As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Environment.NewLine
            strSQL_ &= "SELECT TOP (1) A.RowID " & Environment.NewLine
            strSQL_ &= "FROM SK_Specialist A" & Environment.NewLine
            strSQL_ &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & Environment.NewLine
            strSQL_ &= "" & Environment.NewLine

            CnSql.Open()
            Cmd.Connection = CnSql
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strSQL_

            With Cmd
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            End With

            int_Return_ = Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_SC_UserInfo_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_SC_UserInfo_ID"
        Finally
            Cmd = Nothing
            If CnSql.State = ConnectionState.Open Then CnSql.Close()
        End Try

        Return int_Return_

    End Function

    ''' <summary>
    ''' Clears Err_ first so an earlier failure is not reported, then treats the row as editable
    ''' only if Select_By_RowID still finds it. Exceptions from that call propagate to the caller.
    ''' The not-found message is shown only when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim bln_Return_ As Boolean = False
        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            bln_Return_ = True
        End If

        If ((Not bln_Return_) And IsShowErrMsg_) Then Err_.MsgErr()
        Return bln_Return_
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message. It does not look for rows
    ''' in other tables that still refer to this one.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim bln_Return_ As Boolean = False
        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            bln_Return_ = True
        End If
        If ((Not bln_Return_) And IsShowErrMsg_) Then Err_.MsgErr()
        Return bln_Return_
    End Function
End Class
End Namespace
