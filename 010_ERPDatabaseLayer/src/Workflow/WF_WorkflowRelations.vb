Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation


Namespace Workflow
''' <summary>
''' Data access for WF_WorkflowRelations rows, each of which links a left workflow node (a
''' WF_WorkflowFix_Function row) to a right one inside a workflow, optionally gated by an acceptance
''' condition. Insert_, Update_ and Delete_ run on the Connection and Transaction held by the
''' instance and report failure by returning False. The select methods and the two checks open their
''' own connection from PublicVariables.CnString. Insert_ and the hand-written queries are scoped to
''' the company in PublicVariables.CurrentCompanyInfo_.
''' </summary>
Public Class WF_WorkflowRelations

#Region "class info"

    ''' <summary>
    ''' Prefix written into PublicVariables.Err_.ErrRutine. Insert_, Update_, Delete_, Select_All
    ''' and IsUnique_Relation append their own name to it, while the other methods store the bare
    ''' prefix.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_WorkflowRelations."

    ''' <summary>
    ''' The table and column names below are passed to the SQL_Builder helpers as field names. The
    ''' hand-written queries in this class spell the same names out literally, so renaming a column
    ''' means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "WF_WorkflowRelations"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WF_Workflow_ID As String = "WF_Workflow_ID"
    ''' <summary>
    ''' Left is the node a relation leaves from and Right the node it leads to.
    ''' Select_NextCandidate, Select_NextNodes and Select_NextFunctions search by Left and describe
    ''' the Right side.
    ''' </summary>
    Public Const WF_WorkflowFix_Function_ID_Left As String = "WF_WorkflowFix_Function_ID_Left"
    Public Const WF_WorkflowFix_Function_ID_Right As String = "WF_WorkflowFix_Function_ID_Right"
    ''' <summary>
    ''' Nullable column: Insert_ and Update_ store NULL here when they are given -1.
    ''' </summary>
    Public Const WF_Fix_AcceptCondition_ID As String = "WF_Fix_AcceptCondition_ID"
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
    ''' Update_ increments this column through an SQL expression; it is never set from a .NET value.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "class var"

    ''' <summary>
    ''' Transaction attached to the commands of Insert_, Update_ and Delete_; the select and check
    ''' methods never use it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property [Transaction]() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by the write methods and owned by the caller. It must already be open
    ''' before a write, and this class never opens or closes it.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "class events"

    ''' <summary>
    ''' Constructor for writes. Pass the open connection and, when the write must join the caller's
    ''' transaction, that transaction, which has to belong to the same connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction empty. That is enough for the select and check methods,
    ''' which build their own connections, but a write needs the properties set first.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "class method"

    ''' <summary>
    ''' Adds one relation for the current company and user, stamping the insert date and time, and
    ''' returns True when the INSERT affects a row. Failures are not thrown: the message goes into
    ''' PublicVariables.Err_ and False is returned. Callers must therefore check the result and,
    ''' inside a transaction, decide on rollback themselves.
    ''' </summary>
    Public Function Insert_(ByVal WF_Workflow_ID_ As Long _
                             , ByVal WF_WorkflowFix_Function_ID_Left_ As Long _
                             , ByVal WF_WorkflowFix_Function_ID_Right_ As Long _
                             , ByVal WF_Fix_AcceptCondition_ID_ As Object _
                             , ByVal RowDesc_ As String _
                             , ByVal UniqueIdentifierValue_ As String _
                             ) As Boolean
        Dim Result As Boolean = False
        Dim _Command As New SqlCommand

        Try
            ' -1 is the sentinel for "no acceptance condition" and is stored as DB NULL; any other
            ' value is written as given. For example, passing 2 stores 2, and passing -1 stores
            ' NULL.
            If WF_Fix_AcceptCondition_ID_ = -1 Then WF_Fix_AcceptCondition_ID_ = DBNull.Value

            ' Company and inserting user come from the session-wide PublicVariables rather than
            ' from parameters, so the row is stamped with whoever is currently logged in.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are stored as strings produced on the client by
            ' FarsiDate.strFarsiDate and Common.MyFormatTime, not by the database server.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' FieldName_ and FieldValue_ are paired by position, ten entries each. Adding a column
            ' means inserting its name and value at the same index in both arrays; otherwise
            ' values land in the wrong columns. IsActive, the server timestamps and
            ' RowUpdateVersion are not part of the list.
            Dim FieldName_() As Object = {GN_Company_ID, WF_Workflow_ID, WF_WorkflowFix_Function_ID_Left, WF_WorkflowFix_Function_ID_Right, WF_Fix_AcceptCondition_ID, UniqueIdentifierValue, RowDesc, _
                                          InsertedBy, FDateInsert, FTimeInsert}
            Dim FieldValue_() As Object = {GN_Company_ID_, WF_Workflow_ID_, WF_WorkflowFix_Function_ID_Left_, WF_WorkflowFix_Function_ID_Right_, WF_Fix_AcceptCondition_ID_, UniqueIdentifierValue_, RowDesc_, _
                                           InsertedBy_, FDateInsert_, FTimeInsert_}

            ' The builder returns the command, and the connection and transaction are attached
            ' afterwards, so the INSERT runs inside the caller's transaction when one was given.
            _Command = Build_Insert_Command(TableName_, FieldName_, FieldValue_)
            _Command.Connection = Connection_
            _Command.Transaction = Transaction_

            '------------------------------------------ 
            If _Command.ExecuteNonQuery > 0 Then Result = True
            '------------------------------------------ 
        Catch ex As SqlException
            ' For SqlException the recorded number combines Err.Number and the provider ErrorCode
            ' as "number/code"; other exceptions record Err.Description and Err.Number. In both
            ' cases execution falls through and False is returned.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and on failure, so the command is released even when ExecuteNonQuery
            ' throws.
            _Command.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Changes only the acceptance condition, description and active flag of one relation, found by
    ''' RowID; the workflow and its left and right nodes cannot be changed here. Audit fields are
    ''' refreshed in the same statement. Returns False both when no row matched and when an error
    ''' was recorded in PublicVariables.Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                             , ByVal WF_Fix_AcceptCondition_ID_ As Object _
                             , ByVal RowDesc_ As String _
                             , ByVal IsActive_ As Boolean _
                             ) As Boolean
        Dim Result As Boolean = False
        Dim _Command As New SqlCommand

        Try
            ' Same rule as Insert_: -1 becomes NULL, any other value is stored as given.
            If WF_Fix_AcceptCondition_ID_ = -1 Then WF_Fix_AcceptCondition_ID_ = DBNull.Value
            '---------------------------------------
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are the <<Sql_Keyword>> marker followed by SQL text instead of
            ' data, handed to Build_Update_Command next to the plain values. The text asks for
            ' GETDATE() and for RowUpdateVersion + 1, so a row at version 4 becomes 5 and the time
            ' comes from the server clock rather than the client.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
            '----------------------------------------
            Dim _FieldName() As Object = {WF_Fix_AcceptCondition_ID, RowDesc, IsActive _
                                          , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            ' Names and values are paired by position, eight entries each, matching the _FieldName
            ' list above.
            Dim _FieldValue() As Object = {WF_Fix_AcceptCondition_ID_, RowDesc_, IsActive_ _
                                           , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The WHERE text references @RowID by name, and its value is added to the returned
            ' command two lines later. The parameter name here and in AddWithValue must match.
            _Command = Build_Update_Command(TableName_, _FieldName, _FieldValue, "(" & RowID & " = @" & RowID & ")")
            _Command.Connection = Connection_
            _Command.Transaction = Transaction_
            _Command.Parameters.AddWithValue("@RowID", RowID_)
            '----------------------------------------
            If _Command.ExecuteNonQuery > 0 Then Result = True
            '----------------------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            _Command.Dispose()
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Deletes the relation with the given RowID on the caller's connection and transaction.
    ''' Returns True only when a row was removed, so an unknown RowID yields False without any error
    ''' being recorded.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long _
                             ) As Boolean
        Dim Result As Boolean = False
        Dim _Command As New SqlCommand

        Try

            ' Where names and values are paired by position, like the insert arrays; here only
            ' RowID is matched.
            Dim _WhereFieldsName() As Object = {RowID}
            Dim _WhereFieldsValue() As Object = {RowID_}
            _Command = Build_Delete_Command(TableName_, _WhereFieldsName, _WhereFieldsValue)
            _Command.Connection = Connection_
            _Command.Transaction = Transaction_
            '----------------------------------------
            If _Command.ExecuteNonQuery > 0 Then Result = True
            '----------------------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            _Command.Dispose()
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Reads the row with the given RowID through Build_SelectAll_Command on a fresh connection and
    ''' returns the first table of the filled DataSet. There is no company filter here. Unlike the
    ''' write methods, errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function [Select_By_RowID](ByVal RowID_ As Long _
                             ) As DataTable
        Dim DataSet_ = New DataSet
        Dim da As New SqlDataAdapter

        ' A new connection is built from PublicVariables.CnString on each call, not the instance's
        ' Connection, so this read runs outside any transaction the instance holds.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            ' Opened before the command is built and closed in Finally only if still open, whether
            ' Fill succeeds or throws.
            cn.Open()
            '--------------------
            _Command = Build_SelectAll_Command(TableName_, "" & RowID & " = @" & RowID & "")
            '--------------------
            _Command.Connection = cn
            ' The value for @RowID is bound after the builder returns, matching the name used in
            ' the where text above.
            _Command.Parameters.AddWithValue("@RowID", RowID_)
            '--------------------
            da.SelectCommand = _Command
            da.Fill(DataSet_)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            _Command.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Tables(0) is the single result set produced by the select.
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists every relation of one workflow in the current company, with display names resolved for
    ''' the workflow, both nodes, their functions and function types, the acceptance condition, and
    ''' the inserting and updating users. Where_ is appended as raw SQL after "WHERE (1=1)". It must
    ''' therefore be empty or start with AND/OR, and it may use any column of the inner select,
    ''' including the *_N aliases, for example "AND (IsActive = 1)".
    ''' </summary>
    Public Function [Select_All](ByVal WF_Workflow_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim _DataSet As New DataSet
        Dim _adapter As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSelect, strSQL As String

            strSelect = ""
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",WF.RowName AS WF_Workflow_ID_N" & vbCrLf
            strSelect += ",WFF1.RowName AS WF_WorkflowFix_Function_ID_Left_N" & vbCrLf
            strSelect += ",F1.RowName AS WF_Fix_Function_ID_Left_N" & vbCrLf
            strSelect += ",FT1.RowName AS WF_Fix_FunctionType_ID_Left_N" & vbCrLf
            strSelect += ",WFF2.RowName AS WF_WorkflowFix_Function_ID_Right_N" & vbCrLf
            strSelect += ",F2.RowName AS WF_Fix_Function_ID_Right_N" & vbCrLf
            strSelect += ",FT2.RowName AS WF_Fix_FunctionType_ID_Right_N" & vbCrLf
            strSelect += ",WF2.RowName AS WF_Workflow_ID_Right_N" & vbCrLf
            strSelect += ",AC.RowName AS WF_Fix_AcceptCondition_ID_N" & vbCrLf
            strSelect += ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSelect += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            ' Every lookup below is a LEFT JOIN, so a relation row is kept even if a referenced
            ' row is missing; its name columns come back NULL instead of the relation
            ' disappearing.
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow WF ON A.WF_Workflow_ID = WF.RowID" & vbCrLf
            ' The left chain runs relation → workflow node WFF1 → function F1 → function type FT1,
            ' and the following lines repeat it for the right node with WFF2, F2 and FT2.
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF1 ON A.WF_WorkflowFix_Function_ID_Left = WFF1.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function F1 ON WFF1.WF_Fix_Function_ID = F1.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FT1 ON F1.WF_Fix_FunctionType_ID = FT1.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON A.WF_WorkflowFix_Function_ID_Right = WFF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function F2 ON WFF2.WF_Fix_Function_ID = F2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FT2 ON F2.WF_Fix_FunctionType_ID = FT2.RowID" & vbCrLf
            ' WF2 is the workflow that owns the right node, reached through WFF2 rather than
            ' through the relation's own WF_Workflow_ID.
            strSelect += "LEFT JOIN WF_Workflow WF2 ON WFF2.WF_Workflow_ID = WF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_AcceptCondition AC ON A.WF_Fix_AcceptCondition_ID = AC.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            strSelect += "" & vbCrLf

            strSQL = ""
            ' READ UNCOMMITTED applies to this connection's session and lets the read proceed
            ' without waiting on locks. Rows written inside a still-open transaction, including
            ' one used by Insert_ or Update_, can therefore appear.
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q so that Where_ can filter on the alias
            ' columns, which a WHERE inside the inner select could not reference.
            strSQL += "(" & strSelect & ")Q" & vbCrLf
            strSQL += "WHERE (1=1) " & vbCrLf
            strSQL += Where_ & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                ' The company always comes from the session; only the workflow ID comes from the
                ' caller.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)
            End With

            _adapter.SelectCommand = _Command
            _adapter.Fill(_DataSet)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            _Command.Dispose()
            _adapter.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return _DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Lists relations whose left node is a function of type WF_Fix_FunctionType.System and is
    ''' mapped, through SC_Roles_WF_WorkflowFix_Function, to a role the current user holds, with
    ''' role and user columns filled in. Rows are produced per relation and per matching role of the
    ''' user. A user holding two roles that are both mapped to the same left node therefore gets
    ''' that relation twice. Errors are recorded and rethrown.
    ''' </summary>
    Public Function [Select_StartForCurrentUser](ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable

        Dim _DataSet As New DataSet
        Dim _adapter As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSelectCriteria As String = ""

            ' IsActive.All adds no condition; the Yes and No cases append an IsActive condition to
            ' the inner select.
            Select Case IsActive_
                Case Enums.IsActive.All : strSelectCriteria = ""
                Case Enums.IsActive.Yes : strSelectCriteria = "and (A.IsActive=1)" & vbCrLf : strSelectCriteria = "and (W.IsActive=1)" & vbCrLf
                Case Enums.IsActive.No : strSelectCriteria = "and (A.IsActive=0)" & vbCrLf : strSelectCriteria = "and (W.IsActive=0)" & vbCrLf
            End Select

            Dim strSelect, strSQL As String

            strSelect = ""
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",W.RowName AS WF_Workflow_N" & vbCrLf
            strSelect += ",WFF.RowName AS WF_WorkflowFix_Function_N" & vbCrLf
            strSelect += ",FF.RowName AS WF_Fix_Function_N" & vbCrLf
            strSelect += ",FFT.RowName AS WF_Fix_FunctionType_N" & vbCrLf
            strSelect += ",R.RowName AS SC_Roles_N" & vbCrLf
            strSelect += ",R.RowID AS SC_Roles_ID" & vbCrLf
            strSelect += ",U.RowName AS SC_UserInfo_N" & vbCrLf
            strSelect += ",U.RowID AS SC_UserInfo_ID" & vbCrLf
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow W ON A.WF_Workflow_ID = W.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF ON A.WF_WorkflowFix_Function_ID_Left = WFF.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function FF ON WFF.WF_Fix_Function_ID = FF.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FFT ON FF.WF_Fix_FunctionType_ID = FFT.RowID" & vbCrLf
            ' The role joins fan out into one row per role mapped to the left node and per user
            ' holding that role, before the WHERE narrows the users to the current one.
            strSelect += "LEFT JOIN SC_Roles_WF_WorkflowFix_Function RWFF ON WFF.RowID = RWFF.WF_WorkflowFix_Function_ID " & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfoRoles UR ON RWFF.SC_Roles_ID = UR.SC_Roles_ID" & vbCrLf
            strSelect += "LEFT JOIN SC_Roles R ON UR.SC_Roles_ID = R.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfo U ON UR.SC_UserInfo_ID = U.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (FF.WF_Fix_FunctionType_ID = @WF_Fix_FunctionType_ID)" & vbCrLf
            ' The IN subquery keeps only left nodes mapped to some role of the current user. The
            ' U.RowID test below then drops the rows for other users that the joins produced.
            strSelect += "AND (WFF.RowID IN (SELECT RWFF.WF_WorkflowFix_Function_ID FROM SC_Roles_WF_WorkflowFix_Function RWFF" & vbCrLf
            strSelect += "	    WHERE (RWFF.SC_Roles_ID IN(SELECT UR.SC_Roles_ID FROM SC_UserInfoRoles UR WHERE (UR.SC_UserInfo_ID = @SC_UserInfo_ID ) ))))" & vbCrLf
            strSelect += "AND (U.RowID = @SC_UserInfo_ID)" & vbCrLf
            strSelect += "" & strSelectCriteria & vbCrLf
            strSelect += "" & vbCrLf

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT * FROM " & vbCrLf
            strSQL += "(" & strSelect & ")Q" & vbCrLf
            strSQL += "WHERE (1=1) " & vbCrLf
            strSQL += Where_ & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID", PublicVariables.CurrentUserInfo_.RowID)
                ' The function type is fixed from the enum rather than supplied by the caller;
                ' company and user both come from the session.
                .Parameters.AddWithValue("@WF_Fix_FunctionType_ID", Enums.WF_Fix_FunctionType.System)
            End With

            _adapter.SelectCommand = _Command
            _adapter.Fill(_DataSet)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            _Command.Dispose()
            _adapter.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return _DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Given the node a workflow instance is currently at, returns its outgoing relations and, for
    ''' each target node, who may act on it: both the roles mapped to the target and the users
    ''' holding those roles. When the current node's function type is Pointer, only relations whose
    ''' acceptance condition equals WF_Fix_AcceptCondition_ID_ or 3 are kept. Other node types
    ''' return every outgoing relation. Where_ is raw SQL appended after WHERE (1=1).
    ''' </summary>
    Public Function [Select_NextCandidate](ByVal IsActive_ As Enums.IsActive, ByVal WF_WorkflowFix_Function_ID_Left_ As Long, ByVal WF_Fix_AcceptCondition_ID_ As Integer, ByVal Where_ As String) As DataTable

        Dim _DataSet As New DataSet
        Dim _adapter As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSelectCriteria As String = ""

            ' The chosen IsActive text is inserted into both halves of the UNION below, so both
            ' branches filter alike.
            Select Case IsActive_
                Case Enums.IsActive.All : strSelectCriteria = ""
                Case Enums.IsActive.Yes : strSelectCriteria = "and (A.IsActive=1)"
                Case Enums.IsActive.No : strSelectCriteria = "and (A.IsActive=0)"
            End Select

            Dim dtWF_WorkflowFix_Function As DataTable
            Dim WF_Fix_Function_ID_Left_ As Long
            Dim dtWF_Fix_Function As DataTable
            Dim WF_Fix_FunctionType_ID_Left_ As Integer
            Dim IsPointer_Left As Boolean

            'WF_WorkflowFix_Function_ID_Left_==Current Step WorkFlow
            'CurrentStep --> NextStep

            Dim WF_WorkflowFix_Function As New WF_WorkflowFix_Function
            ' Two lookups run before the main query to find the current node's type: first its
            ' WF_Fix_Function_ID, then that function's WF_Fix_FunctionType_ID. Each step stays at
            ' -1 when no row comes back, and exceptions from either lookup fall into this method's
            ' handlers.
            dtWF_WorkflowFix_Function = WF_WorkflowFix_Function.Select_By_RowID(WF_WorkflowFix_Function_ID_Left_)

            WF_Fix_Function_ID_Left_ = -1
            If dtWF_WorkflowFix_Function.Rows.Count > 0 Then WF_Fix_Function_ID_Left_ = Validating.GetNumericValue(dtWF_WorkflowFix_Function.Rows(0)("WF_Fix_Function_ID"), -1)

            Dim WF_Fix_Function As New WF_Fix_Function
            ' This lookup runs even when the first one found nothing and the ID is -1. Unless a
            ' function with RowID -1 exists, the type stays -1 and IsPointer_Left stays False.
            dtWF_Fix_Function = WF_Fix_Function.Select_By_RowID(WF_Fix_Function_ID_Left_)

            WF_Fix_FunctionType_ID_Left_ = -1
            If dtWF_Fix_Function.Rows.Count > 0 Then WF_Fix_FunctionType_ID_Left_ = Validating.GetNumericValue(dtWF_Fix_Function.Rows(0)("WF_Fix_FunctionType_ID"), -1)

            IsPointer_Left = False
            ' Worked example: node 12 → function 7 → type Pointer sets the flag, so the
            ' acceptance-condition filter is added to both SELECTs. If function 7 had any other
            ' type, the flag stays False and no condition filter is added.
            If WF_Fix_FunctionType_ID_Left_ = Enums.WF_Fix_FunctionType.Pointer Then IsPointer_Left = True

            Dim strSelect, strSQL As String

            strSelect = ""
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",W.RowName AS WF_Workflow_N" & vbCrLf
            strSelect += ",WFF2.RowName AS WF_WorkflowFix_Function_N_To" & vbCrLf
            strSelect += ",FF2.RowID AS WF_Fix_Function_ID_To" & vbCrLf
            strSelect += ",FF2.RowName AS WF_Fix_Function_N_To" & vbCrLf
            strSelect += ",FFT2.RowName AS WF_Fix_FunctionType_N_To" & vbCrLf
            strSelect += ",FFT2.RowID AS WF_Fix_FunctionType_ID_To" & vbCrLf
            strSelect += ",R.RowName AS SC_Roles_N_To" & vbCrLf
            strSelect += ",R.RowID AS SC_Roles_ID_To" & vbCrLf
            strSelect += ",U.RowName AS SC_UserInfo_N_To" & vbCrLf
            strSelect += ",U.RowID AS SC_UserInfo_ID_To" & vbCrLf
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow W ON A.WF_Workflow_ID = W.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON A.WF_WorkflowFix_Function_ID_Right = WFF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function FF2 ON WFF2.WF_Fix_Function_ID = FF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FFT2 ON FF2.WF_Fix_FunctionType_ID = FFT2.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_Roles_WF_WorkflowFix_Function RWFF ON WFF2.RowID = RWFF.WF_WorkflowFix_Function_ID " & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfoRoles UR ON RWFF.SC_Roles_ID = UR.SC_Roles_ID" & vbCrLf
            strSelect += "LEFT JOIN SC_Roles R ON UR.SC_Roles_ID = R.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_UserInfo U ON UR.SC_UserInfo_ID = U.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (A.WF_WorkflowFix_Function_ID_Left = @WF_WorkflowFix_Function_ID_Left)" & vbCrLf
            If IsPointer_Left Then
                ' With the flag set, a relation passes when its condition equals the caller's
                ' value or is the fixed ID 3, and the IS NOT NULL line also drops relations with
                ' no condition. For example, if the caller passes 2, relations with 2 or 3 are
                ' kept and relations with 1 or NULL are dropped.
                strSelect += "AND ((A.WF_Fix_AcceptCondition_ID = @WF_Fix_AcceptCondition_ID) OR (A.WF_Fix_AcceptCondition_ID = 3)) " & vbCrLf
                strSelect += "AND (A.WF_Fix_AcceptCondition_ID IS NOT NULL) " & vbCrLf
            End If
            strSelect += "" & strSelectCriteria & vbCrLf
            strSelect += "" & vbCrLf
            ' UNION ALL requires both SELECT lists to match in count and order. Any column added
            ' to one branch must be added at the same position in the other.
            strSelect += "UNION ALL" & vbCrLf
            strSelect += "" & vbCrLf
            ' This second branch returns one row per role mapped to the target node, with the user
            ' columns NULL, so callers get role-level rows alongside the per-user rows of the
            ' first branch. A target with no mapped role yields one all-NULL role/user row from
            ' each branch.
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",W.RowName AS WF_Workflow_N" & vbCrLf
            strSelect += ",WFF2.RowName AS WF_WorkflowFix_Function_N_To" & vbCrLf
            strSelect += ",FF2.RowID AS WF_Fix_Function_ID_To" & vbCrLf
            strSelect += ",FF2.RowName AS WF_Fix_Function_N_To" & vbCrLf
            strSelect += ",FFT2.RowName AS WF_Fix_FunctionType_N_To" & vbCrLf
            strSelect += ",FFT2.RowID AS WF_Fix_FunctionType_ID_To" & vbCrLf
            strSelect += ",R.RowName AS SC_Roles_N_To" & vbCrLf
            strSelect += ",R.RowID AS SC_Roles_ID_To" & vbCrLf
            strSelect += ",NULL AS SC_UserInfo_N_To" & vbCrLf
            strSelect += ",NULL AS SC_UserInfo_ID_To" & vbCrLf
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow W ON A.WF_Workflow_ID = W.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON A.WF_WorkflowFix_Function_ID_Right = WFF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function FF2 ON WFF2.WF_Fix_Function_ID = FF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FFT2 ON FF2.WF_Fix_FunctionType_ID = FFT2.RowID" & vbCrLf
            strSelect += "LEFT JOIN SC_Roles_WF_WorkflowFix_Function RWFF ON WFF2.RowID = RWFF.WF_WorkflowFix_Function_ID " & vbCrLf
            ' Roles are joined straight from RWFF, skipping SC_UserInfoRoles, so a role appears in
            ' this branch even if no user holds it.
            strSelect += "LEFT JOIN SC_Roles R ON RWFF.SC_Roles_ID = R.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (A.WF_WorkflowFix_Function_ID_Left = @WF_WorkflowFix_Function_ID_Left)" & vbCrLf
            If IsPointer_Left Then
                strSelect += "AND ((A.WF_Fix_AcceptCondition_ID = @WF_Fix_AcceptCondition_ID) OR (A.WF_Fix_AcceptCondition_ID = 3)) " & vbCrLf
                strSelect += "AND (A.WF_Fix_AcceptCondition_ID IS NOT NULL) " & vbCrLf
            End If
            strSelect += "" & strSelectCriteria & vbCrLf
            strSelect += "" & vbCrLf

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT * FROM " & vbCrLf
            strSQL += "(" & strSelect & ")Q" & vbCrLf
            strSQL += "WHERE (1=1) " & vbCrLf
            strSQL += Where_ & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID_Left", WF_WorkflowFix_Function_ID_Left_)
                ' Bound even when IsPointer_Left is False and the SQL does not reference it.
                .Parameters.AddWithValue("@WF_Fix_AcceptCondition_ID", WF_Fix_AcceptCondition_ID_)
            End With

            _adapter.SelectCommand = _Command
            _adapter.Fill(_DataSet)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            _Command.Dispose()
            _adapter.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return _DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the RowID of a relation in the given workflow and current company whose left node's
    ''' WF_Fix_Function_ID equals the value of Enums.WF_Fix_FunctionType.System. ExecuteScalar
    ''' yields the first column of the first row, and there is no ORDER BY, so with several matches
    ''' the server decides which one comes back. Errors are recorded in Err_ and not rethrown, and
    ''' in that case the initial value 1 is returned.
    ''' </summary>
    Public Function [Get_RowID_StartRelation](ByVal WF_Workflow_ID_ As Long) As Long
        Dim Result As Long = 1

        ' Uses its own connection, so the lookup runs outside any transaction held by the
        ' instance.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSQL As String

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT A.RowID " & vbCrLf
            strSQL += "FROM WF_WorkflowRelations A" & vbCrLf
            strSQL += "LEFT JOIN WF_WorkflowFix_Function WFF ON A.WF_WorkflowFix_Function_ID_Left = WFF.RowID " & vbCrLf
            strSQL += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL += "AND (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            strSQL += "AND (WFF.WF_Fix_Function_ID = @WF_Fix_Function_ID) " & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)
                .Parameters.AddWithValue("@WF_Fix_Function_ID", Enums.WF_Fix_FunctionType.System)
            End With

            ' The scalar is passed to Validating.GetNumericValue with -1 as the second argument,
            ' the same sentinel this class uses elsewhere for a missing ID.
            Result = Validating.GetNumericValue(_Command.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            _Command = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Lists the outgoing relations of one node, with the target node's workflow-node, function and
    ''' function-type names and the type's ID. There are no role or user joins, so each relation
    ''' appears once. The acceptance condition is not filtered here, unlike in Select_NextCandidate.
    ''' </summary>
    Public Function [Select_NextNodes](ByVal IsActive_ As Enums.IsActive, ByVal WF_WorkflowFix_Function_ID_Left_ As Long, ByVal Where_ As String) As DataTable

        Dim _DataSet As New DataSet
        Dim _adapter As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSelectCriteria As String = ""

            Select Case IsActive_
                Case Enums.IsActive.All : strSelectCriteria = ""
                Case Enums.IsActive.Yes : strSelectCriteria = "and (A.IsActive=1)"
                Case Enums.IsActive.No : strSelectCriteria = "and (A.IsActive=0)"
            End Select

            Dim strSelect, strSQL As String

            strSelect = ""
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",W.RowName AS WF_Workflow_N" & vbCrLf
            strSelect += ",WFF2.RowName AS WF_WorkflowFix_Function_N_To" & vbCrLf
            strSelect += ",FF2.RowName AS WF_Fix_Function_N_To" & vbCrLf
            strSelect += ",FFT2.RowName AS WF_Fix_FunctionType_N_To" & vbCrLf
            ' The target's type ID is returned alongside its name so it can be tested without
            ' another lookup.
            strSelect += ",FFT2.RowID AS WF_Fix_FunctionType_ID_To" & vbCrLf
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow W ON A.WF_Workflow_ID = W.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON A.WF_WorkflowFix_Function_ID_Right = WFF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function FF2 ON WFF2.WF_Fix_Function_ID = FF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FFT2 ON FF2.WF_Fix_FunctionType_ID = FFT2.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (A.WF_WorkflowFix_Function_ID_Left = @WF_WorkflowFix_Function_ID_Left)" & vbCrLf
            strSelect += "" & strSelectCriteria & vbCrLf
            strSelect += "" & vbCrLf

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT * FROM " & vbCrLf
            strSQL += "(" & strSelect & ")Q" & vbCrLf
            strSQL += "WHERE (1=1) " & vbCrLf
            ' Where_ is raw SQL appended after WHERE (1=1), so when not empty it must begin with
            ' AND or OR.
            strSQL += Where_ & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID_Left", WF_WorkflowFix_Function_ID_Left_)
            End With

            _adapter.SelectCommand = _Command
            _adapter.Fill(_DataSet)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            _Command.Dispose()
            _adapter.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return _DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Builds the same SQL as Select_NextNodes with the same parameters and returns the same
    ''' columns and rows. A change to one query needs the same change in the other if both are to
    ''' stay equal.
    ''' </summary>
    Public Function [Select_NextFunctions](ByVal IsActive_ As Enums.IsActive, ByVal WF_WorkflowFix_Function_ID_Left_ As Long, ByVal Where_ As String) As DataTable

        Dim _DataSet As New DataSet
        Dim _adapter As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSelectCriteria As String = ""

            ' All adds no filter; Yes and No filter on the relation's own IsActive column.
            Select Case IsActive_
                Case Enums.IsActive.All : strSelectCriteria = ""
                Case Enums.IsActive.Yes : strSelectCriteria = "and (A.IsActive=1)"
                Case Enums.IsActive.No : strSelectCriteria = "and (A.IsActive=0)"
            End Select

            Dim strSelect, strSQL As String

            strSelect = ""
            strSelect += "SELECT A.*" & vbCrLf
            strSelect += ",W.RowName AS WF_Workflow_N" & vbCrLf
            strSelect += ",WFF2.RowName AS WF_WorkflowFix_Function_N_To" & vbCrLf
            strSelect += ",FF2.RowName AS WF_Fix_Function_N_To" & vbCrLf
            strSelect += ",FFT2.RowName AS WF_Fix_FunctionType_N_To" & vbCrLf
            strSelect += ",FFT2.RowID AS WF_Fix_FunctionType_ID_To" & vbCrLf
            strSelect += "FROM WF_WorkflowRelations A " & vbCrLf
            strSelect += "LEFT JOIN WF_Workflow W ON A.WF_Workflow_ID = W.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON A.WF_WorkflowFix_Function_ID_Right = WFF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_Function FF2 ON WFF2.WF_Fix_Function_ID = FF2.RowID" & vbCrLf
            strSelect += "LEFT JOIN WF_Fix_FunctionType FFT2 ON FF2.WF_Fix_FunctionType_ID = FFT2.RowID" & vbCrLf
            strSelect += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSelect += "AND (A.WF_WorkflowFix_Function_ID_Left = @WF_WorkflowFix_Function_ID_Left)" & vbCrLf
            strSelect += "" & strSelectCriteria & vbCrLf
            strSelect += "" & vbCrLf

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT * FROM " & vbCrLf
            strSQL += "(" & strSelect & ")Q" & vbCrLf
            strSQL += "WHERE (1=1) " & vbCrLf
            strSQL += Where_ & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID_Left", WF_WorkflowFix_Function_ID_Left_)
            End With

            _adapter.SelectCommand = _Command
            _adapter.Fill(_DataSet)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_
            Throw
        Finally
            _Command.Dispose()
            _adapter.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return _DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other relation in the current company and workflow connects the same
    ''' left and right nodes. RowID_ excludes the row being edited; for a new relation, pass an ID
    ''' that no row has. Example: editing row 40 with pair (5, 9) while row 41 already has (5, 9)
    ''' gives a count of 1 and False. Errors are recorded and swallowed, leaving the initial False.
    ''' </summary>
    Public Function IsUnique_Relation(ByVal WF_Workflow_ID_ As Long, ByVal WF_WorkflowFix_Function_ID_Left_ As Long, ByVal WF_WorkflowFix_Function_ID_Right_ As Long, ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try

            Dim strSQL As String

            strSQL = ""
            strSQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL += "SELECT COUNT(*) " & vbCrLf
            strSQL += "FROM WF_WorkflowRelations A" & vbCrLf
            strSQL += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL += "AND (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            strSQL += "AND (A.WF_WorkflowFix_Function_ID_Left = @WF_WorkflowFix_Function_ID_Left)" & vbCrLf
            strSQL += "AND (A.WF_WorkflowFix_Function_ID_Right = @WF_WorkflowFix_Function_ID_Right)" & vbCrLf
            ' Without this exclusion, an edit that keeps the same nodes would count its own row
            ' and always be reported as a duplicate.
            strSQL += "AND (A.RowID <> @RowID)" & vbCrLf
            strSQL += "" & vbCrLf

            cn.Open()
            _Command.Connection = cn
            _Command.CommandType = CommandType.Text
            _Command.CommandText = strSQL

            With _Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)
                .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID_Left", WF_WorkflowFix_Function_ID_Left_)
                .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID_Right", WF_WorkflowFix_Function_ID_Right_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Dim iCount As Long
            ' The count is passed through GetNumericValue with 0 as the second argument; any
            ' non-zero count means a duplicate exists.
            iCount = Validating.GetNumericValue(_Command.ExecuteScalar, 0)

            If iCount = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_Relation"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_Relation"
        Finally
            _Command = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

#End Region

End Class
End Namespace
