Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace CRM
''' <summary>
''' Data access for the CR_Task table. The write methods run through SQL_Builder on the connection
''' and transaction held by the instance. Every read opens and closes its own connection from
''' PublicVariables.CnString, and the hand-written reads set READ UNCOMMITTED. Each database method
''' catches its own exceptions and copies the error into PublicVariables.Err_. It then returns the
''' value it preset at the start: False, -1, an empty string, or an empty table. Company filters
''' always take the company from PublicVariables.CurrentCompanyInfo_, never from an argument.
''' </summary>
Public Class CR_Task
    ''' <summary>
    ''' Each catch block appends a hand-written routine name to this prefix to fill ErrRutine. The
    ''' appended name does not always equal the method name: Select_RowIDsFor_RenumberSortIndex
    ''' reports "Select_RowIDs".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Task."
    ''' <summary>
    ''' Only the SQL_Builder calls use this constant. The hand-written queries below spell "CR_Task"
    ''' literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "CR_Task"

    ''' <summary>
    ''' These column-name constants go into the FieldNames arrays handed to SQL_Builder. RowID is
    ''' also spliced into the text of the WHERE conditions and parameter names. Each value must
    ''' equal the real column name, because it ends up in SQL text.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Fix_PriorityType_ID As String = "CR_Fix_PriorityType_ID"
    Public Const CR_TaskType_ID As String = "CR_TaskType_ID"
    Public Const SC_UserInfo_ID_TaskOwner As String = "SC_UserInfo_ID_TaskOwner"
    Public Const CR_Queue_ID As String = "CR_Queue_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const TaskName As String = "TaskName"
    Public Const TaskDescribe As String = "TaskDescribe"
    ''' <summary>
    ''' DueFDate keeps the date text as the caller entered it, and DueFTime keeps the time text.
    ''' DueMDate holds the DateTime that Insert_ and Update_ build from those two. The server-side
    ''' filters in Select_All compare DueMDate with GETDATE(), so DueMDate's time part counts.
    ''' </summary>
    Public Const DueFDate As String = "DueFDate"
    Public Const DueMDate As String = "DueMDate"
    Public Const DueFTime As String = "DueFTime"
    Public Const IsSendReminderInApplication As String = "IsSendReminderInApplication"
    ''' <summary>
    ''' The reminder columns use the same text/DateTime trio as the due columns.
    ''' ReminderInApplicationMDate can be NULL, because Insert_ and Update_ store DBNull when the
    ''' reminder date fails FarsiDate.Test_Date.
    ''' </summary>
    Public Const ReminderInApplicationFDate As String = "ReminderInApplicationFDate"
    Public Const ReminderInApplicationMDate As String = "ReminderInApplicationMDate"
    Public Const ReminderInApplicationFTime As String = "ReminderInApplicationFTime"
    Public Const IsTaskComplete As String = "IsTaskComplete"
    ''' <summary>
    ''' Insert_ writes False here, and only Update_IsNotified changes it afterwards.
    ''' Select_For_NotifyInApp returns only rows where it is 0, so setting it to True removes a task
    ''' from that list.
    ''' </summary>
    Public Const IsNotified As String = "IsNotified"
    ''' <summary>
    ''' Every select in this class orders by SortIndex ascending unless the caller passes
    ''' SortFileds_. Get_New_SortIndex proposes new values and Update_SortIndex rewrites them.
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    ''' <summary>
    ''' Insert_ writes none of these three columns. Update_ writes UpdateServerDateTime and
    ''' RowUpdateVersion as SQL expressions, so their values come from the server rather than from
    ''' client variables.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Only Insert_, Update_, Update_SortIndex, Update_IsNotified and Delete_ read these two
    ''' fields; every read method ignores them. If Connection_ is still Nothing when a write runs,
    ''' ExecuteNonQuery raises an InvalidOperationException. That exception is caught and the write
    ''' returns False.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Each write reads this property at call time. Setting a different transaction between calls
    ''' redirects only the writes that come after it.
    ''' </summary>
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


    ''' <summary>
    ''' ADO.NET requires the connection to be open when a write executes. If a transaction is given,
    ''' it must belong to that same connection, or SqlClient rejects the command.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves both fields Nothing. That is enough for the read, Get and CanEdit/CanDelete methods,
    ''' which open their own connections.
    ''' </summary>
    Public Sub New()

    End Sub


#Region "INSERT UPDATE SELECT DELETE"

    ''' <summary>
    ''' The -1 sentinel means "none" for CR_Fix_PriorityType_ID_ and CR_Queue_ID_, which is why they
    ''' are typed Object: they can be replaced by DBNull. Times are read by position: characters 0-1
    ''' give the hour and characters 3-4 give the minute. The method returns True only after
    ''' ExecuteNonQuery finishes without an exception. It does not report the new RowID.
    ''' </summary>
    Public Function Insert_ _
                        ( _
                        ByVal CR_Fix_PriorityType_ID_ As Object, _
                        ByVal CR_TaskType_ID_ As Long, _
                        ByVal SC_UserInfo_ID_TaskOwner_ As Long, _
                        ByVal CR_Queue_ID_ As Object, _
                        ByVal RowCode_ As String, _
                        ByVal TaskName_ As String, _
                        ByVal TaskDescribe_ As String, _
                        ByVal DueFDate_ As String, _
                        ByVal DueFTime_ As String, _
                        ByVal IsSendReminderInApplication_ As Boolean, _
                        ByVal ReminderInApplicationFDate_ As String, _
                        ByVal ReminderInApplicationFTime_ As String, _
                        ByVal IsTaskComplete_ As Boolean, _
                        ByVal SortIndex_ As Decimal, _
                        ByVal RowDesc_ As String, _
                        ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean

        ' Presetting False means any exception caught below leaves the caller with False. The
        ' details are in PublicVariables.Err_.
        Insert_ = False
        ' The command is created before the Try so that the Finally block always has an object to
        ' dispose, even when a failure happens before SQL_Builder builds the real command.
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Builds DueMDate by combining the date part of FarsiDate.En_Date(DueFDate_) with the
            ' hour and minute cut from DueFTime_, and zero seconds. For "09:45", Substring(0,2)
            ' gives "09" and Substring(3,2) gives "45", producing 09:45:00. The strings are
            ' converted implicitly to the Integer arguments of the constructor. A time shorter
            ' than five characters makes Substring throw, and the method returns False.
            Dim HolidayDueFDate_ As DateTime = FarsiDate.En_Date(DueFDate_)
            HolidayDueFDate_ = New DateTime(HolidayDueFDate_.Year, HolidayDueFDate_.Month, HolidayDueFDate_.Day, DueFTime_.Substring(0, 2), DueFTime_.Substring(3, 2), 0)
            ' The reminder DateTime defaults to DBNull. It is computed only when
            ' FarsiDate.Test_Date returns an empty string. Otherwise the column is stored as NULL,
            ' while the reminder date and time text are still stored as passed.
            Dim ReminderInApplicationMDate_ As Object = DBNull.Value
            If FarsiDate.Test_Date(ReminderInApplicationFDate_) = "" Then
                ' The variable is typed Object, so the .Year, .Month and .Day reads on the next
                ' line are late-bound. They work because this line has just assigned a DateTime.
                ReminderInApplicationMDate_ = Convert.ToDateTime(FarsiDate.En_Date(ReminderInApplicationFDate_))
                ReminderInApplicationMDate_ = New DateTime(ReminderInApplicationMDate_.Year, _
                                                           ReminderInApplicationMDate_.Month,
                                                           ReminderInApplicationMDate_.Day,
                                                           ReminderInApplicationFTime_.Substring(0, 2),
                                                           ReminderInApplicationFTime_.Substring(3, 2),
                                                           0)

            End If

            ' A -1 becomes DBNull, so the foreign-key column is written as NULL instead of -1.
            ' Select_All's LEFT JOINs then still return the task, with a NULL display name. The
            ' comparison is late-bound, because the parameter is Object.
            If CR_Queue_ID_ = -1 Then CR_Queue_ID_ = DBNull.Value
            If CR_Fix_PriorityType_ID_ = -1 Then CR_Fix_PriorityType_ID_ = DBNull.Value

            ' RowCodeSort is derived from RowCode through GetRowCodeSort with width argument 10.
            ' Update_ recomputes it from the new RowCode on every call, so the two columns stay in
            ' step.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

            ' New tasks start as not notified, so Select_For_NotifyInApp can pick them up once
            ' their reminder time has passed.
            Dim IsNotified_ As Boolean = False

            ' Company and inserting user come from the session globals, not from arguments. If
            ' either info object is Nothing, reading RowID throws NullReferenceException, which is
            ' caught, and the insert returns False.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time come from the client-side FarsiDate.strFarsiDate and
            ' MyFormatTime. Update_, by contrast, also stamps UpdateServerDateTime with the server
            ' clock.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' FieldNames and FieldValues are parallel arrays: the name at index i is paired with
            ' the value at index i. Their order follows neither the parameter list nor the
            ' constant list, and DueMDate is paired with HolidayDueFDate_. Adding a column means
            ' inserting it into both arrays at the same position. RowID, IsActive, the
            ' update-audit columns, InsertServerDateTime and RowUpdateVersion are not listed, so
            ' they take whatever the table supplies.
            Dim FieldNames As Object() = {GN_Company_ID, _
                                        CR_Fix_PriorityType_ID, _
                                        CR_TaskType_ID, _
                                        TaskName, _
                                        TaskDescribe, _
                                        DueFDate, _
                                        DueMDate, _
                                        DueFTime, _
                                        IsSendReminderInApplication, _
                                        ReminderInApplicationFDate, _
                                        ReminderInApplicationMDate, _
                                        ReminderInApplicationFTime, _
                                        IsTaskComplete, _
                                        SC_UserInfo_ID_TaskOwner, _
                                        CR_Queue_ID, _
                                        RowCode, _
                                        RowCodeSort, _
                                        SortIndex, _
                                        IsNotified, _
                                        RowDesc, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert, _
                                        UniqueIdentifierValue _
                                        }

            ' The values are a mix of strings, numbers, Booleans, DateTimes and DBNull. DBNull
            ' appears where a sentinel or an untested reminder date was replaced.
            Dim FieldValues As Object() = {GN_Company_ID_, _
                                           CR_Fix_PriorityType_ID_, _
                                           CR_TaskType_ID_, _
                                           TaskName_, _
                                           TaskDescribe_, _
                                           DueFDate_, _
                                           HolidayDueFDate_, _
                                           DueFTime_, _
                                           IsSendReminderInApplication_, _
                                           ReminderInApplicationFDate_, _
                                           ReminderInApplicationMDate_, _
                                           ReminderInApplicationFTime_, _
                                           IsTaskComplete_, _
                                           SC_UserInfo_ID_TaskOwner_, _
                                           CR_Queue_ID_, _
                                           RowCode_, _
                                           RowCodeSort_, _
                                           SortIndex_, _
                                           IsNotified_, _
                                           RowDesc_, _
                                           InsertedBy_, _
                                           FDateInsert_, _
                                           FTimeInsert_, _
                                           UniqueIdentifierValue_ _
                                           }

            ' SQL_Builder returns a new command. Connection and transaction are attached only
            ' after it is built, which is why the builder can be called without them.
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldNames, FieldValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' The affected-row count is not checked. Success means only that no exception
            ' occurred.
            Cmd.ExecuteNonQuery()


            Insert_ = True

        Catch ex As SqlClient.SqlException
            ' A SqlException records its message, plus a number formed as the VB Err.Number, a
            ' slash, and ex.ErrorCode. Any other exception is recorded through the VB Err object,
            ' which the runtime fills from the caught exception.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on both success and failure. The connection is not closed here, because it
            ' belongs to the caller.
            Cmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Takes the same arguments and applies the same conversions as Insert_, plus RowID_ and
    ''' IsActive_. It leaves the company, InsertedBy, insert date/time, UniqueIdentifierValue and
    ''' IsNotified untouched. Because IsNotified is not reset, moving the reminder later keeps an
    ''' already-notified task out of Select_For_NotifyInApp until Update_IsNotified(False) is
    ''' called. It returns True even when RowID_ matches no row.
    ''' </summary>
    Public Function Update_ _
                        ( _
                        ByVal RowID_ As Long, _
                        ByVal CR_Fix_PriorityType_ID_ As Object, _
                        ByVal CR_TaskType_ID_ As Long, _
                        ByVal SC_UserInfo_ID_TaskOwner_ As Long, _
                        ByVal CR_Queue_ID_ As Object, _
                        ByVal RowCode_ As String, _
                        ByVal TaskName_ As String, _
                        ByVal TaskDescribe_ As String, _
                        ByVal DueFDate_ As String, _
                        ByVal DueFTime_ As String, _
                        ByVal IsSendReminderInApplication_ As Boolean, _
                        ByVal ReminderInApplicationFDate_ As String, _
                        ByVal ReminderInApplicationFTime_ As String, _
                        ByVal IsTaskComplete_ As Boolean, _
                        ByVal SortIndex_ As Decimal, _
                        ByVal RowDesc_ As String, _
                        ByVal IsActive_ As Boolean _
                        ) As Boolean

        Update_ = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' This due-date assembly and the reminder block below are copies of the ones in
            ' Insert_. Keep them identical, so a task stores the same DueMDate whether it was
            ' inserted or updated.
            Dim HolidayDueFDate_ As DateTime = FarsiDate.En_Date(DueFDate_)
            HolidayDueFDate_ = New DateTime(HolidayDueFDate_.Year, HolidayDueFDate_.Month, HolidayDueFDate_.Day, DueFTime_.Substring(0, 2), DueFTime_.Substring(3, 2), 0)
            Dim ReminderInApplicationMDate_ As Object = DBNull.Value
            If FarsiDate.Test_Date(ReminderInApplicationFDate_) = "" Then
                ReminderInApplicationMDate_ = Convert.ToDateTime(FarsiDate.En_Date(ReminderInApplicationFDate_))
                ReminderInApplicationMDate_ = New DateTime(ReminderInApplicationMDate_.Year, _
                                                           ReminderInApplicationMDate_.Month,
                                                           ReminderInApplicationMDate_.Day,
                                                           ReminderInApplicationFTime_.Substring(0, 2),
                                                           ReminderInApplicationFTime_.Substring(3, 2),
                                                           0)

            End If

            If CR_Queue_ID_ = -1 Then CR_Queue_ID_ = DBNull.Value
            If CR_Fix_PriorityType_ID_ = -1 Then CR_Fix_PriorityType_ID_ = DBNull.Value

            ' Recomputed from the new RowCode so that ordering by RowCodeSort follows any code
            ' change.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

            ' UpdatedBy and the update date/time come from the session user and the client clock,
            ' as they do in Insert_.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Unlike every other value, these two are SQL expression text prefixed by
            ' SQL_Builder.Sql_Keyword rather than plain values. The second expression reads the
            ' row's current RowUpdateVersion and adds one. Update_SortIndex and Update_IsNotified
            ' do not include it, so only Update_ advances the version.
            Dim UpdateServerDateTime_ As String = SQL_Builder.Sql_Keyword & " GETDATE() "
            Dim RowUpdateVersion_ As String = SQL_Builder.Sql_Keyword & " (RowUpdateVersion + 1) "


            ' Parallel to FieldValues below, index by index, with IsActive first here. Any column
            ' added to one array needs the matching entry in the other.
            Dim FieldNames As Object() = {IsActive, _
                                        CR_Fix_PriorityType_ID, _
                                        CR_TaskType_ID, _
                                        TaskName, _
                                        TaskDescribe, _
                                        DueFDate, _
                                        DueMDate, _
                                        DueFTime, _
                                        IsSendReminderInApplication, _
                                        ReminderInApplicationFDate, _
                                        ReminderInApplicationMDate, _
                                        ReminderInApplicationFTime, _
                                        IsTaskComplete, _
                                        SC_UserInfo_ID_TaskOwner, _
                                        CR_Queue_ID, _
                                        RowCode, _
                                        RowCodeSort, _
                                        SortIndex, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion _
                                        }

            Dim FieldValues As Object() = {IsActive_, _
                                      CR_Fix_PriorityType_ID_, _
                                      CR_TaskType_ID_, _
                                      TaskName_, _
                                      TaskDescribe_, _
                                      DueFDate_, _
                                      HolidayDueFDate_, _
                                      DueFTime_, _
                                      IsSendReminderInApplication_, _
                                      ReminderInApplicationFDate_, _
                                      ReminderInApplicationMDate_, _
                                      ReminderInApplicationFTime_, _
                                      IsTaskComplete_, _
                                      SC_UserInfo_ID_TaskOwner_, _
                                      CR_Queue_ID_, _
                                      RowCode_, _
                                      RowCodeSort_, _
                                      SortIndex_, _
                                      RowDesc_, _
                                      UpdatedBy_, _
                                      FDateUpdate_, _
                                      FTimeUpdate_, _
                                      UpdateServerDateTime_, _
                                      RowUpdateVersion_ _
                                      }

            ' The condition text is "(RowID = @RowID)", built from the RowID constant. The
            ' parameter name in the condition and the one added by AddWithValue must match
            ' exactly.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(" & RowID & " = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' The row key is added by this method after SQL_Builder has produced its command.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            Update_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites only SortIndex. UpdatedBy, the update dates and RowUpdateVersion are not touched.
    ''' The RowID/SortIndex pairs returned by Select_RowIDsFor_RenumberSortIndex match its two
    ''' arguments. It returns True even when RowID_ matches no row.
    ''' </summary>
    Public Function Update_SortIndex _
                        ( _
                        ByVal RowID_ As Long, _
                        ByVal SortIndex_ As Decimal _
                        ) As Boolean

        Update_SortIndex = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim FieldNames As Object() = {SortIndex}
            Dim FieldValues As Object() = {SortIndex_}

            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(" & RowID & " = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            Update_SortIndex = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sets only IsNotified, without audit columns. True drops the task from
    ''' Select_For_NotifyInApp. False makes it eligible again whenever its reminder time is already
    ''' past.
    ''' </summary>
    Public Function Update_IsNotified _
                        ( _
                        ByVal RowID_ As Long, _
                        ByVal IsNotified_ As Boolean _
                        ) As Boolean

        Update_IsNotified = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim FieldNames As Object() = {IsNotified}
            Dim FieldValues As Object() = {IsNotified_}

            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(" & RowID & " = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            Update_IsNotified = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsNotified"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsNotified"
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The row is identified by handing RowID through Build_Delete_Command's name/value arrays,
    ''' rather than through a condition string and an explicit parameter as in the updates. None of
    ''' the ownership or permission rules of CanDelete are applied here. Success is reported even
    ''' when no row matched.
    ''' </summary>
    Public Function Delete_ _
                        ( _
                        ByVal RowID_ As Long _
                        ) As Boolean

        Delete_ = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim FieldNames As Object() = {RowID}
            Dim FieldValues As Object() = {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldNames, FieldValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()

            Delete_ = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads one task by RowID with all columns from SQL_Builder's select-all command. It has no
    ''' company filter. It runs on its own connection, outside the instance's transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dts As New DataSet
        Dim Dta As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cnn.Open()

            ' Produces "RowID = @RowID". The same string is used for the parameter name on the
            ' next line.
            Dim SelectWhere_ As String = RowID & " = @" & RowID
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, SelectWhere_)
            Cmd.Connection = Cnn
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)

            Dta.SelectCommand = Cmd
            Dta.Fill(Dts)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd.Dispose()
            Dta.Dispose()
            ' Closes only when Open succeeded, so a failed Open does not raise a second error in
            ' Finally.
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        ' A failure before Fill adds a table leaves the DataSet empty, and the method then returns
        ' a column-less table. When the row simply does not exist, Fill still adds a table with
        ' zero rows. CanEdit and CanDelete treat both cases alike, through Rows.Count = 0.
        If Dts.Tables.Count = 0 Then Return New DataTable
        Return Dts.Tables(0)

    End Function

    ''' <summary>
    ''' Returns two things. SelectOutPuts.dt holds the rows of the executed query.
    ''' SelectOutPuts.SELECT_ holds a second SQL text with display aliases over the same inner
    ''' query. A -1 in any of the four ID arguments means no filter on that column. FDate_FieldName_
    ''' and DocNo_FieldName_ are inserted into the SQL as column names. Where_ is appended after
    ''' "WHERE (1=1)", so it must be empty or start with AND. SortFileds_ must not be Nothing,
    ''' because it is trimmed.
    ''' </summary>
    Public Function Select_All _
                        ( _
                        ByVal IsActive_ As Enums.IsActive, _
                        ByVal CR_IsTaskComplete_ As Enums.CR_IsTaskComplete, _
                        ByVal DueMDate_Filter_ As CR_Task.DueMDate_Filter, _
                        ByVal SearchDocs_ As Enums.SearchDocs, _
                        ByVal FDate_FieldName_ As String, _
                        ByVal FDate_1_ As String, _
                        ByVal FDate_2_ As String, _
                        ByVal DocNo_FieldName_ As String, _
                        ByVal DocNo_1_ As String, _
                        ByVal DocNo_2_ As String, _
                        ByVal SC_UserInfo_ID_TaskOwner_ As Long, _
                        ByVal CR_TaskType_ID_ As Long, _
                        ByVal CR_Queue_ID_ As Long, _
                        ByVal CR_Fix_PriorityType_ID_ As Integer, _
                        ByVal Where_ As String, _
                        ByVal SortFileds_ As String _
                        ) As ERP_Common.General.SelectOutPuts

        Select_All = Nothing
        Dim dt As New DataTable
        Dim Dta As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Dim SELECT_ As New ERP_Common.General.SelectOutPuts

        Try

            ' A value outside the three handled cases leaves the text empty, which means no
            ' active-state filter.
            Dim IsActive_TXT As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_TXT = ""
                Case Enums.IsActive.OnlyActives
                    IsActive_TXT = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNotActives
                    IsActive_TXT = "and (A.IsActive=0)"
            End Select


            ' The completion enum reuses the OnlyActives/OnlyNotActives names. OnlyActives selects
            ' completed tasks (IsTaskComplete=1) and OnlyNotActives selects open ones.
            Dim CR_IsTaskComplete_TXT As String = ""
            Select Case CR_IsTaskComplete_
                Case Enums.CR_IsTaskComplete.All
                    CR_IsTaskComplete_TXT = ""
                Case Enums.CR_IsTaskComplete.OnlyActives
                    CR_IsTaskComplete_TXT = "and (A.IsTaskComplete=1)"
                Case Enums.CR_IsTaskComplete.OnlyNotActives
                    CR_IsTaskComplete_TXT = "and (A.IsTaskComplete=0)"
            End Select


            '---------------------------------------------------------------------------------------------
            Dim SqlTXT1 As String = ""
            ' The inner query returns every task column plus display names from LEFT JOINs. Tasks
            ' whose priority, queue or type is NULL or has no matching row still appear, with NULL
            ' names. CountComment counts only active rows in CR_CommentTaskAssociation that point
            ' at the task. CurrentDate exposes the server clock to the outer query and to Where_.
            SqlTXT1 &= "SELECT A.*" & vbNewLine
            SqlTXT1 &= ",TT.RowName AS CR_TaskType_ID_N" & vbNewLine
            SqlTXT1 &= ",FPT.RowName AS CR_Fix_PriorityType_ID_N" & vbNewLine
            SqlTXT1 &= ",UIO.RowName AS SC_UserInfo_ID_TaskOwner_N" & vbNewLine
            SqlTXT1 &= ",Q.RowName AS CR_Queue_ID_N" & vbNewLine
            SqlTXT1 &= ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTaskAssociation CTA WHERE (CTA.CR_Task_ID = A.RowID) AND (CTA.IsActive = 1))" & vbNewLine
            SqlTXT1 &= ",CurrentDate = GETDATE()" & vbNewLine
            SqlTXT1 &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlTXT1 &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlTXT1 &= "FROM CR_Task A " & vbNewLine
            SqlTXT1 &= "LEFT JOIN CR_TaskType TT ON A.CR_TaskType_ID = TT.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN CR_Fix_PriorityType FPT ON A.CR_Fix_PriorityType_ID = FPT.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo UIO ON A.SC_UserInfo_ID_TaskOwner = UIO.RowID" & vbNewLine
            ' This alias Q lives inside the inner query. The outer derived table is also named Q,
            ' but the two scopes do not collide.
            SqlTXT1 &= "LEFT JOIN CR_Queue Q ON A.CR_Queue_ID = Q.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            ' The always-true condition lets each optional condition below begin with AND, whether
            ' or not earlier ones were added.
            SqlTXT1 &= "WHERE (1=1)" & vbNewLine
            ' The company filter is always applied, with the value bound from the session company.
            SqlTXT1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Each ID filter is added only when its argument differs from -1. For example, owner
            ' -1, type 5, queue -1 and priority -1 add only the CR_TaskType_ID condition.
            If SC_UserInfo_ID_TaskOwner_ <> -1 Then
                SqlTXT1 &= "AND (A.SC_UserInfo_ID_TaskOwner = @SC_UserInfo_ID_TaskOwner)" & vbNewLine
            End If
            If CR_Fix_PriorityType_ID_ <> -1 Then
                SqlTXT1 &= "AND (A.CR_Fix_PriorityType_ID = @CR_Fix_PriorityType_ID)" & vbNewLine
            End If
            If CR_TaskType_ID_ <> -1 Then
                SqlTXT1 &= "AND (A.CR_TaskType_ID = @CR_TaskType_ID)" & vbNewLine
            End If
            If CR_Queue_ID_ <> -1 Then
                SqlTXT1 &= "AND (A.CR_Queue_ID = @CR_Queue_ID)" & vbNewLine
            End If

            ' BETWEEN includes both bounds. For text date columns it compares strings, which
            ' follows date order only when both sides use the same zero-padded year/month/day
            ' layout. ByFDateAndByDocNo, and any other value, adds no condition.
            Select Case SearchDocs_
                Case Enums.SearchDocs.ByFDate
                    SqlTXT1 &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case Enums.SearchDocs.ByDocNo
                    SqlTXT1 &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case Enums.SearchDocs.ByFDateAndByDocNo

            End Select

            ' The due filters compare the full DueMDate, including the time taken from DueFTime,
            ' with the server's current time. A task due today at 09:45 therefore counts as past
            ' from 09:45 onward, not from midnight.
            Select Case DueMDate_Filter_
                Case CR_Task.DueMDate_Filter.نمایش_همه
                    SqlTXT1 &= vbNewLine
                Case CR_Task.DueMDate_Filter.وظایف_موعد_گذشته
                    SqlTXT1 &= "AND (A.DueMDate < GETDATE())" & vbNewLine
                Case CR_Task.DueMDate_Filter.وظایف_موعد_نرسیده
                    SqlTXT1 &= "AND (A.DueMDate >= GETDATE())" & vbNewLine
            End Select
            ' The completion and active filters come last. Both are either empty or begin with
            ' "and", so they join the chain without extra text.
            SqlTXT1 &= CR_IsTaskComplete_TXT & vbNewLine
            SqlTXT1 &= IsActive_TXT & vbNewLine

            ' READ UNCOMMITTED applies to this batch on this connection. The query takes no shared
            ' locks and can see rows written, but not yet committed, by the instance's own write
            ' transaction.
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT * FROM " & vbNewLine
            SqlTXT &= "(" & SqlTXT1 & ")Q" & vbNewLine
            SqlTXT &= "WHERE (1=1) " & vbNewLine
            SqlTXT &= Where_ & vbNewLine

            ' Caller-supplied sort text is used as given and can name any column of the outer Q.
            ' An empty or blank string falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                SqlTXT &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlTXT &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SqlTXT &= vbNewLine
            '---------------------------------------------------------------------------------------------
            SELECT_.SELECT_ &= vbNewLine
            '---------------------------------------------------------------------------------------------
            SELECT_.SELECT_ &= "SELECT TOP(999999999)   " & vbNewLine
            ' The display text selects from the same SqlTXT1 inner query, with the same Where_ and
            ' ORDER BY, so it describes the same rows as dt. Its columns get Persian display
            ' aliases. It is returned as text and is not executed here.
            SELECT_.SELECT_ &= " RowID AS [کد سیستمی] " & vbNewLine
            SELECT_.SELECT_ &= "" & vbNewLine
            ' The text date is split by position, which assumes a YYYY/MM/DD layout. Characters
            ' 1-4 give the year, 6-7 the month, 9-10 the day, and 1-7 the year with the month.
            SELECT_.SELECT_ &= ",DueFDate AS [تاریخ موعد انجام وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(DueFDate,1, 4) AS [سال موعد انجام وظیفه]" & vbNewLine
            ' Months "01"-"03", "04"-"06", "07"-"09" and "10"-"12" map to four season labels. The
            ' next CASE maps the same groups to 1-4. A month outside "01"-"12" yields NULL in both
            ' columns.
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [فصل موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '01' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '02' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '03' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '04' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '05' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '06' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '07' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '08' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '09' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '10' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '11' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '12' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= "END AS [عدد فصل موعد انجام وظیفه]" & vbNewLine
            ' Maps each two-digit month from "01" to "12" to its month-name label. Any other value
            ' gives NULL.
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '10' THEN 'دی'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(DueFDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [نام ماه موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(DueFDate,6, 2) AS [عدد ماه موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(DueFDate,9, 2) AS [روز موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(DueFDate,1, 7) AS [سال و ماه موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            ' DATENAME(dw) returns day names in the session language. These CASE branches match
            ' only English names; otherwise the label and number columns are NULL. Numbering
            ' starts at Saturday "01" and ends at Friday "07".
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Saturday' THEN 'شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Sunday' THEN 'یکشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Monday' THEN 'دو شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Tuesday' THEN 'سه شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Wednesday' THEN 'چهارشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Thursday' THEN 'پنجشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Friday' THEN 'جمعه'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [نام روز هفته موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Saturday' THEN '01'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Sunday' THEN '02'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Monday' THEN '03'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Tuesday' THEN '04'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Wednesday' THEN '05'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Thursday' THEN '06'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,DueMDate) = 'Friday' THEN '07'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [عدد روز هفته موعد انجام وظیفه]" & vbNewLine
            ' Day of year and week number come from the DateTime column DueMDate, not from the
            ' text date. They follow SQL Server's calendar and can differ from the positional
            ' parts above.
            SELECT_.SELECT_ &= ",DATENAME(dy,DueMDate) AS [روز سال موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= ",DATENAME(wk,DueMDate) AS [هفته موعد انجام وظیفه]" & vbNewLine
            SELECT_.SELECT_ &= "" & vbNewLine
            SELECT_.SELECT_ &= "" & vbNewLine
            ' Repeats the due-date breakdown for the reminder date. A task stored with a NULL
            ' reminder DateTime gets NULL in the weekday, day-of-year and week columns.
            SELECT_.SELECT_ &= ",ReminderInApplicationFDate AS [تاریخ یادآور برنامه] " & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(ReminderInApplicationFDate,1, 4) AS [سال یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [فصل یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '01' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '02' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '03' THEN 1" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '04' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '05' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '06' THEN 2" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '07' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '08' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '09' THEN 3" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '10' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '11' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '12' THEN 4" & vbNewLine
            SELECT_.SELECT_ &= "END AS [عدد فصل یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '10' THEN 'دی'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN SUBSTRING(ReminderInApplicationFDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [نام ماه یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(ReminderInApplicationFDate,6, 2) AS [عدد ماه یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(ReminderInApplicationFDate,9, 2) AS [روز یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",SUBSTRING(ReminderInApplicationFDate,1, 7) AS [سال و ماه یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Saturday' THEN 'شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Sunday' THEN 'یکشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Monday' THEN 'دو شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Tuesday' THEN 'سه شنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Wednesday' THEN 'چهارشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Thursday' THEN 'پنجشنبه'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Friday' THEN 'جمعه'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [نام روز هفته یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",CASE " & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Saturday' THEN '01'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Sunday' THEN '02'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Monday' THEN '03'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Tuesday' THEN '04'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Wednesday' THEN '05'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Thursday' THEN '06'" & vbNewLine
            SELECT_.SELECT_ &= vbTab & "WHEN DATENAME(dw,ReminderInApplicationMDate) = 'Friday' THEN '07'" & vbNewLine
            SELECT_.SELECT_ &= "END AS [عدد روز هفته یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",DATENAME(dy,ReminderInApplicationMDate) AS [روز سال یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= ",DATENAME(wk,ReminderInApplicationMDate) AS [هفته یادآور برنامه]" & vbNewLine
            SELECT_.SELECT_ &= "" & vbNewLine
            ' Plain task columns, passed through under display aliases.
            SELECT_.SELECT_ &= ",RowCode AS [کد وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",TaskName AS [نام وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",TaskDescribe AS [شرح وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",DueFTime AS [زمان موعد انجام وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",IsSendReminderInApplication AS [ارسال یادآور در برنامه] " & vbNewLine
            SELECT_.SELECT_ &= ",ReminderInApplicationFTime AS [زمان یادآور برنامه] " & vbNewLine
            SELECT_.SELECT_ &= ",IsTaskComplete AS [وضعیت انجام وظیفه] " & vbNewLine
            ' These columns read the names produced by the inner query's LEFT JOINs, so they are
            ' NULL where the referenced row is absent.
            SELECT_.SELECT_ &= ",CR_Fix_PriorityType_ID_N AS [اولویت] " & vbNewLine
            SELECT_.SELECT_ &= ",CR_TaskType_ID_N AS [نوع وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",SC_UserInfo_ID_TaskOwner_N AS [کاربر مالک این وظیفه] " & vbNewLine
            SELECT_.SELECT_ &= ",CR_Queue_ID_N AS [صف] " & vbNewLine
            SELECT_.SELECT_ &= ",CountComment AS [تعداد دیدگاه ها] " & vbNewLine
            SELECT_.SELECT_ &= ",SortIndex AS [ترتیب] " & vbNewLine
            SELECT_.SELECT_ &= ",IsActive AS [فعال] " & vbNewLine
            SELECT_.SELECT_ &= ",RowDesc AS [توضیحات] " & vbNewLine
            SELECT_.SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbNewLine
            SELECT_.SELECT_ &= ",UpdatedBy_N AS [ویرایش کننده] " & vbNewLine

            SELECT_.SELECT_ &= "" & vbNewLine
            SELECT_.SELECT_ &= "FROM " & vbNewLine
            ' The inner query text is reused unchanged. Any filter added to SqlTXT1 above reaches
            ' both the executed query and this display text.
            SELECT_.SELECT_ &= "(" & SqlTXT1 & ")Q" & vbNewLine
            SELECT_.SELECT_ &= "WHERE (1=1) " & vbNewLine
            SELECT_.SELECT_ &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                SELECT_.SELECT_ &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SELECT_.SELECT_ &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SELECT_.SELECT_ &= "" & vbNewLine
            '---------------------------------------------------------------------------------------------

            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID), "")
            ' The display text carries no SqlParameters, so each placeholder is replaced by its
            ' literal value instead. IDs go in as bare numbers. The date and document bounds go in
            ' quoted. Placeholders absent from the text, such as an ID filter skipped for -1, are
            ' unaffected. The financial-year replacement just before this line only has an effect
            ' on text brought in through Where_, the sort text or the field-name arguments.
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID), "")

            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@SC_UserInfo_ID_TaskOwner", SC_UserInfo_ID_TaskOwner_), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@CR_TaskType_ID", CR_TaskType_ID_), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@CR_Queue_ID", CR_Queue_ID_), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@CR_Fix_PriorityType_ID", CR_Fix_PriorityType_ID_), "")

            ' Each string bound is wrapped in single quotes, with embedded quotes doubled. For
            ' example, ab'c becomes 'ab''c'.
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@DocNo_1", "'" & Replace(DocNo_1_, "'", "''") & "'"), "")
            SELECT_.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SELECT_.SELECT_.Replace("@DocNo_2", "'" & Replace(DocNo_2_, "'", "''") & "'"), "")

            '---------------------------------------------------------------------------------------------
            Cnn.Open()

            ' The executed command uses SqlTXT, not the display text, and binds real parameters.
            ' All nine parameters are added whether or not the query text references them.
            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            With Cmd
                ' The session company is bound here, matching the literal substituted into the
                ' display text.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@SC_UserInfo_ID_TaskOwner", SC_UserInfo_ID_TaskOwner_)
                .Parameters.AddWithValue("@CR_TaskType_ID", CR_TaskType_ID_)
                .Parameters.AddWithValue("@CR_Queue_ID", CR_Queue_ID_)
                .Parameters.AddWithValue("@CR_Fix_PriorityType_ID", CR_Fix_PriorityType_ID_)
                ' The date and document bounds are bound as strings, matching the quoted literals
                ' used in the display text.
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

            End With
            '-------------------------------------------------------------------------------

            Dta.SelectCommand = Cmd
            ' Fills the DataTable directly rather than through a DataSet.
            Dta.Fill(dt)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd.Dispose()
            Dta.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try


        ' Runs after the Try as well as after a failure. On failure, dt is the empty table created
        ' at the start, and SELECT_.SELECT_ holds whatever text was built before the exception.
        SELECT_.dt = dt

        Return SELECT_

    End Function

    ''' <summary>
    ''' Returns the tasks whose in-app reminder is due for one owner. Qualifying tasks are not
    ''' complete, have the reminder flag on, have a reminder time at or before the server's now, and
    ''' are not yet notified. The owner filter is always applied, so -1 matches only an owner stored
    ''' as -1. Where_ and SortFileds_ follow the same rules as in Select_All.
    ''' </summary>
    Public Function Select_For_NotifyInApp _
                        ( _
                        ByVal IsActive_ As Enums.IsActive, _
                        ByVal SC_UserInfo_ID_TaskOwner_ As Long, _
                        ByVal Where_ As String, _
                        ByVal SortFileds_ As String _
                        ) As DataTable

        Dim Dts As New DataSet
        Dim Dta As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim IsActive_TXT As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_TXT = ""
                Case Enums.IsActive.OnlyActives
                    IsActive_TXT = "AND (A.IsActive=1)"
                Case Enums.IsActive.OnlyNotActives
                    IsActive_TXT = "AND (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------------------------
            Dim SqlTXT1 As String = ""
            SqlTXT1 &= "SELECT A.*" & vbNewLine
            SqlTXT1 &= ",TT.RowName AS CR_TaskType_ID_N" & vbNewLine
            SqlTXT1 &= ",FPT.RowName AS CR_Fix_PriorityType_ID_N" & vbNewLine
            SqlTXT1 &= ",UIO.RowName AS SC_UserInfo_ID_TaskOwner_N" & vbNewLine
            SqlTXT1 &= ",Q.RowName AS CR_Queue_ID_N" & vbNewLine
            SqlTXT1 &= ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTaskAssociation CTA WHERE (CTA.CR_Task_ID = A.RowID) AND (CTA.IsActive = 1))" & vbNewLine
            SqlTXT1 &= ",CurrentDate = GETDATE()" & vbNewLine
            SqlTXT1 &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlTXT1 &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlTXT1 &= "FROM CR_Task A " & vbNewLine
            SqlTXT1 &= "LEFT JOIN CR_TaskType TT ON A.CR_TaskType_ID = TT.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN CR_Fix_PriorityType FPT ON A.CR_Fix_PriorityType_ID = FPT.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo UIO ON A.SC_UserInfo_ID_TaskOwner = UIO.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN CR_Queue Q ON A.CR_Queue_ID = Q.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            SqlTXT1 &= "WHERE (1=1)" & vbNewLine
            SqlTXT1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Unlike Select_All, the owner condition here has no -1 bypass.
            SqlTXT1 &= "AND (A.SC_UserInfo_ID_TaskOwner = @SC_UserInfo_ID_TaskOwner)" & vbNewLine

            SqlTXT1 &= "AND (A.IsTaskComplete=0)" & vbNewLine
            SqlTXT1 &= "AND (A.IsSendReminderInApplication=1) " & vbNewLine
            ' A NULL reminder DateTime never satisfies <=. A task whose reminder date failed
            ' Test_Date on save is therefore never returned here. The comparison uses the server
            ' clock, not the client's.
            SqlTXT1 &= "AND (A.ReminderInApplicationMDate <= GETDATE())" & vbNewLine
            ' Once Update_IsNotified(RowID, True) runs, the task stops appearing here.
            SqlTXT1 &= "AND (A.IsNotified=0)" & vbNewLine

            ' The optional active filter begins with AND when present, or is empty.
            SqlTXT1 &= IsActive_TXT & vbNewLine

            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT * FROM " & vbNewLine
            SqlTXT &= "(" & SqlTXT1 & ")Q" & vbNewLine
            SqlTXT &= "WHERE (1=1) " & vbNewLine
            SqlTXT &= Where_ & vbNewLine

            If SortFileds_.Trim.Length > 0 Then
                SqlTXT &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlTXT &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SqlTXT &= vbNewLine
            '---------------------------------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_TaskOwner", SC_UserInfo_ID_TaskOwner_)

            End With
            '-------------------------------------------------------------------------------

            Dta.SelectCommand = Cmd
            ' Fills into a DataSet, so the table count can tell a failed query from an empty
            ' result.
            Dta.Fill(Dts)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_NotifyInApp"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_NotifyInApp"
        Finally
            Cmd.Dispose()
            Dta.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        ' Returns an empty, column-less table when the query failed before producing a table.
        If Dts.Tables.Count = 0 Then Return New DataTable
        Return Dts.Tables(0)

    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for the session company, ordered by SortIndex unless
    ''' SortFileds_ is given. The outer query sees only these two columns, so Where_ and SortFileds_
    ''' can refer to nothing else. Each returned pair matches the arguments of Update_SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex _
                        ( _
                        ByVal IsActive_ As Enums.IsActive, _
                        ByVal Where_ As String, _
                        ByVal SortFileds_ As String _
                        ) As DataTable

        Dim Dts As New DataSet
        Dim Dta As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim IsActive_TXT As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_TXT = ""
                Case Enums.IsActive.OnlyActives
                    IsActive_TXT = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNotActives
                    IsActive_TXT = "and (A.IsActive=0)"
            End Select

            '---------------------------------------------------------------------------------------------
            Dim SqlTXT1 As String = ""
            ' Only the key and the current order value are projected, which keeps the outer
            ' query's column set to these two.
            SqlTXT1 &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            SqlTXT1 &= "FROM CR_Task A " & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlTXT1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            SqlTXT1 &= "WHERE (1=1)" & vbNewLine
            SqlTXT1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            SqlTXT1 &= IsActive_TXT & vbNewLine

            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT * FROM " & vbNewLine
            SqlTXT &= "(" & SqlTXT1 & ")Q" & vbNewLine
            SqlTXT &= "WHERE (1=1) " & vbNewLine
            SqlTXT &= Where_ & vbNewLine

            If SortFileds_.Trim.Length > 0 Then
                SqlTXT &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlTXT &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SqlTXT &= vbNewLine
            '---------------------------------------------------------------------------------------------

            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Dta.SelectCommand = Cmd
            Dta.Fill(Dts)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
        Finally
            Cmd.Dispose()
            Dta.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        If Dts.Tables.Count = 0 Then Return New DataTable
        Return Dts.Tables(0)

    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Proposes one more than the company's highest SortIndex, inactive tasks included. An empty
    ''' table gives 0 + 1 = 1. The value passes through a Long, so only whole numbers come back. 1
    ''' is also the result when the query fails.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal

        Dim MySortIndex As Long = 1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns the NULL from MAX over no rows into 0, so the first task of a company
            ' gets 1.
            SqlTXT &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            MySortIndex = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        Return MySortIndex

    End Function

    ''' <summary>
    ''' Returns True only when no task in the session company has RowID_ different from the given
    ''' one and has a RowCode equal to RowCode_ or to either of its two variants. For example, when
    ''' task 12 is edited and keeps its code, row 12 itself is excluded, so the result is True
    ''' unless another row shares the code. Any failure returns False.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long) As Boolean

        IsUnique_RowCode = False

        Dim myCount As Long

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT COUNT(*) " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlTXT &= "AND ((A.RowCode = @RowCode)" & vbNewLine
            SqlTXT &= "OR (A.RowCode = @RowCode_Farsi)" & vbNewLine
            SqlTXT &= "OR (A.RowCode = @RowCode_Arabic))" & vbNewLine
            SqlTXT &= "AND (A.RowID <> @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            ' The timeout is 2000 seconds, far above SqlClient's default.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                ' The code is compared by exact equality in three forms: as given, as returned by
                ' Validating.GetFarsi, and as returned by Validating.GetArabic.
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            myCount = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)

            ' A count of 0 is the only case reported as unique.
            If myCount = 0 Then
                IsUnique_RowCode = True
            Else
                IsUnique_RowCode = False
            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the inserting user of one task by RowID, without a company filter. -1 is preset, so
    ''' a caught failure returns -1.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long

        Get_InsertedBy = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.InsertedBy " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_InsertedBy = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same single-column lookup pattern, for the task type. A caught failure leaves the preset -1.
    ''' </summary>
    Public Function Get_CR_TaskType_ID(ByVal RowID_ As Long) As Long

        Get_CR_TaskType_ID = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.CR_TaskType_ID " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_CR_TaskType_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_TaskType_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_TaskType_ID"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, for the owner. CanEdit and CanDelete compare this value with the session user.
    ''' </summary>
    Public Function Get_SC_UserInfo_ID_TaskOwner(ByVal RowID_ As Long) As Long

        Get_SC_UserInfo_ID_TaskOwner = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.SC_UserInfo_ID_TaskOwner " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_SC_UserInfo_ID_TaskOwner = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_TaskOwner"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_TaskOwner"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, for the queue column. Insert_ and Update_ store NULL there when -1 was passed.
    ''' </summary>
    Public Function Get_CR_Queue_ID(ByVal RowID_ As Long) As Long

        Get_CR_Queue_ID = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.CR_Queue_ID " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_CR_Queue_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Queue_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Queue_ID"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, returning the Decimal SortIndex, with -1 preset for failures.
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal

        Get_SortIndex = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.SortIndex " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_SortIndex = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, for the description text. An empty string is preset and passed as the
    ''' GetStringValue fallback.
    ''' </summary>
    Public Function Get_RowDesc(ByVal RowID_ As Long) As String

        Get_RowDesc = ""

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.RowDesc " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_RowDesc = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar, "")

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowDesc"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowDesc"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, for the active flag. A caught failure returns False.
    ''' </summary>
    Public Function Get_IsActive(ByVal RowID_ As Long) As Boolean

        Get_IsActive = False

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTXT &= "SELECT A.IsActive " & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_IsActive = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cmd.ExecuteScalar, False)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsActive"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsActive"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Proposes the next numeric RowCode for the session company as one more than the largest
    ''' all-digit code. Codes that are not all digits are ignored. An empty string is preset for
    ''' caught failures.
    ''' </summary>
    Public Function Get_New_RowCode() As String

        Get_New_RowCode = ""

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '------------------------------------------------------------------
            Dim SqlTXT As String = ""
            SqlTXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNUMERIC also accepts strings such as "1.5", "1e3" or "$4", which CAST to BIGINT
            ' would reject. The CASE with NOT LIKE '%[^0-9]%' turns those strings into NULL, and
            ' MAX ignores NULL. For codes "3", "12", "1.5" and "T9", the inner query keeps "3",
            ' "12" and "1.5", the CASE keeps 3 and 12, and the result is 13. With no numeric
            ' codes, the result is 0 + 1 = 1. An all-digit code beyond the BIGINT range makes the
            ' CAST fail, and the method returns the preset empty string.
            SqlTXT &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbNewLine
            SqlTXT &= "FROM" & vbNewLine
            SqlTXT &= "(" & vbNewLine
            SqlTXT &= "SELECT A.RowCode" & vbNewLine
            SqlTXT &= "FROM CR_Task A" & vbNewLine
            SqlTXT &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbNewLine
            SqlTXT &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlTXT &= ")V" & vbNewLine
            SqlTXT &= "" & vbNewLine
            '------------------------------------------------------------------
            Cnn.Open()

            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTXT

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The numeric result is converted implicitly to the String return type, so 13 comes
            ' back as "13".
            Get_New_RowCode = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

    End Function
#End Region

#Region "CanEdit CanDelete"
    ''' <summary>
    ''' The checks run in order. Errors are cleared. A task absent from Select_By_RowID cannot be
    ''' edited, and neither can one whose lookup failed. A user for whom IsAccess(98010, False) is
    ''' False may edit only tasks they own. AndAlso runs the owner lookup only when that access is
    ''' lacking. If the lookup itself fails it returns -1, which differs from the session user, so
    ''' editing is refused.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanEdit = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Not ERP_DatabaseLayer.General.Functions.IsAccess(98010, False) AndAlso Me.Get_SC_UserInfo_ID_TaskOwner(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
            ' After ClearErr, ErrDesc is empty unless IsAccess or the owner lookup recorded an
            ' error. That earlier message is kept instead of being replaced by the ownership text.
            If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & "شما مجوز ویرایش وظایف سایر کاربرها را ندارید"
        Else
            CanEdit = True
        End If

        ' The refusal message stays in PublicVariables.Err_ either way. IsShowErrMsg_ only decides
        ' whether MsgErr is called.
        If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function

    ''' <summary>
    ''' Same sequence as CanEdit, with its own not-found and ownership messages and access code
    ''' 98011. It only decides; the row is removed by Delete_.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Not ERP_DatabaseLayer.General.Functions.IsAccess(98011, False) AndAlso Me.Get_SC_UserInfo_ID_TaskOwner(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
            If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & "شما مجوز حذف وظایف سایر کاربرها را ندارید"
        Else
            CanDelete = True
        End If

        If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

    End Function
#End Region

    ''' <summary>
    ''' Select_All turns the first member into DueMDate &lt; GETDATE() and the second into DueMDate
    ''' &gt;= GETDATE(). The third adds no condition. With no explicit values, the members are 0, 1
    ''' and 2 in declaration order, so reordering them changes what stored or passed numbers mean.
    ''' </summary>
    Public Enum DueMDate_Filter
        وظایف_موعد_گذشته
        وظایف_موعد_نرسیده
        نمایش_همه
    End Enum

End Class
End Namespace
