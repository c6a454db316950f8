Option Explicit On
Imports System.Data.SqlClient
Imports ERP_Common

Namespace General
    ''' <summary>
    ''' Data-access class for the GN_Language table. Insert, update and delete go through the
    ''' Connection and Transaction set on the instance. Every read opens its own connection from
    ''' PublicVariables.CnString. Each method records failures in PublicVariables.Err_, tagged with
    ''' the routine name.
    ''' </summary>
    Public Class GN_Language
        ''' <summary>
        ''' Prefix joined with the method name to fill ErrRutine, so a logged error names the exact
        ''' routine, for example "...GN_Language.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Language."
        'Name of the table 
        Public Const TableName_ As String = "GN_Language"
        '---------------------------------------------------------************
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
        Public Const RowNameEn As String = "RowNameEn"
        Public Const SortIndex As String = "SortIndex"
        Public Const RowNameAlias As String = "RowNameAlias"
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
        '---------------------------------------------------------************
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                ' Read back by the write methods and assigned to each command. If this is Nothing,
                ' the command runs outside any transaction on Connection_.
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                ' Set this before calling Insert_, Update_, Update_SortIndex or Delete_. The
                ' Select and check methods ignore it.
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Backing field for Transaction. It is shared by all write methods of this instance, so
        ''' they join the same transaction when one is set.
        ''' </summary>
        Dim Transaction_ As SqlClient.SqlTransaction
        '--------------------------
        Public Property Connection() As SqlClient.SqlConnection
            Get
                ' Used only by the write methods. The caller owns the connection: this class never
                ' opens or closes it, so it must already be open.
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                ' Must be the connection that the Transaction belongs to, if a Transaction is set,
                ' or SqlClient rejects the command.
                Connection_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Backing field for Connection, read by every write method.
        ''' </summary>
        Dim Connection_ As SqlClient.SqlConnection
        '----------------------------------
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            ' Stores both objects for later write calls. The parameterless constructor leaves them
            ' Nothing, to be set through the properties.
            Transaction_ = _Transaction
            ' The connection is kept as given, not opened here.
            Connection_ = _Connection
        End Sub
        '-------------------
        Public Sub New()
        End Sub
        '-------------------
        Public Function Insert_( _
                    ByVal RowName_ As String, _
                    ByVal RowNameEn_ As String, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowNameAlias_ As String, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String _
                    ) As Boolean
            '--------------------------------------------------*********    
            Dim IsSuccess_ As Boolean = False
            ' Created up front so the Finally block always has an object to dispose, even if an
            ' exception occurs before the builder returns a command.
            Dim ExecCmd As New SqlCommand
            Try
                ' The company and the inserting user come from the session-wide PublicVariables,
                ' not from parameters. A row is therefore always stamped with the current company
                ' and user.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                ' InsertedBy holds the user's RowID, which Select_All later joins to SC_UserInfo
                ' to show the user's name.
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' The insert date and time are strings computed on the client. They are not server
                ' timestamps, so they follow the client machine's clock.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                ' FTimeInsert is stored alongside FDateInsert. RowID, IsActive and the server-date
                ' and version columns are not supplied, so whatever the table gives them by
                ' default applies.
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                '-----------------------------
                Dim _FieldsName() As Object = New Object() { _
                    GN_Company_ID, _
                    RowName, _
                    RowNameEn, _
                    SortIndex, _
                    RowNameAlias, _
                    RowDesc, _
                    InsertedBy, _
                    FDateInsert, _
                    FTimeInsert, _
                    UniqueIdentifierValue _
                    }
                '-----------------------------          
                Dim _FieldsValue() As Object = New Object() { _
                    GN_Company_ID_, _
                    RowName_, _
                    RowNameEn_, _
                    SortIndex_, _
                    RowNameAlias_, _
                    RowDesc_, _
                    InsertedBy_, _
                    FDateInsert_, _
                    FTimeInsert_, _
                    UniqueIdentifierValue_ _
                    }
                '-----------------------------
                ExecCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _FieldsName, _FieldsValue)
                ' The builder returns a command without a connection. It is bound here to the
                ' caller's Connection and Transaction before it runs.
                ExecCmd.Connection = Connection_
                ' Binding the transaction lets the caller commit or roll back this insert together
                ' with other writes.
                ExecCmd.Transaction = Transaction_
                ' The row count is not checked: success means only that no exception was thrown.
                ExecCmd.ExecuteNonQuery()
                ' Reached only after ExecuteNonQuery returns. Any exception leaves IsSuccess_
                ' False and the details in PublicVariables.Err_.
                IsSuccess_ = True
            Catch ex As SqlException
                ' The error is recorded but swallowed, so callers must test the False return and
                ' read Err_ to learn what went wrong.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combines the VB Err number with the SqlException error code, for example
                    ' "5/-2146232060", so both appear in one string.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and failure alike, releasing the command. The connection is left
                ' open for the caller.
                ExecCmd.Dispose()
            End Try
            ' True only when the insert ran without an exception.
            Return IsSuccess_
        End Function
        '----------------------------------------
        Public Function Update_( _
                    ByVal RowID_ As Long, _
                    ByVal RowName_ As String, _
                    ByVal RowNameEn_ As String, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowNameAlias_ As String, _
                    ByVal RowDesc_ As String, _
                    ByVal IsActive_ As Boolean _
                    ) As Boolean
            '-----------------------------
            Dim IsSuccess_ As Boolean = False
            ' Same pattern as Insert_: created early so the Finally block can always dispose it.
            Dim ExecCmd As New SqlCommand
            Try
                ' The updater is taken from the session, like InsertedBy in Insert_. GN_Company_ID
                ' is not in the update list, so a row never moves between companies here.
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Both server-side expressions carry the same marker prefix. Whether they are
                ' emitted as SQL rather than stored as literal text is decided by the builder.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> " & "GETDATE() "
                ' Intended to raise the stored version by one per update, for example from 3 to 4,
                ' so readers can tell the row changed.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> " & "(RowUpdateVersion + 1) "
                '----------------------------  
                Dim _FieldsName() As Object = New Object() { _
                    IsActive, _
                    RowName, _
                    RowNameEn, _
                    SortIndex, _
                    RowNameAlias, _
                    RowDesc, _
                    UpdatedBy, _
                    FDateUpdate, _
                    FTimeUpdate, _
                    UpdateServerDateTime, _
                    RowUpdateVersion _
                    }
                ' Parallel to _FieldsName: the value at index i goes to the column at index i.
                ' Both arrays hold 11 entries, and adding a column means adding to both at the
                ' same position.
                Dim _FieldsValue() As Object = New Object() { _
                    IsActive_, _
                    RowName_, _
                    RowNameEn_, _
                    SortIndex_, _
                    RowNameAlias_, _
                    RowDesc_, _
                    UpdatedBy_, _
                    FDateUpdate_, _
                    FTimeUpdate_, _
                    UpdateServerDateTime_, _
                    RowUpdateVersion_ _
                    }
                '-----------------------------
                ExecCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _FieldsName, _FieldsValue, "(" & RowID & " = @" & RowID & ")")
                ' Uses the instance's connection and transaction, like Insert_.
                ExecCmd.Connection = Connection_
                ExecCmd.Transaction = Transaction_
                ' The WHERE text from the builder call refers to @RowID, so the parameter must be
                ' added here. Without it the command fails with an undeclared-variable error.
                ExecCmd.Parameters.AddWithValue("@RowID", RowID_)
                ' Zero affected rows, for example when RowID_ no longer exists, leaves IsSuccess_
                ' False without any entry in Err_.
                If ExecCmd.ExecuteNonQuery() > 0 Then
                    IsSuccess_ = True
                End If
            Catch ex As SqlException
                ' SQL errors are logged and swallowed, and the method returns False.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch
                ' Other exceptions are logged the same way without the SQL error code.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                ' Disposes only the command. The shared connection stays open.
                ExecCmd.Dispose()
            End Try
            ' True only when at least one row matched RowID_.
            Return IsSuccess_
        End Function
        '------------------------------------
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            '-----------------------------
            Dim IsSuccess_ As Boolean = False
            ' Created early so the Finally block can dispose it on any path.
            Dim ExecCmd As New SqlCommand
            Try
                '----------------------------- 
                Dim _FieldsName() As Object = New Object() {SortIndex}
                ' Only SortIndex is written. Unlike Update_, the audit columns and
                ' RowUpdateVersion are left unchanged, so reordering rows leaves their audit
                ' stamps and version as they were.
                Dim _FieldsValue() As Object = New Object() {SortIndex_}
                '-----------------------------
                ExecCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _FieldsName, _FieldsValue, "(" & RowID & " = @" & RowID & ")")
                ' Runs on the caller's connection and transaction, so a batch of reorder calls can
                ' share one transaction.
                ExecCmd.Connection = Connection_
                ExecCmd.Transaction = Transaction_
                ' Supplies the @RowID used in the WHERE text passed to the builder.
                ExecCmd.Parameters.AddWithValue("@RowID", RowID_)
                ' Returns False when no row has this RowID.
                If ExecCmd.ExecuteNonQuery() > 0 Then
                    IsSuccess_ = True
                End If
            Catch ex As SqlException
                ' Errors are recorded for the caller and not rethrown.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Catch
                ' Non-SQL failures are recorded here the same way.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Finally
                ' Releases the command whatever the outcome.
                ExecCmd.Dispose()
            End Try
            ' True only when at least one row was updated.
            Return IsSuccess_
        End Function
        '------------------------------------
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            '-----------------------------
            Dim IsSuccess_ As Boolean = False
            ' Created early so the Finally block can dispose it.
            Dim ExecCmd As New SqlCommand
            Try
                ' Here the field and value arrays describe the match condition, not values to
                ' write. The builder is given RowID and RowID_ to select the row to delete.
                Dim _FieldsName() As Object = New Object() {RowID}
                Dim _FieldsValue() As Object = New Object() {RowID_}
                '-----------------------------
                ExecCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _FieldsName, _FieldsValue)
                ' Delete runs on the caller's connection and transaction like the other writes.
                ExecCmd.Connection = Connection_
                ExecCmd.Transaction = Transaction_
                ' A RowID that matches nothing returns False with no error recorded, so callers
                ' cannot tell "missing" from "failed" by the return value alone.
                If ExecCmd.ExecuteNonQuery() > 0 Then
                    IsSuccess_ = True
                End If
            Catch ex As SqlException
                ' SQL errors are logged and swallowed, with False returned.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch
                ' Other exceptions are logged and swallowed too.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                ' Only the command is released here; the connection belongs to the caller.
                ExecCmd.Dispose()
            End Try
            ' True only when a row was actually removed.
            Return IsSuccess_
        End Function
        '----------------------------------
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            '-----------------------------
            Dim Ds As New DataSet
            ' The adapter, connection and command are all local and are released in Finally.
            Dim Da As New SqlDataAdapter
            ' Opens its own connection instead of using Connection_, so this read does not take
            ' part in the instance's Transaction.
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                ' The connection is opened before building the command so a bad connection string
                ' fails here and is logged.
                Cn.Open()
                '-----------------------------
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                ' The builder's filter text refers to @RowID, which is bound here.
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                '-----------------------------
                Da.SelectCommand = Cmd
                ' Fill creates the table even when no row matches, so the caller gets an empty
                ' table rather than nothing.
                Da.Fill(Ds)
            Catch ex As SqlException
                ' Unlike the write methods, read errors are logged and then rethrown, so callers
                ' such as CanEdit see the exception.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrows the same exception after logging it.
                Throw
            Catch
                ' Non-SQL errors are also logged and rethrown.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrown, so the Return below is skipped on failure.
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                ' Closes only if the open succeeded, so a failed Open does not cause a second
                ' error here.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' The first table from Fill: zero rows when RowID_ does not exist.
            Return Ds.Tables(0)
        End Function
        '----------------------------------
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            '-----------------------------
            Dim Ds As New DataSet
            ' Like Select_By_RowID, this uses local objects and a fresh connection rather than the
            ' instance's Transaction.
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim IsActive_Str As String = ""
                ' Translates the enum into an extra filter. All adds nothing; Active and DeActive
                ' add an IsActive test on alias A.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActive_Str = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.DeActive
                        IsActive_Str = "and (A.IsActive=0)"
                End Select
                '-----------------------------
                Dim SubQuery As String = ""
                SubQuery &= "SELECT A.*" & vbNewLine
                SubQuery &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SubQuery &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SubQuery &= "FROM GN_Language A " & vbNewLine
                SubQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SubQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                ' "(1=1)" lets every following condition start with AND, so the optional filters
                ' can be appended without tracking which comes first.
                SubQuery &= "WHERE (1=1)" & vbNewLine
                ' Limits results to the session's current company, bound below as @GN_Company_ID.
                SubQuery &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SubQuery &= IsActive_Str & vbNewLine
                '-----------------------------
                Dim Sql As String = ""
                ' Reads with READ UNCOMMITTED, so the results may include rows other sessions have
                ' not yet committed.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT * FROM " & vbNewLine
                ' Wrapping in a derived table Q lets Where_ and SortFileds_ use plain column
                ' names, including the computed InsertedBy_N and UpdatedBy_N, without the A.
                ' prefix.
                Sql &= "(" & SubQuery & ")Q" & vbNewLine
                Sql &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended as raw SQL after "WHERE (1=1)". It must be empty or begin
                ' with AND or OR, for example "AND (RowName LIKE N'%en%')".
                Sql &= Where_ & vbNewLine
                ' SortFileds_ must not be Nothing, since .Trim runs on it. Empty or blank text
                ' falls back to ordering by SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    ' Appended as raw text, for example "RowName DESC, RowID".
                    Sql &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    Sql &= "ORDER BY SortIndex ASC" & vbNewLine
                End If
                Sql &= vbNewLine
                '-----------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                ' The only bound parameter. Everything else in the text is concatenated, so the
                ' company value is the only one passed through parameters.
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '-----------------------------
                Da.SelectCommand = Cmd
                ' Fill runs the whole batch; the result set of the SELECT becomes Ds.Tables(0).
                Da.Fill(Ds)
            Catch ex As SqlException
                ' Logged and rethrown so the caller sees read failures.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch
                ' Non-SQL failures, including a Nothing SortFileds_, are logged and rethrown.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                ' The connection is closed only if it reached the Open state.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' Returns the filtered, ordered rows of the current company.
            Return Ds.Tables(0)
        End Function
        '-----------------------------------------------
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            '-----------------------------
            Dim Ds As New DataSet
            ' Same structure as Select_All but returns only the identifiers and sort positions.
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                ' The same IsActive translation as Select_All.
                Dim IsActive_Str As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActive_Str = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.DeActive
                        IsActive_Str = "and (A.IsActive=0)"
                End Select
                '-----------------------------
                Dim SubQuery As String = ""
                ' Only RowID and SortIndex leave the inner query. Where_ and SortFileds_ can
                ' therefore refer to those two columns only, not to RowName or the user-name
                ' columns.
                SubQuery &= "SELECT A.RowID, A.SortIndex " & vbNewLine
                SubQuery &= "FROM GN_Language A " & vbNewLine
                ' The two user joins add no columns to this result and do not filter it.
                SubQuery &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SubQuery &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                SubQuery &= "WHERE (1=1)" & vbNewLine
                SubQuery &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SubQuery &= IsActive_Str & vbNewLine
                '-----------------------------
                Dim Sql As String = ""
                ' The same uncommitted-read setting as Select_All.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT * FROM " & vbNewLine
                Sql &= "(" & SubQuery & ")Q" & vbNewLine
                Sql &= "WHERE (1=1) " & vbNewLine
                ' Raw filter text with the same rules as in Select_All: empty, or starting with
                ' AND or OR.
                Sql &= Where_ & vbNewLine
                ' A blank sort falls back to SortIndex ascending, which gives the current order a
                ' renumbering pass would follow.
                If SortFileds_.Trim.Length > 0 Then
                    Sql &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    Sql &= "ORDER BY SortIndex ASC" & vbNewLine
                End If
                Sql &= vbNewLine
                '-----------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                ' Restricts the list to the current company.
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '-----------------------------
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch ex As SqlException
                ' The routine name logged here is "Select_RowIDs", not the full method name, which
                ' matters when searching error logs.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                ' Rethrown after logging.
                Throw
            Catch
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' The RowID/SortIndex pairs in the requested order.
            Return Ds.Tables(0)
        End Function
        '-----------------------------------------------
        Public Function Get_New_SortIndex() As Decimal
            '-----------------------------
            Dim New_SortIndex As Long = 1
            ' Opens its own connection, so the maximum is read outside any transaction held by
            ' this instance.
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' Returns one more than the company's largest SortIndex. For example, a maximum of
                ' 7 gives 8, and a company with no rows gets ISNULL(NULL,0)+1 = 1.
                Sql &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
                Sql &= "FROM GN_Language A" & vbNewLine
                ' Counts rows of the current company only, active or not.
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= vbNewLine
                '-----------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '-----------------------------             
                New_SortIndex = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 1D)
            Catch ex As SqlException
                ' Errors are swallowed here. On failure the method returns its starting value of
                ' 1, with details in Err_.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Catch
                ' Non-SQL failures also leave the result at 1.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Finally
                Cmd = Nothing
                ' Closes the connection opened above, if it is open.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' The next free sort position, or 1 on failure.
            Return New_SortIndex
        End Function
        '---------------------------------
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            '-----------------------------
            Dim IsUnique_ As Boolean = False
            ' Uses a separate connection, so a row inserted in an uncommitted transaction is seen
            ' only through the uncommitted-read setting.
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' Counts clashing rows rather than fetching them. Zero means the name is free.
                Sql &= "SELECT COUNT(*) " & vbNewLine
                Sql &= "FROM GN_Language A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' A name clashes if it equals RowName_ as typed or either of the two converted
                ' forms from the validation helpers, so a name written with different character
                ' forms still counts as a duplicate.
                Sql &= "AND ((A.RowName = @RowName)" & vbNewLine
                Sql &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
                Sql &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
                ' Excludes the record being edited, so saving a row under its own unchanged name
                ' does not count as a clash.
                Sql &= "AND (A.RowID <> @RowID)" & vbNewLine
                Sql &= vbNewLine
                '-----------------------------
                Cn.Open()
                Cmd.Connection = Cn
                ' Allows this count to run much longer than the default command timeout before
                ' failing.
                Cmd.CommandTimeout = 2000 '-------- 2000 seconds
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    ' The converted forms are computed on the client and compared for exact
                    ' equality, together with the original text.
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    ' Pass the edited row's RowID to exclude it. Any value that matches no row
                    ' checks the name against all rows of the company.
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                '-----------------------------          
                Dim RecCount_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0D)
                ' For example, a count of 2 means two other rows already use the name, so the name
                ' is not unique.
                If RecCount_ = 0 Then
                    IsUnique_ = True
                Else
                    IsUnique_ = False
                End If
            Catch ex As SqlException
                ' On error the method logs and returns False, so a failed check is treated as "not
                ' unique" and blocks the save.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch
                ' Non-SQL errors also leave IsUnique_ False.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                Cmd = Nothing
                ' Closes the connection if it was opened.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' True only when the count was zero.
            Return IsUnique_
        End Function
        '=============================================================================================
        ' public function: CanEdit
        ' Desc: بررسی اینکه آیا امکان ویرایش رکورد انتخاب شده وجود دارد یا خیر
        '       برای اطمینان رکورد مورد نظر را مجددا در پایگاه داده خواند چک می شود
        '       امکان ویرایش باید بر اساس فاکتور های دیگر نیز بررسی شود 
        ' date: 970817
        '=============================================================================================
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Starts as not editable; only finding the row changes it.
            Dim CanEdit_ As Boolean = False
            ' Clears earlier errors so the message shown below can only come from this check.
            PublicVariables.Err_.ClearErr()
            '-----------------------------
            Dim Data_ As DataTable = Select_By_RowID(RowID_)
            ' The only condition checked is that the row still exists.
            If Data_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit_ = True
            End If
            '-----------------------------
            If (CanEdit_ = False) And (IsShowErrMsg_ = True) Then
                PublicVariables.Err_.MsgErr()
            End If
            ' True when the row was found.
            Return CanEdit_
        End Function
        '=============================================================================================
        ' public function: CanDelete
        ' Desc: بررسی اینکه آیا امکان حذف رکورد انتخاب شده وجود دارد یا خیر
        '       برای اطمینان رکورد مورد نظر را مجددا در پایگاه داده خواند چک می شود
        '       امکان حذف باید بر اساس فاکتور های دیگر نیز بررسی شود 
        ' date: 97/05/23
        ' update: 1402/10/20
        '=============================================================================================
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Starts as not deletable until the row is found.
            Dim CanDelete_ As Boolean = False
            ' Resets the shared error state before the check.
            PublicVariables.Err_.ClearErr()
            '-----------------------------
            Dim Data_ As DataTable = Select_By_RowID(RowID_)
            ' A missing row is the only reason this method refuses.
            If Data_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete_ = True
            End If
            '-----------------------------
            If (CanDelete_ = False) And (IsShowErrMsg_ = True) Then
                PublicVariables.Err_.MsgErr()
            End If
            ' True when the row exists.
            Return CanDelete_
        End Function
    End Class
End Namespace
