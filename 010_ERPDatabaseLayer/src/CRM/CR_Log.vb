' Reads and writes rows of the CR_Log table and decides whether the current user may edit or
' delete one. Insert_, Update_ and Delete_ run on a connection and transaction supplied by the
' caller, and build their SQL through SQL_Builder from parallel arrays of column names and values.
' The read methods open their own connection from CnString, so they do not run inside the caller's
' transaction. Every method catches its own exceptions and records the message, number and routine
' name in the shared Err_ object. Failure shows in the return value (False, -1 or an empty table)
' rather than as a thrown exception. CanEdit and CanDelete chain Select_By_RowID, a
' functional-access check and Get_InsertedBy to reach their verdict.
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data.SqlClient

Namespace CRM
Public Class CR_Log


    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.CRM.CR_Log.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Log."

#Region "Build Commands ..."

#Region "Constant Variables ..."

    ''' <summary>
    ''' Used both as the SQL table name and as the name of the empty DataTable that Select_By_RowID
    ''' returns when no result set was filled.
    ''' </summary>
    Public Const TableName_ As String = "CR_Log"


    ''' <summary>
    ''' Column-name constants shared by the command builders and the hand-written SQL below, so a
    ''' renamed column needs changing only here.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Fix_LogType_ID As String = "CR_Fix_LogType_ID"
    Public Const CR_CallOutcomeType_ID As String = "CR_CallOutcomeType_ID"
    Public Const LogDescribe As String = "LogDescribe"
    Public Const CreateFDate As String = "CreateFDate"
    Public Const CreateMDate As String = "CreateMDate"
    Public Const CreateFTime As String = "CreateFTime"
    Public Const DurationHour As String = "DurationHour"
    Public Const DurationMinute As String = "DurationMinute"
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


#End Region

#Region "SqlTransaction&SqlConnection..."

    ''' <summary>
    ''' Used only by the write methods; the parameterless constructor leaves both Nothing, so
    ''' Connection must be set before Insert_, Update_ or Delete_. Otherwise ExecuteNonQuery throws,
    ''' the error is caught and the method returns False.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Lets several data-layer objects share one open connection and transaction, so their writes
    ''' commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    Public Sub New()

    End Sub

#End Region

#Region "Insert..."

#Region "Constant Variables  ..."


#End Region

    ''' <summary>
    ''' Returns True only if the whole insert ran without an exception. On any failure it returns
    ''' False and the reason is left in Err_. Company, inserting user and insert date and time are
    ''' filled in here from the session, not taken from the caller.
    ''' </summary>
    Public Function Insert_(ByVal CR_Fix_LogType_ID_ As Integer _
             , ByVal CR_CallOutcomeType_ID_ As Object _
             , ByVal LogDescribe_ As String _
             , ByVal CreateFDate_ As String _
             , ByVal CreateFTime_ As String _
             , ByVal DurationHour_ As Integer _
             , ByVal DurationMinute_ As Integer _
             , ByVal RowDesc_ As String _
             , ByVal UniqueIdentifierValue_ As String) As Boolean

        Insert_ = False

        Dim cmdToExecute As SqlCommand = New SqlCommand

        Try

            ' CreateMDate is derived from the same CreateFDate_ string, so the two date columns
            ' cannot disagree. If the conversion throws, nothing is written.
            Dim CreateMDate_ As Date = FarsiDate.En_Date(CreateFDate_)

            ' Passing -1 as the outcome type stores NULL in CR_CallOutcomeType_ID. That is why the
            ' parameter is typed Object: it must be able to hold DBNull.Value.
            If (CR_CallOutcomeType_ID_ = -1) Then
                CR_CallOutcomeType_ID_ = DBNull.Value
            End If

            ' Ownership is stamped from the current session. InsertedBy is later read back by
            ' Get_InsertedBy to decide whether other users may edit or delete the row.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = Common.Common.MyFormatTime()

            ' FldsCln and FldsVal are paired by position, with 14 entries each. Adding, removing
            ' or reordering a column in one array without the other would write values into the
            ' wrong columns.
            Dim FldsCln = New Object() {GN_Company_ID, CR_Fix_LogType_ID, CR_CallOutcomeType_ID, LogDescribe, CreateFDate, CreateMDate _
                                    , CreateFTime, DurationHour, DurationMinute, RowDesc _
                                    , InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FldsVal = New Object() {_GN_Company_ID, CR_Fix_LogType_ID_, CR_CallOutcomeType_ID_, LogDescribe_, CreateFDate_, CreateMDate_ _
                                    , CreateFTime_, DurationHour_, DurationMinute_, RowDesc_ _
                                    , _InsertedBy, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

            ' This replaces the command created above, so the Finally block disposes whichever
            ' command the variable holds at that point.
            cmdToExecute = SQL_Builder.Build_Insert_Command(TableName_, FldsCln, FldsVal)


            ' Attaching the caller's transaction keeps the insert uncommitted until the caller
            ' commits it.
            cmdToExecute.Connection = Connection_
            cmdToExecute.Transaction = Transaction_

            cmdToExecute.ExecuteNonQuery()

            Insert_ = True


        Catch SqlExc As SqlException
            ' Err.Number is combined with the SqlException's ErrorCode as "number/code", so both
            ' values survive in a single string field.
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' The command is disposed here but the connection is not closed, because the caller
            ' owns the connection.
            cmdToExecute.Dispose()
        End Try

    End Function

#End Region

#Region "Update ..."

    ''' <summary>
    ''' Updates the editable columns of the row matching RowID_ and returns True if no exception
    ''' occurred, even when no row matched. GN_Company_ID and InsertedBy are not in the column list,
    ''' so a row keeps its company and owner.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                                  , ByVal CR_Fix_LogType_ID_ As Integer _
             , ByVal CR_CallOutcomeType_ID_ As Object _
             , ByVal LogDescribe_ As String _
             , ByVal CreateFDate_ As String _
             , ByVal CreateFTime_ As String _
             , ByVal DurationHour_ As Integer _
             , ByVal DurationMinute_ As Integer _
             , ByVal RowDesc_ As String _
             , ByVal IsActive_ As Boolean) As Boolean

        Update_ = False

        Dim cmdToExecute As SqlCommand = New SqlCommand

        Try

            Dim CreateMDate_ As Date = FarsiDate.En_Date(CreateFDate_)

            If (CR_CallOutcomeType_ID_ = -1) Then
                CR_CallOutcomeType_ID_ = DBNull.Value
            End If

            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.Common.MyFormatTime()

            ' These two values are SQL expressions tagged with a marker prefix, unlike the plain
            ' data values beside them. They set the server time and increase RowUpdateVersion by
            ' one relative to the stored value, for example from 3 to 4.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' There are 15 columns here, paired by position with FldsVal. IsActive comes first
            ' instead of GN_Company_ID, and the two server-side columns come last.
            Dim FldsCln = New Object() {IsActive, CR_Fix_LogType_ID, CR_CallOutcomeType_ID, LogDescribe, CreateFDate, CreateMDate _
                                       , CreateFTime, DurationHour, DurationMinute, RowDesc _
                                       , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FldsVal = New Object() {IsActive_, CR_Fix_LogType_ID_, CR_CallOutcomeType_ID_, LogDescribe_, CreateFDate_, CreateMDate_ _
                                       , CreateFTime_, DurationHour_, DurationMinute_, RowDesc_ _
                                       , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

            ' The WHERE clause only names the @RowID parameter. The parameter's value is attached
            ' after the builder returns the command.
            Dim FldWhrClause As String = "(" & RowID & " = @" & RowID & ")"

            cmdToExecute = SQL_Builder.Build_Update_Command(TableName_, FldsCln, FldsVal, FldWhrClause)

            cmdToExecute.Connection = Connection_
            cmdToExecute.Transaction = Transaction_

            ' RowID_ is bound as a parameter, not concatenated into the SQL text.
            cmdToExecute.Parameters.AddWithValue("@" & RowID, RowID_)

            cmdToExecute.ExecuteNonQuery()
            Update_ = True


        Catch SqlExc As SqlException
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmdToExecute.Dispose()
        End Try

    End Function

#End Region

#Region "Delete ..."

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_ through the caller's connection and transaction.
    ''' It returns True when no exception occurred, whether or not a row existed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False

        Dim cmdToExecute As SqlCommand = New SqlCommand

        Try

            Dim FldsNames() As Object = New Object() {RowID}
            Dim FldsValues() As Object = New Object() {RowID_}

            ' The name and value arrays are matched by position, the same way as in Insert_.
            cmdToExecute = SQL_Builder.Build_Delete_Command(TableName_, FldsNames, FldsValues)
            cmdToExecute.Connection = Connection_
            cmdToExecute.Transaction = Transaction_
            cmdToExecute.ExecuteNonQuery()

            Delete_ = True

        Catch SqlExc As SqlException
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmdToExecute.Dispose()
        End Try

    End Function

#End Region

#Region "Select ..."

#Region "Select By RowID ..."

    ''' <summary>
    ''' Returns the full row as a one-row table, or a table with no rows when nothing matches or the
    ''' query fails. CanEdit and CanDelete count those rows to decide whether the record exists.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DS_ As New DataSet
        Dim da_ As New SqlDataAdapter
        ' This uses a new connection instead of Connection_, so rows inserted in the caller's
        ' still-open transaction may not be visible here.
        Dim cn As New SqlConnection(CnString)
        Dim cmd_ As New SqlCommand

        Try

            cn.Open()
            cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)

            cmd_.Connection = cn
            cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

            da_.SelectCommand = cmd_
            da_.Fill(DS_)


        Catch SqlExc As SqlException
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception

            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            cmd_.Dispose()
            da_.Dispose()
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        ' DS_ has no table only if Fill did not run successfully. Returning an empty table named
        ' CR_Log lets callers read .Rows.Count without checking for Nothing, and makes a failed
        ' query look the same as a missing row.
        If (DS_.Tables.Count = 0) Then Return New DataTable(TableName_)
        Return DS_.Tables(0)
    End Function

#End Region

#End Region

#Region "Get FieldVlaue ..."

#Region "Get InsertedBy ..."

    ''' <summary>
    ''' Returns the InsertedBy user id of the row, or -1 when the query fails. Any error detail is
    ''' left in Err_.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long

        Get_InsertedBy = -1

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim SqlTxt As String = ""
            ' The READ UNCOMMITTED prefix lets this lookup read rows that other transactions have
            ' not yet committed, instead of waiting on their locks.
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT A." & InsertedBy & " " & vbCrLf
            SqlTxt += "FROM " & TableName_ & " A" & vbCrLf
            SqlTxt += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlTxt += "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is measured in seconds, so 2000 allows a little over 33 minutes.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text

            cmd.CommandText = SqlTxt
            cmd.Parameters.AddWithValue("@" & RowID, RowID_)

            ' ExecuteScalar returns the first column of the first row, and Nothing when no row
            ' matches. -1 is passed to GetNumericValue as its fallback.
            Get_InsertedBy = Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))

        Catch SqlExc As SqlException
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = (Err.Number & "/" & SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Catch ex As Exception
            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = (Err.Number)
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Finally
            ' The command is released by dropping the reference rather than calling Dispose. The
            ' connection this method opened is closed here whether the query succeeded or not.
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

    End Function

#End Region

#Region "Get CR_CallOutcomeType_ID ..."


    ''' <summary>
    ''' Built the same way as Get_InsertedBy but reads CR_CallOutcomeType_ID, returning -1 when the
    ''' query fails.
    ''' </summary>
    Public Function Get_CR_CallOutcomeType_ID(ByVal RowID_ As Long) As Long

        Get_CR_CallOutcomeType_ID = -1

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand

        Try

            Dim SqlTxt As String = ""
            SqlTxt += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt += "SELECT A." & CR_CallOutcomeType_ID & " " & vbCrLf
            SqlTxt += "FROM " & TableName_ & " A" & vbCrLf
            SqlTxt += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlTxt += "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text

            cmd.CommandText = SqlTxt
            cmd.Parameters.AddWithValue("@" & RowID, RowID_)

            ' Insert_ and Update_ store NULL for a -1 outcome type, and -1 is also the fallback
            ' handed to GetNumericValue here.
            Get_CR_CallOutcomeType_ID = Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))

        Catch SqlExc As SqlException
            With (Err_)
                .ErrDesc = SqlExc.Message
                .ErrNumber = (Err.Number & "/" & SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_CR_CallOutcomeType_ID"
            End With
        Catch ex As Exception
            With (Err_)
                .ErrDesc = Err.Description
                .ErrNumber = (Err.Number)
                .ErrRutine = ClassFullName_ & "Get_CR_CallOutcomeType_ID"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

    End Function

#End Region

#End Region

#Region "Check Permition ..."

    ''' <summary>
    ''' بازگشت صحیح اگر کاربر جاری دسترسی به ویرایشی را در این جدول داشته باشد
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        ' The return value stays False until the Return True below. Every GoTo err_ therefore
        ' arrives at the label with a False result.
        CanEdit = False

        ' Err_ is cleared first so that stale text cannot block the ownership message further
        ' down, which is set only when ErrDesc is empty.
        Err_.ClearErr()

        ' A missing row and a failed Select_By_RowID both give zero rows, so both produce the
        ' not-found message.
        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" : GoTo err_

        ElseIf (ERP_DatabaseLayer.General.Functions.IsAccess(ERP_FunctionalAccess.CR_EditOtherUserLog_98008, False) = False) Then
            ' This branch runs only for users without the CR_EditOtherUserLog_98008 access. Such
            ' users may edit only rows whose InsertedBy equals their own user RowID. If
            ' Get_InsertedBy fails, it returns -1 and that comparison fails too.
            If (Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID) Then
                ' If Get_InsertedBy has already put a database error in Err_, that message is kept
                ' instead of the ownership message.
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                               "شما مجوز ویرایش ثبت وقایع سایر کاربرها را ندارید"
                GoTo err_
            End If
        End If

        ' Return True leaves the function before the label, so success never shows a message.
        Return True

' This label is reached only through GoTo. It shows the stored Err_ message when the caller asked
' for messages with IsShowErrMsg_.
err_:

        If ((CanEdit = False) And (IsShowErrMsg_ = True)) Then
            Err_.MsgErr()
        End If

    End Function


    ''' <summary>
    ''' بازگشت صحیح اگر کاربر جاری دسترسی حذفی را در این جدول داشته باشد
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        ' This mirrors CanEdit. It stays False unless every check passes and execution reaches
        ' Return True.
        CanDelete = False

        Err_.ClearErr()

        ' A zero-row result, whether from a missing record or a failed query, stops the delete
        ' check with the not-found message.
        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" : GoTo err_
        ElseIf (ERP_DatabaseLayer.General.Functions.IsAccess(ERP_FunctionalAccess.CR_DeleteOtherUserLog_98009, False) = False) Then
            ' Users without CR_DeleteOtherUserLog_98009 may delete only rows they inserted. A -1
            ' from a failed Get_InsertedBy counts as a mismatch.
            If (Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID) Then
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                                  "شما مجوز حذف ثبت وقایع سایر کاربرها را ندارید"
                GoTo err_
            End If
        End If
        ' A successful check returns before the label and shows nothing.
        Return True
err_:
        ' Err_.MsgErr runs only when the check failed and IsShowErrMsg_ is True. Otherwise the
        ' caller can read the reason from Err_.
        If ((CanDelete = False) And (IsShowErrMsg_ = True)) Then
            Err_.MsgErr()
        End If
    End Function

#End Region


End Class
End Namespace
