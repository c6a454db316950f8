Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables
Imports ERP_Common.AppErrors
Imports ERP_Common.Enums
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common

Namespace General

''' <summary>
''' Stores and fetches rows of the GN_ImmediateReport table, where each row pairs a report name with
''' the text of a stored SELECT statement. Insert_, Update_ and Delete_ run on the connection and
''' transaction the caller supplies through the constructor or the properties, so several writes can
''' share one transaction that the caller commits or rolls back. The read methods ignore that pair;
''' each opens its own connection from CnString and closes it before returning. Every method writes
''' failure details into the shared Err_ object. The writes and the Get_ methods then return False
''' or an empty string, while the Select_ methods rethrow, and that also affects CanEdit and
''' CanDelete, which call Select_By_RowID.
''' </summary>
Public Class GN_ImmediateReport

    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, so a logged error names the
    ''' routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_ImmediateReport."

    ''' <summary>
    ''' Table and column names; the write methods pass these to SQL_Builder in a names array that is
    ''' matched by position with a values array.
    ''' </summary>
    Public Const TableName_ As String = "GN_ImmediateReport"
    Public Const RowID As String = "RowID"
    Public Const ReportName As String = "ReportName"
    Public Const SelectStatement As String = "SelectStatement"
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

    ''' <summary>
    ''' Used only by the write methods; ExecuteNonQuery needs an open connection, and a non-Nothing
    ''' transaction must belong to that same connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so both must be set through the properties
    ''' before any write. Otherwise ExecuteNonQuery throws, and the write returns False with Err_
    ''' filled.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one row stamped with the current user's RowID and the current Farsi date and time.
    ''' It returns True only when the command reports at least one affected row; on failure it
    ''' returns False and leaves the cause in Err_ instead of throwing.
    ''' </summary>
    Public Function Insert_(ByVal ReportName_ As String, _
    ByVal SelectStatement_ As String, _
    ByVal RowDesc_ As String, _
    ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim I_ As Boolean = False
        ' Created before the Try so the Finally block always has a command to dispose, even when a
        ' step fails before the builder returns one.
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Comp_ As Int32 = CType(CurrentCompanyInfo_.RowID, Int32)
            ' CType throws if the current user's RowID cannot convert to Int32; the general Catch
            ' records that and the method returns False.
            Dim InsertedBy_ As Int32 = CType(CurrentUserInfo_.RowID, Int32)
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' The order here must match FieldValues_ exactly: the fourth name,
            ' UniqueIdentifierValue, takes the fourth value, UniqueIdentifierValue_.
            Dim FieldNames_() As Object = {ReportName, _
            SelectStatement, _
            RowDesc, _
            UniqueIdentifierValue, _
            InsertedBy, _
            FDateInsert, _
            FTimeInsert}

            Dim FieldValues_() As Object = {ReportName_, _
            SelectStatement_, _
            RowDesc_, _
            UniqueIdentifierValue_, _
            InsertedBy_, _
            FDateInsert_, _
            FTimeInsert_}

            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldNames_, FieldValues_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Dim RetVal_ As Int32 = Cmd.ExecuteNonQuery()
            If RetVal_ > 0 Then
                I_ = True
            End If

        Catch Ex1 As SqlClient.SqlException
            ' The error number combines the VB Err.Number with the SqlException's ErrorCode
            ' separated by a slash. Nothing is rethrown, so callers must check the Boolean result
            ' and read Err_.
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try

        Return I_
    End Function

    ''' <summary>
    ''' Rewrites the editable fields of one row and stamps the updating user, the Farsi date and
    ''' time, and the update-tracking columns. It returns False when no row has that RowID, because
    ''' ExecuteNonQuery then reports 0 affected rows.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
    ByVal ReportName_ As String, _
    ByVal SelectStatement_ As String, _
    ByVal RowDesc_ As String, _
    ByVal IsActive_ As Boolean) As Boolean

        Dim I_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Int32 = CType(CurrentUserInfo_.RowID, Int32)
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are SQL expression text behind a marker prefix, unlike the plain
            ' data values beside them, so they must keep that prefix to stay distinct.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldNames_() As Object = {ReportName, _
            SelectStatement, _
            IsActive, _
            RowDesc, _
            UpdatedBy, _
            FDateUpdate, _
            FTimeUpdate, _
            UpdateServerDateTime, _
            RowUpdateVersion}

            Dim FieldValues_() As Object = {ReportName_, _
            SelectStatement_, _
            IsActive_, _
            RowDesc_, _
            UpdatedBy_, _
            FDateUpdate_, _
            FTimeUpdate_, _
            UpdateServerDateTime_, _
            RowUpdateVersion_}

            ' The WHERE clause refers to @RowID, so the parameter has to be added to the command
            ' the builder returns, as the next lines do; adding it to the earlier instance would
            ' be lost.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames_, FieldValues_, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Dim RetVal_ As Int32 = Cmd.ExecuteNonQuery()
            If RetVal_ > 0 Then
                I_ = True
            End If

        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try

        Return I_
    End Function

    ''' <summary>
    ''' Deletes by RowID, passed to the builder as a single name/value pair. It returns False both
    ''' when no row matched and when the delete failed, so Err_ tells the two cases apart.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim I_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FieldNames_() As Object = {RowID}
            Dim FieldValues_() As Object = {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldNames_, FieldValues_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Dim RetVal_ As Int32 = Cmd.ExecuteNonQuery()
            If RetVal_ > 0 Then
                I_ = True
            End If

        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try

        Return I_
    End Function

    ''' <summary>
    ''' Reads one row on a fresh connection, not on the caller's transaction. When nothing matches,
    ''' the result is an empty table with no rows, which CanEdit and CanDelete rely on. Errors are
    ''' recorded in Err_ and then rethrown to the caller.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim Ds1 As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cn.Open()

            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = Cmd
            Da.Fill(Ds1)
        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            ' The connection is closed only if Open succeeded, so a failed Open does not raise a
            ' second error here.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Ds1.Tables(0)
    End Function

    ''' <summary>
    ''' Lists rows together with the names of the users who inserted and last updated them, filtered
    ''' by active state and by the caller's Where_ fragment. Where_ is appended as raw SQL, so it
    ''' must be empty or start with a connective, for example "and (ReportName like N'%Sales%')".
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable

        Dim Ds1 As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr_ As String = ""
            ' Any enum value other than All, Yes or No leaves the string empty, so no active-state
            ' filter is applied.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr_ = ""
                Case ERP_Common.Enums.IsActive.Yes
                    IsActiveStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActiveStr_ = "and (A.IsActive=0)"
            End Select

            Dim StrSqlMain_ As String = ""
            StrSqlMain_ += "SELECT A.*" + ControlChars.NewLine
            StrSqlMain_ += ",U1.RowName AS InsertedBy_N" + ControlChars.NewLine
            StrSqlMain_ += ",U2.RowName AS UpdatedBy_N" + ControlChars.NewLine
            StrSqlMain_ += "FROM GN_ImmediateReport A " + ControlChars.NewLine
            StrSqlMain_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.NewLine
            StrSqlMain_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.NewLine
            ' WHERE (1=1) lets the optional "and ..." fragment follow without checking whether it
            ' is the first condition.
            StrSqlMain_ += "WHERE (1=1)" + ControlChars.NewLine
            StrSqlMain_ += IsActiveStr_ + ControlChars.NewLine

            Dim StrSql_ As String = ""
            ' READ UNCOMMITTED lets this read see uncommitted changes from other transactions
            ' instead of waiting on their locks.
            StrSql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            StrSql_ += "SELECT * FROM " + ControlChars.NewLine
            ' Wrapping the join in the derived table Q lets Where_ filter on the computed aliases
            ' InsertedBy_N and UpdatedBy_N, as well as on the table's own columns.
            StrSql_ += "(" & StrSqlMain_ & ")Q" + ControlChars.NewLine
            StrSql_ += "WHERE (1=1) " + ControlChars.NewLine
            StrSql_ += Where_ + ControlChars.NewLine
            StrSql_ += "" + ControlChars.NewLine

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = StrSql_
            Da.SelectCommand = Cmd
            Da.Fill(Ds1)
        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Ds1.Tables(0)
    End Function

    ''' <summary>
    ''' Clears Err_ first, so any error text afterwards comes from this check. The method returns
    ''' True only when the row still exists, and shows the not-found message only when IsShowErrMsg_
    ''' is set. An exception from Select_By_RowID is not caught here and reaches the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Assigning to the function name sets the value that the later checks and the Return use.
        CanEdit = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        If Not CanEdit And IsShowErrMsg_ Then Err_.MsgErr()
        Return CanEdit
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a not-found message for deletion; no other condition
    ''' blocks a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        If Not CanDelete And IsShowErrMsg_ Then Err_.MsgErr()
        Return CanDelete
    End Function

    ''' <summary>
    ''' Returns the ReportName of one row, or the empty default when no row matches or a value is
    ''' missing. Errors are recorded in Err_ but not thrown, so an empty result alone does not show
    ''' whether the query failed.
    ''' </summary>
    Public Function Get_ReportName(ByVal RowID_ As Int64) As String

        Dim RetVal_ As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            Sql_ += "SELECT A.ReportName " + ControlChars.NewLine
            Sql_ += "FROM GN_ImmediateReport A" + ControlChars.NewLine
            Sql_ += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            Sql_ += "" + ControlChars.NewLine

            Cn.Open()
            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so this allows 2000 seconds before the query is
            ' abandoned.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar returns the first column of the first row, or Nothing when the query
            ' finds no row; that case becomes the empty-string default passed here.
            RetVal_ = Validating.GetStringValue(Cmd.ExecuteScalar, "")

        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_ReportName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_ReportName"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal_
    End Function

    ''' <summary>
    ''' Returns the stored SELECT statement text for one row, using the same lookup, timeout,
    ''' empty-default and error handling as Get_ReportName.
    ''' </summary>
    Public Function Get_SelectStatement(ByVal RowID_ As Int64) As String

        Dim RetVal_ As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.NewLine
            Sql_ += "SELECT A.SelectStatement " + ControlChars.NewLine
            Sql_ += "FROM GN_ImmediateReport A" + ControlChars.NewLine
            Sql_ += "WHERE (A.RowID = @RowID)" + ControlChars.NewLine
            Sql_ += "" + ControlChars.NewLine

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal_ = Validating.GetStringValue(Cmd.ExecuteScalar, "")

        Catch Ex1 As SqlClient.SqlException
            Err_.ErrDesc = Ex1.Message
            Err_.ErrNumber = Err.Number & "/" & Ex1.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SelectStatement"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SelectStatement"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal_
    End Function
End Class
End Namespace
