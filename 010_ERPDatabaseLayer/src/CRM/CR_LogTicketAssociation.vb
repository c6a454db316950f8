Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports System.Data.SqlClient
Namespace CRM

	Public Class CR_LogTicketAssociation
        ''' <summary>
        ''' Prefix joined with the method name into Err_.ErrRutine, so a recorded error names the
        ''' routine it came from.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LogTicketAssociation."

        ''' <summary>
        ''' The column-name constants below are what the write methods pass to the SQL builder as
        ''' field lists, so each must match the real column name in the table exactly.
        ''' </summary>
        Public Const TableName_ As String = "CR_LogTicketAssociation"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
        Public Const CR_Log_ID As String = "CR_Log_ID"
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
        ''' Shared by Insert_, Update_, Update_SortIndex and Delete_, which attach it to every
        ''' command they run. It must belong to Connection_. The class never commits, rolls back or
        ''' disposes it.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property


        ''' <summary>
        ''' Only the write methods use this connection, and they never open or close it, so the
        ''' caller must open it first. The read methods ignore it and open their own connection from
        ''' CnString.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = Value
            End Set
        End Property


        ''' <summary>
        ''' Use this constructor before calling any write method, so that the commands have a
        ''' connection and transaction to run on.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub


        ''' <summary>
        ''' Enough for the read and check methods. A write method called on an instance built this
        ''' way runs with no connection, fails in ExecuteNonQuery, records the error in Err_ and
        ''' returns False.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' فراخوانی اطلاعات یک ردیف توسط کلید اصلی
        ''' </summary>
        Public Function Select_By_RowID(RowID_ As Long) As DataTable
            ' Runs on a fresh connection from CnString, not on Connection_, so this read does not
            ' join Transaction_.
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Cn.Open()

                ' The builder replaces the SqlCommand created above. Its WHERE text names @RowID,
                ' and the matching parameter is added only after the command is built.
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                da.SelectCommand = Cmd
                da.Fill(ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Finally
                ' Disposes whichever command Cmd holds at this point: the built one, or the unused
                ' initial one if the builder threw.
                Cmd.Dispose()
                da.Dispose()

                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' A failed Fill leaves the DataSet with no tables. An empty DataTable is returned in
            ' that case, so a missing row and a database error both reach the caller as zero rows,
            ' and CanEdit and CanDelete treat both the same way.
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)

        End Function


#Region "Main Tables"

        ''' <summary>
        ''' عملیات درج اطلاعات یک ردیف
        ''' </summary>
        Public Function Insert_(CR_Ticket_ID_ As Long, CR_Log_ID_ As Long, SortIndex_ As Decimal, RowDesc_ As String, UniqueIdentifierValue_ As String) As Boolean
            ' Failures never propagate out of the method. Every exception is caught, its details
            ' are stored in Err_, and the method returns False.
            Dim Res_ As Boolean = False
            Dim Cmd As New SqlCommand

            Try

                ' Company and inserting user come from the current session rather than from the
                ' parameters, so a caller cannot insert a row for another company. The insert date
                ' is the FarsiDate.strFarsiDate string, and the time comes from MyFormatTime.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Fields_ and Values_ are parallel arrays: the value at each index belongs to the
                ' column at the same index, so reordering one without the other writes values into
                ' the wrong columns. Columns not listed here, such as IsActive and
                ' RowUpdateVersion, are not set by this insert.
                Dim Fields_() As Object = {
                    GN_Company_ID,
                    CR_Ticket_ID,
                    CR_Log_ID,
                    SortIndex,
                    RowDesc,
                    InsertedBy,
                    FDateInsert,
                    FTimeInsert,
                    UniqueIdentifierValue
                }

                Dim Values_() As Object = {
                    GN_Company_ID_,
                    CR_Ticket_ID_,
                    CR_Log_ID_,
                    SortIndex_,
                    RowDesc_,
                    InsertedBy_,
                    FDateInsert_,
                    FTimeInsert_,
                    UniqueIdentifierValue_
                }

                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' The affected-row count is not checked. Success means only that ExecuteNonQuery
                ' did not throw.
                Cmd.ExecuteNonQuery()

                Res_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"


            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                Cmd.Dispose()

            End Try

            Return Res_

        End Function

        ''' <summary>
        ''' عملیات بروزرسانی اطلاعات یک ردیف
        ''' </summary>
        Public Function Update_(RowID_ As Long, SortIndex_ As Decimal, RowDesc_ As String, IsActive_ As Boolean) As Boolean
            ' Returns True only when the WHERE matched a row, so a RowID that does not exist gives
            ' False without any entry in Err_. Err_ is also not cleared here, so an earlier error
            ' may still be present.
            Dim Res_ As Boolean = False
            Dim Cmd As New SqlCommand

            Try

                ' Only the update audit fields are refreshed. GN_Company_ID, the ticket and log
                ' links, and the insert audit fields keep their stored values.
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are a <<Sql_Keyword>> marker followed by a SQL expression
                ' rather than a literal. GETDATE() stamps the server time, and RowUpdateVersion +
                ' 1 raises the stored version by one, so a row at version 4 ends at 5.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim Fields_() As Object = {
                    IsActive,
                    SortIndex,
                    RowDesc,
                    UpdatedBy,
                    FDateUpdate,
                    FTimeUpdate,
                    UpdateServerDateTime,
                    RowUpdateVersion
                }

                Dim Values_() As Object = {
                    IsActive_,
                    SortIndex_,
                    RowDesc_,
                    UpdatedBy_,
                    FDateUpdate_,
                    FTimeUpdate_,
                    UpdateServerDateTime_,
                    RowUpdateVersion_
                }

                ' The WHERE clause refers to @RowID, which is bound on the next line but one. Only
                ' rows whose RowID matches are changed, and at most one is expected since the
                ' column is used as the key.
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                If Cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If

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

            Return Res_

        End Function


        ''' <summary>
        ''' عملیات بروز رسانی ترتیب قرارگیری در لیست
        ''' </summary>
        Public Function Update_SortIndex(RowID_ As Long, SortIndex_ As Decimal) As Boolean
            Dim Res_ As Boolean = False
            Dim Cmd As New SqlCommand

            Try
                ' Writes SortIndex alone. UpdatedBy, the update date and time,
                ' UpdateServerDateTime and RowUpdateVersion are left as they were, so reordering
                ' leaves no audit trace on the row.
                Dim Fields_() As Object = {
                    SortIndex
                }

                Dim Values_() As Object = {
                    SortIndex_
                }

                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' True only if a row with this RowID existed. A missing row returns False with
                ' nothing recorded in Err_.
                If Cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If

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

            Return Res_

        End Function

        ''' <summary>
        ''' عملیات حذف یک ردیف
        ''' </summary>
        Public Function Delete_(RowID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Cmd As New SqlCommand

            Try
                ' The match is passed to Build_Delete_Command as a column/value pair (RowID,
                ' RowID_). No separate SqlParameter is added here, unlike the update methods.
                Dim Fields_() As Object = {
                    RowID
                }

                Dim Values_() As Object = {
                    RowID_
                }

                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' Returns False when no row had that RowID, for example when it was already
                ' deleted.
                If Cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If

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

            Return Res_

        End Function


        ''' <summary>
        ''' فراخوانی لیست اطلاعات برای فرم مرجع
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal CR_Ticket_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            ' IsActive_ narrows by the IsActive flag, CR_Ticket_ID_ picks the ticket, Where_ is
            ' extra filter text, and SortFileds_ is an ORDER BY list. Where_ and SortFileds_ go
            ' into the SQL text unchanged.
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try

                ' Maps the enum to an extra condition on the association row. Active adds
                ' IsActive=1, NotActive adds IsActive=0, and All, or any value not listed, adds
                ' nothing.
                Dim TempWhere As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        TempWhere = ""

                    Case ERP_Common.Enums.IsActive.Active
                        TempWhere = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.NotActive
                        TempWhere = "and (A.IsActive=0)"
                End Select

                Dim SQL__ = ""
                ' The inner query returns every association column plus details of the linked log.
                ' The LEFT JOINs keep an association row even when its log, log type, outcome type
                ' or user row is missing; the joined columns are then NULL.
                SQL__ += "SELECT A.*" & Chr(13) & Chr(10)
                SQL__ += ",L.LogDescribe" & Chr(13) & Chr(10)
                SQL__ += ",L.CreateFDate" & Chr(13) & Chr(10)
                SQL__ += ",L.CreateMDate" & Chr(13) & Chr(10)
                SQL__ += ",L.CreateFTime" & Chr(13) & Chr(10)
                SQL__ += ",L.DurationHour" & Chr(13) & Chr(10)
                SQL__ += ",L.DurationMinute" & Chr(13) & Chr(10)
                SQL__ += ",FLT.Caption AS CR_Fix_LogType_ID_N" & Chr(13) & Chr(10)
                SQL__ += ",COCT.RowName AS CR_CallOutcomeType_ID_N" & Chr(13) & Chr(10)
                ' Correlated subquery that counts, for each row, the active comment associations
                ' of the same log. For example, three comments on the log with one inactive gives
                ' CountComment = 2.
                SQL__ += ",CountComment = (SELECT COUNT(CLA.RowID) FROM CR_CommentLogAssociation CLA WHERE (CLA.CR_Log_ID = A.CR_Log_ID) AND (CLA.IsActive = 1))" & Chr(13) & Chr(10)
                SQL__ += ",U1.RowName AS InsertedBy_N" & Chr(13) & Chr(10)
                SQL__ += ",U2.RowName AS UpdatedBy_N" & Chr(13) & Chr(10)
                SQL__ += "FROM CR_LogTicketAssociation A " & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN CR_Log L ON A.CR_Log_ID = L.RowID" & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN CR_Fix_LogType FLT ON L.CR_Fix_LogType_ID = FLT.RowID" & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN CR_CallOutcomeType COCT ON L.CR_CallOutcomeType_ID = COCT.RowID" & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)
                ' (1=1) lets every following condition start with AND, so an empty TempWhere still
                ' leaves valid SQL.
                SQL__ += "WHERE (1=1)" & Chr(13) & Chr(10)
                SQL__ += "AND (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                SQL__ += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & Chr(13) & Chr(10)
                SQL__ += TempWhere & Chr(13) & Chr(10)

                Dim SQL As String = ""
                ' Sets READ UNCOMMITTED for this connection, so the query reads without waiting on
                ' locks and can see rows other transactions have not yet committed.
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                SQL += "SELECT * FROM " & Chr(13) & Chr(10)
                ' Wrapping the inner query as derived table Q lets Where_ and SortFileds_ use its
                ' output names, such as CountComment or CR_Fix_LogType_ID_N. Where_ must be empty
                ' or start with AND, for example "AND (CountComment > 0)".
                SQL += "(" & SQL__ & ")Q" & Chr(13) & Chr(10)
                SQL += "WHERE (1=1) " & Chr(13) & Chr(10)
                SQL += Where_ & Chr(13) & Chr(10)
                ' Blank or whitespace SortFileds_ falls back to SortIndex ascending. A Nothing
                ' value throws at Trim, and the method then returns an empty table with the error
                ' in Err_.
                If SortFileds_.Trim.Length > 0 Then
                    SQL += "ORDER BY " & SortFileds_ & Chr(13) & Chr(10)
                Else
                    SQL += "ORDER BY SortIndex ASC" & Chr(13) & Chr(10)
                End If
                SQL += Chr(13) & Chr(10)

                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = SQL
                    With .Parameters
                        ' The company filter always uses the current session's company, so only
                        ' rows of that company are returned whatever Where_ contains.
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                    End With

                End With

                da.SelectCommand = Cmd
                da.Fill(ds)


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
                da.Dispose()

                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)

        End Function


        ''' <summary>
        ''' فراخوانی لیست RowID ها DataTable برای مرتب سازی مجدد رکوردها
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal CR_Ticket_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            ' Same filtering rules as Select_All, but the result has only RowID and SortIndex.
            ' That means Where_ and SortFileds_ can refer only to those two columns of Q.
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try

                Dim TempWhere As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        TempWhere = ""

                    Case ERP_Common.Enums.IsActive.Active
                        TempWhere = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.NotActive
                        TempWhere = "and (A.IsActive=0)"
                End Select

                Dim SQL__ = ""
                ' Only RowID and SortIndex are selected. The outer query exposes just these
                ' columns, so no joined user name can be filtered or sorted on here.
                SQL__ += "SELECT A.RowID, A.SortIndex " & Chr(13) & Chr(10)
                SQL__ += "FROM CR_LogTicketAssociation A " & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                SQL__ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)
                SQL__ += "WHERE (1=1)" & Chr(13) & Chr(10)
                SQL__ += "AND (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                SQL__ += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & Chr(13) & Chr(10)
                SQL__ += TempWhere & Chr(13) & Chr(10)


                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                SQL += "SELECT * FROM " & Chr(13) & Chr(10)
                SQL += "(" & SQL__ & ")Q" & Chr(13) & Chr(10)
                SQL += "WHERE (1=1) " & Chr(13) & Chr(10)
                SQL += Where_ & Chr(13) & Chr(10)
                ' The order chosen here is the order of the returned RowIDs. With blank
                ' SortFileds_, rows come back by their current SortIndex.
                If SortFileds_.Trim.Length > 0 Then
                    SQL += "ORDER BY " & SortFileds_ & Chr(13) & Chr(10)
                Else
                    SQL += "ORDER BY SortIndex ASC" & Chr(13) & Chr(10)
                End If
                SQL += Chr(13) & Chr(10)

                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = SQL
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                    End With

                End With

                da.SelectCommand = Cmd
                da.Fill(ds)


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
                da.Dispose()

                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)

        End Function


        ''' <summary>
        ''' فراخوانی آخرین شماره SortIndex
        ''' </summary>
        ''' <param name="CR_Ticket_ID_"></param>
        Public Function Get_New_SortIndex(ByVal CR_Ticket_ID_ As Long) As Decimal
            ' Starts at 1, so any failure before the scalar is read returns 1 as the next
            ' position.
            Dim ResNumber As Long = 1
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                ' Next position is the highest SortIndex for this company and ticket plus one.
                ' Inactive rows count too, because no IsActive filter is applied. For example,
                ' SortIndex values 1, 2 and 5 give 6; a ticket with no rows gives ISNULL(NULL,0)+1
                ' = 1.
                SQL += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & Chr(13) & Chr(10)
                SQL += "FROM CR_LogTicketAssociation A" & Chr(13) & Chr(10)
                SQL += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                SQL += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & Chr(13) & Chr(10)
                SQL += "" & Chr(13) & Chr(10)

                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = SQL
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                    End With

                    Dim RowsEffected = .ExecuteScalar()
                    ' The scalar goes through GetNumericValue with 1 as the fallback. The result
                    ' is held in a Long, so the Decimal this function returns is always a whole
                    ' number.
                    ResNumber = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(RowsEffected, 1)

                End With

            Catch ex As SqlException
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

            Return ResNumber

        End Function


        Public Function Get_CR_Ticket_ID(ByVal RowID_ As Long) As Long
            ' -1 is returned when the lookup fails, either through an exception or, via the
            ' GetNumericValue fallback, when no row matches. Callers must treat -1 as no ticket.
            Dim ResultFinal As Long = -1
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try

                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                SQL += "SELECT A.CR_Ticket_ID " & Chr(13) & Chr(10)
                SQL += "FROM CR_LogTicketAssociation A" & Chr(13) & Chr(10)
                SQL += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                SQL += "" & Chr(13) & Chr(10)

                Cn.Open()
                With Cmd
                    .Connection = Cn
                    ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds
                    ' before timing out.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SQL

                    .Parameters.AddWithValue("@RowID", RowID_)

                    Dim RowsEffected = .ExecuteScalar()
                    ResultFinal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(RowsEffected, -1)

                End With

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()

            End Try

            Return ResultFinal

        End Function


        Public Function Get_CR_Log_ID(ByVal RowID_ As Long) As Long
            ' -1 is returned for a missing association or a failed query. CanEdit and CanDelete
            ' pass the value on to CR_Log unchanged, so they can pass -1.
            Dim ResultFinal As Long = -1
            Dim Cn As New SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try

                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                SQL += "SELECT A.CR_Log_ID " & Chr(13) & Chr(10)
                SQL += "FROM CR_LogTicketAssociation A" & Chr(13) & Chr(10)
                SQL += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                SQL += "" & Chr(13) & Chr(10)

                Cn.Open()
                With Cmd
                    .Connection = Cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SQL

                    .Parameters.AddWithValue("@RowID", RowID_)

                    Dim RowsEffected = .ExecuteScalar()
                    ResultFinal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(RowsEffected, -1)

                End With

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Log_ID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Log_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()

            End Try

            Return ResultFinal

        End Function

        ''' <summary>
        ''' آیا امکان ویرایش رکورد انتخاب شده وجود دارد؟
        ''' </summary>
        ''' <param name="IsShowErrMsg_">آیا نمایش پیغام خطا انجام شود</param>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Clears Err_ first, so any message shown at the end belongs to this check and not to
            ' an earlier call.
            Dim Res_ As Boolean = False
            Err_.ClearErr()

            ' Existence is tested with Select_By_RowID. A database error also yields zero rows, so
            ' it is reported here as a missing record.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

            Else
                ' Whether the association can be edited depends entirely on its log. The check is
                ' handed to CR_Log.CanEdit with IsShowErrMsg_ False, so that call shows nothing
                ' and at most one message is shown below.
                Dim CR_Log_ID__ As Long = Get_CR_Log_ID(RowID_)
                Dim LogObj As New ERP_DatabaseLayer.CRM.CR_Log
                If LogObj.CanEdit(CR_Log_ID__, False) Then
                    Res_ = True
                End If

            End If

            ' A message is shown only when the check failed and the caller asked for it. The
            ' result is returned in either case.
            If Not (Res_) And IsShowErrMsg_ Then Err_.MsgErr()
            Return Res_

        End Function

        ''' <summary>
        ''' آیا امکان حذف رکورد انتخاب شده وجود دارد؟
        ''' </summary>
        ''' <param name="IsShowErrMsg_">آیا نمایش پیغام خطا انجام شود</param>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Mirrors CanEdit: clear Err_, confirm the row exists, then let CR_Log.CanDelete
            ' decide from the linked log without showing its own message.
            Dim Res_ As Boolean = False
            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            Else
                ' Looks up the log id with a second query on its own connection. If that lookup
                ' fails, -1 is what gets passed to CR_Log.CanDelete.
                Dim CR_Log_ID__ As Long = Get_CR_Log_ID(RowID_)
                Dim LogObj As New ERP_DatabaseLayer.CRM.CR_Log
                If LogObj.CanDelete(CR_Log_ID__, False) Then
                    Res_ = True
                End If

            End If

            ' Err_.MsgErr runs only for a False result when IsShowErrMsg_ is True. When the row is
            ' missing, the description set above is what Err_ holds.
            If Not (Res_) And IsShowErrMsg_ Then Err_.MsgErr()
            Return Res_

        End Function

#End Region



    End Class

End Namespace
