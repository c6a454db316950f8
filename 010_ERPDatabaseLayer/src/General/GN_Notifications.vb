Imports System.Data.SqlClient
Imports WelmeviaLibrary


Namespace General
Public Class GN_Notifications
	''' <summary>
	''' Prefix joined with a method name and written to Err_.ErrRutine in every Catch, so a logged
	''' error names the routine that set it.
	''' </summary>
	Const ClassFullName_ = "ERP_DatabaseLayer.General.GN_Notifications."

	''' <summary>
	''' The builder calls receive the table name from this constant, but the hand-written SQL in the
	''' Select and Get methods spells GN_Notifications literally, so renaming the table means
	''' changing both.
	''' </summary>
	Public Const TableName_ = "GN_Notifications"

	''' <summary>
	''' Column-name constants. Insert_, the Update methods and Delete_ pass them as field lists to
	''' the SQL builder, so each value must match the real column name in GN_Notifications.
	''' </summary>
	Public Const RowID = "RowID"
	Public Const GN_Company_ID = "GN_Company_ID"
	Public Const SC_UserInfo_ID = "SC_UserInfo_ID"
	Public Const GN_Fix_NotificationType_ID = "GN_Fix_NotificationType_ID"
	Public Const IsRead = "IsRead"
	Public Const FDateIsRead = "FDateIsRead"
	Public Const MDateIsRead = "MDateIsRead"
	Public Const FTimeIsRead = "FTimeIsRead"
	Public Const NotificationTitle = "NotificationTitle"
	Public Const NotificationDesc = "NotificationDesc"
	Public Const MDateLastNotifyTime = "MDateLastNotifyTime"
	Public Const Related_RowID = "Related_RowID"
	Public Const SortIndex = "SortIndex"
	Public Const IsActive = "IsActive"
	Public Const RowDesc = "RowDesc"
	Public Const InsertedBy = "InsertedBy"
	Public Const UpdatedBy = "UpdatedBy"
	Public Const FDateInsert = "FDateInsert"
	Public Const FDateUpdate = "FDateUpdate"
	Public Const FTimeInsert = "FTimeInsert"
	Public Const FTimeUpdate = "FTimeUpdate"
	Public Const InsertServerDateTime = "InsertServerDateTime"
	Public Const UpdateServerDateTime = "UpdateServerDateTime"
	Public Const RowUpdateVersion = "RowUpdateVersion"
	Public Const UniqueIdentifierValue = "UniqueIdentifierValue"


    ''' <summary>
    ''' Transaction that Insert_, the Update methods and Delete_ attach to their commands. It must
    ''' belong to Connection, or ADO.NET rejects the command when it runs.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for Transaction; it stays Nothing when the parameterless constructor is used.
    ''' </summary>
    Dim Transaction_ As SqlClient.SqlTransaction

    ''' <summary>
    ''' Connection used only by the write methods. The Select and Get methods ignore it and open
    ''' their own connection from PublicVariables.CnString.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for Connection. The class never opens or closes it, so the caller must open it
    ''' before any write call.
    ''' </summary>
    Dim Connection_ As SqlClient.SqlConnection


    ''' <summary>
    ''' Sets up an instance whose write methods run inside the caller's transaction, so several
    ''' inserts, updates and deletes can commit or roll back together.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub


    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. A write call made before both properties are
    ''' set fails inside its Try, records the error in Err_ and returns False.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one notification for user SC_UserInfo_ID_ and returns True once ExecuteNonQuery
    ''' completes. Company, inserting user and insert date and time come from the current session
    ''' rather than from parameters. Errors do not propagate: the method fills the shared Err_
    ''' object and returns False, so callers must check the result.
    ''' </summary>
    Public Function Insert_(ByVal SC_UserInfo_ID_ As Int64, ByVal GN_Fix_NotificationType_ID_ As ERP_Common.Enums.GN_Fix_NotificationType, ByVal Related_RowID_ As Int64, ByVal NotificationTitle_ As String, ByVal NotificationDesc_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
		Dim b_RetVal = False
		Dim Cmd_Insert As New SqlClient.SqlCommand

        Try
            ' Every new notification starts unread. Update_IsRead is the only method here that
            ' changes this flag.
            Dim TmpIsRead As Boolean = False

            ' Company and author are taken from the globals of the logged-in session. The queries
            ' filter on the company, so a row inserted under another company never shows in this
            ' company's lists.
            Dim TmpGN_Company_ID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim TmpInsertedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim TmpFDateInsert As String = FarsiDate.strFarsiDate
            Dim TmpFTimeInsert As String = Common.MyFormatTime()

			' _fields and _Values are matched by position: the nth column name gets the nth value.
			' Adding a column means inserting both entries at the same index.
			Dim _fields() As Object = {GN_Company_ID, SC_UserInfo_ID, GN_Fix_NotificationType_ID, Related_RowID, NotificationTitle, NotificationDesc, SortIndex, IsRead, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
			Dim _Values() As Object = {TmpGN_Company_ID, SC_UserInfo_ID_, GN_Fix_NotificationType_ID_, Related_RowID_, NotificationTitle_, NotificationDesc_, SortIndex_, TmpIsRead, RowDesc_, TmpInsertedBy, TmpFDateInsert, TmpFTimeInsert, UniqueIdentifierValue_}
            Cmd_Insert = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _fields, _Values)
            ' The command runs on the caller's connection and transaction. If that transaction
            ' rolls back, the insert is undone even though this method returned True.
            Cmd_Insert.Connection = Connection_
            Cmd_Insert.Transaction = Transaction_

            Cmd_Insert.ExecuteNonQuery()
            b_RetVal = True
        Catch ex As Data.SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Finally disposes whichever command object Cmd_Insert holds by then: the builder's
            ' command, or the initial empty one if the builder threw.
            Cmd_Insert.Dispose()
        End Try

        Return b_RetVal
    End Function


	''' <summary>
	''' Sets the read flag for one row and stamps when it was read, the updating user, the server
	''' time, and a version counter. The read stamps are written whichever value IsRead_ has.
	''' Returns True only when a row with RowID_ exists and was updated.
	''' </summary>
	Public Function Update_IsRead(ByVal RowID_ As Int64, ByVal IsRead_ As Boolean) As Boolean
		Dim b_RetVal = False
		Dim Cmd_Update As New SqlClient.SqlCommand

        Try
            Dim TmpFDateIsRead As String = FarsiDate.strFarsiDate
            ' The next steps read characters 0–1 of this string as the hour and 3–4 as the minute,
            ' so it must have the shape "HH:mm". For example, "14:05" gives hour 14 and minute 5.
            Dim TmpMTimeIsRead As String = Common.MyFormatTime()
            Dim TmpMDateIsRead As Date = FarsiDate.En_Date(TmpFDateIsRead)
            TmpMDateIsRead = New Date(TmpMDateIsRead.Year, TmpMDateIsRead.Month, TmpMDateIsRead.Day, CInt(TmpMTimeIsRead.Substring(0, 2)), CInt(TmpMTimeIsRead.Substring(3, 2)), 0)

            Dim TmpUpdatedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim TmpFDateUpdate As String = FarsiDate.strFarsiDate
            Dim TmpFTimeUpdate As String = Common.MyFormatTime()
            ' Both values begin with the <<Sql_Keyword>> marker and hold SQL expressions, not
            ' literals. They go to the builder as values, so the server clock is stored and
            ' RowUpdateVersion increases by one from its current stored value.
            Dim TmpUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim TmpRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

			Dim _fields() As Object = {IsRead, FDateIsRead, MDateIsRead, FTimeIsRead, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
			Dim _Values() As Object = {IsRead_, TmpFDateIsRead, TmpMDateIsRead, TmpMTimeIsRead, TmpUpdatedBy, TmpFDateUpdate, TmpFTimeUpdate, TmpUpdateServerDateTime, TmpRowUpdateVersion}
            ' The builder gets the literal filter "(RowID = @RowID)". The @RowID parameter is
            ' added to the returned command afterwards, so the parameter name must match this text
            ' exactly.
            Cmd_Update = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _fields, _Values, "(RowID = @RowID)")
            Cmd_Update.Connection = Connection_
            Cmd_Update.Transaction = Transaction_

            Cmd_Update.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteNonQuery returns the number of rows affected. Zero means no row has this
            ' RowID, and the method then returns False without setting any error.
            If Cmd_Update.ExecuteNonQuery() > 0 Then
				b_RetVal = True
            End If
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsRead"
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsRead"
        Finally
            Cmd_Update.Dispose()
        End Try

        Return b_RetVal
    End Function


	''' <summary>
	''' Writes only MDateLastNotifyTime for one row. Select_For_NotifyInApp compares this column
	''' with GETDATE() to decide whether to show the notification again. Returns True when a row
	''' matched.
	''' </summary>
	Public Function Update_MDateLastNotifyTime(ByVal RowID_ As Int64, ByVal MDateLastNotifyTime_ As Date) As Boolean
		Dim b_RetVal = False
		Dim Cmd_Update As New SqlClient.SqlCommand

        Try
			' The single-element arrays make the builder produce an UPDATE that touches just this
			' column. The audit columns written by Update_IsRead are left unchanged.
			Dim _fields() As Object = {MDateLastNotifyTime}
			Dim _Values() As Object = {MDateLastNotifyTime_}
            Cmd_Update = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _fields, _Values, "(RowID = @RowID)")
            Cmd_Update.Connection = Connection_
            Cmd_Update.Transaction = Transaction_

            Cmd_Update.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd_Update.ExecuteNonQuery() > 0 Then
				b_RetVal = True
            End If
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_MDateLastNotifyTime"
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_MDateLastNotifyTime"
        Finally
            Cmd_Update.Dispose()
        End Try

        Return b_RetVal
    End Function


	''' <summary>
	''' Sets the SortIndex of one row, the value the Select methods order by when no sort text is
	''' given. It pairs with Select_RowIDsFor_RenumberSortIndex, which lists the rows and their
	''' current indexes. Returns True when a row matched.
	''' </summary>
	Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
		Dim b_RetVal = False
		Dim Cmd_Update As New SqlClient.SqlCommand

        Try
			Dim _fields() As Object = {SortIndex}
			Dim _Values() As Object = {SortIndex_}
            Cmd_Update = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _fields, _Values, "(RowID = @RowID)")
            Cmd_Update.Connection = Connection_
            Cmd_Update.Transaction = Transaction_

            Cmd_Update.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd_Update.ExecuteNonQuery() > 0 Then
				b_RetVal = True
            End If
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            Cmd_Update.Dispose()
        End Try

        Return b_RetVal
    End Function


	''' <summary>
	''' Deletes the row whose RowID equals RowID_ using the builder's delete command. The result is
	''' True only when a row was removed. An unknown RowID returns False without setting Err_.
	''' </summary>
	Public Function Delete_(ByVal RowID_ As Int64) As Boolean
		Dim b_RetVal = False
		Dim Cmd_Delete As New SqlClient.SqlCommand

        Try
			' The RowID column name and its value go in matching positions, in the same way
			' Insert_ pairs its arrays.
			Dim _fields() As Object = {RowID}
			Dim _Values() As Object = {RowID_}
            Cmd_Delete = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _fields, _Values)
            Cmd_Delete.Connection = Connection_
            Cmd_Delete.Transaction = Transaction_

            If Cmd_Delete.ExecuteNonQuery() > 0 Then
				b_RetVal = True
            End If
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_Delete.Dispose()
        End Try

        Return b_RetVal
    End Function

    ''' <summary>
    ''' Returns all columns of the row with this RowID, in a table with zero or one row. It opens a
    ''' fresh connection from CnString, so it does not run in the instance's transaction. Unlike the
    ''' write methods, it records the error in Err_ and then rethrows it.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Dset_RetVal As New DataSet
        Dim adapter_SelectRec As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_SelectRec As New SqlCommand

        Try
            Cn.Open()
			Cmd_SelectRec = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_SelectRec.Connection = Cn

            Cmd_SelectRec.Parameters.AddWithValue("@RowID", RowID_)
            adapter_SelectRec.SelectCommand = Cmd_SelectRec

            ' Fill creates the DataSet's first table from the result, even when no row matches.
            ' Tables(0) is therefore present on success, and CanEdit and CanDelete rely on its row
            ' count.
            adapter_SelectRec.Fill(Dset_RetVal)
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
			Throw
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
			Throw
        Finally
            Cmd_SelectRec.Dispose()
            adapter_SelectRec.Dispose()
            ' The connection is closed only if Open succeeded. If Open itself threw, the state is
            ' still Closed and nothing is done.
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Dset_RetVal.Tables(0)
    End Function


    ''' <summary>
    ''' Lists notifications for the current company with names of the user, type, inserter and
    ''' updater joined in. Filters: activity, type (-1 means any), read state, and a user whose role
    ''' depends on InboxOrOutbox_. Where_ and SortFileds_ are raw SQL appended to an outer query.
    ''' Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_Fix_NotificationType_ID_ As Int64, ByVal IsRead_Filter_ As IsRead_Filter, ByVal SC_UserInfo_ID_ As Int64, ByVal InboxOrOutbox_ As Integer, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Dset_RetVal As New DataSet
        Dim adapter_SelectRec As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_SelectRec As New SqlCommand

        Try
            Dim RowActive_Str As String = ""
            ' These clauses start with "and" because they are appended after the fixed "WHERE
            ' (1=1)" of the inner query.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    RowActive_Str = ""
                Case ERP_Common.Enums.IsActive.OnlyActives
                    RowActive_Str = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActives
                    RowActive_Str = "and (A.IsActive=0)"
            End Select

            Dim _SelectPart_Str As String = ""
            ' The *_N columns are display names from left joins. A missing user or type gives NULL
            ' there and never removes the notification row.
            _SelectPart_Str += "SELECT A.*" & vbCrLf
            _SelectPart_Str += ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
            _SelectPart_Str += ",FNT.Caption AS GN_Fix_NotificationType_ID_N" & vbCrLf
            _SelectPart_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            _SelectPart_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _SelectPart_Str += "FROM GN_Notifications A " & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN GN_Fix_NotificationType FNT ON A.GN_Fix_NotificationType_ID = FNT.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            _SelectPart_Str += "WHERE (1=1)" & vbCrLf
            _SelectPart_Str += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' With InboxOrOutbox_ set to 0, the user filter applies to the recipient
            ' (SC_UserInfo_ID). With 1, it applies to the author (InsertedBy). Any other value, or
            ' a user of -1, adds no user filter. For example, (1, 42) lists the notifications user
            ' 42 created.
            Select Case InboxOrOutbox_
                Case 0
                    If SC_UserInfo_ID_ <> -1 Then
                        _SelectPart_Str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                    End If
                Case 1
                    If SC_UserInfo_ID_ <> -1 Then
                        _SelectPart_Str += "AND (A.InsertedBy = @SC_UserInfo_ID)" & vbCrLf
                    End If

            End Select

            If GN_Fix_NotificationType_ID_ <> -1 Then
                _SelectPart_Str += "AND (A.GN_Fix_NotificationType_ID = @GN_Fix_NotificationType_ID)" & vbCrLf
            End If


            ' With filter value 0, only unread rows are kept; with 1, only read rows; with 2, no
            ' condition is added. Any other value also adds nothing.
            Select Case IsRead_Filter_
                Case IsRead_Filter.خوانده_نشده
                    _SelectPart_Str += "AND (A.IsRead = 0)" & vbCrLf
                Case IsRead_Filter.خوانده_شده
                    _SelectPart_Str += "AND (A.IsRead = 1)" & vbCrLf
                Case IsRead_Filter.همه
                    _SelectPart_Str += "" & vbCrLf

            End Select

            
            _SelectPart_Str += RowActive_Str & vbCrLf


            Dim _FinalSelect_Str As String = ""
            ' READ UNCOMMITTED lets this query read rows that other connections have written but
            ' not committed, including an open transaction on this class's Connection. It also
            ' does not wait on their locks.
            _FinalSelect_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _FinalSelect_Str += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q. Where_ and SortFileds_ can then refer
            ' to alias columns such as SC_UserInfo_ID_N, which the inner SELECT creates. Column
            ' names in them must be used without the A. prefix.
            _FinalSelect_Str += "(" & _SelectPart_Str & ")Q" & vbCrLf
            _FinalSelect_Str += "WHERE (1=1) " & vbCrLf
            ' Where_ is pasted after "WHERE (1=1)", so it must be empty or begin with AND or OR.
            ' It must not be Nothing either, since it is concatenated directly.
            _FinalSelect_Str += Where_ & vbCrLf

            ' SortFileds_ must not be Nothing, because Trim is called on it. Empty or blank text
            ' falls back to ascending SortIndex.
            If SortFileds_.Trim.Length > 0 Then
                _FinalSelect_Str += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _FinalSelect_Str += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            _FinalSelect_Str += vbCrLf

            Cn.Open()
            With Cmd_SelectRec
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = _FinalSelect_Str

                ' All three parameters are always added, even when the built text does not use
                ' @SC_UserInfo_ID or @GN_Fix_NotificationType_ID. SQL Server accepts unused
                ' parameters, so no extra branching is needed.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@GN_Fix_NotificationType_ID", GN_Fix_NotificationType_ID_)
                adapter_SelectRec.SelectCommand = Cmd_SelectRec

            End With
            adapter_SelectRec.Fill(Dset_RetVal)
        Catch ex As Data.SqlClient.SqlException
			ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
			Throw
        Catch ex As Exception
			ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
			ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
			ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
			Throw
        Finally
            Cmd_SelectRec.Dispose()
            adapter_SelectRec.Dispose()
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Dset_RetVal.Tables(0)
    End Function


    ''' <summary>
    ''' Returns the current company's unread notifications for one recipient that are due to be
    ''' shown. A row is due if it was never shown, or if at least NotifyAgainAfterNMinute_ minutes
    ''' have passed since MDateLastNotifyTime. Where_ and SortFileds_ behave as in Select_All.
    ''' </summary>
    Public Function Select_For_NotifyInApp(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal SC_UserInfo_ID_ As Int64, ByVal NotifyAgainAfterNMinute_ As Integer, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Dset_RetVal As New DataSet
        Dim adapter_SelectRec As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_SelectRec As New SqlCommand

        Try
            Dim RowActive_Str As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    RowActive_Str = ""
                Case ERP_Common.Enums.IsActive.OnlyActives
                    RowActive_Str = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActives
                    RowActive_Str = "and (A.IsActive=0)"
            End Select

            Dim _SelectPart_Str As String = ""
            _SelectPart_Str += "SELECT A.*" & vbCrLf
            _SelectPart_Str += ",FNT.Caption AS GN_Fix_NotificationType_ID_N" & vbCrLf
            ' The computed column TimeElapsedAfterLastNotify is NULL when MDateLastNotifyTime is
            ' NULL, so callers reading it must allow for DBNull.
            _SelectPart_Str += ",TimeElapsedAfterLastNotify = DATEDIFF(MINUTE,A.MDateLastNotifyTime,GETDATE())" & vbCrLf
            _SelectPart_Str += ",U1.RowName AS InsertedBy_N" & vbCrLf
            _SelectPart_Str += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _SelectPart_Str += "FROM GN_Notifications A " & vbCrLf
            _SelectPart_Str += "LEFT JOIN GN_Fix_NotificationType FNT ON A.GN_Fix_NotificationType_ID = FNT.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            _SelectPart_Str += "WHERE (1=1)" & vbCrLf
            _SelectPart_Str += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Unlike Select_All, the recipient filter is always applied here, even when the user
            ' ID is -1.
            _SelectPart_Str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            _SelectPart_Str += "AND (A.IsRead = 0)" & vbCrLf

            '-- گویا نیاز به اعلان تکراری زیاد نیست چون تکنیکی بودن موضوعات اعلان را کاربران نمی دانند و شدیدا آزار دهنده هستند
            '-- تا مدتها باید اعلان شود حتی تا سال اصلا مشکلی ندارد (البته به شرطی که کاربر به مشکل خود رسیده باشد)
            _SelectPart_Str += "AND ( ((DATEDIFF(MINUTE,A.MDateLastNotifyTime,GETDATE())) >= @NotifyAgainAfterNMinute) OR (A.MDateLastNotifyTime IS NULL) )" & vbCrLf


            ' The activity clause follows the due-time condition. A row must satisfy both, so an
            ' inactive row can be excluded even when it is due.
            _SelectPart_Str += RowActive_Str & vbCrLf


            Dim _FinalSelect_Str As String = ""
            _FinalSelect_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _FinalSelect_Str += "SELECT * FROM " & vbCrLf
            _FinalSelect_Str += "(" & _SelectPart_Str & ")Q" & vbCrLf
            _FinalSelect_Str += "WHERE (1=1) " & vbCrLf
            _FinalSelect_Str += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                _FinalSelect_Str += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _FinalSelect_Str += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            _FinalSelect_Str += vbCrLf

            Cn.Open()
            With Cmd_SelectRec
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = _FinalSelect_Str

                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@NotifyAgainAfterNMinute", NotifyAgainAfterNMinute_)
                adapter_SelectRec.SelectCommand = Cmd_SelectRec

            End With
            adapter_SelectRec.Fill(Dset_RetVal)
        Catch ex As Data.SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_SelectRec.Dispose()
            adapter_SelectRec.Dispose()
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Dset_RetVal.Tables(0)
    End Function


    ''' <summary>
    ''' Returns only RowID and SortIndex of one recipient's notifications in the current company,
    ''' ordered by SortIndex unless SortFileds_ says otherwise. The output is the list that
    ''' Update_SortIndex can use to give each row a new index.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal SC_UserInfo_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Dset_RetVal As New DataSet
        Dim adapter_SelectRec As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_SelectRec As New SqlCommand

        Try
            Dim RowActive_Str As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    RowActive_Str = ""
                Case ERP_Common.Enums.IsActive.OnlyActives
                    RowActive_Str = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActives
                    RowActive_Str = "and (A.IsActive=0)"
            End Select

            Dim _SelectPart_Str As String = ""
            _SelectPart_Str += "SELECT A.RowID, A.SortIndex " & vbCrLf
            _SelectPart_Str += "FROM GN_Notifications A " & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SelectPart_Str += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            _SelectPart_Str += "WHERE (1=1)" & vbCrLf
            _SelectPart_Str += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SelectPart_Str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            _SelectPart_Str += RowActive_Str & vbCrLf


            Dim _FinalSelect_Str As String = ""
            _FinalSelect_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _FinalSelect_Str += "SELECT * FROM " & vbCrLf
            _FinalSelect_Str += "(" & _SelectPart_Str & ")Q" & vbCrLf
            _FinalSelect_Str += "WHERE (1=1) " & vbCrLf
            _FinalSelect_Str += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                _FinalSelect_Str += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _FinalSelect_Str += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            _FinalSelect_Str += vbCrLf

            Cn.Open()
            With Cmd_SelectRec
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = _FinalSelect_Str

                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                adapter_SelectRec.SelectCommand = Cmd_SelectRec

            End With
            ' As in the other Select methods, Tables(0) exists after a successful Fill even when
            ' no rows match. An empty user list gives an empty table, not Nothing.
            adapter_SelectRec.Fill(Dset_RetVal)
        Catch ex As Data.SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Finally
            Cmd_SelectRec.Dispose()
            adapter_SelectRec.Dispose()
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Dset_RetVal.Tables(0)
    End Function


    ''' <summary>
    ''' Computes the next SortIndex for a recipient as one more than the highest existing index in
    ''' the current company. The highest index is treated as 0 when the user has no rows, so 7 gives
    ''' 8 and no rows gives 1. Errors leave the initial value 1 and are recorded in Err_, not
    ''' rethrown.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal SC_UserInfo_ID_ As Int64) As Decimal
        Dim NewSortIndex As Int64 = 1

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_Select As New SqlClient.SqlCommand

        Try
            Dim _Select_Str As String = ""
            _Select_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL from MAX over zero rows into 0, so the query always returns a
            ' number.
            _Select_Str += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            _Select_Str += "FROM GN_Notifications A" & vbCrLf
            _Select_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Select_Str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            _Select_Str += "" & vbCrLf


            Cn.Open()
            With Cmd_Select
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = _Select_Str

                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

                ' The scalar is passed to GetNumericValue with 1 as the fallback argument. It is
                ' then converted to Int64, and Decimal is returned to the caller.
                NewSortIndex = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd_Select.ExecuteScalar, 1D))

            End With

        Catch ex As Data.SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            Cmd_Select = Nothing
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return NewSortIndex
    End Function


    ''' <summary>
    ''' Counts the current company's unread notifications for one recipient. Zero is returned when
    ''' the query fails, and the error is recorded in Err_ rather than thrown.
    ''' </summary>
    Public Function Get_CountNewNotification(ByVal SC_UserInfo_ID_ As Int64) As Decimal
        Dim NewSortIndex As Int64 = 0

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_Select As New SqlClient.SqlCommand

        Try
            Dim _Select_Str As String = ""
            _Select_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Select_Str += "SELECT COUNT(*) AS CountRecords" & vbCrLf
            _Select_Str += "FROM GN_Notifications A" & vbCrLf
            _Select_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Select_Str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            ' SQL Server converts the string 'False' to the bit value 0, so this is the same
            ' condition as IsRead = 0 in the other queries.
            _Select_Str += "AND (A.IsRead = 'False')" & vbCrLf
            _Select_Str += "" & vbCrLf


            Cn.Open()
            With Cmd_Select
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = _Select_Str

                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

                NewSortIndex = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd_Select.ExecuteScalar, 1D))

            End With

        Catch ex As Data.SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CountNewNotification"
        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CountNewNotification"
        Finally
            Cmd_Select = Nothing
            If Cn.State = Data.ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return NewSortIndex
    End Function


    ''' <summary>
    ''' Checks that the row still exists before an edit. Returns False, setting a message in Err_
    ''' when the row is missing, and shows it when IsShowErrMsg_ is True. A database error inside
    ''' Select_By_RowID is rethrown out of this method.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
		Dim b_RetVal = False

		' Clearing first keeps an error left by an earlier call from being shown, or from being
		' mistaken for this check's result.
		ERP_Common.PublicVariables.Err_.ClearErr()

		If Select_By_RowID(RowID_).Rows.Count = 0 Then
			ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
		Else
			b_RetVal = True
		End If

		If Not b_RetVal And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()

		Return b_RetVal
	End Function

	''' <summary>
	''' Runs the same existence check as CanEdit before a delete, with its own message text. This
	''' method itself checks nothing beyond whether the row exists.
	''' </summary>
	Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
		Dim b_RetVal = False

		ERP_Common.PublicVariables.Err_.ClearErr()

		If Select_By_RowID(RowID_).Rows.Count = 0 Then
			ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
		Else
			b_RetVal = True
		End If

		If Not b_RetVal And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()

		Return b_RetVal
	End Function
#Region "Select Types"
    ''' <summary>
    ''' Read-state filter for Select_All. 0 keeps rows with IsRead = 0, 1 keeps rows with IsRead =
    ''' 1, and 2 adds no condition.
    ''' </summary>
    Public Enum IsRead_Filter
        خوانده_نشده = 0
        خوانده_شده = 1
        همه = 2

    End Enum
#End Region


End Class
End Namespace
