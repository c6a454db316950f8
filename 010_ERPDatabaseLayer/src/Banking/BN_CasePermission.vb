Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports System.ComponentModel
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Banking
Public Class BN_CasePermission
    ''' <summary>
    ''' Prefix that is joined with a method name into Err_.ErrRutine, so a recorded error names its
    ''' routine, e.g. "ERP_DatabaseLayer.Banking.BN_CasePermission.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_CasePermission."
    ''' <summary>
    ''' Table used by every command in this class; Select_All also joins it as alias A.
    ''' </summary>
    Public Const TableName_ As String = "BN_CasePermission"
    '############################
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SC_UserInfo_ID_Requester As String = "SC_UserInfo_ID_Requester"
    Public Const FDateRequest As String = "FDateRequest"
    Public Const BN_Fix_CasePermissionType_ID As String = "BN_Fix_CasePermissionType_ID"
    Public Const BN_Account_ID As String = "BN_Account_ID"
    Public Const MaximumPrice As String = "MaximumPrice"
    Public Const SC_UserInfo_ID_Accepter As String = "SC_UserInfo_ID_Accepter"
    Public Const FDateAccept As String = "FDateAccept"
    Public Const BN_Fix_CasePermissionStatus_ID As String = "BN_Fix_CasePermissionStatus_ID"
    Public Const FDateUse As String = "FDateUse"
    Public Const BalanceInRequestTime As String = "BalanceInRequestTime"
    Public Const AlarmInRequestTime As String = "AlarmInRequestTime"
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
    Public Const ComputerNameInsert As String = "ComputerNameInsert"
    Public Const ComputerNameUpdate As String = "ComputerNameUpdate"
    Public Const IsTransfered As String = "IsTransfered"
    Public Const Transfer_UserName As String = "Transfer_UserName"
    '############################   
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection
    '############################
    Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    '############################
    Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
    '############################
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '############################
    Public Sub New()
    End Sub
    '############################
    Public Function Insert_(ByVal SC_UserInfo_ID_Requester_ As Long, _
    ByVal FDateRequest_ As String, _
    ByVal BN_Fix_CasePermissionType_ID_ As Integer, _
    ByVal BN_Account_ID_ As Object, _
    ByVal MaximumPrice_ As Decimal, _
    ByVal BN_Fix_CasePermissionStatus_ID_ As Integer, _
    ByVal BalanceInRequestTime_ As Decimal, _
    ByVal AlarmInRequestTime_ As String, _
    ByVal RowDesc_ As String, _
    ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim flag As Boolean = False
        Dim command As New SqlCommand
        Try
            ' -1 means no account. BN_Account_ID_ is an Object so it can be swapped for
            ' DBNull.Value and stored as NULL; e.g. 12 is written as 12, while -1 becomes NULL.
            If (BN_Account_ID_ = -1) Then
                BN_Account_ID_ = DBNull.Value
            End If

            ' Company, inserting user, date, time and machine name come from the session and the
            ' environment, not from the caller's arguments.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.MyFormatTime()
            Dim _ComputerNameInsert As String = My.Computer.Name
            Dim Fields(), Values() As Object
            ' Fields and Values are parallel: column Fields(i) receives Values(i). Both are sized
            ' 14, which gives 15 slots (0 to 14), so a new column must go at the same index in
            ' each array.
            ReDim Fields(14)
            Fields(0) = GN_Company_ID
            Fields(1) = SC_UserInfo_ID_Requester
            Fields(2) = FDateRequest
            Fields(3) = BN_Fix_CasePermissionType_ID
            Fields(4) = BN_Account_ID
            Fields(5) = MaximumPrice
            Fields(6) = BN_Fix_CasePermissionStatus_ID
            Fields(7) = BalanceInRequestTime
            Fields(8) = AlarmInRequestTime
            Fields(9) = RowDesc
            Fields(10) = InsertedBy
            Fields(11) = FDateInsert
            Fields(12) = FTimeInsert
            Fields(13) = UniqueIdentifierValue
            Fields(14) = ComputerNameInsert

            ReDim Values(14)
            Values(0) = _GN_Company_ID
            Values(1) = SC_UserInfo_ID_Requester_
            Values(2) = FDateRequest_
            Values(3) = BN_Fix_CasePermissionType_ID_
            Values(4) = BN_Account_ID_
            Values(5) = MaximumPrice_
            Values(6) = BN_Fix_CasePermissionStatus_ID_
            Values(7) = BalanceInRequestTime_
            Values(8) = AlarmInRequestTime_
            Values(9) = RowDesc_
            Values(10) = _InsertedBy
            Values(11) = _FDateInsert
            Values(12) = _FTimeInsert
            Values(13) = UniqueIdentifierValue_
            Values(14) = _ComputerNameInsert

            ' The builder's command replaces the one created above, and it still needs the
            ' connection and transaction attached before it can run.
            command = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)


            command.Connection = Connection_
            ' Attaching Transaction_ makes the insert part of the caller's transaction, so it
            ' commits or rolls back together with the caller's other work.
            command.Transaction = Transaction_
            ' 60 * 5 gives a timeout of 300 seconds.
            command.CommandTimeout = 60 * 5
            command.ExecuteNonQuery()
            ' True means the statement ran. On a failure this line is skipped, a Catch runs, and
            ' the function ends with the default False.
            Return True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on both success and failure, disposing whichever command the variable holds at
            ' that point.
            command.Dispose()
        End Try
    End Function
    '############################
    Public Function Update_BN_Fix_CasePermissionStatus_ID(ByVal RowID_ As Long, _
    ByVal BN_Fix_CasePermissionStatus_ID_ As Integer, _
    ByVal SC_UserInfo_ID_Accepter_ As Long, _
    ByVal FDateAccept_ As String) As Boolean
        Dim flag As Boolean = False
        Dim command As New SqlCommand
        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.MyFormatTime()
            ' These two values are SQL expressions tagged with the <<Sql_Keyword>> marker rather
            ' than plain data: the server clock, and the row's current RowUpdateVersion plus one
            ' (e.g. 3 becomes 4). How the marker is turned into SQL is up to SQL_Builder.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim _ComputerNameUpdate As String = My.Computer.Name

            Dim Fields(), Values() As Object
            ReDim Fields(8)
            ' Status, accepter and accept date are written in one statement, so the decision and
            ' who made it are stored together.
            Fields(0) = BN_Fix_CasePermissionStatus_ID
            Fields(1) = SC_UserInfo_ID_Accepter
            Fields(2) = FDateAccept
            Fields(3) = UpdatedBy
            Fields(4) = FDateUpdate
            Fields(5) = FTimeUpdate
            Fields(6) = UpdateServerDateTime
            Fields(7) = RowUpdateVersion
            Fields(8) = ComputerNameUpdate

            ReDim Values(8)
            Values(0) = BN_Fix_CasePermissionStatus_ID_
            Values(1) = SC_UserInfo_ID_Accepter_
            Values(2) = FDateAccept_
            Values(3) = _UpdatedBy
            Values(4) = _FDateUpdate
            Values(5) = _FTimeUpdate
            Values(6) = _UpdateServerDateTime
            Values(7) = _RowUpdateVersion
            Values(8) = _ComputerNameUpdate
            ' The condition names the parameter @RowID, which is bound only after the command is
            ' built; both places must use the same name.
            command = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @" & RowID & ")")

            command.Connection = Connection_
            command.Transaction = Transaction_

            command.Parameters.AddWithValue("@RowID", RowID_)
            command.ExecuteNonQuery()
            ' Returns True even when no row has that RowID, because the affected-row count is not
            ' checked.
            Return True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_BN_Fix_CasePermissionStatus_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_BN_Fix_CasePermissionStatus_ID"
        Finally
            command.Dispose()
        End Try
    End Function
    '############################
    Public Function Update_FDateUse(ByVal RowID_ As Long, _
    ByVal FDateUse_ As String) As Boolean
        Dim flag As Boolean = False
        Dim command As New SqlCommand
        Try
            ' Recording a use date also sets the status to 4 in the same statement, whatever the
            ' status was before.
            Dim _BN_Fix_CasePermissionStatus_ID As Integer = 4

            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.MyFormatTime()
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim _ComputerNameUpdate As String = My.Computer.Name

            Dim Fields(), Values() As Object
            ReDim Fields(7)
            Fields(0) = BN_Fix_CasePermissionStatus_ID
            Fields(1) = FDateUse
            Fields(2) = UpdatedBy
            Fields(3) = FDateUpdate
            Fields(4) = FTimeUpdate
            Fields(5) = UpdateServerDateTime
            Fields(6) = RowUpdateVersion
            Fields(7) = ComputerNameUpdate

            ReDim Values(7)
            Values(0) = _BN_Fix_CasePermissionStatus_ID
            Values(1) = FDateUse_
            Values(2) = _UpdatedBy
            Values(3) = _FDateUpdate
            Values(4) = _FTimeUpdate
            Values(5) = _UpdateServerDateTime
            Values(6) = _RowUpdateVersion
            Values(7) = _ComputerNameUpdate
            ' Uses the same row match as the status update, with @RowID bound after the command is
            ' built. No timeout is set here, so SqlCommand's default of 30 seconds applies.
            command = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @" & RowID & ")")

            command.Connection = Connection_
            command.Transaction = Transaction_

            command.Parameters.AddWithValue("@RowID", RowID_)
            command.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_FDateUse"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_FDateUse"
        Finally
            command.Dispose()
        End Try
    End Function
    '############################
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim flag As Boolean = False
        Dim command As New SqlCommand
        Try
            ' The delete condition is given as a single column/value pair, matching RowID to
            ' RowID_.
            Dim FieldsOrg(), ValuesOrg() As Object
            ReDim FieldsOrg(0)
            FieldsOrg(0) = RowID

            ReDim ValuesOrg(0)
            ValuesOrg(0) = RowID_
            command = SQL_Builder.Build_Delete_Command(TableName_, FieldsOrg, ValuesOrg)

            command.Connection = Connection_
            command.Transaction = Transaction_

            ' Timeout of 300 seconds, the same as Insert_.
            command.CommandTimeout = 60 * 5
            command.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            command.Dispose()
        End Try
    End Function
    '############################
    Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        ' Each call opens a separate connection, so this read runs outside Transaction_; the
        ' connection is closed in Finally.
        Dim cn As New SqlConnection(CnString)
        Dim com As New SqlCommand

        Try
            cn.Open()
            ' The builder receives the condition text with the @RowID placeholder, and the value
            ' is bound below.
            com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            com.Connection = cn
            ' 60 * 100 gives a timeout of 6000 seconds.
            com.CommandTimeout = 60 * 100
            com.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = com
            da.Fill(ds)
        Catch exp As SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            com.Dispose()
            da.Dispose()
            ' Closes the connection only if Open succeeded, so a failed Open does not raise a
            ' second error here.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' If Fill never ran, e.g. because the connection failed, the DataSet has no tables. In
        ' that case an empty table named after TableName_ is returned instead of Nothing, and
        ' callers check Err_ for the cause.
        If ds.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds.Tables(0)
    End Function
    '############################
    Function Select_All(ByVal IsActive_ As IsActive, _
    ByVal IsFilterTop100_ As Boolean, _
    ByVal BN_Account_ID_ As Long, _
    ByVal SC_UserInfo_ID_Requester_ As Long, _
    ByVal BN_Fix_CasePermissionStatus_IDs_ As String, Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim com As New SqlCommand

        Try
            '------------------------------------
            '------------------------------------
            Dim IsActive_Where_ As String = ""
            ' All_ adds no condition. Active_ and InActive_ add "and (A.IsActive=1)" or "=0",
            ' which is appended after the other filters in the inner WHERE.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All_
                    IsActive_Where_ = ""
                Case ERP_Common.Enums.IsActive.Active_
                    IsActive_Where_ = "and (" & "A." & IsActive & "=1)"
                Case ERP_Common.Enums.IsActive.InActive_
                    IsActive_Where_ = "and (" & "A." & IsActive & "=0)"
            End Select

            '------------------------------------
            Dim SQL_Select_, SQL_From_, SQL_Where_ As String
            '------------------------------------
            '------------------------------------
            SQL_Select_ = ""

            SQL_Select_ += "SELECT " & vbCrLf
            ' TOP(100), together with ORDER BY A.RowID DESC below, returns the 100 rows with the
            ' highest RowIDs.
            If IsFilterTop100_ Then
                SQL_Select_ += "TOP(100)" & vbCrLf
            End If
            ' A.* brings every table column. Each _N column adds a readable name from a lookup;
            ' e.g. SC_UserInfo_ID_Requester_N is the requester's RowName.
            SQL_Select_ += "A.*" & vbCrLf
            SQL_Select_ += ",U3.RowName AS " & SC_UserInfo_ID_Requester & "_N" & vbCrLf
            SQL_Select_ += ",U4.RowName AS " & SC_UserInfo_ID_Accepter & "_N" & vbCrLf
            SQL_Select_ += ",FCPS.Caption AS " & BN_Fix_CasePermissionStatus_ID & "_N" & vbCrLf
            SQL_Select_ += ",FCPT.Caption AS " & BN_Fix_CasePermissionType_ID & "_N" & vbCrLf
            SQL_Select_ += ",BA.AccountNo" & vbCrLf
            SQL_Select_ += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SQL_Select_ += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SQL_Select_ += ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf
            SQL_Select_ += ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf

            '------------------------------------
            SQL_From_ = ""
            SQL_From_ += "FROM " & TableName_ & " A " & vbCrLf
            ' Every join is LEFT, so a record whose user, status, type or account has no match
            ' still appears, with NULL in the joined columns.
            SQL_From_ += "LEFT JOIN SC_UserInfo U3 ON A." & SC_UserInfo_ID_Requester & " = U3.RowID" & vbCrLf
            SQL_From_ += "LEFT JOIN SC_UserInfo U4 ON A." & SC_UserInfo_ID_Accepter & " = U4.RowID" & vbCrLf
            SQL_From_ += "LEFT JOIN BN_Fix_CasePermissionStatus FCPS ON A." & BN_Fix_CasePermissionStatus_ID & " = FCPS.RowID" & vbCrLf
            SQL_From_ += "LEFT JOIN BN_Fix_CasePermissionType FCPT ON A." & BN_Fix_CasePermissionType_ID & " = FCPT.RowID" & vbCrLf

            ' The account number comes from BN_Account. The chain account, default owner, customer
            ' and person supplies GN_Person_ID_C and GN_Person_ID_N.
            SQL_From_ += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            ' Only owners flagged as default are joined. If an account had several flagged owners,
            ' its row would appear once per owner.
            SQL_From_ += "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SQL_From_ += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SQL_From_ += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            
            SQL_From_ += "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
            SQL_From_ += "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf
            '------------------------------------
            SQL_Where_ = ""

            ' Rows are always limited to the current company.
            SQL_Where_ += "WHERE (" & "A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf

            ' For both account and requester, -1 means no filter; any other value adds an equality
            ' test on that column's parameter.
            If BN_Account_ID_ <> -1 Then
                SQL_Where_ += "AND (" & "A." & BN_Account_ID & " = @" & BN_Account_ID & ")" & vbCrLf
            End If

            If SC_UserInfo_ID_Requester_ <> -1 Then
                SQL_Where_ += "AND (" & "A." & SC_UserInfo_ID_Requester & " = @" & SC_UserInfo_ID_Requester & ")" & vbCrLf
            End If
            ' The status list is placed into IN(...) exactly as given; e.g. "1,3" yields IN(1,3).
            ' Nothing or a blank string adds no status filter.
            If BN_Fix_CasePermissionStatus_IDs_ IsNot Nothing AndAlso BN_Fix_CasePermissionStatus_IDs_.Trim.Length > 0 Then
                SQL_Where_ += "AND (" & "A." & BN_Fix_CasePermissionStatus_ID & " IN(" & BN_Fix_CasePermissionStatus_IDs_ & "))" & vbCrLf
            End If
            SQL_Where_ += IsActive_Where_ & vbCrLf


            ' ORDER BY is added only together with TOP, because SQL Server rejects ORDER BY inside
            ' a derived table unless TOP or a similar clause is present.
            If (IsFilterTop100_) Then
                SQL_Where_ += "ORDER BY A.RowID DESC" + vbCrLf
            End If
            '------------------------------------
            'Make Final SQL Statement
            '------------------------------------
            Dim SQL_ As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks held by other
            ' transactions, so it can return rows that are not yet committed.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ filter on computed aliases such as
            ' GN_Person_ID_N, which the inner WHERE could not reference.
            SQL_ += "(" & SQL_Select_ & SQL_From_ & SQL_Where_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            ' Where_ is appended after WHERE (1=1), so it must be empty or start with AND or OR.
            SQL_ += Where_ & vbCrLf
            SQL_ += "" & vbCrLf

            cn.Open()
            With com
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = SQL_
                With .Parameters()
                    ' All three parameters are bound on every call, even when the -1 checks left
                    ' their conditions out. The company value comes from the session, matching the
                    ' mandatory company filter.
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .AddWithValue("@SC_UserInfo_ID_Requester", SC_UserInfo_ID_Requester_)
                End With
            End With
            da.SelectCommand = com
            da.Fill(ds)
        Catch exp As SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Uses the same empty-table fallback as Select_By_RowID when Fill did not produce a table.
        If ds.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds.Tables(0)
    End Function
    '############################
    Function Get_MaximumPrice(ByVal RowID_ As Long) As Decimal
        ' Starts at 0, so a failure before the lookup completes also yields 0.
        Get_MaximumPrice = 0
        Dim cn As New SqlConnection(CnString)
        Dim com As New SqlCommand

        Try
            '------------------------------------
            '------------------------------------
            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT A.MaximumPrice " & vbCrLf
            SQL_ += "FROM BN_CasePermission A" & vbCrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            cn.Open()
            With com
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns the first column of the first row, or Nothing when no row
                ' matches. GetNumericValue is given 0D as the fallback.
                Get_MaximumPrice = GetNumericValue(.ExecuteScalar(), 0D)
            End With
        Catch exp As SqlException
            Err_.ErrDesc = exp.Message
            Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_MaximumPrice"
        Catch exp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_MaximumPrice"
        Finally
            ' The command is released only by clearing the reference; the connection is closed
            ' only if it reached the Open state.
            com = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function
    '############################
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Errors left by earlier calls are cleared first, so Err_ reflects only this check. In the
        ' code shown, the result then becomes True for any RowID_, so the message branch is not
        ' reached.
        CanEdit = False
        Err_.ClearErr()

        '----------------------------------
        '----------------------------------
        CanEdit = True

        '----------------------------------
        '----------------------------------
        If CanEdit = False And IsShowErrMsg_ Then Err_.MsgErr()
    End Function
    '############################
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Follows the same pattern as CanEdit: Err_ is cleared and the result then becomes True
        ' for any RowID_, so no message is shown whatever IsShowErrMsg_ is.
        CanDelete = False
        Err_.ClearErr()

        '----------------------------------
        '----------------------------------
        CanDelete = True

        '----------------------------------
        '----------------------------------
        If CanDelete = False And IsShowErrMsg_ Then Err_.MsgErr()
    End Function
    '############################
End Class
End Namespace
