Imports System.Data.SqlClient

Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_TaskTicketAssociation table, each linking one task to one ticket
''' with a sort position and audit columns. Insert_, Update_, Update_SortIndex and Delete_ run on
''' the Connection_ and Transaction_ the caller supplies, so several writes can share one
''' transaction. The read methods each open and close their own connection from the global
''' connection string and ignore those two fields. The data methods catch every exception, write its
''' message, number and routine name into the shared error object, and return False, an empty
''' DataTable or a fallback number instead. CanEdit and CanDelete combine Select_By_RowID and
''' Get_CR_Task_ID, then defer to the linked task's own check.
''' </summary>
Public Class CR_TaskTicketAssociation

    ''' <summary>
    ''' Prefix joined to a method name to fill ErrRutine, so a logged error shows which routine of
    ''' this class failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TaskTicketAssociation."
    ''' <summary>
    ''' Passed to the SQL builder calls; the hand-written queries below spell the table name out, so
    ''' renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "CR_TaskTicketAssociation"

    ''' <summary>
    ''' Column-name constants, used as the field lists given to the builder; Delete_ also uses RowID
    ''' as its key column.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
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

    ''' <summary>
    ''' Used only by the write methods and assigned to each of their commands; it must belong to
    ''' Connection_ when it is not Nothing.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Use this constructor, or set both properties, before calling any write method; the read
    ''' methods work without them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so a write method called without setting
    ''' them fails inside its Try and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Me.Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one association and returns True once the insert runs; on any failure it returns False,
    ''' and the reason is left in the shared error object rather than thrown.
    ''' </summary>
    Public Function Insert_(ByVal CR_Ticket_ID_ As Long _
                            , ByVal CR_Task_ID_ As Long _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        ' Preset to False so every path through a Catch block ends with that result.
        Insert_ = False

        Dim Command As New SqlClient.SqlCommand

        Try
            ' Company and user come from the global current-session info, not from parameters, so
            ' each row is stamped with whoever is logged in.
            Dim CurrCompany As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrUser As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are built on the client as strings from the library's formatters, not
            ' taken from the database server clock.
            Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFarsiTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields and Values are matched by position, so adding a column means adding its name
            ' and its value at the same index in both arrays.
            Dim Fields() As Object = {CR_TaskTicketAssociation.GN_Company_ID _
                                      , CR_TaskTicketAssociation.CR_Ticket_ID _
                                      , CR_TaskTicketAssociation.CR_Task_ID _
                                      , CR_TaskTicketAssociation.SortIndex _
                                      , CR_TaskTicketAssociation.RowDesc _
                                      , CR_TaskTicketAssociation.InsertedBy _
                                      , CR_TaskTicketAssociation.FDateInsert _
                                      , CR_TaskTicketAssociation.FTimeInsert _
                                      , CR_TaskTicketAssociation.UniqueIdentifierValue _
                                      }

            Dim Values() As Object = {CurrCompany _
                                      , CR_Ticket_ID_ _
                                      , CR_Task_ID_ _
                                      , SortIndex_ _
                                      , RowDesc_ _
                                      , CurrUser _
                                      , strFarsiDate _
                                      , strFarsiTime _
                                      , UniqueIdentifierValue_ _
                                      }

            ' The builder returns a new command that replaces the one created above; if the
            ' builder throws, Finally disposes the original empty command instead.
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
            ' Connection and transaction are attached after building, so the insert joins whatever
            ' transaction the caller has open on Connection_.
            Command.Connection = Me.Connection_
            Command.Transaction = Me.Transaction_

            Command.ExecuteNonQuery()

            Return True

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only IsActive, SortIndex, RowDesc and the update audit columns; company, ticket and
    ''' task links can't be changed here, so relinking takes a delete followed by an insert.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean

        Update_ = False

        Dim Command As New SqlClient.SqlCommand

        Try
            Dim CurrUser As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFarsiTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are handed to the builder as text with a marker prefix rather than
            ' as a date or number; Update_ is the only method here that sets UpdateServerDateTime
            ' and increments RowUpdateVersion.
            Dim UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fields() As Object = {CR_TaskTicketAssociation.IsActive _
                                      , CR_TaskTicketAssociation.SortIndex _
                                      , CR_TaskTicketAssociation.RowDesc _
                                      , CR_TaskTicketAssociation.UpdatedBy _
                                      , CR_TaskTicketAssociation.FDateUpdate _
                                      , CR_TaskTicketAssociation.FTimeUpdate _
                                      , CR_TaskTicketAssociation.UpdateServerDateTime _
                                      , CR_TaskTicketAssociation.RowUpdateVersion _
                                      }

            Dim Values() As Object = {IsActive_ _
                                      , SortIndex_ _
                                      , RowDesc_ _
                                      , CurrUser _
                                      , strFarsiDate _
                                      , strFarsiTime _
                                      , UpdateServerDateTime _
                                      , RowUpdateVersion _
                                      }

            ' The WHERE text names @RowID, and the value is supplied below, so the parameter must
            ' be added before ExecuteNonQuery.
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")

            Command.Connection = Me.Connection_
            Command.Transaction = Me.Transaction_
            Command.Parameters.AddWithValue("@RowID", RowID_)
            ' The affected-row count is not checked, so the method returns True even when no row
            ' has that RowID.
            Command.ExecuteNonQuery()

            Return True

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes only SortIndex and touches no audit column or RowUpdateVersion, so a reordering pass
    ''' leaves the user and version stamps as they were.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
        Update_SortIndex = False
        Dim Command As New SqlClient.SqlCommand
        Try

            Dim Fields() As Object = {CR_TaskTicketAssociation.SortIndex}
            Dim Values() As Object = {SortIndex_}

            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            Command.Connection = Me.Connection_
            Command.Transaction = Me.Transaction_
            Command.Parameters.AddWithValue("@RowID", RowID_)
            Command.ExecuteNonQuery()
            Return True

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row outright instead of setting IsActive to 0; RowID is both the key column and
    ''' the only condition passed to the builder.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim Fields() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            Command.Connection = Me.Connection_
            Command.Transaction = Me.Transaction_
            ' As in Update_, a RowID that matches nothing still returns True.
            Command.ExecuteNonQuery()

            Return True

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of one row, or a table with no rows when the RowID doesn't exist. It
    ''' opens its own connection, so it doesn't run inside the caller's transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New System.Data.DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cn.Open()

            ' The condition has no company filter, so any RowID is found whatever company it
            ' belongs to.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd

            Da.Fill(ds)

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        ' A successful Fill always adds a table, even with zero rows, so no table at all means the
        ' query failed; an empty table with no columns is returned and the error is in the shared
        ' error object.
        If ds.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the tasks linked to one ticket in the current company, with task details, lookup names
    ''' and a comment count. Where_ and SortFileds_ are inserted into the SQL exactly as given:
    ''' Where_ must be empty or begin with AND, and SortFileds_ must not be Nothing, because calling
    ''' Trim on Nothing throws and the caller then gets an empty table.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                               , ByVal CR_IsTaskComplete_ As ERP_Common.Enums.CR_IsTaskComplete _
                               , ByVal CR_Ticket_ID_ As Long _
                               , ByVal Where_ As String _
                               , ByVal SortFileds_ As String _
                               ) As DataTable

        Dim ds As New System.Data.DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim IsActive As String = ""
            ' Nothing_ adds no filter. An enum value outside the three cases also leaves the
            ' string empty, so it returns both active and inactive rows.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.Nothing_
                    IsActive = ""
                Case ERP_Common.Enums.IsActive.Active_
                    IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive_
                    IsActive = "and (A.IsActive=0)"
            End Select

            Dim CR_IsTaskComplete As String = ""
            ' The task is LEFT JOINed, so a link whose task row is missing has a NULL
            ' IsTaskComplete and drops out whenever Yes or No is chosen; it appears only with
            ' Nothing_.
            Select Case CR_IsTaskComplete_
                Case ERP_Common.Enums.CR_IsTaskComplete.Nothing_
                    CR_IsTaskComplete = ""
                Case ERP_Common.Enums.CR_IsTaskComplete.Yes
                    CR_IsTaskComplete = "and (T.IsTaskComplete=1)"
                Case ERP_Common.Enums.CR_IsTaskComplete.No
                    CR_IsTaskComplete = "and (T.IsTaskComplete=0)"
            End Select

            Dim sql_OrginalSelect As String = ""
            sql_OrginalSelect &= "SELECT A.*" & vbCrLf
            sql_OrginalSelect &= ",T.RowCode" & vbCrLf
            sql_OrginalSelect &= ",T.TaskName" & vbCrLf
            sql_OrginalSelect &= ",T.DueFDate" & vbCrLf
            sql_OrginalSelect &= ",T.DueFTime" & vbCrLf
            sql_OrginalSelect &= ",T.IsSendReminderInApplication" & vbCrLf
            sql_OrginalSelect &= ",T.ReminderInApplicationFDate" & vbCrLf
            sql_OrginalSelect &= ",T.ReminderInApplicationFTime" & vbCrLf

            sql_OrginalSelect &= ",T.IsTaskComplete" & vbCrLf

            sql_OrginalSelect &= ",TT.RowName AS CR_TaskType_ID_N" & vbCrLf
            sql_OrginalSelect &= ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf
            sql_OrginalSelect &= ",UITW.RowName AS SC_UserInfo_ID_TaskOwner_N" & vbCrLf
            sql_OrginalSelect &= ",Q.RowName AS CR_Queue_ID_N" & vbCrLf

            ' Correlated subquery that counts only active comment links for the row's task, so a
            ' task with none shows 0 and never NULL.
            sql_OrginalSelect &= ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTaskAssociation CTA WHERE (CTA.CR_Task_ID = A.CR_Task_ID) AND (CTA.IsActive = 1))" & vbCrLf

            sql_OrginalSelect &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            sql_OrginalSelect &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            ' Every join is LEFT, so an association row is listed even when its task, type,
            ' priority, owner, queue or audit user can't be found; those name columns are then
            ' NULL.
            sql_OrginalSelect &= "FROM CR_TaskTicketAssociation A " & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN CR_Task T ON A.CR_Task_ID = T.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN CR_TaskType TT ON T.CR_TaskType_ID = TT.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN CR_Fix_PriorityType FPT ON T.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN SC_UserInfo UITW ON T.SC_UserInfo_ID_TaskOwner = UITW.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN CR_Queue Q ON T.CR_Queue_ID = Q.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            sql_OrginalSelect &= "WHERE (1=1)" & vbCrLf
            sql_OrginalSelect &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_OrginalSelect &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf
            sql_OrginalSelect &= CR_IsTaskComplete & vbCrLf
            sql_OrginalSelect &= IsActive & vbCrLf

            ' The query is wrapped as derived table Q so that Where_ and SortFileds_ can refer to
            ' computed aliases such as CR_TaskType_ID_N or CountComment; the inner alias Q for the
            ' queue table is in a separate scope and doesn't clash.
            Dim Sql As String = ""
            ' The isolation level is set on this method's own connection only, so the read takes
            ' no shared locks and may return rows other sessions haven't committed.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT * FROM " & vbCrLf
            Sql &= "(" & sql_OrginalSelect & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            Sql &= Where_ & vbCrLf

            'Sorting
            If SortFileds_.Trim.Length > 0 Then
                Sql &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                ' With no sort given, rows come back in SortIndex order; for example, rows with
                ' SortIndex 3, 1, 2 are returned as 1, 2, 3.
                Sql &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            With Cmd
                ' Company is bound from the current session, not from a parameter, so a caller
                ' can't read another company's links through this method.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With
            Da.SelectCommand = Cmd

            Da.Fill(ds)

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = Err.Number & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If ds.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for one ticket's links, in the chosen order. Where_ and
    ''' SortFileds_ can therefore refer only to those two columns, and they follow the same rules as
    ''' in Select_All.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                                       , ByVal CR_Ticket_ID_ As Long _
                                                       , ByVal Where_ As String _
                                                       , ByVal SortFileds_ As String _
                                                       ) As DataTable

        Dim ds As New System.Data.DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim IsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.Nothing_
                    IsActive = ""
                Case ERP_Common.Enums.IsActive.Active_
                    IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NotActive_
                    IsActive = "and (A.IsActive=0)"
            End Select

            Dim sql_OrginalSelect As String = ""
            sql_OrginalSelect &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            sql_OrginalSelect &= "FROM CR_TaskTicketAssociation A " & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sql_OrginalSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            sql_OrginalSelect &= "WHERE (1=1)" & vbCrLf
            sql_OrginalSelect &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_OrginalSelect &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf

            sql_OrginalSelect &= IsActive & vbCrLf

            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT * FROM " & vbCrLf
            Sql &= "(" & sql_OrginalSelect & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            Sql &= Where_ & vbCrLf

            'Sorting
            If SortFileds_.Trim.Length > 0 Then
                Sql &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Sql &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With
            Da.SelectCommand = Cmd

            Da.Fill(ds)

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If ds.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns one more than the highest SortIndex already used for the ticket in the current
    ''' company, so a new link goes to the end. For example, existing 1, 2 and 5 give 6, and a
    ''' ticket with no links gives 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Ticket_ID_ As Long) As Decimal
        ' Starts at 1, which is also what the method returns if the query fails.
        Dim NewSortIndex As Long = 1

        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim Sql As String = ""
            ' This runs on a separate connection under READ UNCOMMITTED, so it counts rows another
            ' open transaction has inserted but not committed, including one on Connection_.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL MAX of a ticket with no rows into 0. Inactive rows are counted
            ' too, because there is no IsActive filter.
            Sql &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            Sql &= "FROM CR_TaskTicketAssociation A" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf
            Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With
            ' The result goes through CLng, which rounds half to even, so a maximum of 2.5 gives
            ' 3.5 and then 4; fractional sort positions are lost here.
            NewSortIndex = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1))

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return NewSortIndex
    End Function

    ''' <summary>
    ''' Looks up the ticket a link row belongs to, returning -1 when the RowID doesn't exist or the
    ''' query fails. Callers can't tell those two cases apart except through the shared error
    ''' object.
    ''' </summary>
    Public Function Get_CR_Ticket_ID(ByVal RowID_ As Long) As Long
        Get_CR_Ticket_ID = -1

        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT A.CR_Ticket_ID " & vbCrLf
            Sql &= "FROM CR_TaskTicketAssociation A" & vbCrLf
            Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            ' The timeout is in seconds and replaces the default of 30 for this single-row lookup.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' A missing row makes ExecuteScalar return Nothing, and -1 is passed as the fallback
            ' for that case; the result is converted implicitly to Long.
            Get_CR_Ticket_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as Get_CR_Ticket_ID but for the task column, with the same -1 result for a
    ''' missing row or a failure.
    ''' </summary>
    Public Function Get_CR_Task_ID(ByVal RowID_ As Long) As Long
        Get_CR_Task_ID = -1

        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT A.CR_Task_ID " & vbCrLf
            Sql &= "FROM CR_TaskTicketAssociation A" & vbCrLf
            Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_CR_Task_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch Sqlex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Sqlex.Message
                .ErrNumber = CStr(Err.Number) & "/" & Sqlex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Task_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Task_ID"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' A link counts as editable only if its row exists and the linked task passes CR_Task.CanEdit.
    ''' Any error message is shown at most once, here, and only when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False

        ' Clearing first keeps an earlier, unrelated error from being shown if this check fails.
        ERP_Common.PublicVariables.Err_.ClearErr()
        Dim dtbl As DataTable = Select_By_RowID(RowID_)
        ' Select_By_RowID also returns zero rows when its query fails; in that case the database
        ' error text it recorded is replaced by this not-found description.
        If dtbl.Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            ' A second query reads the task ID even though dtbl already holds the row. A task
            ' lookup that returns -1 is passed on unchanged to the task's check.
            Dim CR_Task_ID As Long = Get_CR_Task_ID(RowID_)
            Dim RefTable As New CR_Task
            ' False suppresses the task's own message box, so the decision whether to show one is
            ' made only by this method.
            If RefTable.CanEdit(CR_Task_ID, False) Then
                CanEdit = True
            End If
        End If

        If (CanEdit = False) And IsShowErrMsg_ Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

    End Function

    ''' <summary>
    ''' Follows the same steps as CanEdit but asks CR_Task.CanDelete, so a link can be deleted only
    ''' when its task could be deleted.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False

        ERP_Common.PublicVariables.Err_.ClearErr()
        Dim dtbl As DataTable = Select_By_RowID(RowID_)
        If dtbl.Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Dim CR_Task_ID As Long = Get_CR_Task_ID(RowID_)
            Dim RefTable As New CR_Task
            ' The task's check runs silently, and the final IsShowErrMsg_ test decides whether the
            ' shared error is displayed.
            If RefTable.CanDelete(CR_Task_ID, False) Then
                CanDelete = True
            End If
        End If

        If (CanDelete = False) And IsShowErrMsg_ Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

    End Function

End Class
End Namespace
