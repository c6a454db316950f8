Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CRM


    Public Class CR_LogContactsAssociation
        ''' <summary>
        ''' Prefix for the ErrRutine value recorded on failure; each method appends its own name, so
        ''' a logged routine reads like "ERP_DatabaseLayer.CRM.CR_LogContactsAssociation.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LogContactsAssociation."
        '-------------------------------------------------------------
        Public Const TableName_ As String = "CR_LogContactsAssociation"
        '-------------------------------------------------------------
        Public Const RowID As String = "RowID"
        ''' <summary>
        ''' Column-name constants matching the table's columns; the write methods build their
        ''' Columns_ arrays from these, so renaming a table column means changing the matching
        ''' constant.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Contact_ID As String = "CR_Contact_ID"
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
        '-------------------------------------------------------------
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Transaction used by Insert_, Update_, Update_SortIndex and Delete_. It must belong to
        ''' Connection, because ADO.NET rejects a command whose transaction is not the pending one
        ''' on its connection. The Select and Get methods never read it.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Private Connection_ As SqlConnection
        ''' <summary>
        ''' Connection used only by the four write methods. The Select and Get methods open their
        ''' own connection from PublicVariables.CnString and close it themselves.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor when the write methods must take part in a caller's open
        ''' transaction. The caller keeps ownership of both objects; nothing here commits, rolls
        ''' back or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. This is enough for the Select, Get and Can
        ''' methods, but both properties must be set before any write method is called.
        ''' </summary>
        Public Sub New()
        End Sub
        '-------------------------------------------------------------
        Public Function Insert_(ByVal CR_Contact_ID_ As Long, ByVal CR_Log_ID_ As Long, _
                              ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            ' The function starts as False and becomes True only after ExecuteNonQuery returns.
            ' Any exception leaves it False, with details written to Err_ instead of being thrown.
            Insert_ = False
            Dim Comm_ As New SqlCommand

            Try
                ' Company and inserting user come from the current session, not from parameters. A
                ' caller cannot attach the row to another company.
                Dim CompanyID_ As Integer = CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' Columns_ and Values_ are matched by position, so both arrays must have the same
                ' length and order. IsActive is not among the columns, so its value on a new row
                ' is left to the database.
                Dim Columns_() As Object = {GN_Company_ID, CR_Contact_ID, CR_Log_ID, SortIndex, RowDesc, _
                                            InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim Values_() As Object = {CompanyID_, CR_Contact_ID_, CR_Log_ID_, SortIndex_, RowDesc_, _
                                           UserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' SQL_Builder returns a new command, and this replaces the SqlCommand created
                ' above. The Finally block disposes the one held at that point.
                Comm_ = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                ' ExecuteNonQuery's affected-row count is not checked here, unlike in Update_ and
                ' Delete_. A successful insert is assumed once no exception occurs.
                Comm_.ExecuteNonQuery()
                Insert_ = True
            Catch ex As SqlClient.SqlException
                ' A SqlException records its own message plus "Err.Number/ErrorCode" as a string.
                ' The general Catch below records the VB Err description and number instead.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and on failure. Only the command is disposed; the shared
                ' Connection stays open for the caller's transaction.
                Comm_.Dispose()
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function Update_(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            ' Returns True only if at least one row matched RowID_. For example, a RowID that does
            ' not exist affects 0 rows and returns False without writing anything to Err_.
            Update_ = False
            Dim Comm_ As New SqlCommand

            Try
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' Both values are SQL expressions marked with the <<Sql_Keyword>> prefix rather
                ' than plain data. Paired with UpdateServerDateTime and RowUpdateVersion in
                ' Columns_, they set the server time to GETDATE() and raise the stored version by
                ' one, so a version of 4 becomes 5.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' CR_Contact_ID and CR_Log_ID are not updatable here. Once inserted, a row's
                ' contact/log pair changes only by deleting it and inserting a new one.
                Dim Columns_() As Object = {IsActive, SortIndex, RowDesc, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, _
                                            UpdateServerDateTime, RowUpdateVersion}

                Dim Values_() As Object = {IsActive_, SortIndex_, RowDesc_, _
                                           UserID_, FDateUpdate_, FTimeUpdate_, _
                                           UpdateServerDateTime_, RowUpdateVersion_}

                ' The filter text names @RowID, but the builder does not supply it. The parameter
                ' is added two lines below and must keep exactly that name.
                Comm_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)

                If Comm_.ExecuteNonQuery > 0 Then
                    Update_ = True
                End If
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Comm_.Dispose()
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            ' Changes only SortIndex. UpdatedBy, the update date and time, UpdateServerDateTime
            ' and RowUpdateVersion stay as they were, so reordering leaves the audit and version
            ' columns untouched.
            Update_SortIndex = False
            Dim Comm_ As New SqlCommand
            Try

                Dim Columns_() As Object = {SortIndex}
                Dim Values_() As Object = {SortIndex_}

                ' Same @RowID contract as in Update_: the filter names the parameter and the next
                ' lines add it.
                Comm_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)

                ' Returns False when no row has that RowID, for example after another user deleted
                ' it. Err_ is not set in that case.
                If Comm_.ExecuteNonQuery > 0 Then
                    Update_SortIndex = True
                End If
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Finally
                Comm_.Dispose()
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            ' True only when the delete affected a row. A missing RowID gives False with no error
            ' recorded.
            Delete_ = False
            Dim Comm_ As New SqlCommand

            Try
                ' The row is identified by passing the RowID column and value to SQL_Builder,
                ' unlike the updates, which add an @RowID parameter themselves.
                Dim Columns_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Comm_ = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_

                If Comm_.ExecuteNonQuery > 0 Then
                    Delete_ = True
                End If
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Comm_.Dispose()
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            ' Opens its own connection, so it does not see uncommitted changes made through this
            ' object's Transaction on another connection.
            Dim DS As New DataSet
            Dim DataAdapter_ As New SqlDataAdapter
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand

            Try
                Connection_.Open()
                Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
                Comm_.Connection = Connection_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)
                DataAdapter_.SelectCommand = Comm_
                ' Fill puts the result in the DataSet's first table. If Open or Fill fails, DS
                ' stays without tables and the error goes to Err_.
                DataAdapter_.Fill(DS)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                Comm_.Dispose()
                DataAdapter_.Dispose()
                ' Closes the connection on every path that opened it. If Open itself failed, the
                ' state is already Closed and nothing is done.
                If Not Connection_.State = ConnectionState.Closed Then
                    Connection_.Close()
                End If
            End Try

            ' Always returns a DataTable. After an error an empty one is added, so callers such as
            ' CanEdit see zero rows instead of an index exception.
            If DS.Tables.Count = 0 Then DS.Tables.Add(New DataTable)
            Select_By_RowID = DS.Tables(0)
        End Function
        '-------------------------------------------------------------
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            ' Lists one contact's associations in the current company, each joined with its log
            ' details, log type caption, call outcome name, active-comment count and the inserting
            ' and updating users' names.
            Dim DS As New DataSet
            Dim DataAdapter_ As New SqlDataAdapter
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand

            Try
                Dim IsActive_Cond As String = ""
                ' _NA adds no IsActive filter, while _True and _False limit the result to active
                ' or inactive rows. Any other value also leaves IsActive_Cond empty, so no filter
                ' is applied.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._NA
                        IsActive_Cond = ""

                    Case ERP_Common.Enums.IsActive._True
                        IsActive_Cond = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive._False
                        IsActive_Cond = "and (A.IsActive=0)"
                End Select

                Dim SQL_ As String = ""
                ' The inner query is built line by line with A as the association table and L as
                ' the log. Every join is LEFT, so an association whose log or lookup rows are
                ' missing still appears, with Nothing in the joined columns.
                SQL_ &= "SELECT A.*" & ControlChars.NewLine
                '------
                SQL_ &= ",L.LogDescribe" & ControlChars.NewLine
                SQL_ &= ",L.CreateFDate" & ControlChars.NewLine
                SQL_ &= ",L.CreateMDate" & ControlChars.NewLine
                SQL_ &= ",L.CreateFTime" & ControlChars.NewLine
                SQL_ &= ",L.DurationHour" & ControlChars.NewLine
                SQL_ &= ",L.DurationMinute" & ControlChars.NewLine
                '------
                SQL_ &= ",FLT.Caption AS CR_Fix_LogType_ID_N" & ControlChars.NewLine
                SQL_ &= ",COCT.RowName AS CR_CallOutcomeType_ID_N" & ControlChars.NewLine
                ' Correlated subquery counting only active comment associations for the row's log.
                ' A log with no comments gives 0, not Nothing.
                SQL_ &= ",CountComment = (SELECT COUNT(CLA.RowID) FROM CR_CommentLogAssociation CLA WHERE (CLA.CR_Log_ID = A.CR_Log_ID) AND (CLA.IsActive = 1))" & ControlChars.NewLine
                '------
                SQL_ &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                '------
                SQL_ &= "FROM CR_LogContactsAssociation A " & ControlChars.NewLine
                SQL_ &= "LEFT JOIN CR_Log L ON A.CR_Log_ID = L.RowID" & ControlChars.NewLine
                '------
                SQL_ &= "LEFT JOIN CR_Fix_LogType FLT ON L.CR_Fix_LogType_ID = FLT.RowID" & ControlChars.NewLine
                SQL_ &= "LEFT JOIN CR_CallOutcomeType COCT ON L.CR_CallOutcomeType_ID = COCT.RowID" & ControlChars.NewLine
                '------
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                '------
                SQL_ &= "WHERE (1=1)" & ControlChars.NewLine
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                SQL_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.NewLine
                SQL_ &= IsActive_Cond & ControlChars.NewLine
                '------
                Dim BigSql_ As String = ""
                ' READ UNCOMMITTED lets this read proceed without waiting on other transactions'
                ' locks. It can also return rows those transactions have not yet committed.
                BigSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                BigSql_ &= "SELECT * FROM " & ControlChars.NewLine
                ' The inner query is wrapped as derived table Q. This lets Where_ and SortFileds_
                ' refer to computed aliases such as CountComment or CR_Fix_LogType_ID_N, which the
                ' inner WHERE could not use.
                BigSql_ &= "(" & SQL_ & ")Q" & ControlChars.NewLine
                BigSql_ &= "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or begin
                ' with AND, for example "AND (CountComment > 0)". It cannot use @ parameters,
                ' because only two are added below.
                BigSql_ &= Where_ & ControlChars.NewLine
                ' SortFileds_ must not be Nothing, since .Trim is called on it. An empty or blank
                ' string falls back to ordering by SortIndex ascending; otherwise it is used
                ' verbatim, for example "CreateFDate DESC".
                If SortFileds_.Trim.Length > 0 Then
                    BigSql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    BigSql_ &= "ORDER BY SortIndex ASC" & ControlChars.NewLine
                End If
                BigSql_ &= ControlChars.NewLine
                '------
                Connection_.Open()
                Comm_.Connection = Connection_
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = BigSql_
                With Comm_
                    ' The company parameter comes from the session, so one company's rows never
                    ' reach another company, whatever the caller passes.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                '-----
                DataAdapter_.SelectCommand = Comm_
                ' On failure the error is recorded and, as in Select_By_RowID, an empty DataTable
                ' is returned.
                DataAdapter_.Fill(DS)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                Comm_.Dispose()
                DataAdapter_.Dispose()
                If Not Connection_.State = ConnectionState.Closed Then
                    Connection_.Close()
                End If
            End Try

            ' Guarantees a DataTable return even when the query failed.
            If DS.Tables.Count = 0 Then DS.Tables.Add(New DataTable)
            Select_All = DS.Tables(0)
        End Function
        '-------------------------------------------------------------
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                              ByVal CR_Contact_ID_ As Long, _
                                                              ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            ' Returns only RowID and SortIndex for one contact's associations, ordered by
            ' SortIndex by default. That matches what Update_SortIndex takes: one call per row
            ' with the new index.
            Dim DS As New DataSet
            Dim DataAdapter_ As New SqlDataAdapter
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand

            Try
                Dim IsActive_Cond As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._NA
                        IsActive_Cond = ""

                    Case ERP_Common.Enums.IsActive._True
                        IsActive_Cond = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive._False
                        IsActive_Cond = "and (A.IsActive=0)"
                End Select

                Dim SQL_ As String = ""
                ' Q exposes only RowID and SortIndex here. A Where_ or SortFileds_ that works for
                ' Select_All can fail in this method if it names other columns.
                SQL_ &= "SELECT A.RowID, A.SortIndex " & ControlChars.NewLine
                SQL_ &= "FROM CR_LogContactsAssociation A " & ControlChars.NewLine
                '------
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                '------
                SQL_ &= "WHERE (1=1)" & ControlChars.NewLine
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                SQL_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.NewLine
                SQL_ &= IsActive_Cond & ControlChars.NewLine
                '------
                Dim BigSql_ As String = ""
                ' Isolation and the Where_/SortFileds_ rules are the same as in Select_All.
                BigSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                BigSql_ &= "SELECT * FROM " & ControlChars.NewLine
                BigSql_ &= "(" & SQL_ & ")Q" & ControlChars.NewLine
                BigSql_ &= "WHERE (1=1) " & ControlChars.NewLine
                BigSql_ &= Where_ & ControlChars.NewLine
                ' Same ordering rule as Select_All: an empty or blank SortFileds_ falls back to
                ' SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    BigSql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    BigSql_ &= "ORDER BY SortIndex ASC" & ControlChars.NewLine
                End If
                BigSql_ &= ControlChars.NewLine
                '------
                Connection_.Open()
                Comm_.Connection = Connection_
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = BigSql_
                With Comm_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                '-----
                DataAdapter_.SelectCommand = Comm_
                DataAdapter_.Fill(DS)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' The recorded routine name is "Select_RowIDs", not the method's full name, so
                    ' searches in error logs must use this shorter name.
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                ' Unlike the other readers, this method rethrows after recording the error. The
                ' caller never receives a partial or empty table to renumber from.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Finally
                Comm_.Dispose()
                DataAdapter_.Dispose()
                If Not Connection_.State = ConnectionState.Closed Then
                    Connection_.Close()
                End If
            End Try

            ' No empty-table guard is needed, because any failure has already thrown before this
            ' point.
            Select_RowIDsFor_RenumberSortIndex = DS.Tables(0)
        End Function
        '-------------------------------------------------------------
        Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal
            ' Starts at 1, which is also the result when the query fails.
            Dim NewSortIndex_ As Long = 1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                ' Counts rows of every IsActive state for the contact. If the contact has no rows,
                ' ISNULL turns MAX into 0 and the result is 1; existing indexes 1, 2 and 5 give 6.
                SQL_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & ControlChars.NewLine
                SQL_ &= "FROM CR_LogContactsAssociation A" & ControlChars.NewLine
                ' The reading is uncommitted and runs on its own connection, so rows inserted in a
                ' caller's still-open transaction are included. The result is not reserved, so two
                ' callers reading at the same moment can get the same number.
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                SQL_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.NewLine
                SQL_ &= ControlChars.NewLine

                Connection_.Open()
                Comm_.Connection = Connection_
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = SQL_
                With Comm_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                ' Held in a Long, so the Decimal returned carries no fractional part.
                NewSortIndex_ = GetNumericValue(Comm_.ExecuteScalar, 1)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Finally
                ' The command is released by dropping the reference, not by Dispose. The
                ' connection is closed only if it reached the Open state.
                Comm_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            ' Returns 1 after an error, the same value as for a contact with no rows.
            Return NewSortIndex_
        End Function
        '-------------------------------------------------------------
        Public Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long
            ' -1 means either no row with that RowID or a failure. Err_ tells the two apart only
            ' in the failure case.
            Get_CR_Contact_ID = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL_ &= "SELECT A.CR_Contact_ID " & ControlChars.NewLine
                SQL_ &= "FROM CR_LogContactsAssociation A" & ControlChars.NewLine
                SQL_ &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                SQL_ &= ControlChars.NewLine

                Connection_.Open()
                Comm_.Connection = Connection_
                ' CommandTimeout is in seconds, so this single-row lookup may wait up to 2000
                ' seconds before timing out.
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = SQL_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)

                ' A missing row makes ExecuteScalar return Nothing. The -1 default then passes
                ' through as the result.
                Get_CR_Contact_ID = GetNumericValue(Comm_.ExecuteScalar, -1)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Finally
                ' Cleanup works the same way as in Get_New_SortIndex.
                Comm_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function Get_CR_Log_ID(ByVal RowID_ As Long) As Long
            ' Mirrors Get_CR_Contact_ID but reads the log id. CanEdit and CanDelete depend on it,
            ' and it also uses -1 for not found or error.
            Get_CR_Log_ID = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL_ &= "SELECT A.CR_Log_ID " & ControlChars.NewLine
                SQL_ &= "FROM CR_LogContactsAssociation A" & ControlChars.NewLine
                SQL_ &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                SQL_ &= ControlChars.NewLine

                Connection_.Open()
                Comm_.Connection = Connection_
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = SQL_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)

                ' The same 2000-second timeout and -1 default apply to this lookup.
                Get_CR_Log_ID = GetNumericValue(Comm_.ExecuteScalar, -1)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Log_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Log_ID"
                End With
            Finally
                Comm_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
        End Function
        '-------------------------------------------------------------
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Editing an association is allowed only if the row exists and its log passes CR_Log's
            ' own CanEdit check.
            CanEdit = False
            ' Clears the shared error first, so any message shown at the end comes from this check
            ' and not from an earlier call.
            PublicVariables.Err_.ClearErr()

            ' Select_By_RowID returns an empty table both when the row is missing and when the
            ' query fails. Both cases take the not-found branch and set a Persian message saying
            ' the record was not found and cannot be edited.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                ' If the row disappears between the two reads, this returns -1, and that value is
                ' passed on to CR_Log.
                Dim CR_Log_ID_ As Long = Get_CR_Log_ID(RowID_)
                Dim obj_ As New CR_Log()
                ' The log check runs with its own message display off, so at most one message is
                ' shown, from the block below.
                If obj_.CanEdit(CR_Log_ID_, False) Then
                    CanEdit = True
                End If
            End If

            ' Shows whatever PublicVariables.Err_ holds only when the caller asked for messages
            ' and permission was refused.
            If CanEdit = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
        End Function
        '-------------------------------------------------------------
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Same structure as CanEdit, but it consults CR_Log's CanDelete for the associated
            ' log.
            CanDelete = False
            PublicVariables.Err_.ClearErr()

            ' As in CanEdit, a missing row or a failed read lands here, with a Persian message
            ' saying the record was not found and cannot be deleted.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Dim CR_Log_ID_ As Long = Get_CR_Log_ID(RowID_)
                Dim obj_ As New CR_Log()
                ' Message display is off for the log check here too, so the caller's flag decides
                ' whether a single message appears.
                If obj_.CanDelete(CR_Log_ID_, False) Then
                    CanDelete = True
                End If
            End If

            ' Shows the recorded error only on refusal and only when IsShowErrMsg_ is True;
            ' otherwise the caller reads the Boolean result alone.
            If CanDelete = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
        End Function
        '-------------------------------------------------------------
    End Class


End Namespace
