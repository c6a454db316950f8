Imports ERP_Common
Imports WelmeviaLibrary

Namespace Banking
    ''' <summary>
    ''' Reads and writes the BN_LoanSMSConfig table, whose rows map an inclusive range of delayed
    ''' days (FromDays to ToDays) for one company to two SMS texts. Insert_, Update_ and Delete_ run
    ''' on the Connection and Transaction the caller supplies, so they join the caller's transaction
    ''' and never open or close that connection. The select and Get_ lookups instead open their own
    ''' connection from PublicVariables.CnString and close it in Finally. Company scope comes from
    ''' PublicVariables.CurrentCompanyInfo_ and the audit user from CurrentUserInfo_. No method
    ''' rethrows: each records the failure in PublicVariables.Err_ and returns a fallback of False,
    ''' an empty DataTable, "" or -1.
    ''' </summary>
    Public Class BN_LoanSMSConfig
        ''' <summary>
        ''' Prefixed to the method name in Err_.ErrRutine, so the recorded error names the routine
        ''' that failed, e.g. "...BN_LoanSMSConfig.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanSMSConfig."

        Public Const TableName_ As String = "BN_LoanSMSConfig"

        ''' <summary>
        ''' These column-name constants are passed as column lists to WelmeviaSQL.SQL_Builder, so
        ''' each must match the table's column name exactly. Get_DaysBetweenSMS names its
        ''' DaysBetweenSMS column inline instead.
        ''' </summary>
        Public Const [RowID] = "RowID"
        Public Const [GN_Company_ID] = "GN_Company_ID"
        Public Const [FromDays] = "FromDays"
        Public Const [ToDays] = "ToDays"
        Public Const [SMS_Text_1] = "SMS_Text_1"
        Public Const [SMS_Text_2] = "SMS_Text_2"
        Public Const [IsActive] = "IsActive"
        Public Const [RowDesc] = "RowDesc"
        Public Const [InsertedBy] = "InsertedBy"
        Public Const [UpdatedBy] = "UpdatedBy"
        Public Const [FDateInsert] = "FDateInsert"
        Public Const [FDateUpdate] = "FDateUpdate"
        Public Const [FTimeInsert] = "FTimeInsert"
        Public Const [FTimeUpdate] = "FTimeUpdate"
        Public Const [InsertServerDateTime] = "InsertServerDateTime"
        Public Const [UpdateServerDateTime] = "UpdateServerDateTime"
        Public Const [RowUpdateVersion] = "RowUpdateVersion"
        Public Const [UniqueIdentifierValue] = "UniqueIdentifierValue"
        Public Const [IsTransfered] = "IsTransfered"
        Public Const [Transfer_UserName] = "Transfer_UserName"
        Public Const [Transfer_LoanNo] = "Transfer_LoanNo"

        ''' <summary>
        ''' Handed to every write command. When Connection_ has a pending SqlTransaction, SqlClient
        ''' requires the command to carry that same transaction, so the two properties must be set
        ''' as a matching pair.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Property Transaction() As SqlClient.SqlTransaction

            Get
                Return Me.Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Used only by Insert_, Update_ and Delete_, which never call Open; it must already be
        ''' open when they run. With the parameterless constructor it stays Nothing, and writes fail
        ''' into the catch blocks and return False unless this property is set first.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Property Connection() As SqlClient.SqlConnection

            Get
                Return Me.Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property

        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()
        End Sub

#Region "Insert"
        ''' <summary>
        ''' Callers pass only the SMS range and texts. The company, the inserting user, the Farsi
        ''' date string and the time stamp are read from shared state at call time. IsActive is not
        ''' in the column list, so this method does not write it.
        ''' </summary>
        Public Function Insert_(ByVal FromDays_ As Integer, ByVal ToDays_ As Integer, ByVal SMS_Text_1_ As String, _
        ByVal SMS_Text_2_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Stays False unless ExecuteNonQuery completes without throwing; callers then read
            ' PublicVariables.Err_ for the reason.
            Dim Res_ As Boolean = False
            Dim _Cmd As New SqlClient.SqlCommand

            Try
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' _ColumnsName and _Values are parallel arrays: the name at position i receives
                ' the value at position i. For example, index 1 pairs FromDays with FromDays_.
                ' Reordering or adding to one array without the other writes values into the wrong
                ' columns.
                Dim _ColumnsName As Object() = {GN_Company_ID, FromDays, ToDays, SMS_Text_1, _
                SMS_Text_2, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim _Values As Object() = {GN_Company_ID_, FromDays_, ToDays_, SMS_Text_1_, _
                SMS_Text_2_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                _Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _ColumnsName, _Values)

                _Cmd.Connection = Me.Connection_
                _Cmd.Transaction = Me.Transaction_
                ' 300 seconds, in place of the SqlCommand default of 30. Update_ does not set a
                ' timeout, so it keeps the default.
                _Cmd.CommandTimeout = 300
                _Cmd.ExecuteNonQuery()
                ' Success means only that no exception occurred; the affected-row count returned
                ' by ExecuteNonQuery is not checked.
                Res_ = True
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                ' ErrNumber becomes a composite string: VB's Err.Number, a slash, then the
                ' SqlException's ErrorCode. Anything parsing ErrNumber must expect this form for
                ' SQL failures and a plain number otherwise.
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Exp As Exception
                ' For non-SQL exceptions, VB fills the Err object from the caught exception, so
                ' Err.Description and Err.Number describe this failure.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Only the command is disposed. The connection and transaction belong to the
                ' caller and remain open for its later steps or commit.
                _Cmd.Dispose()
            End Try
            Return Res_
        End Function
#End Region

#Region "Update"
        ''' <summary>
        ''' Rewrites the editable fields of one row by RowID and stamps it with the current user,
        ''' Farsi date and time. GN_Company_ID, InsertedBy and the insert stamps are not in the
        ''' column list, so an update cannot move a row to another company or change who created it.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal FromDays_ As Integer, ByVal ToDays_ As Integer, ByVal SMS_Text_1_ As String, _
        ByVal SMS_Text_2_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            Dim Res_ As Boolean = False
            Dim _Cmd As New SqlClient.SqlCommand

            Try
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two strings hold SQL expressions behind a marker prefix and are passed to
                ' Build_Update_Command. They set UpdateServerDateTime to the server's clock and
                ' add one to the row's stored RowUpdateVersion, so a row at version 3 ends at 4.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim _ColumnsName As Object() = {FromDays, ToDays, SMS_Text_1, SMS_Text_2, IsActive, _
                RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim _Values As Object() = {FromDays_, ToDays_, SMS_Text_1_, SMS_Text_2_, IsActive_, _
                RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The filter text names the placeholder @RowID, and its value is added below after
                ' the command is built. The placeholder and parameter names must stay identical.
                ' No company condition is applied, so RowID alone picks the row.
                _Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _ColumnsName, _Values, "(RowID = @RowID)")

                _Cmd.Connection = Me.Connection_
                _Cmd.Transaction = Me.Transaction_
                _Cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' If no row has this RowID, zero rows change and the method still returns True.
                _Cmd.ExecuteNonQuery()
                Res_ = True
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                _Cmd.Dispose()
            End Try
            Return Res_
        End Function
#End Region

#Region "Delete"
        ''' <summary>
        ''' Deletes by RowID only, with no company condition. The ExecuteNonQuery result is ignored,
        ''' so the method returns True whenever no exception occurs, even if no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim Res_ As Boolean = False
            Dim _Cmd As New SqlClient.SqlCommand

            Try
                ' A one-element pair of arrays: the RowID column name and its value, laid out in
                ' the same parallel form as the insert and update lists.
                Dim _ColumnsName As Object() = {RowID}

                Dim _Values As Object() = {RowID_}

                _Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _ColumnsName, _Values)

                _Cmd.Connection = Me.Connection_
                _Cmd.Transaction = Me.Transaction_
                _Cmd.CommandTimeout = 300
                _Cmd.ExecuteNonQuery()
                Res_ = True
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                _Cmd.Dispose()
            End Try
            Return Res_
        End Function
#End Region

#Region "Select"
#Region "Select_All"
        ''' <summary>
        ''' Returns the current company's rows plus the display names of the inserting and updating
        ''' users. IsActive_ filters on the active flag. TableWhere_ is applied inside the inner
        ''' query and Where_ to the wrapped result. Both strings are joined raw into the SQL text.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal TableWhere_ As String, ByVal Where_ As String) As DataTable
            Dim dc As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Dim Str_Select_Cmd As String
            Dim Str_Cmd_TableDef As String

            Try
                Dim IsActive_Str As String = ""
                ' Each enum value maps to an extra predicate on alias A. A value other than the
                ' three listed leaves IsActive_Str as "", which filters the same way as _All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._All
                        IsActive_Str = ""
                    Case ERP_Common.Enums.IsActive._True
                        IsActive_Str = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive._False
                        IsActive_Str = "and (A.IsActive=0)"
                End Select

                Str_Cmd_TableDef = ""
                Str_Cmd_TableDef = Str_Cmd_TableDef & "SELECT A.*" & vbNewLine
                ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no SC_UserInfo match. For
                ' example, a row never updated still appears, with UpdatedBy_N set to null.
                Str_Cmd_TableDef = Str_Cmd_TableDef & ",U1.RowName AS InsertedBy_N" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "FROM BN_LoanSMSConfig A " & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & IsActive_Str & vbNewLine
                ' Appended straight after the company and active predicates inside the subquery.
                ' It must therefore be empty or start with AND, and it can refer to A's columns.
                Str_Cmd_TableDef = Str_Cmd_TableDef & TableWhere_ & vbNewLine

                Str_Select_Cmd = ""
                ' READ UNCOMMITTED lets this read proceed past writers' locks, at the cost of
                ' possibly returning rows from transactions that have not committed.
                Str_Select_Cmd = Str_Select_Cmd & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "SELECT * FROM " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "(" & Str_Cmd_TableDef & ")Q" & vbNewLine
                ' (1=1) gives Where_ a fixed anchor, so it may be empty or begin with AND. It
                ' filters the outer alias Q and can use derived columns such as InsertedBy_N.
                Str_Select_Cmd = Str_Select_Cmd & "WHERE (1=1) " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & Where_ & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Select_Cmd
                ' The company is bound as a parameter, so the inner query only ever sees the
                ' current company's rows.
                cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                da.SelectCommand = cmd
                da.Fill(dc)
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                cmd.Dispose()
                da.Dispose()
                ' The connection is closed only if Open succeeded. If Open itself threw, there is
                ' nothing to close.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' If an error occurred before Fill, the DataSet has no tables, and an empty
            ' column-less DataTable is returned instead of Nothing. Only Err_ tells that case
            ' apart from a query with no matches.
            If dc.Tables.Count = 0 Then Return New DataTable
            Return dc.Tables(0)
        End Function
#End Region

#Region "Select_By_RowID"
        ''' <summary>
        ''' Builds its SELECT through SQL_Builder with a 2000-second timeout. It filters only by
        ''' RowID, with no company condition and no isolation-level statement, unlike Select_All.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim dc As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                cn.Open()
                cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(dc)
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            If dc.Tables.Count = 0 Then Return New DataTable
            Return dc.Tables(0)
        End Function
#End Region

#Region "Get_SMS_Text_1"
        ''' <summary>
        ''' Returns SMS_Text_1 of the current company's row whose range contains DelayedDays_. It
        ''' returns "" when no row matches or on error. Get_SMS_Text_2 repeats this query for the
        ''' second text, so changes to one should be mirrored in the other.
        ''' </summary>
        Public Function Get_SMS_Text_1(ByVal DelayedDays_ As Integer, ByVal Where_ As String) As String
            Dim Res_ As String = ""
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Dim Str_Select_Cmd As String
            Dim Str_Cmd_TableDef As String

            Try

                Str_Cmd_TableDef = ""
                Str_Cmd_TableDef = Str_Cmd_TableDef & "SELECT TOP(1) A.SMS_Text_1" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "FROM BN_LoanSMSConfig A " & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' Both bounds are inclusive. A row with FromDays 1 and ToDays 10 matches
                ' DelayedDays_ from 1 through 10 but not 11. With TOP(1) and no ORDER BY, if
                ' ranges overlap, the row chosen is not fixed by the query.
                Str_Cmd_TableDef = Str_Cmd_TableDef & "AND (@DelayedDays >= A.FromDays and @DelayedDays <= A.ToDays)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "" & vbNewLine

                Str_Select_Cmd = ""
                Str_Select_Cmd = Str_Select_Cmd & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "SELECT * FROM " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "(" & Str_Cmd_TableDef & ")Q" & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "WHERE (1=1) " & vbNewLine
                ' Filters the outer Q, whose only column here is SMS_Text_1, so Where_ can test
                ' only that column.
                Str_Select_Cmd = Str_Select_Cmd & Where_ & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Select_Cmd
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DelayedDays", DelayedDays_)
                End With
                ' ExecuteScalar yields the first column of the first row, or Nothing when no row
                ' matches. "" is the fallback passed to GetStringValue, and Res_ also stays "" if
                ' anything above throws.
                Res_ = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar(), "")
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SMS_Text_1"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SMS_Text_1"
            Finally
                cmd.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return Res_
        End Function
#End Region

#Region "Get_SMS_Text_2"
        ''' <summary>
        ''' Mirrors Get_SMS_Text_1 but reads SMS_Text_2, with the same inclusive range match, TOP(1)
        ''' choice and "" fallback.
        ''' </summary>
        Public Function Get_SMS_Text_2(ByVal DelayedDays_ As Integer, ByVal Where_ As String) As String
            Dim Res_ As String = ""
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Dim Str_Select_Cmd As String
            Dim Str_Cmd_TableDef As String

            Try

                Str_Cmd_TableDef = ""
                Str_Cmd_TableDef = Str_Cmd_TableDef & "SELECT TOP(1) A.SMS_Text_2" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "FROM BN_LoanSMSConfig A " & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "AND (@DelayedDays >= A.FromDays and @DelayedDays <= A.ToDays)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "" & vbNewLine

                Str_Select_Cmd = ""
                Str_Select_Cmd = Str_Select_Cmd & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "SELECT * FROM " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "(" & Str_Cmd_TableDef & ")Q" & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "WHERE (1=1) " & vbNewLine
                ' As in Get_SMS_Text_1, Where_ acts on the outer Q, which exposes only SMS_Text_2.
                Str_Select_Cmd = Str_Select_Cmd & Where_ & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Select_Cmd
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DelayedDays", DelayedDays_)
                End With
                Res_ = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar(), "")
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SMS_Text_2"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SMS_Text_2"
            Finally
                cmd.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return Res_
        End Function
#End Region

#Region "Get_DaysBetweenSMS"
        ''' <summary>
        ''' Returns the DaysBetweenSMS value for the range containing DelayedDays_. Callers receive
        ''' -1 both when no range matches and when an error occurs, and only Err_ distinguishes the
        ''' two.
        ''' </summary>
        Public Function Get_DaysBetweenSMS(ByVal DelayedDays_ As Integer, ByVal Where_ As String) As Integer
            Dim Res_ As Integer = -1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Dim Str_Select_Cmd As String
            Dim Str_Cmd_TableDef As String

            Try

                Str_Cmd_TableDef = ""
                Str_Cmd_TableDef = Str_Cmd_TableDef & "SELECT TOP(1) A.DaysBetweenSMS" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "FROM BN_LoanSMSConfig A " & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "AND (@DelayedDays >= A.FromDays and @DelayedDays <= A.ToDays)" & vbNewLine
                Str_Cmd_TableDef = Str_Cmd_TableDef & "" & vbNewLine

                Str_Select_Cmd = ""
                Str_Select_Cmd = Str_Select_Cmd & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "SELECT * FROM " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "(" & Str_Cmd_TableDef & ")Q" & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & "WHERE (1=1) " & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & Where_ & vbNewLine
                Str_Select_Cmd = Str_Select_Cmd & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Str_Select_Cmd
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DelayedDays", DelayedDays_)
                End With
                ' GetNumericValue receives -1D as its fallback for the scalar. Convert.ToInt32 on
                ' a Decimal rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                Res_ = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), -1D))
            Catch _Exp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = _Exp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & _Exp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DaysBetweenSMS"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DaysBetweenSMS"
            Finally
                cmd.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return Res_
        End Function
#End Region
#End Region

#Region "Validating"
        ''' <summary>
        ''' Clears Err_ and then sets Res_ to True, so every RowID_ is reported as editable. The
        ''' MsgErr call runs only when Res_ is False and IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Res_ As Boolean = False

            ' Resets the shared error state so a message shown afterwards reflects only this
            ' check, not an earlier failure.
            PublicVariables.Err_.ClearErr()

            Res_ = True

            If Res_ = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Res_
        End Function
#End Region

#Region "Validating"
        ''' <summary>
        ''' Follows the same pattern as CanEdit. After Err_ is cleared, Res_ is set to True, so
        ''' every RowID_ is reported as deletable and MsgErr is not reached.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Res_ As Boolean = False

            PublicVariables.Err_.ClearErr()

            Res_ = True

            If Res_ = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Res_
        End Function
#End Region

    End Class
End Namespace
