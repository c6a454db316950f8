Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Workflow
Public Class WF_ProcessStep
    ''' <summary>
    ''' Prefix written into Err_.ErrRutine by Insert_, Select_By_RowID and
    ''' Select_RecivedProcessStepForCurrentUser. The scalar Get_ and Is_ methods write their own
    ''' full method path as a literal instead, so renaming the class means editing those strings as
    ''' well.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_ProcessStep."
    ''' <summary>
    ''' Table name handed to SQL_Builder for the insert, update and select-all commands. The
    ''' hand-written queries further down spell WF_ProcessStep out literally and would not follow a
    ''' change here.
    ''' </summary>
    Public Const TableName_ As String = "WF_ProcessStep"
    ''' <summary>
    ''' Column-name constants. Insert_ and the Update_ methods place them in a fields array, where
    ''' each name must line up with the value at the same index in the matching values array.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WF_Process_ID As String = "WF_Process_ID"
    Public Const WF_Fix_ProcessStepStatus_ID As String = "WF_Fix_ProcessStepStatus_ID"
    Public Const WF_Fix_ProcessStepResult_ID As String = "WF_Fix_ProcessStepResult_ID"
    ''' <summary>
    ''' Links a step to the step row it followed. Select_RecivedProcessStepForCurrentUser joins
    ''' through it (alias PS) to read the previous step's result and receivers, and
    ''' Get_WF_ProcessStep_ID_Previous returns it.
    ''' </summary>
    Public Const WF_ProcessStep_ID_Previous As String = "WF_ProcessStep_ID_Previous"
    Public Const WF_WorkflowRelations_ID As String = "WF_WorkflowRelations_ID"
    ''' <summary>
    ''' Receiver pair: when SC_UserInfo_ID_Reciver is NULL the step is offered to every user holding
    ''' SC_Roles_ID_Reciver; otherwise only that user sees it. The inbox query's receiver test is
    ''' where this rule is applied.
    ''' </summary>
    Public Const SC_Roles_ID_Reciver As String = "SC_Roles_ID_Reciver"
    Public Const SC_UserInfo_ID_Reciver As String = "SC_UserInfo_ID_Reciver"
    ''' <summary>
    ''' Is_Work_UnderProcess matches on RecordRowID and Is_Work_Sended matches on
    ''' RecordRowID_Previous. WF_RecordRowID and its _Previous partner are written by this class but
    ''' never used in a filter here.
    ''' </summary>
    Public Const RecordRowID As String = "RecordRowID"
    Public Const WF_RecordRowID As String = "WF_RecordRowID"
    ''' <summary>
    ''' Written only through Update_FailDesc; Insert_ leaves it to whatever the table supplies.
    ''' </summary>
    Public Const FailDesc As String = "FailDesc"
    Public Const RecordRowID_Previous As String = "RecordRowID_Previous"
    Public Const WF_RecordRowID_Previous As String = "WF_RecordRowID_Previous"
    ''' <summary>
    ''' Not written by this class. It is read only as the optional A.IsActive filter in
    ''' Select_RecivedProcessStepForCurrentUser.
    ''' </summary>
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns filled from CurrentUserInfo_, FarsiDate.strFarsiDate and Common.MyFormatTime
    ''' at insert or update time. Callers never pass them.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"

    ''' <summary>
    ''' Set only by the Update_ methods, using server-side SQL expressions rather than values
    ''' computed in the client.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    ''' <summary>
    ''' Written once by Insert_ and not read back by any query in this class.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#Region " Public Variable "
    ''' <summary>
    ''' Used only by Insert_ and the Update_ methods. Every read method opens its own connection
    ''' from PublicVariables.CnString and ignores these two fields.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Whatever is assigned here is attached to each write command as it is. This class never
    ''' begins, commits, rolls back or disposes it, so the caller owns its lifetime and must keep it
    ''' tied to Connection.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Must already be open when a write runs, because the write methods execute commands on it
    ''' without calling Open. It must also be the connection that Transaction belongs to, or
    ''' SqlClient rejects the command.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

#Region " Constractor & Destractor "
    ''' <summary>
    ''' Binds the writes to a caller's open connection and transaction. A step insert and later
    ''' status updates then commit or roll back together with the caller's other work on that
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Read methods work as they are, but a write
    ''' needs both properties set first. In that case Insert_ catches the resulting exception and
    ''' returns False, while the Update_ methods catch only SqlException and let it reach the
    ''' caller.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
#Region " Overrides Method "

#End Region

#Region " Insert By PK : Identity Key: long "
    ''' <summary>
    ''' Adds one step row stamped with the current company and user, and returns True when the
    ''' insert reports at least one affected row. The new RowID is not returned.
    ''' WF_Fix_ProcessStepResult_ID, FailDesc and IsActive are not written here; the result is set
    ''' later through Update_WF_Fix_ProcessStepResult_ID.
    ''' </summary>
    Public Function Insert_(ByVal WF_Process_ID_ As Long, ByVal WF_Fix_ProcessStepStatus_ID_ As ERP_Common.Enums.WF_Fix_ProcessStepStatus, ByVal WF_ProcessStep_ID_Previous_ As Object, ByVal WF_WorkflowRelations_ID_ As Long,
                            ByVal SC_Roles_ID_Reciver_ As Object, ByVal SC_UserInfo_ID_Reciver_ As Object, ByVal RecordRowID_ As Object, ByVal RecordRowID_Previous_ As Object,
                            ByVal WF_RecordRowID_ As Object, ByVal WF_RecordRowID_Previous_ As Object, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False unless ExecuteNonQuery reports a row, so every caught failure below ends in
        ' False with the details left in Err_.
        Dim fsuccess As Boolean = False
        ' The builder call below replaces this instance. It exists so that Finally has an object
        ' to dispose if the builder throws.
        Dim Command_Insert_ As New SqlClient.SqlCommand

        Try
            ' A receiver user of -1 is stored as NULL, which makes the step role-addressed: the
            ' inbox query then shows it to anyone holding SC_Roles_ID_Reciver_. The comparison is
            ' late-bound because the parameter is declared As Object.
            If SC_UserInfo_ID_Reciver_ = -1 Then SC_UserInfo_ID_Reciver_ = DBNull.Value

            ' Company and inserting user come from the session objects, not from parameters, so a
            ' step is always stamped with whoever is currently logged in.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
            ' Date and time are produced on the client as formatted strings, so they reflect the
            ' client clock rather than the server's.
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = Common.MyFormatTime()

            ' fields and values are parallel arrays of 16 entries each: entry i of one is the
            ' column for entry i of the other. UniqueIdentifierValue sits tenth in both lists
            ' although it is the last method parameter, so any new column must go at the same
            ' index in both arrays.
            Dim fields() As Object = {GN_Company_ID, WF_Process_ID, WF_Fix_ProcessStepStatus_ID,
                                      WF_ProcessStep_ID_Previous, WF_WorkflowRelations_ID,
                                      SC_Roles_ID_Reciver, SC_UserInfo_ID_Reciver, RecordRowID, RecordRowID_Previous,
                                      UniqueIdentifierValue, WF_RecordRowID, WF_RecordRowID_Previous,
                                      RowDesc, InsertedBy, FDateInsert, FTimeInsert}
            Dim values() As Object = {_GN_Company_ID, WF_Process_ID_, WF_Fix_ProcessStepStatus_ID_,
                                      WF_ProcessStep_ID_Previous_, WF_WorkflowRelations_ID_,
                                      SC_Roles_ID_Reciver_, SC_UserInfo_ID_Reciver_, RecordRowID_, RecordRowID_Previous_,
                                      UniqueIdentifierValue_, WF_RecordRowID_, WF_RecordRowID_Previous_,
                                      RowDesc_, _InsertedBy, _FDateInsert, _FTimeInsert}
            ' SQL_Builder produces the command text and its values. This method only attaches the
            ' connection and transaction, so the insert runs inside whatever transaction the
            ' caller opened.
            Command_Insert_ = SQL_Builder.Build_Insert_Command(TableName_, fields, values)
            Command_Insert_.Connection = Connection_
            Command_Insert_.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected-row count, and any count above zero is taken as
            ' success.
            If Command_Insert_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            ' A database error is recorded in the shared Err_ object and not rethrown, so callers
            ' must check the returned False and then read Err_. ErrNumber is a string joining the
            ' VB Err.Number and SqlException.ErrorCode with a slash.
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = ClassFullName_

        Catch Exc As Exception
            ' Any other exception is recorded from the VB Err object, which Visual Basic fills
            ' when a Catch block is entered. This path also returns False.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_

        Finally
            ' Disposes whichever command the variable holds at this point: the builder's command
            ' after a successful build, otherwise the placeholder.
            Command_Insert_.Dispose()
        End Try

        Return fsuccess
    End Function
#End Region

#Region " Update By PK "
    ''' <summary>
    ''' Changes the status of one step, chosen by RowID_, and stamps the update audit columns,
    ''' running on Connection_ inside Transaction_. It returns True when a row changed; an unknown
    ''' RowID_ changes nothing and returns False.
    ''' </summary>
    Public Function Update_WF_Fix_ProcessStepStatus_ID(ByVal RowID_ As Long, ByVal WF_Fix_ProcessStepStatus_ID_ As ERP_Common.Enums.WF_Fix_ProcessStepStatus) As Boolean
        Dim fsuccess As Boolean = False
        Dim Command_Update_ As New SqlClient.SqlCommand

        Try
            ' Every Update_ method stamps the same audit values: the current user, the client's
            ' Farsi date and the formatted time.
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            ' Both values are strings starting with the <<Sql_Keyword>> marker followed by SQL
            ' text, given to SQL_Builder in place of ordinary values. The SQL they carry makes the
            ' server supply its own clock and add one to the stored version, so a row at version 4
            ' ends at version 5.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Six columns and six values, in matching order.
            Dim fields() As Object = {WF_Fix_ProcessStepStatus_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim values() As Object = {WF_Fix_ProcessStepStatus_ID_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            ' The WHERE text names @RowID. Its parameter is added by hand below, apart from the
            ' values SQL_Builder handles.
            Command_Update_ = SQL_Builder.Build_Update_Command(TableName_, fields, values, "(RowID = @RowID)")
            Command_Update_.Connection = Connection_
            Command_Update_.Transaction = Transaction_
            ' AddWithValue infers the SQL type from the Long argument, so @RowID is sent as
            ' bigint.
            Command_Update_.Parameters.AddWithValue("@RowID", RowID_)
            ' No matching RowID means zero affected rows, which returns False without any error
            ' being raised.
            If Command_Update_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            ' Only SqlException is handled here. Its text goes through Msg.GetFarsiException and
            ' then to Msg.ErrSql, and the method returns False. Other exceptions, such as a
            ' missing connection or transaction, propagate to the caller.
            Msg.ErrSql(Msg.GetFarsiException(servExc))

        Finally
            ' Disposes the builder's command, or the placeholder if building failed.
            Command_Update_.Dispose()
        End Try

        Return fsuccess
    End Function
    ''' <summary>
    ''' Sets RecordRowID on one step, with the same audit stamping, transaction and return rules as
    ''' Update_WF_Fix_ProcessStepStatus_ID. The new value is taken As Object and passed on
    ''' unchanged.
    ''' </summary>
    Public Function Update_RecordRowID(ByVal RowID_ As Long, ByVal RecordRowID_ As Object) As Boolean
        Dim fsuccess As Boolean = False
        Dim Command_Update_ As New SqlClient.SqlCommand

        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Only the target column differs from the other Update_ methods; the five audit
            ' entries must stay aligned with their values.
            Dim fields() As Object = {RecordRowID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim values() As Object = {RecordRowID_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            Command_Update_ = SQL_Builder.Build_Update_Command(TableName_, fields, values, "(RowID = @RowID)")
            Command_Update_.Connection = Connection_
            Command_Update_.Transaction = Transaction_
            ' The key is bound as a parameter while the column values go through SQL_Builder; both
            ' must be in place before execution.
            Command_Update_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_Update_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(servExc))

        Finally
            Command_Update_.Dispose()
        End Try

        Return fsuccess
    End Function
    ''' <summary>
    ''' Sets WF_RecordRowID on one step, following the same pattern and return rules as the other
    ''' Update_ methods.
    ''' </summary>
    Public Function Update_WF_RecordRowID(ByVal RowID_ As Long, ByVal WF_RecordRowID_ As Object) As Boolean
        Dim fsuccess As Boolean = False
        Dim Command_Update_ As New SqlClient.SqlCommand

        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The first entry is the only difference from Update_RecordRowID. The audit and
            ' version entries are identical.
            Dim fields() As Object = {WF_RecordRowID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim values() As Object = {WF_RecordRowID_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            Command_Update_ = SQL_Builder.Build_Update_Command(TableName_, fields, values, "(RowID = @RowID)")
            Command_Update_.Connection = Connection_
            Command_Update_.Transaction = Transaction_
            Command_Update_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_Update_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(servExc))

        Finally
            Command_Update_.Dispose()
        End Try

        Return fsuccess
    End Function
    ''' <summary>
    ''' Records the outcome of a step. Get_WF_Fix_ProcessStepResult_ID reads it back. The inbox
    ''' query also shows it on the following step as WF_Fix_ProcessStepResult_ID_Previous, reached
    ''' through that step's WF_ProcessStep_ID_Previous link.
    ''' </summary>
    Public Function Update_WF_Fix_ProcessStepResult_ID(ByVal RowID_ As Long, ByVal WF_Fix_ProcessStepResult_ID_ As Object) As Boolean
        Dim fsuccess As Boolean = False
        Dim Command_Update_ As New SqlClient.SqlCommand

        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The result is taken As Object, so any value the caller passes is written as given.
            Dim fields() As Object = {WF_Fix_ProcessStepResult_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim values() As Object = {WF_Fix_ProcessStepResult_ID_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            Command_Update_ = SQL_Builder.Build_Update_Command(TableName_, fields, values, "(RowID = @RowID)")
            Command_Update_.Connection = Connection_
            Command_Update_.Transaction = Transaction_
            Command_Update_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_Update_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(servExc))

        Finally
            Command_Update_.Dispose()
        End Try

        Return fsuccess
    End Function
    ''' <summary>
    ''' Writes a free-text FailDesc for one step, following the same pattern and return rules as the
    ''' other Update_ methods.
    ''' </summary>
    Public Function Update_FailDesc(ByVal RowID_ As Long, ByVal FailDesc_ As String) As Boolean
        Dim fsuccess As Boolean = False
        Dim Command_Update_ As New SqlClient.SqlCommand

        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' FailDesc_ is a String, so a Nothing argument reaches SQL_Builder as Nothing.
            Dim fields() As Object = {FailDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim values() As Object = {FailDesc_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            Command_Update_ = SQL_Builder.Build_Update_Command(TableName_, fields, values, "(RowID = @RowID)")
            Command_Update_.Connection = Connection_
            Command_Update_.Transaction = Transaction_
            Command_Update_.Parameters.AddWithValue("@RowID", RowID_)
            If Command_Update_.ExecuteNonQuery > 0 Then
                fsuccess = True
            End If

        Catch servExc As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(servExc))

        Finally
            Command_Update_.Dispose()
        End Try

        Return fsuccess
    End Function
    ''' <summary>
    ''' Returns every column of the step row with the given RowID as a DataTable, with no rows when
    ''' nothing matches. It runs on a new connection outside Transaction_ and without the READ
    ''' UNCOMMITTED setting the other reads use. It therefore sees only committed data and can wait
    ''' on rows that an open transaction holds locked.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Fdataset As New DataSet
        Dim FDataAdapter As New SqlClient.SqlDataAdapter
        ' A fresh connection built from the shared connection string and closed in Finally.
        Dim Fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Dim queryString As String

        Try
            Fconnection.Open()
            ' SQL_Builder returns the SELECT command, and the @RowID named in its filter text is
            ' supplied just below.
            Fcommand = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Fcommand.Connection = Fconnection
            Fcommand.Parameters.AddWithValue("@RowID", RowID_)

            FDataAdapter.SelectCommand = Fcommand

            ' Fill adds one table to the empty DataSet, which is why Tables(0) is read at the end.
            FDataAdapter.Fill(Fdataset)
        Catch servExc As SqlClient.SqlException
            ' Unlike the write and scalar methods, both handlers here record Err_ and then
            ' rethrow. Callers of the select methods therefore see the exception, and Tables(0) is
            ' never reached on failure.
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = ClassFullName_
            Throw

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_
            Throw

        Finally
            ' The command and adapter are disposed; the connection is closed only if Open
            ' succeeded.
            Fcommand.Dispose()
            FDataAdapter.Dispose()
            If Fconnection.State = ConnectionState.Open Then Fconnection.Close()
        End Try

        Return Fdataset.Tables(0)
    End Function
    ''' <summary>
    ''' Builds the current user's inbox: active steps of active processes in the current company,
    ''' addressed to the user directly or, when no user is set, to one of the user's roles. Display
    ''' names of the workflow, current and previous function, receivers and previous result are
    ''' joined in. IsActive_ adds a filter on the step's own IsActive column. Where_ is appended as
    ''' raw SQL to an outer query. Failures are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_RecivedProcessStepForCurrentUser(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Fdataset As New DataSet
        Dim FDataAdapter As New SqlClient.SqlDataAdapter
        Dim Fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand
        Dim Fields As String
        Dim queryString As String

        Try
            ' All adds no filter, while Deactive and Active add a test on A.IsActive that begins
            ' with "and", so it can follow the fixed WHERE conditions. Any other enum value also
            ' leaves the filter empty.
            Dim _IsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    _IsActive = ""
                Case ERP_Common.Enums.IsActive.Deactive
                    _IsActive = "and (A.IsActive=0)"
                Case ERP_Common.Enums.IsActive.Active
                    _IsActive = "and (A.IsActive=1)"
            End Select

            Fields = ""
            ' A.* keeps all step columns. The extra columns get aliases ending in _N, _Current or
            ' _Previous, and those aliases are the names Where_ must use because it filters the
            ' outer query.
            Fields += "SELECT A.*" & vbCrLf
            ' Table :  WF_Fix_ProcessStepResult
            Fields += ",FPSR.RowName AS WF_Fix_ProcessStepResult_N" & vbCrLf
            ' Table :  WF_Process
            Fields += ",P.WF_Workflow_ID AS WF_Process_WF_Workflow_ID" & vbCrLf
            ' Table :  WF_WorkflowRelations
            Fields += ",WR.WF_Workflow_ID" & vbCrLf
            ' Both ends of the step's workflow relation are returned as raw IDs next to the
            ' resolved names below.
            Fields += ",WR.WF_WorkflowFix_Function_ID_Left" & vbCrLf
            Fields += ",WR.WF_WorkflowFix_Function_ID_Right" & vbCrLf
            ' Table :  WF_Workflow
            Fields += ",W.RowName AS WF_Workflow_N_Main" & vbCrLf
            ' Table :  WF_WorkflowFix_Function
            Fields += ",WFF.RowName AS WF_WorkflowFix_Function_N_Current" & vbCrLf
            ' Table :  WF_Fix_Function
            Fields += ",FF.RowName AS WF_Fix_Function_N_Current" & vbCrLf
            ' All _Current function columns come from the right end of the step's relation,
            ' through WFF and FF. Get_WF_Fix_Function_ID_Right and
            ' Get_WF_Fix_FunctionType_ID_Right return the same values for a single step.
            Fields += ",FF.RowID AS WF_Fix_Function_ID_Current" & vbCrLf
            Fields += ",FF.WF_Fix_FunctionType_ID AS WF_Fix_FunctionType_ID_Current" & vbCrLf
            ' Table :  SC_Roles
            Fields += ",R.RowName AS SC_Roles_N_Current" & vbCrLf
            ' Table :  SC_UserInfo
            Fields += ",U.RowName AS SC_UserInfo_N_Current" & vbCrLf

            ' The _Previous columns come from two places. The function name comes from the left
            ' end of the step's own relation (WR2 and WFF2). Receivers and result come from the
            ' previous step row (PS). For example, step 20 with WF_ProcessStep_ID_Previous 17
            ' shows the role and user that received step 17 and the result recorded on step 17.
            Fields += ",WFF2.RowName AS WF_WorkflowFix_Function_N_Previous" & vbCrLf
            Fields += ",R2.RowName AS SC_Roles_N_Previous" & vbCrLf
            Fields += ",U2.RowName AS SC_UserInfo_N_Previous" & vbCrLf
            Fields += ",FPSR2.RowID AS WF_Fix_ProcessStepResult_ID_Previous" & vbCrLf
            Fields += ",FPSR2.RowName AS WF_Fix_ProcessStepResult_N_Previous" & vbCrLf
            ' Table :  WF_ProcessStep
            Fields += "FROM WF_ProcessStep A " & vbCrLf
            ' Table :  WF_Fix_ProcessStepResult
            Fields += "LEFT JOIN WF_Fix_ProcessStepResult FPSR ON A.WF_Fix_ProcessStepResult_ID = FPSR.RowID" & vbCrLf
            ' Table :  WF_Process
            Fields += "LEFT JOIN WF_Process P ON A.WF_Process_ID = P.RowID" & vbCrLf
            ' Table :  WF_Workflow
            Fields += "LEFT JOIN WF_Workflow W ON P.WF_Workflow_ID = W.RowID" & vbCrLf
            ' Table :  WF_WorkflowRelations
            Fields += "LEFT JOIN WF_WorkflowRelations WR ON A.WF_WorkflowRelations_ID = WR.RowID" & vbCrLf
            ' Table :  WF_WorkflowFix_Function
            Fields += "LEFT JOIN WF_WorkflowFix_Function WFF ON WR.WF_WorkflowFix_Function_ID_Right = WFF.RowID" & vbCrLf
            ' Table :  WF_Fix_Function
            Fields += "LEFT JOIN WF_Fix_Function FF ON WFF.WF_Fix_Function_ID = FF.RowID" & vbCrLf
            ' Table :  SC_Roles
            Fields += "LEFT JOIN SC_Roles R ON A.SC_Roles_ID_Reciver = R.RowID" & vbCrLf
            ' Table :  SC_UserInfo
            Fields += "LEFT JOIN SC_UserInfo U ON A.SC_UserInfo_ID_Reciver = U.RowID" & vbCrLf

            ' Self-join to the previous step. For a first step with no previous link, the LEFT
            ' JOINs give NULL in the PS-derived columns. WF_WorkflowFix_Function_N_Previous can
            ' still be filled, because it comes from the relation.
            Fields += "LEFT JOIN WF_ProcessStep PS ON A.WF_ProcessStep_ID_Previous = PS.RowID" & vbCrLf
            ' Joined through PS, not A, so this result belongs to the previous step rather than to
            ' the one being listed.
            Fields += "LEFT JOIN WF_Fix_ProcessStepResult FPSR2 ON PS.WF_Fix_ProcessStepResult_ID = FPSR2.RowID" & vbCrLf
            ' Table :  WF_WorkflowRelations
            Fields += "LEFT JOIN WF_WorkflowRelations WR2 ON A.WF_WorkflowRelations_ID = WR2.RowID" & vbCrLf
            ' Table :  WF_WorkflowFix_Function
            Fields += "LEFT JOIN WF_WorkflowFix_Function WFF2 ON WR2.WF_WorkflowFix_Function_ID_Left = WFF2.RowID" & vbCrLf
            ' Table :  SC_Roles
            Fields += "LEFT JOIN SC_Roles R2 ON PS.SC_Roles_ID_Reciver = R2.RowID" & vbCrLf
            ' Table :  SC_UserInfo
            Fields += "LEFT JOIN SC_UserInfo U2 ON PS.SC_UserInfo_ID_Reciver = U2.RowID" & vbCrLf


            ' The fixed filters are bound to parameters set from the session and enums below. Only
            ' Where_ and _IsActive enter the query as text.
            Fields += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Only steps whose own status equals the enum's Active value are listed.
            Fields += "AND (A.WF_Fix_ProcessStepStatus_ID = @WF_Fix_ProcessStepStatus_ID)" & vbCrLf
            ' Receiver test: either the step names this user, or it names no user and its role is
            ' one the user holds in SC_UserInfoRoles. For example, user 5 with roles 2 and 3 sees
            ' a step with user NULL and role 3, but not a step with user 7 and role 3, because a
            ' named user overrides the role.
            Fields += "AND ((A.SC_UserInfo_ID_Reciver = @SC_UserInfo_ID_Reciver) OR (A.SC_UserInfo_ID_Reciver IS NULL AND A.SC_Roles_ID_Reciver IN(SELECT UIR.SC_Roles_ID FROM SC_UserInfoRoles UIR WHERE UIR.SC_UserInfo_ID = @SC_UserInfo_ID_Reciver)) )" & vbCrLf
            ' Tested on P, which comes from a LEFT JOIN. Steps whose process row is missing
            ' therefore drop out, since a comparison with NULL is never true.
            Fields += "AND (P.WF_Fix_ProcessStatus_ID = @WF_Fix_ProcessStatus_ID)" & vbCrLf
            ' Empty when IsActive_ is All; the line break is still added.
            Fields += _IsActive & vbCrLf
            Fields += vbCrLf

            queryString = ""
            ' With READ UNCOMMITTED for this batch, the read takes no shared locks and is not
            ' blocked by writers. It may return rows from transactions that later roll back.
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT * FROM " & vbCrLf
            ' The whole inner query becomes derived table Q so the caller's Where_ can test the
            ' aliased columns. Every column name produced by the inner SELECT must therefore be
            ' distinct.
            queryString += "(" & Fields & ")Q" & vbCrLf
            ' WHERE (1=1) lets Where_ be empty or begin with AND. Where_ is inserted verbatim, for
            ' example "AND (Q.WF_Process_ID = 12)", so it must be valid SQL in that position.
            queryString += "WHERE (1=1) " & vbCrLf
            queryString += Where_ & vbCrLf
            queryString += vbCrLf

            Fconnection.Open()
            With Fcommand
                .Connection = Fconnection
                .CommandType = CommandType.Text
                .CommandText = queryString
                With .Parameters
                    ' The session supplies the company and user, and both statuses are fixed to
                    ' their enum Active values, so no value of Where_ can widen the result to
                    ' inactive steps or processes.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' This one parameter feeds both halves of the receiver test: the direct user
                    ' match and the SC_UserInfoRoles lookup.
                    .AddWithValue("@SC_UserInfo_ID_Reciver", CurrentUserInfo_.RowID)
                    .AddWithValue("@WF_Fix_ProcessStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStatus.Active)
                    .AddWithValue("@WF_Fix_ProcessStepStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStepStatus.Active)
                End With
            End With

            FDataAdapter.SelectCommand = Fcommand

            FDataAdapter.Fill(Fdataset)
        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = ClassFullName_
            Throw

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_
            Throw

        Finally
            Fcommand.Dispose()
            FDataAdapter.Dispose()
            If Fconnection.State = ConnectionState.Open Then Fconnection.Close()
        End Try

        ' Tables(0) holds the single result set of the outer SELECT.
        Return Fdataset.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the WF_Process_ID of one step, read on a separate connection. Failures are recorded
    ''' in Err_ under this method's full name and not rethrown. The Get_ methods that follow share
    ''' this shape and differ only in the selected column and the joins.
    ''' </summary>
    Public Function Get_WF_Process_ID(ByVal RowID_ As Long) As Long
        ' A failed query leaves -1 here, so callers should compare the result with -1 before using
        ' it as an ID.
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            ' The same READ UNCOMMITTED setting as the inbox query. A row written by an
            ' uncommitted transaction on Connection_ is visible here, even though this runs on
            ' another connection, and the read does not wait on that transaction's locks.
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT A.WF_Process_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                ' CommandTimeout is in seconds, so 2000 allows more than half an hour before
                ' SqlClient gives up.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' ExecuteScalar returns the first column of the first row: Nothing when no step has
            ' this RowID, and DBNull when the column is NULL. Either goes to GetNumericValue with
            ' -1 as its fallback argument, and the result is converted to Long.
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Process_ID"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Process_ID"

        Finally
            ' The command is released by dropping the reference. The connection is closed only if
            ' it was opened.
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns RecordRowID_Previous of one step, following the same pattern and -1 convention as
    ''' Get_WF_Process_ID.
    ''' </summary>
    Public Function Get_RecordRowID_Previous(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT A.RecordRowID_Previous " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_RecordRowID_Previous"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_RecordRowID_Previous"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns the link to the preceding step. Calling it again on the returned ID walks one more
    ''' step back along the process, so check the result against -1 before each call.
    ''' </summary>
    Public Function Get_WF_ProcessStep_ID_Previous(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT A.WF_ProcessStep_ID_Previous " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_ProcessStep_ID_Previous"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_ProcessStep_ID_Previous"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns the recorded result of one step, the value that Update_WF_Fix_ProcessStepResult_ID
    ''' writes.
    ''' </summary>
    Public Function Get_WF_Fix_ProcessStepResult_ID(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT A.WF_Fix_ProcessStepResult_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_ProcessStepResult_ID"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_ProcessStepResult_ID"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Reads WF_Fix_AcceptCondition_ID from the step's workflow relation, not from the step row.
    ''' Because of the INNER JOIN, a step whose relation row is missing yields no row and takes the
    ''' fallback path.
    ''' </summary>
    Public Function Get_WF_Fix_AcceptCondition_ID(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT WFR.WF_Fix_AcceptCondition_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_AcceptCondition_ID"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_AcceptCondition_ID"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns the left end of the step's relation as a WF_WorkflowFix_Function row ID. The inbox
    ''' query uses this end for the _Previous function name.
    ''' </summary>
    Public Function Get_WF_WorkflowFix_Function_ID_Left(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT WFR.WF_WorkflowFix_Function_ID_Left " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_WorkflowFix_Function_ID_Left"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_WorkflowFix_Function_ID_Left"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns the right end of the step's relation. The inbox query uses this end for the _Current
    ''' function columns.
    ''' </summary>
    Public Function Get_WF_WorkflowFix_Function_ID_Right(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT WFR.WF_WorkflowFix_Function_ID_Right " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_WorkflowFix_Function_ID_Right"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_WorkflowFix_Function_ID_Right"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Goes one level past Get_WF_WorkflowFix_Function_ID_Left, from the left
    ''' WF_WorkflowFix_Function row to its WF_Fix_Function_ID. Every link is an INNER JOIN, so a
    ''' break anywhere in the chain gives no row.
    ''' </summary>
    Public Function Get_WF_Fix_Function_ID_Left(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT WFFF.WF_Fix_Function_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowFix_Function WFFF ON WFR.WF_WorkflowFix_Function_ID_Left = WFFF.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_Function_ID_Left"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_Function_ID_Left"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Works like the left version but through WF_WorkflowFix_Function_ID_Right. For the same step
    ''' it matches WF_Fix_Function_ID_Current in the inbox query.
    ''' </summary>
    Public Function Get_WF_Fix_Function_ID_Right(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT WFFF.WF_Fix_Function_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowFix_Function WFFF ON WFR.WF_WorkflowFix_Function_ID_Right = WFFF.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_Function_ID_Right"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_Function_ID_Right"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Follows three joins (relation, left function mapping, then WF_Fix_Function) to reach the
    ''' function's WF_Fix_FunctionType_ID.
    ''' </summary>
    Public Function Get_WF_Fix_FunctionType_ID_Left(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT FF.WF_Fix_FunctionType_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowFix_Function WFFF ON WFR.WF_WorkflowFix_Function_ID_Left = WFFF.RowID" & vbCrLf
            queryString += "INNER JOIN WF_Fix_Function FF ON WFFF.WF_Fix_Function_ID = FF.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_FunctionType_ID_Left"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_FunctionType_ID_Left"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' The right-hand counterpart of the left function-type lookup. It matches
    ''' WF_Fix_FunctionType_ID_Current in the inbox query.
    ''' </summary>
    Public Function Get_WF_Fix_FunctionType_ID_Right(ByVal RowID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT FF.WF_Fix_FunctionType_ID " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbCrLf
            queryString += "INNER JOIN WF_WorkflowFix_Function WFFF ON WFR.WF_WorkflowFix_Function_ID_Right = WFFF.RowID" & vbCrLf
            queryString += "INNER JOIN WF_Fix_Function FF ON WFFF.WF_Fix_Function_ID = FF.RowID" & vbCrLf
            queryString += "WHERE (A.RowID = @RowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_FunctionType_ID_Right"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_WF_Fix_FunctionType_ID_Right"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Counts the steps of one process whose status column equals 1, with no company filter. It
    ''' returns the count, 0 when there are none, or -1 on failure, so 0 and -1 mean different
    ''' things.
    ''' </summary>
    Public Function Get_Count_UnderProcess(ByVal WF_Process_ID_ As Long) As Long
        Dim fresult As Long = -1
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT COUNT(*) " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "WHERE (A.WF_Process_ID = @WF_Process_ID)" & vbCrLf
            ' A literal 1 is compared directly here, not the WF_Fix_ProcessStepStatus value bound
            ' as a parameter in the other queries.
            queryString += "AND (A.WF_Fix_ProcessStepStatus_ID = 1)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandType = CommandType.Text
                .CommandText = queryString
                .Parameters.AddWithValue("@WF_Process_ID", WF_Process_ID_)
            End With
            fresult = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1))

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_Count_UnderProcess"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Get_Count_UnderProcess"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Returns True when the current company has at least one active step, in an active process,
    ''' whose relation's left end maps to the given WF_Fix_Function and which carries RecordRowID_.
    ''' An error records Err_ and returns False, the same answer as "none found".
    ''' </summary>
    Public Function Is_Work_UnderProcess(ByVal WF_Fix_Function_ID_ As Long, ByVal RecordRowID_ As Long) As Boolean
        Dim fresult As Boolean = False
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT COUNT(*) " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "LEFT JOIN WF_Process P ON A.WF_Process_ID = P.RowID" & vbCrLf
            queryString += "LEFT JOIN WF_WorkflowRelations WR ON A.WF_WorkflowRelations_ID = WR.RowID" & vbCrLf
            ' Although these are LEFT JOINs, the WHERE clause tests WFFL and P columns. Steps
            ' without a matching relation, function mapping or process are therefore excluded, as
            ' with inner joins.
            queryString += "LEFT JOIN WF_WorkflowFix_Function WFFL on WR.WF_WorkflowFix_Function_ID_Left = WFFL.RowID" & vbCrLf
            queryString += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            queryString += "AND (WFFL.WF_Fix_Function_ID = @WF_Fix_Function_ID)" & vbCrLf
            queryString += "AND (A.WF_Fix_ProcessStepStatus_ID = @WF_Fix_ProcessStepStatus_ID )" & vbCrLf
            queryString += "AND (P.WF_Fix_ProcessStatus_ID = @WF_Fix_ProcessStatus_ID)" & vbCrLf
            queryString += "AND (A.RecordRowID = @RecordRowID)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandType = CommandType.Text
                .CommandText = queryString
                With .Parameters
                    ' The company comes from the session. Both statuses are enum values, which
                    ' AddWithValue sends as their underlying integers.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@WF_Fix_ProcessStepStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStepStatus.Active)
                    .AddWithValue("@WF_Fix_ProcessStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStatus.Active)
                    .AddWithValue("@RecordRowID", RecordRowID_)
                    .AddWithValue("@WF_Fix_Function_ID", WF_Fix_Function_ID_)
                End With
            End With
            ' COUNT(*) always returns exactly one row, so the -1 fallback matters only if reading
            ' the value fails. A count above zero gives True.
            If Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1)) > 0 Then fresult = True

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Is_Work_UnderProcess"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Is_Work_UnderProcess"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

    ''' <summary>
    ''' Runs the same test as Is_Work_UnderProcess, but matches on RecordRowID_Previous instead of
    ''' RecordRowID. Error handling and the False default are the same.
    ''' </summary>
    Public Function Is_Work_Sended(ByVal WF_Fix_Function_ID_ As Long, ByVal RecordRowID_Previous_ As Long) As Boolean
        Dim fresult As Boolean = False
        Dim fconnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Fcommand As New SqlClient.SqlCommand

        Try
            Dim queryString As String

            queryString = ""
            queryString += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            queryString += "SELECT COUNT(*) " & vbCrLf
            queryString += "FROM WF_ProcessStep A" & vbCrLf
            queryString += "LEFT JOIN WF_Process P ON A.WF_Process_ID = P.RowID" & vbCrLf
            queryString += "LEFT JOIN WF_WorkflowRelations WR ON A.WF_WorkflowRelations_ID = WR.RowID" & vbCrLf
            queryString += "LEFT JOIN WF_WorkflowFix_Function WFFL on WR.WF_WorkflowFix_Function_ID_Left = WFFL.RowID" & vbCrLf
            queryString += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            queryString += "AND (WFFL.WF_Fix_Function_ID = @WF_Fix_Function_ID)" & vbCrLf
            queryString += "AND (A.WF_Fix_ProcessStepStatus_ID = @WF_Fix_ProcessStepStatus_ID )" & vbCrLf
            queryString += "AND (P.WF_Fix_ProcessStatus_ID = @WF_Fix_ProcessStatus_ID)" & vbCrLf
            ' This is the only condition that differs from Is_Work_UnderProcess, so a change to
            ' the shared filters has to be made in both queries.
            queryString += "AND (A.RecordRowID_Previous = @RecordRowID_Previous)" & vbCrLf
            queryString += vbCrLf

            fconnection.Open()
            With Fcommand
                .Connection = fconnection
                .CommandType = CommandType.Text
                .CommandText = queryString
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@WF_Fix_ProcessStepStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStepStatus.Active)
                    .AddWithValue("@WF_Fix_ProcessStatus_ID", ERP_Common.Enums.WF_Fix_ProcessStatus.Active)
                    .AddWithValue("@RecordRowID_Previous", RecordRowID_Previous_)
                    .AddWithValue("@WF_Fix_Function_ID", WF_Fix_Function_ID_)
                End With
            End With
            ' A positive count gives True. Zero, or the -1 fallback, leaves the method returning
            ' False.
            If Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(Fcommand.ExecuteScalar, -1)) > 0 Then fresult = True

        Catch servExc As SqlClient.SqlException
            Err_.ErrDesc = servExc.Message
            Err_.ErrNumber = Err.Number & "/" & servExc.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Is_Work_Sended"

        Catch Exc As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_ProcessStep.Is_Work_Sended"

        Finally
            Fcommand = Nothing
            If fconnection.State = ConnectionState.Open Then fconnection.Close()
        End Try

        Return fresult
    End Function

#End Region

End Class
End Namespace
