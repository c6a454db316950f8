Imports WelmeviaLibrary
Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL


Namespace CRM

    ''' <summary>
    ''' Reads and writes the rows that link a CRM task to a deal in CR_TaskDealAssociation. Inserts
    ''' and list queries are scoped to the current company. Insert_, Update_, Update_SortIndex and
    ''' Delete_ run on the Connection and Transaction held by the instance, so several writes can
    ''' share one caller transaction. Every read opens and closes its own connection from
    ''' PublicVariables.CnString. Each data method catches its exceptions, records description,
    ''' number and routine in PublicVariables.Err_, and returns a fallback (False, an empty
    ''' DataTable, -1 or 1). CanEdit and CanDelete combine an existence check by RowID with the
    ''' linked task's CR_Task rule; Update_ and Delete_ make neither check themselves.
    ''' </summary>
    Public Class CR_TaskDealAssociation

        ''' <summary>
        ''' Joined with the method name into PublicVariables.Err_.ErrRutine, so a logged error names
        ''' both class and routine, e.g. the prefix followed by Insert_.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TaskDealAssociation."
        ''' <summary>
        ''' Only the SQL_Builder calls use this name; the hand-written queries in the list and Get_
        ''' methods spell the table out, so a rename must touch both.
        ''' </summary>
        Public Const TableName_ As String = "CR_TaskDealAssociation"

#Region "Columns"
        'Columns
        Public Const RowID As String = "RowID"
        ''' <summary>
        ''' Set from the session's company on insert and used as a filter by the list queries and
        ''' Get_New_SortIndex, but never by the methods that work on a single RowID.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Deal_ID As String = "CR_Deal_ID"
        Public Const CR_Task_ID As String = "CR_Task_ID"
        ''' <summary>
        ''' Decimal ordering key within one deal; Get_New_SortIndex proposes MAX+1, and the list
        ''' queries sort by it ascending when no sort text is given.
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
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Update_ raises this by one; Update_SortIndex leaves it as it was.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

        ''' <summary>
        ''' Used only by the write methods; Nothing runs the command outside any transaction, while
        ''' a non-Nothing transaction must belong to Connection_, or ADO.NET rejects the command and
        ''' the method returns False.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Transaction = Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Must already be open when a write method runs; the class never opens or closes it,
        ''' unlike the read methods, which create their own connection.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Connection = Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Binds the caller's transaction and connection, so a group of writes through this
        ''' instance commits or rolls back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves both fields Nothing, which is enough for the read, CanEdit and CanDelete methods;
        ''' writes need Connection set first or ExecuteNonQuery fails and they return False.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Adds one link between a deal and a task; company, inserting user, date and time come
        ''' from the session and the clock, not from the caller. Columns left out of the list
        ''' (RowID, IsActive, InsertServerDateTime, RowUpdateVersion) get whatever the table
        ''' supplies. True means the statement ran; any failure fills Err_ and returns False.
        ''' </summary>
        Public Function Insert_(ByVal CR_Deal_ID_ As Int64, _
                            ByVal CR_Task_ID_ As Int64, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
            Insert_ = False

            Dim MyCommand As New SqlCommand
            Try
                Dim CompanyRowID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim UserRowID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Columns and Values pair up by position, so a new column needs its value at the
                ' same index in both arrays.
                Dim Columns As Object() = _
                {GN_Company_ID, CR_Deal_ID, CR_Task_ID, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim Values As Object() = _
                {CompanyRowID, CR_Deal_ID_, CR_Task_ID_, SortIndex_, RowDesc_, UserRowID, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' The builder's command replaces the one created before Try; connection and
                ' transaction are attached afterwards, since the builder call is given neither.
                MyCommand = SQL_Builder.Build_Insert_Command(TableName_, Columns, Values)
                MyCommand.Connection = Connection_
                MyCommand.Transaction = Transaction_
                '‌**--************** Insert
                '‌اجرای فرامین و ذخیره در دیتابیس
                MyCommand.ExecuteNonQuery()
                Insert_ = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                ' ErrNumber joins the VB Err number and SqlException.ErrorCode with a slash, so
                ' both codes survive in one string.
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Runs on success and failure alike, disposing the command but leaving the
                ' caller's connection open for the next write.
                MyCommand.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Changes the active flag, sort index and description of one row by RowID and stamps the
        ''' updating user, date, time, server time and version; company, deal and task stay as
        ''' inserted. The condition has no company filter, and the affected-row count is not read,
        ''' so a RowID that matches nothing still returns True.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
            Update_ = False
            Dim MyCommand As New SqlCommand
            Try
                Dim UserRowID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = welmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Unlike the other values, these strings hold SQL expressions, GETDATE() and
                ' RowUpdateVersion + 1, behind a marker prefix, and are handed to SQL_Builder in
                ' the same Values array as ordinary data.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim IncRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Columns As Object() = _
                {IsActive, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values As Object() = _
                {IsActive_, SortIndex_, RowDesc_, UserRowID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, IncRowUpdateVersion}
                MyCommand = SQL_Builder.Build_Update_Command(TableName_, Columns, Values, _
                "(RowID = @RowID)")
                MyCommand.Connection = Connection_
                MyCommand.Transaction = Transaction_

                MyCommand.Parameters.AddWithValue("@RowID", RowID_)
                '‌**--************** Update
                '‌اجرای فرامین و ذخیره در دیتابیس
                MyCommand.ExecuteNonQuery()
                Update_ = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                MyCommand.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites only SortIndex for one RowID, with no user, date, time or version stamp, so
        ''' reordering does not move RowUpdateVersion. As in Update_, True means the statement ran,
        ''' whether or not a row matched.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Int64, _
                                        ByVal SortIndex_ As Decimal) As Boolean
            Update_SortIndex = False
            Dim MyCommand As New SqlCommand
            Try
                Dim Columns As Object() = _
                {SortIndex}
                Dim Values As Object() = _
                {SortIndex_}
                MyCommand = SQL_Builder.Build_Update_Command(TableName_, Columns, Values, _
                "(RowID = @RowID)")
                MyCommand.Connection = Connection_
                MyCommand.Transaction = Transaction_

                MyCommand.Parameters.AddWithValue("@RowID", RowID_)
                '‌**--************** Update
                '‌اجرای فرامین و ذخیره در دیتابیس
                MyCommand.ExecuteNonQuery()
                Update_SortIndex = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                MyCommand.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Removes one row outright, with RowID as the only match column handed to the builder.
        ''' IsActive is not used here, and this method issues no statement against CR_Task. A RowID
        ''' that matches nothing still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Delete_ = False
            Dim MyCommand As New SqlCommand
            Try
                Dim Columns As Object() = _
                {RowID}
                Dim Values As Object() = _
                {RowID_}

                MyCommand = SQL_Builder.Build_Delete_Command(TableName_, Columns, Values)
                MyCommand.Connection = Connection_
                MyCommand.Transaction = Transaction_
                '‌*** ****************** DELETE
                'delete
                MyCommand.ExecuteNonQuery()
                Delete_ = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                MyCommand.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns every column of one row, reading on its own connection from
        ''' PublicVariables.CnString rather than inside this instance's transaction, with no company
        ''' filter.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Cn.Open()

                MyCommand = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                "RowID = @RowID")

                MyCommand.Connection = Cn

                MyCommand.Parameters.AddWithValue("@RowID", RowID_)

                Da.SelectCommand = MyCommand

                'fill dataset
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                MyCommand.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' After a successful Fill, Tables holds one table even with no match (columns, zero
            ' rows); only an exception before Fill yields a fresh column-less DataTable.
            ' Rows.Count is 0 in both cases, which CanEdit and CanDelete read as not found.
            Select_By_RowID = If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' Lists the tasks linked to one deal of the current company, each row carrying all
        ''' association columns plus task fields, lookup names and a count of the task's active
        ''' comments. Where_ and SortFileds_ are appended as raw SQL to an outer query over that
        ''' result, so they name output columns (TaskName, CountComment, SortIndex) rather than the
        ''' A. or T. aliases.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                   ByVal CR_IsTaskComplete_ As Enums.CR_IsTaskComplete, _
                                   ByVal CR_Deal_ID_ As Int64, _
                                   ByVal Where_ As String, _
                                   ByVal SortFileds_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Dim IsActiveS As String = ""
                ' NoSelection adds no filter, so active and inactive links both come back; a value
                ' outside the three cases also leaves the string empty.
                Select Case IsActive_

                    Case Enums.IsActive.NoSelection
                        IsActiveS = ""

                    Case Enums.IsActive.Active
                        IsActiveS = "and (A.IsActive=1)"

                    Case Enums.IsActive.DeActive
                        IsActiveS = "and (A.IsActive=0)"

                End Select

                Dim CR_IsTaskCompleteS As String = ""
                ' Filters on the task's own IsTaskComplete, not on the link; because T is LEFT
                ' JOINed, a link whose task row is missing has NULL here and drops out under both
                ' Complete and Incomplete.
                Select Case CR_IsTaskComplete_

                    Case Enums.CR_IsTaskComplete.NoSelection
                        CR_IsTaskCompleteS = ""

                    Case Enums.CR_IsTaskComplete.Complete
                        CR_IsTaskCompleteS = "and (T.IsTaskComplete=1)"

                    Case Enums.CR_IsTaskComplete.Incomplete
                        CR_IsTaskCompleteS = "and (T.IsTaskComplete=0)"

                End Select

                Dim CoreSELECTQuery As String = ""
                CoreSELECTQuery &= "SELECT A.*" & ControlChars.CrLf

                CoreSELECTQuery &= ",T.RowCode" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.TaskName" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.DueFDate" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.DueFTime" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.IsSendReminderInApplication" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.ReminderInApplicationFDate" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.ReminderInApplicationFTime" & ControlChars.CrLf
                CoreSELECTQuery &= ",T.IsTaskComplete" & ControlChars.CrLf

                CoreSELECTQuery &= ",TT.RowName AS CR_TaskType_ID_N" & ControlChars.CrLf
                CoreSELECTQuery &= ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & ControlChars.CrLf
                CoreSELECTQuery &= ",UITW.RowName AS SC_UserInfo_ID_TaskOwner_N" & ControlChars.CrLf
                CoreSELECTQuery &= ",Q.RowName AS CR_Queue_ID_N" & ControlChars.CrLf

                ' Correlated subquery per link: counts active CR_CommentTaskAssociation rows for
                ' the same task. For example, three comments with one inactive give 2, and a task
                ' with none gives 0.
                CoreSELECTQuery &= ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTaskAssociation CTA WHERE (CTA.CR_Task_ID = A.CR_Task_ID) AND (CTA.IsActive = 1))" & ControlChars.CrLf

                CoreSELECTQuery &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
                CoreSELECTQuery &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf

                CoreSELECTQuery &= "FROM CR_TaskDealAssociation A " & ControlChars.CrLf
                ' The LEFT JOINs keep a link in the list even when its task or a lookup row is
                ' absent, leaving those columns NULL.
                CoreSELECTQuery &= "LEFT JOIN CR_Task T ON A.CR_Task_ID = T.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN CR_TaskType TT ON T.CR_TaskType_ID = TT.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN CR_Fix_PriorityType FPT ON T.CR_Fix_PriorityType_ID = FPT.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN SC_UserInfo UITW ON T.SC_UserInfo_ID_TaskOwner = UITW.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN CR_Queue Q ON T.CR_Queue_ID = Q.RowID" & ControlChars.CrLf

                CoreSELECTQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
                ' WHERE (1=1) lets each optional filter string start with 'and' without checking
                ' whether it is the first condition.
                CoreSELECTQuery &= "WHERE (1=1)" & ControlChars.CrLf
                CoreSELECTQuery &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                CoreSELECTQuery &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & ControlChars.CrLf
                CoreSELECTQuery &= CR_IsTaskCompleteS & ControlChars.CrLf
                CoreSELECTQuery &= IsActiveS & ControlChars.CrLf

                Dim SELECTQuery As String = ""
                ' READ UNCOMMITTED lets the list read rows that other open transactions have
                ' written but not committed, without waiting on their locks.
                SELECTQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SELECTQuery &= "SELECT * FROM " & ControlChars.CrLf
                ' The core query becomes derived table Q; the CR_Queue alias Q inside it lives in
                ' a separate scope, so the two names don't clash.
                SELECTQuery &= "(" & CoreSELECTQuery & ")Q" & ControlChars.CrLf
                SELECTQuery &= "WHERE (1=1) " & ControlChars.CrLf
                ' Where_ must be empty or begin with AND or OR, since it follows WHERE (1=1)
                ' directly; for example, 'AND (CountComment > 0)' keeps only tasks with at least
                ' one active comment.
                SELECTQuery &= Where_ & ControlChars.CrLf
                ' Blank sort text falls back to SortIndex ascending. SortFileds_ must not be
                ' Nothing, because Trim would throw and the method would return an empty table.
                If SortFileds_.Trim.Length > 0 Then
                    SELECTQuery &= "ORDER BY " & SortFileds_ & ControlChars.CrLf
                Else
                    SELECTQuery &= "ORDER BY " & CR_TaskDealAssociation.SortIndex & " ASC" & ControlChars.CrLf
                End If
                SELECTQuery &= ControlChars.CrLf
                Cn.Open()

                MyCommand.Connection = Cn
                MyCommand.CommandType = CommandType.Text
                MyCommand.CommandText = SELECTQuery
                With MyCommand
                    ' The company always comes from the session, not from the caller, so a deal ID
                    ' belonging to another company returns no rows.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With

                Da.SelectCommand = MyCommand


                'fill dataset
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                MyCommand.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_All = If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' Returns only RowID and SortIndex for one deal's links, by default in SortIndex order.
        ''' Each row is the pair that Update_SortIndex takes to rewrite one position. The company
        ''' and active filters, the raw Where_ and sort handling, and the READ UNCOMMITTED read
        ''' follow Select_All, minus the task-completion filter.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, _
                                                        ByVal CR_Deal_ID_ As Int64, _
                                                        ByVal Where_ As String, _
                                                        ByVal SortFileds_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Dim IsActiveS As String = ""
                Select Case IsActive_

                    Case Enums.IsActive.NoSelection
                        IsActiveS = ""

                    Case Enums.IsActive.Active
                        IsActiveS = "and (A.IsActive=1)"

                    Case Enums.IsActive.DeActive
                        IsActiveS = "and (A.IsActive=0)"

                End Select

                Dim CoreSELECTQuery As String = ""
                ' Only RowID and SortIndex leave the inner query, so Where_ and SortFileds_ can
                ' refer to nothing else.
                CoreSELECTQuery &= "SELECT A.RowID, A.SortIndex " & ControlChars.CrLf
                CoreSELECTQuery &= "FROM CR_TaskDealAssociation A " & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
                CoreSELECTQuery &= "WHERE (1=1)" & ControlChars.CrLf
                CoreSELECTQuery &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                CoreSELECTQuery &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & ControlChars.CrLf
                CoreSELECTQuery &= IsActiveS & ControlChars.CrLf

                Dim SELECTQuery As String = ""
                SELECTQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SELECTQuery &= "SELECT * FROM " & ControlChars.CrLf
                SELECTQuery &= "(" & CoreSELECTQuery & ")Q" & ControlChars.CrLf
                SELECTQuery &= "WHERE (1=1) " & ControlChars.CrLf
                SELECTQuery &= Where_ & ControlChars.CrLf
                If SortFileds_.Trim.Length > 0 Then
                    SELECTQuery &= "ORDER BY " & SortFileds_ & ControlChars.CrLf
                Else
                    SELECTQuery &= "ORDER BY " & CR_TaskDealAssociation.SortIndex & " ASC" & ControlChars.CrLf
                End If
                SELECTQuery &= ControlChars.CrLf
                Cn.Open()

                MyCommand.Connection = Cn
                MyCommand.CommandType = CommandType.Text
                MyCommand.CommandText = SELECTQuery
                With MyCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With

                Da.SelectCommand = MyCommand

                'fill dataset
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                ' The routine name logged here is Select_RowIDs, not the method's full name.
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Finally
                MyCommand.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_RowIDsFor_RenumberSortIndex = If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function

        ''' <summary>
        ''' Proposes the next SortIndex for a deal as the largest existing one plus one, counting
        ''' inactive links too. For example, indexes 1, 2 and 5 give 6, and a deal with no links
        ''' gives ISNULL(NULL,0)+1 = 1. It reads on its own connection, outside the instance's
        ''' transaction.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Deal_ID_ As Int64) As Decimal
            ' Starts at 1, which is also the result when the query fails, the same as for an empty
            ' deal.
            Dim NewSortIndex As Int64 = 1

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Dim SelectQuery As String = ""
                SelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SelectQuery &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & ControlChars.CrLf
                SelectQuery &= "FROM CR_TaskDealAssociation A" & ControlChars.CrLf
                SelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
                SelectQuery &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & ControlChars.CrLf
                SelectQuery &= ControlChars.CrLf
                Cn.Open()

                MyCommand.Connection = Cn
                MyCommand.CommandType = CommandType.Text
                MyCommand.CommandText = SelectQuery
                With MyCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With

                ' GetNumericValue receives 1 as its fallback; the result is held in an Int64, so
                ' the returned Decimal never carries a fraction even if stored indexes do.
                NewSortIndex = WelmeviaValidation.Validating.GetNumericValue(MyCommand.ExecuteScalar, 1)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                MyCommand = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Get_New_SortIndex = NewSortIndex
        End Function

        ''' <summary>
        ''' Looks up the deal of one link by RowID with no company filter; -1 is the starting
        ''' result, kept when the query fails and passed as GetNumericValue's fallback when no row
        ''' matches.
        ''' </summary>
        Public Function Get_CR_Deal_ID(ByVal RowID_ As Int64) As Int64
            Get_CR_Deal_ID = -1

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Dim SelectQuery As String = ""
                SelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SelectQuery &= "SELECT A.CR_Deal_ID " & ControlChars.CrLf
                SelectQuery &= "FROM CR_TaskDealAssociation A" & ControlChars.CrLf
                SelectQuery &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
                SelectQuery &= ControlChars.CrLf
                Cn.Open()

                MyCommand.Connection = Cn
                ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds before
                ' SqlClient gives up.
                MyCommand.CommandTimeout = 2000
                MyCommand.CommandType = CommandType.Text
                MyCommand.CommandText = SelectQuery
                MyCommand.Parameters.AddWithValue("@RowID", RowID_)

                Get_CR_Deal_ID = WelmeviaValidation.Validating.GetNumericValue(MyCommand.ExecuteScalar, -1)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            Finally
                MyCommand = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Same lookup as Get_CR_Deal_ID but for the task column; CanEdit and CanDelete use it to
        ''' reach the task whose rules govern the link.
        ''' </summary>
        Public Function Get_CR_Task_ID(ByVal RowID_ As Int64) As Int64
            Get_CR_Task_ID = -1

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand As New SqlCommand
            Try

                Dim SelectQuery As String = ""
                SelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
                SelectQuery &= "SELECT A.CR_Task_ID " & ControlChars.CrLf
                SelectQuery &= "FROM CR_TaskDealAssociation A" & ControlChars.CrLf
                SelectQuery &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
                SelectQuery &= ControlChars.CrLf
                Cn.Open()

                MyCommand.Connection = Cn
                MyCommand.CommandTimeout = 2000
                MyCommand.CommandType = CommandType.Text
                MyCommand.CommandText = SelectQuery
                MyCommand.Parameters.AddWithValue("@RowID", RowID_)

                Get_CR_Task_ID = WelmeviaValidation.Validating.GetNumericValue(MyCommand.ExecuteScalar, -1)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Task_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number

                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Task_ID"
            Finally
                MyCommand = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Decides whether a link may be edited: the row must exist and its task must pass
        ''' CR_Task.CanEdit. Err_ is cleared first, so any message shown comes from this check
        ''' alone.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            PublicVariables.Err_.ClearErr()

            ' Select_By_RowID also returns zero rows when it fails, so a read error ends here too,
            ' with this fixed text replacing the description it logged.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Final
            End If

            Dim CR_Task_ID_ As Int64 = Get_CR_Task_ID(RowID_)
            Dim DAL_CR_Task_ As New CR_Task
            ' False is passed so the task check only fills Err_; at most one message appears,
            ' shown at Final.
            If Not DAL_CR_Task_.CanEdit(CR_Task_ID_, False) Then
                GoTo Final
            End If

            CanEdit = True
Final:
            ' A message appears only when the answer is False and the caller asked for one,
            ' showing whatever the failing step left in Err_.
            If Not (CanEdit) And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End Function

        ''' <summary>
        ''' Mirrors CanEdit, but the task must pass CR_Task.CanDelete, so a link counts as removable
        ''' only when its task could be removed.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Final
            End If

            Dim CR_Task_ID_ As Int64 = Get_CR_Task_ID(RowID_)
            Dim DAL_CR_Task_ As New CR_Task
            If Not DAL_CR_Task_.CanDelete(CR_Task_ID_, False) Then
                GoTo Final
            End If

            CanDelete = True
Final:
            If Not (CanDelete) And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End Function

    End Class

End Namespace
