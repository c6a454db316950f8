Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL, WelmeviaLibrary.FarsiDate, ERP_Common.PublicVariables, WelmeviaLibrary.Common, WelmeviaLibrary.WelmeviaValidation, ERP_Common, ERP_Common.Enums

Namespace CRM
    Public Class CR_TaskContactsAssociation

        ''' <summary>
        ''' Prefix joined with the method name in every Err_.ErrRutine assignment below, so a
        ''' recorded error names both this class and the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TaskContactsAssociation."

#Region "Table Profile"
        ''' <summary>
        ''' Table name and column-name constants used both in the hand-written SQL below and as the
        ''' column lists passed to SQL_Builder, so a column rename only needs changing here and in
        ''' the SQL text fragments.
        ''' </summary>
        Public Const TableName_ As String = "CR_TaskContactsAssociation"

        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Contact_ID As String = "CR_Contact_ID"
        Public Const CR_Task_ID As String = "CR_Task_ID"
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

        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Table Properties"
        ''' <summary>
        ''' Shared by Insert_, Update_, Update_SortIndex and Delete_, which attach it to their
        ''' commands; the Select and Get methods ignore it and open their own connection from
        ''' CnString.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Connection used only by the write methods; it is never opened or closed here, so the
        ''' caller must open it (and keep it open) before calling Insert_, Update_, Update_SortIndex
        ''' or Delete_.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "New"
        ''' <summary>
        ''' Use this constructor before any write call so the commands run on the caller's
        ''' connection and inside its transaction, letting several writes commit or roll back
        ''' together.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing; that is enough for the Select, Get and
        ''' Can methods, but a write then fails when the command executes and the method returns
        ''' False.
        ''' </summary>
        Sub New()

        End Sub
#End Region

#Region "Insert Commands"
        ''' <summary>
        ''' Inserts one task-to-contact link for the current company and user and returns True only
        ''' when the command executed without an exception; any failure is recorded in Err_ and
        ''' reported as False, never rethrown.
        ''' </summary>
        Public Function Insert_(ByVal CR_Contact_ID_ As Long, ByVal CR_Task_ID_ As Long, _
                                ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean

            Insert_ = False
            Dim Cmd As New SqlClient.SqlCommand

            Try
                ' Company and inserting user come from the current session rather than parameters,
                ' so a row is always stamped with whoever is logged in at the moment of the call.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID

                Dim _FDateInsert As String = strFarsiDate
                Dim _FTimeInsert As String = MyFormatTime()

                ' Cols and Values are matched by position, so a column added to one array must be
                ' added at the same index in the other; RowID, IsActive and the server-time and
                ' version columns are not set here.
                Dim Cols() As Object = {GN_Company_ID, CR_Contact_ID, CR_Task_ID, _
                                        SortIndex, RowDesc, _
                                        InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim Values() As Object = {GN_Company_ID_, CR_Contact_ID_, CR_Task_ID_, _
                                          SortIndex_, RowDesc_, _
                                          InsertedBy_, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

                ' SQL_Builder receives the table, column list and value list and returns the
                ' command; connection and transaction are attached afterwards because the builder
                ' is not given them.
                Cmd = SQL_Builder.Build_Insert_Command(TableName_, Cols, Values)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' The affected-row count is discarded; success means only that no exception was
                ' raised.
                Cmd.ExecuteNonQuery()
                Insert_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                ' The command is disposed on both the success and the failure path; the shared
                ' connection and transaction are left untouched for the caller.
                Cmd.Dispose()
            End Try
        End Function
#End Region

#Region "Update Commands"
        ''' <summary>
        ''' Rewrites the editable fields of one row by RowID and stamps the update audit columns
        ''' with the current user, Farsi date and time; returns True when no exception occurred.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal, _
                                ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Update_ = False
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = strFarsiDate
                Dim _FTimeUpdate As String = MyFormatTime()

                ' Unlike the other values, this one is an SQL expression carried behind the
                ' <<Sql_Keyword>> marker, not a plain data value.
                Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                ' The expression reads the row's current value, so each successful Update_ moves
                ' RowUpdateVersion up by one, for example from 3 to 4; Update_SortIndex does not
                ' touch it.
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim Cols() As Object = {IsActive, SortIndex, RowDesc, UpdatedBy, _
                                        FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values() As Object = {IsActive_, SortIndex_, RowDesc_, UpdatedBy_, _
                                           _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
                ' The filter text names the @RowID placeholder, which is only supplied a few lines
                ' below; the parameter name added there must match this string exactly.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                With Cmd.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                ' A RowID that matches no row still executes without error, so the method returns
                ' True even though nothing changed.
                Cmd.ExecuteNonQuery()
                Update_ = True

            Catch ex As SqlException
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
        End Function

        ''' <summary>
        ''' Writes only SortIndex for one row, leaving the audit columns and RowUpdateVersion
        ''' unchanged; the RowID and SortIndex pairs returned by Select_RowIDsFor_RenumberSortIndex
        ''' can be written back one row at a time through it.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            Update_SortIndex = False
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Cols() As Object = {SortIndex}
                Dim Values() As Object = {SortIndex_}
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                With Cmd.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With

                Cmd.ExecuteNonQuery()
                Update_SortIndex = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Finally
                Cmd.Dispose()
            End Try
        End Function

#End Region

#Region "Delete Commands"
        ''' <summary>
        ''' Removes one row by RowID on the shared connection and transaction, returning True when
        ''' the command ran without an exception.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim Cols() As Object = {RowID}
                Dim Values() As Object = {RowID_}
                ' Unlike the updates, no filter string or explicit parameter is added here; the
                ' RowID column and its value are handed to SQL_Builder, which builds the delete
                ' command from them.
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, Cols, Values)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.ExecuteNonQuery()
                Delete_ = True

            Catch ex As SqlException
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
        End Function
#End Region

#Region "Select Commands"
        ''' <summary>
        ''' Reads the full row for a RowID; the Can methods use its row count as an existence check.
        ''' </summary>
        Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            ' Opens a separate connection from CnString, so this read runs outside any transaction
            ' held in the Transaction property.
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Cn.Open()
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                With Cmd.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State() = ConnectionState.Open Then Cn.Close()
            End Try
            ' If the query failed before Fill, the DataSet has no tables and the caller receives a
            ' new, column-less DataTable instead of Nothing, so Rows.Count is always safe to read.
            If Ds.Tables.Count > 0 Then Select_By_RowID = Ds.Tables(0) Else Select_By_RowID = New DataTable
        End Function

        ''' <summary>
        ''' Lists the task links for one contact in the current company, joined with task details,
        ''' lookup names, an active comment count and audit user names, then filtered again by
        ''' Where_ and ordered by SortFileds_ (or SortIndex when that is blank).
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As IsActive, ByVal CR_IsTaskComplete_ As CR_IsTaskComplete, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Where_For_IsActive
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim WhereIsActiveRec As String = ""
                ' IsActive.All adds no condition; Yes and No each add one AND clause on the link
                ' row's IsActive flag.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        WhereIsActiveRec = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        WhereIsActiveRec = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        WhereIsActiveRec = "and (A.IsActive=0)"
                End Select
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ

                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Where_For_CR_IsTaskComplete_
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim WhereCR_IsTaskCompleteRec As String = ""
                ' Because CR_Task is LEFT JOINed, a link whose task row is missing has a NULL
                ' IsTaskComplete, so choosing Yes or No drops that link while All keeps it.
                Select Case CR_IsTaskComplete_
                    Case ERP_Common.Enums.CR_IsTaskComplete.All
                        WhereCR_IsTaskCompleteRec = ""
                    Case ERP_Common.Enums.CR_IsTaskComplete.Yes
                        WhereCR_IsTaskCompleteRec = "and (T.IsTaskComplete=1)"
                    Case ERP_Common.Enums.CR_IsTaskComplete.No
                        WhereCR_IsTaskCompleteRec = "and (T.IsTaskComplete=0)"
                End Select
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ

                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Build the Sql Text Command Segments
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim Select_Section As String = ""
                Select_Section += "SELECT A.*" & vbCrLf
                Select_Section += ",T.RowCode" & vbCrLf
                Select_Section += ",T.TaskName" & vbCrLf
                Select_Section += ",T.DueFDate" & vbCrLf
                Select_Section += ",T.DueFTime" & vbCrLf
                Select_Section += ",T.IsSendReminderInApplication" & vbCrLf
                Select_Section += ",T.ReminderInApplicationFDate" & vbCrLf
                Select_Section += ",T.ReminderInApplicationFTime" & vbCrLf
                Select_Section += ",T.IsTaskComplete" & vbCrLf

                Select_Section += ",TT.RowName AS CR_TaskType_ID_N" & vbCrLf
                Select_Section += ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf
                Select_Section += ",UITW.RowName AS SC_UserInfo_ID_TaskOwner_N" & vbCrLf
                Select_Section += ",Q.RowName AS CR_Queue_ID_N" & vbCrLf

                ' Correlated subquery counting only active comment associations of the same task,
                ' for example a task with three comment links, one of them inactive, gives
                ' CountComment = 2.
                Select_Section += ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTaskAssociation CTA WHERE (CTA.CR_Task_ID = A.CR_Task_ID) AND (CTA.IsActive = 1))" & vbCrLf

                Select_Section += ",U1.RowName AS InsertedBy_N" & vbCrLf
                Select_Section += ",U2.RowName AS UpdatedBy_N" & vbCrLf

                Dim From_Section As String = ""
                From_Section += "FROM CR_TaskContactsAssociation A " & vbCrLf
                ' LEFT JOINs keep every link row even when the task or a lookup row is absent; the
                ' joined name columns are then NULL.
                From_Section += "LEFT JOIN CR_Task T ON A.CR_Task_ID = T.RowID" & vbCrLf

                From_Section += "LEFT JOIN CR_TaskType TT ON T.CR_TaskType_ID = TT.RowID" & vbCrLf
                From_Section += "LEFT JOIN CR_Fix_PriorityType FPT ON T.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf
                From_Section += "LEFT JOIN SC_UserInfo UITW ON T.SC_UserInfo_ID_TaskOwner = UITW.RowID" & vbCrLf
                From_Section += "LEFT JOIN CR_Queue Q ON T.CR_Queue_ID = Q.RowID" & vbCrLf

                From_Section += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                From_Section += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' Starting with (1=1) lets every later fragment begin with AND, including the
                ' empty ones produced by the All cases.
                Dim Where_Section As String = "WHERE (1=1)" & vbCrLf
                Where_Section += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Where_Section += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf

                ' Each filter fragment is placed on its own line, so an empty fragment only adds a
                ' blank line.
                Where_Section &= WhereCR_IsTaskCompleteRec & vbCrLf   'Ref Point For_CR_IsTaskComplete
                Where_Section &= WhereIsActiveRec & vbCrLf  'Ref Point For_IsActive
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ

                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Build Sql Text Command
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim SqlTextCmd As String = ""
                ' The isolation level is set at the start of the same batch, so the query that
                ' follows reads without waiting on uncommitted changes from other sessions.
                SqlTextCmd = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextCmd = SqlTextCmd & "SELECT * FROM " & vbCrLf
                ' The joined query becomes the derived table Q, so Where_ and SortFileds_ must use
                ' the projected names such as TaskName, CountComment or CR_TaskType_ID_N, not the
                ' inner A. or T. prefixes.
                SqlTextCmd = SqlTextCmd & "(" & Select_Section & From_Section & Where_Section & ")Q" & vbCrLf
                SqlTextCmd = SqlTextCmd & "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw text after WHERE (1=1), so a non-empty value must
                ' itself start with AND or OR.
                SqlTextCmd = SqlTextCmd & Where_ & vbCrLf

                ' SortFileds_ must not be Nothing: Trim on Nothing throws, which lands in the
                ' general catch and yields an empty table.
                If SortFileds_.Trim.Length > 0 Then
                    SqlTextCmd = SqlTextCmd & "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SqlTextCmd = SqlTextCmd & "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SqlTextCmd = SqlTextCmd & vbCrLf
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ


                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlTextCmd
                With Cmd.Parameters
                    ' The company filter always uses the session's company, so rows of another
                    ' company are never returned whatever Where_ contains.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State() = ConnectionState.Open Then Cn.Close()
            End Try
            If Ds.Tables.Count > 0 Then Select_All = Ds.Tables(0) Else Select_All = New DataTable
        End Function

        ''' <summary>
        ''' Returns only RowID and SortIndex for a contact's links, ordered by SortFileds_ or
        ''' SortIndex ascending, as the input list for renumbering SortIndex values.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As IsActive, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand


            Try
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Where_For_IsActive
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim WhereIsActiveRec As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        WhereIsActiveRec = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        WhereIsActiveRec = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        WhereIsActiveRec = "and (A.IsActive=0)"
                End Select
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ

                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Build the Sql Text Command Segments
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim Select_Section As String = ""
                ' Only RowID and SortIndex are projected, so the outer Where_ and SortFileds_ can
                ' refer to those two columns alone.
                Select_Section += "SELECT A.RowID, A.SortIndex " & vbCrLf

                Dim From_Section As String = ""
                From_Section += "FROM CR_TaskContactsAssociation A " & vbCrLf
                From_Section += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                From_Section += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Dim Where_Section As String = "WHERE (1=1)" & vbCrLf
                Where_Section += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Where_Section += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf

                Where_Section &= WhereIsActiveRec & vbCrLf  'Ref Point For_IsActive
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ

                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                'Build Sql Text Command
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ
                Dim SqlTextCmd As String = ""
                SqlTextCmd = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextCmd = SqlTextCmd & "SELECT * FROM " & vbCrLf
                SqlTextCmd = SqlTextCmd & "(" & Select_Section & From_Section & Where_Section & ")Q" & vbCrLf
                SqlTextCmd = SqlTextCmd & "WHERE (1=1) " & vbCrLf
                SqlTextCmd = SqlTextCmd & Where_ & vbCrLf

                If SortFileds_.Trim.Length > 0 Then
                    SqlTextCmd = SqlTextCmd & "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SqlTextCmd = SqlTextCmd & "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SqlTextCmd = SqlTextCmd & vbCrLf
                'ـــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــــ


                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlTextCmd
                With Cmd.Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State() = ConnectionState.Open Then Cn.Close()
            End Try
            If Ds.Tables.Count > 0 Then Select_RowIDsFor_RenumberSortIndex = Ds.Tables(0) Else Select_RowIDsFor_RenumberSortIndex = New DataTable
        End Function

        ''' <summary>
        ''' Proposes the next SortIndex for a contact as one more than the highest existing value,
        ''' counting active and inactive links of the current company alike.
        ''' </summary>
        Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal
            ' Starts at 1 so a failed query still yields a usable first position.
            Dim Ret As Long = 1
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlTextCmd As String = ""

                SqlTextCmd = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns the empty-set MAX into 0; a contact with no links gets 1, one whose
                ' highest SortIndex is 4 gets 5.
                SqlTextCmd = SqlTextCmd & "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                SqlTextCmd = SqlTextCmd & "FROM CR_TaskContactsAssociation A" & vbCrLf
                SqlTextCmd = SqlTextCmd & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlTextCmd = SqlTextCmd & "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                SqlTextCmd = SqlTextCmd & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlTextCmd
                With Cmd.Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                ' The scalar result goes through Validating.GetNumericValue with 1 passed as the
                ' fallback value.
                Ret = Validating.GetNumericValue(Cmd.ExecuteScalar(), 1)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' The Long result is widened to Decimal to match the SortIndex parameter type used by
            ' Insert_ and Update_.
            Get_New_SortIndex = CDec(Ret)
        End Function

        ''' <summary>
        ''' Looks up which contact a link row belongs to; -1 signals that no value was read.
        ''' </summary>
        Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlTextCmd As String = ""
                SqlTextCmd = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextCmd = SqlTextCmd & "SELECT A.CR_Contact_ID " & vbCrLf
                SqlTextCmd = SqlTextCmd & "FROM CR_TaskContactsAssociation A" & vbCrLf
                SqlTextCmd = SqlTextCmd & "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlTextCmd = SqlTextCmd & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                ' The timeout is given in seconds, so this lookup may run far longer than the
                ' default before failing.
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlTextCmd
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' With -1 passed as the fallback; if the query throws, Ret keeps its initial -1 as
                ' well.
                Ret = Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Get_CR_Contact_ID = Ret
        End Function

        ''' <summary>
        ''' Looks up the task a link row points to, returning -1 when no value was read; CanEdit and
        ''' CanDelete use it to reach the task's own rules.
        ''' </summary>
        Function Get_CR_Task_ID(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlTextCmd As String = ""
                SqlTextCmd = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlTextCmd = SqlTextCmd & "SELECT A.CR_Task_ID " & vbCrLf
                SqlTextCmd = SqlTextCmd & "FROM CR_TaskContactsAssociation A" & vbCrLf
                SqlTextCmd = SqlTextCmd & "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlTextCmd = SqlTextCmd & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlTextCmd
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Ret = Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Task_ID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Task_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Get_CR_Task_ID = Ret
        End Function
#End Region

#Region "Select Can Command"
        ''' <summary>
        ''' A link can be edited only when its row exists and the parent task passes
        ''' CR_Task.CanEdit; on refusal the message is shown only if IsShowErrMsg_ is True.
        ''' </summary>
        Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False

            ' Clearing first ensures that the message shown at the end comes from this check and
            ' not from an earlier call.
            Err_.ClearErr()

            ' A failed read also returns an empty table, so a database error is treated the same
            ' as a missing row.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Dim CR_Task_ID As Long = Get_CR_Task_ID(RowID_)
                Dim CRTask As New CR_Task
                ' False is passed so the task check does not show its own message; any description
                ' it leaves in Err_ is what this method shows.
                If CRTask.CanEdit(CR_Task_ID, False) Then
                    CanEdit = True
                End If
            End If

            ' One message at most, and only on refusal; a True result never shows anything.
            If (CanEdit = False) And (IsShowErrMsg_ = True) Then Err_.MsgErr()
        End Function

        ''' <summary>
        ''' Mirrors CanEdit: the row must exist and the parent task must pass CR_Task.CanDelete.
        ''' </summary>
        Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False

            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Dim CR_Task_ID As Long = Get_CR_Task_ID(RowID_)
                Dim CRTask As New CR_Task
                ' The task's CanDelete decides on its own; this method adds no rule of its own
                ' beyond the existence check.
                If CRTask.CanDelete(CR_Task_ID, False) Then
                    CanDelete = True
                End If
            End If

            If (CanDelete = False) And (IsShowErrMsg_ = True) Then Err_.MsgErr()
        End Function

#End Region

    End Class
End Namespace
