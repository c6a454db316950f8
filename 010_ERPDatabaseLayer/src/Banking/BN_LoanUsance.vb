Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Namespace Banking
Public Class BN_LoanUsance
    ''' <summary>
    ''' Prefix for the ErrRutine text written to PublicVariables.Err_ in every catch block; each
    ''' method appends its own name, so a logged routine reads as this prefix followed by, for
    ''' example, Insert_.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanUsance."
#Region "Constants"
    ''' <summary>
    ''' Table name and column-name constants, passed to the WelmeviaSQL builders as field names and
    ''' usable by callers to read columns from the returned DataTables by name. Renaming a database
    ''' column means changing the matching constant here.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanUsance"
    ''' <summary>
    ''' Key column; Delete_ passes this name to the delete builder.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Loan_ID As String = "BN_Loan_ID"
    Public Const LoanUsanceNumber As String = "LoanUsanceNumber"
    Public Const LoanUsanceTot As String = "LoanUsanceTot"
    Public Const LoanUsanceFDate As String = "LoanUsanceFDate"
    Public Const RemainedTot As String = "RemainedTot"
    Public Const MustPaidTot As String = "MustPaidTot"
    Public Const IsSendSMS As String = "IsSendSMS"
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
    Public Const IsTransfered As String = "IsTransfered"
    Public Const Transfer_UserName As String = "Transfer_UserName"
#End Region
#Region "Properties"
    ''' <summary>
    ''' Transaction used by the writing methods (Insert_, the Update_ methods and both Delete
    ''' methods). It is assigned to each command together with Connection_, so the two must belong
    ''' together when a transaction is used.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Connection used only by the writing methods. The Select and Get methods ignore it and open
    ''' their own connection from PublicVariables.CnString.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Hands in the connection and transaction that the writing methods will run on, so that
    ''' several inserts and deletes can share one transaction.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so Connection must be set through the
    ''' property before any write method is called. The read methods do not need it.
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' Inserts one installment row for a loan. Company, inserting user and insert date and time are
    ''' filled in here, not by the caller. The result is True once ExecuteNonQuery returns without
    ''' an exception. It is False, with PublicVariables.Err_ filled in, when any exception occurs.
    ''' </summary>
    Public Function Insert_(
                ByVal BN_Loan_ID_ As Int64,
                   ByVal LoanUsanceNumber_ As Int64,
                ByVal LoanUsanceTot_ As Decimal,
                ByVal LoanUsanceFDate_ As String,
                ByVal RemainedTot_ As Decimal,
                ByVal MustPaidTot_ As Decimal,
                ByVal RowDesc_ As String,
                ByVal UniqueIdentifierValue_ As String
                            ) As Boolean
        ' Default result. It is kept if an exception skips the assignment of True at the end of
        ' the Try block.
        Insert_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Company and user come from the global session state, so the row is always stamped
            ' with whoever is logged in, whatever loan ID is passed.
            Dim _GN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim _CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date is produced by FarsiDate.strFarsiDate and insert time by MyFormatTime;
            ' both are stored in the FDateInsert and FTimeInsert columns.
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Column names for the insert. This array and ValArr are parallel: the value at each
            ' index goes into the column at the same index. Adding, removing or reordering an
            ' entry in one array requires the same change in the other.
            Dim FldArr() As Object = {
                                        GN_Company_ID,
                                        BN_Loan_ID,
                                               LoanUsanceNumber,
                                        LoanUsanceTot,
                                        LoanUsanceFDate,
                                        RemainedTot,
                                        MustPaidTot,
                                        RowDesc,
                                        InsertedBy,
                                        FDateInsert,
                                        FTimeInsert,
                                        UniqueIdentifierValue
                                        }
            ' Values in the same order as FldArr. For example, index 8 pairs InsertedBy with
            ' _CurrentUserID.
            Dim ValArr() As Object = {
                                        _GN_Company_ID,
                                        BN_Loan_ID_,
                                               LoanUsanceNumber_,
                                        LoanUsanceTot_,
                                        LoanUsanceFDate_,
                                        RemainedTot_,
                                        MustPaidTot_,
                                        RowDesc_,
                                        _CurrentUserID,
                                        _FDateInsert,
                                        _FTimeInsert,
                                        UniqueIdentifierValue_
                                        }
            ' The builder returns a new command, replacing the one created at the top of the
            ' method. The Finally block disposes whichever command Cmd refers to at that point.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(BN_LoanUsance.TableName_, FldArr, ValArr)
            Cmd.Connection = Connection_
            ' With a Nothing transaction the insert runs on the connection outside any
            ' transaction.
            Cmd.Transaction = Transaction_
            ' Timeout in seconds for the insert statement.
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            ' Rows affected are not checked, unlike the Update_ methods.
            Insert_ = True
        Catch Ex As SqlClient.SqlException
            ' SQL errors record the provider message and an ErrNumber made of the VB Err.Number
            ' and the SqlException ErrorCode joined by "/". The exception is not rethrown, so
            ' callers must test the Boolean result and then read Err_.
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Ex As Exception
            ' Any other exception is recorded through the VB Err object. It is not rethrown
            ' either.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on both success and failure.
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the IsTransfered flag of one row, found by RowID. It returns True only if at least one
    ''' row was updated, so an unknown RowID gives False with Err_ left unchanged. Only this column
    ''' is written; UpdatedBy and the update date and time columns are not touched.
    ''' </summary>
    Public Function Update_IsTransfered(ByVal RowID_ As Int64, ByVal IsTransfered_ As Boolean) As Boolean
        Update_IsTransfered = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FldArr() As Object = {IsTransfered}
            Dim ValArr() As Object = {IsTransfered_}

            ' The filter text refers to @RowID, which the builder is not given. The parameter is
            ' therefore added to the command after it is built, and it must be named exactly as in
            ' this string.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FldArr, ValArr, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the affected row count. Zero means no row had this RowID.
            If (Cmd.ExecuteNonQuery() > 0) Then Update_IsTransfered = True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes Transfer_UserName for one row by RowID. It has the same flow as Update_IsTransfered:
    ''' True only when a row was affected, and False with Err_ set on an exception.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
        Update_Transfer_UserName = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FldArr() As Object = {Transfer_UserName}
            Dim ValArr() As Object = {Transfer_UserName_}

            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FldArr, ValArr, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            If (Cmd.ExecuteNonQuery() > 0) Then Update_Transfer_UserName = True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the IsSendSMS flag for one row by RowID. Get_Count_IsSendSMS_False counts rows where
    ''' this flag is false or null, so setting it True removes the row from that count.
    ''' </summary>
    Public Function Update_IsSendSMS(ByVal RowID_ As Int64, ByVal IsSendSMS_ As Boolean) As Boolean
        Update_IsSendSMS = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FldArr() As Object = {IsSendSMS}
            Dim ValArr() As Object = {IsSendSMS_}

            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FldArr, ValArr, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            If (Cmd.ExecuteNonQuery() > 0) Then Update_IsSendSMS = True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsSendSMS"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsSendSMS"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by RowID inside Connection_ and Transaction_. It returns True whenever the
    ''' statement runs, even if no row matched.
    ''' </summary>
    Public Function Delete_(
                ByVal RowID_ As Int64
                ) As Boolean
        Delete_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' The key column and its value are passed to the delete builder as a one-entry pair of
            ' parallel arrays.
            Dim FldArr() As Object = {RowID}
            Dim ValArr() As Object = {RowID_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FldArr, ValArr)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            Delete_ = True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every installment of one loan in a single statement. It is not filtered by company
    ''' and returns True even when the loan had no rows.
    ''' </summary>
    Public Function Delete_By_BN_Loan_ID(
                   ByVal BN_Loan_ID_ As Int64
                   ) As Boolean
        Delete_By_BN_Loan_ID = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FldArr() As Object = {BN_Loan_ID}
            Dim ValArr() As Object = {BN_Loan_ID_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FldArr, ValArr)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            Delete_By_BN_Loan_ID = True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads one row by RowID into a DataTable. It runs on its own short-lived connection, so it
    ''' does not see Transaction_ or take part in it.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Tbl As New DataSet
        Dim AdptMain As New SqlClient.SqlDataAdapter
        ' A new connection per call, built from the global connection string. The Finally block
        ' closes it only if Open succeeded.
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cnn.Open()
            ' The builder gets the filter text. The @RowID value is added as a parameter
            ' afterwards.
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cnn
            ' Long command timeout in seconds, used by all the read methods that set one.
            Cmd.CommandTimeout = 2000
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            AdptMain.SelectCommand = Cmd
            AdptMain.Fill(Tbl)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd.Dispose()
            AdptMain.Dispose()
            ' Closing is skipped when Open failed, because the connection never reached the Open
            ' state.
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
        ' Fill adds a table only when the query ran. After an exception the DataSet has no tables,
        ' so an empty DataTable is returned instead of Nothing. An unknown RowID gives a table
        ' with columns but no rows.
        Return If(Tbl.Tables.Count > 0, Tbl.Tables(0), New DataTable)
    End Function
    ''' <summary>
    ''' Lists the installments of one loan for the current company, with inserting and updating user
    ''' names joined in, ordered by installment number. IsActive_ narrows the rows by the IsActive
    ''' column. Where_ is raw SQL appended to the outer query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive,
                               ByVal BN_Loan_ID_ As Int64,
                               ByVal Where_ As String) As DataTable
        Dim Tbl As New DataSet
        Dim AdptMain As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' For All, or any enum value not listed, the fragment stays empty and active and
            ' inactive rows are both returned. Yes and No add "and (A.IsActive=1)" or "and
            ' (A.IsActive=0)".
            Dim _IsActive = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActive = ""
                Case Enums.IsActive.Yes
                    _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    _IsActive = "and (A.IsActive=0)"
            End Select
            Dim strSQL = ""
            ' LEFT JOINs keep installments whose InsertedBy or UpdatedBy has no user row. In that
            ' case InsertedBy_N or UpdatedBy_N is NULL.
            strSQL += "SELECT A.*" & vbCrLf
            strSQL += ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSQL += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSQL += "FROM BN_LoanUsance A " & vbCrLf
            strSQL += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSQL += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' Company comes from the session, not from a parameter, so rows of other companies
            ' never appear even for a matching loan ID.
            strSQL += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            ' The IsActive fragment starts with "and", so it can only follow the WHERE clause
            ' above.
            strSQL += _IsActive & vbCrLf
            Dim _Sql = ""
            ' Lets the query read rows that other transactions have not committed yet, and avoid
            ' waiting on their locks. That includes rows the caller has written through
            ' Transaction_ on a different connection.
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q, so Where_ can filter on the joined
            ' columns InsertedBy_N and UpdatedBy_N as well as table columns.
            _Sql += "(" & strSQL & ")Q" & vbCrLf
            ' "WHERE (1=1)" lets Where_ always be appended. Where_ must be empty or begin with AND
            ' or OR, for example "AND (MustPaidTot > 0)", and may only name columns of Q.
            _Sql += "WHERE (1=1) " & vbCrLf
            _Sql += Where_ & vbCrLf
            ' Ordering is applied to the outer query, because ORDER BY is not allowed inside a
            ' derived table without TOP.
            _Sql += "ORDER BY LoanUsanceNumber ASC " & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                ' Same session company ID as in the other company-filtered reads.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            AdptMain.SelectCommand = Cmd
            AdptMain.Fill(Tbl)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            AdptMain.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
        ' An empty DataTable is returned after an exception, so callers cannot tell a failure from
        ' a loan with no installments without checking Err_.
        Return If(Tbl.Tables.Count > 0, Tbl.Tables(0), New DataTable)

    End Function
    ''' <summary>
    ''' Same query, filters and ordering as Select_All, with five extra constant columns added to
    ''' every row.
    ''' </summary>
    Public Function Select_For_Dirkard_1(ByVal IsActive_ As Enums.IsActive,
                              ByVal BN_Loan_ID_ As Int64,
                              ByVal Where_ As String) As DataTable
        Dim Tbl As New DataSet
        Dim AdptMain As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _IsActive = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActive = ""
                Case Enums.IsActive.Yes
                    _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    _IsActive = "and (A.IsActive=0)"
            End Select
            Dim strSQL = ""
            strSQL += "SELECT A.*" & vbCrLf
            ' LoanPaymentFDate, LoanPaymentTot, DelayDaysCount, EarlyDaysCount and PaymentStatus
            ' are given fixed values: an empty string and zeros. Nothing in this method computes
            ' them; they exist so the returned table already has those columns.
            strSQL += ",N'' AS LoanPaymentFDate" & vbCrLf
            strSQL += ",0 AS LoanPaymentTot" & vbCrLf
            strSQL += ",0 AS DelayDaysCount" & vbCrLf
            strSQL += ",0 AS EarlyDaysCount" & vbCrLf
            strSQL += ",0 AS PaymentStatus" & vbCrLf
            strSQL += ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSQL += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSQL += "FROM BN_LoanUsance A " & vbCrLf
            strSQL += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSQL += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            strSQL += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            strSQL += _IsActive & vbCrLf
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT * FROM " & vbCrLf
            _Sql += "(" & strSQL & ")Q" & vbCrLf
            _Sql += "WHERE (1=1) " & vbCrLf
            _Sql += Where_ & vbCrLf
            _Sql += "ORDER BY LoanUsanceNumber ASC " & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            AdptMain.SelectCommand = Cmd
            AdptMain.Fill(Tbl)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_Dirkard_1"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_Dirkard_1"
            End With
        Finally
            Cmd.Dispose()
            AdptMain.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
        Return If(Tbl.Tables.Count > 0, Tbl.Tables(0), New DataTable)

    End Function
    ''' <summary>
    ''' Returns True when no other row of the same loan and company already uses LoanUsanceNumber_.
    ''' RowID_ is excluded so that saving an existing row does not collide with itself. For a new
    ''' row, pass a RowID that matches no row.
    ''' </summary>
    Public Function IsUnique_LoanUsanceNumber(ByVal LoanUsanceNumber_ As Int64,
                                              ByVal BN_Loan_ID_ As Int64,
                                              ByVal RowID_ As Int64) As Boolean
        ' Stays False if the query fails, so an exception reads the same as "not unique". Err_
        ' tells the two apart.
        IsUnique_LoanUsanceNumber = False
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT COUNT(*) " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Sql += "AND (A.LoanUsanceNumber = @LoanUsanceNumber)" & vbCrLf
            _Sql += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            ' Excluding the row being edited: for example, editing row 7 that already has number 3
            ' still counts as unique for number 3.
            _Sql += "AND (A.RowID <> @RowID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@LoanUsanceNumber", LoanUsanceNumber_)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' The COUNT result goes through GetNumericValue with fallback 0 and is converted to
            ' Long. Only a count of exactly 0 makes the result True.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)) = 0 Then IsUnique_LoanUsanceNumber = True Else IsUnique_LoanUsanceNumber = False
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_LoanUsanceNumber"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_LoanUsanceNumber"
            End With
        Finally
            ' The command reference is cleared here, not disposed as in the write methods. The
            ' connection is still closed when it was opened.
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts the installments of one loan. Unlike the company-filtered queries, it matches on
    ''' BN_Loan_ID alone. It returns -1 when the query throws.
    ''' </summary>
    Public Function Get_Count_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Int64
        Get_Count_By_BN_Loan_ID = -1
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT COUNT(*) " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            ' Only the loan ID filters the rows. A loan with no installments gives 0, not -1.
            _Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            ' COUNT(*) always yields a row. The -1 fallback given to GetNumericValue matches the
            ' method's error value.
            Dim _Count = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))
            Get_Count_By_BN_Loan_ID = _Count
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Proposes the next installment number for a loan within the current company: one more than
    ''' the highest existing number. It returns -1 if the query throws.
    ''' </summary>
    Public Function Get_NEW_LoanUsanceNumber(ByVal BN_Loan_ID_ As Int64) As Int64
        Get_NEW_LoanUsanceNumber = -1
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL from MAX over no rows into 0. Existing numbers 1, 2 and 5 give
            ' 6, gaps are not reused, and a loan with no rows gives 1.
            _Sql += "SELECT ISNULL(MAX(A.LoanUsanceNumber),0) + 1 " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Sql += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            ' The result is a count only by variable name. It is the new number, converted to
            ' Long.
            Dim _Count = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))
            Get_NEW_LoanUsanceNumber = _Count
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_NEW_LoanUsanceNumber"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_NEW_LoanUsanceNumber"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Highest MustPaidTot among one loan's installments, across all companies. It returns 0 both
    ''' for a loan with no rows and when the query throws.
    ''' </summary>
    Public Function Get_MAX_MustPaidTot_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Decimal
        Get_MAX_MustPaidTot_By_BN_Loan_ID = 0
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' MAX over no rows yields NULL. GetNumericValue is given 0 as the fallback for that
            ' case.
            _Sql += "SELECT MAX(MustPaidTot) " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            ' No CLng here, because the function returns Decimal.
            Dim _Count = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)
            Get_MAX_MustPaidTot_By_BN_Loan_ID = _Count
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_MustPaidTot_By_BN_Loan_ID"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_MustPaidTot_By_BN_Loan_ID"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the installment of a loan whose LoanUsanceFDate is the latest one not after the given
    ''' date, and returns its RowID. It returns -1 when nothing qualifies or the query throws.
    ''' </summary>
    Public Function Get_RowID_By_LoanUsanceFDate(ByVal BN_Loan_ID_ As Int64, ByVal LoanUsanceFDate_ As String) As Int64
        Get_RowID_By_LoanUsanceFDate = -1
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT TOP 1 A.RowID " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            ' The date is passed as a string, so the comparison and ordering are by text. This
            ' follows date order only when every stored date and the argument use the same
            ' fixed-width format with zero-padded parts.
            _Sql += "AND (A.LoanUsanceFDate <= @LoanUsanceFDate)" & vbCrLf
            ' Descending order with TOP 1 picks the closest date at or before the argument. Among
            ' rows with equal dates, which one is chosen is not fixed by this query.
            _Sql += "ORDER BY A.LoanUsanceFDate DESC" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                .Parameters.AddWithValue("@LoanUsanceFDate", LoanUsanceFDate_)
            End With
            ' When no row qualifies ExecuteScalar has no value, and -1 is given to GetNumericValue
            ' as the fallback.
            Dim _RowID = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))
            Get_RowID_By_LoanUsanceFDate = _RowID
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID_By_LoanUsanceFDate"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID_By_LoanUsanceFDate"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads MustPaidTot of one row by RowID. The -1 start value remains only when an exception
    ''' occurs; a missing row goes through the 0 fallback below.
    ''' </summary>
    Public Function Get_MustPaidTot(ByVal RowID_ As Int64) As Decimal
        Get_MustPaidTot = -1
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT A.MustPaidTot " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.RowID = @RowID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' An unknown RowID or a NULL MustPaidTot is handed to GetNumericValue with fallback 0.
            ' The result can therefore be 0 for both a real zero and a missing row.
            Dim _MustPaidTot = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)
            Get_MustPaidTot = _MustPaidTot
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MustPaidTot"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MustPaidTot"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads LoanUsanceFDate of one row by RowID as a string. It returns an empty string on an
    ''' exception, and GetStringValue is given an empty-string fallback for a missing row or NULL.
    ''' </summary>
    Public Function Get_LoanUsanceFDate(ByVal RowID_ As Int64) As String
        Get_LoanUsanceFDate = ""
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT A.LoanUsanceFDate " & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "WHERE (A.RowID = @RowID)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            Dim _LoanUsanceFDate = WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar, "")
            Get_LoanUsanceFDate = _LoanUsanceFDate
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_LoanUsanceFDate"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_LoanUsanceFDate"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts installments with the same installment number on every loan that shares the given
    ''' loan's BN_LoanRequestD_ID, in the current company, whose SMS flag is not yet set. It returns
    ''' -1 when the query throws.
    ''' </summary>
    Public Function Get_Count_IsSendSMS_False(ByVal BN_Loan_ID_ As Int64,
                                              ByVal LoanUsanceNumber_ As Int64) As Int32
        Get_Count_IsSendSMS_False = -1
        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _Sql += "SELECT COUNT(*) AS Count_IsSendSMS_False" & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            _Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The subquery reads BN_LoanRequestD_ID of the given loan, and all loans with that
            ' value are matched. If that value is NULL, or the loan does not exist, the equality
            ' matches nothing and the count is 0. Installments without a matching BN_Loan row are
            ' also excluded, because L.BN_LoanRequestD_ID is NULL for them.
            _Sql += "AND (L.BN_LoanRequestD_ID = (SELECT BN_L.BN_LoanRequestD_ID FROM BN_Loan BN_L WHERE (BN_L.RowID = @BN_Loan_ID)))" & vbCrLf
            _Sql += "AND (A.LoanUsanceNumber = @LoanUsanceNumber)" & vbCrLf
            ' NULL is treated as not sent. The string 'False' is compared against the column,
            ' which SQL Server converts when the column is a bit, so both NULL and 0 are counted.
            _Sql += "AND (ISNULL(A.IsSendSMS,'False') = 'False')" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                .Parameters.AddWithValue("@LoanUsanceNumber", LoanUsanceNumber_)
            End With
            ' Converted with CInt, because the function returns Int32.
            Dim _Count = CInt(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))
            Get_Count_IsSendSMS_False = _Count
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_IsSendSMS_False"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_IsSendSMS_False"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sums LoanUsanceTot for one installment number over every loan sharing the given loan's
    ''' BN_LoanRequestD_ID in the current company. It uses the same row set as
    ''' Get_Count_IsSendSMS_False without the SMS condition, and returns -1 when the query throws.
    ''' </summary>
    Public Function Get_Sum_LoanUsanceTot(ByVal BN_Loan_ID_ As Int64,
                                          ByVal LoanUsanceNumber_ As Int64) As Decimal
        Get_Sum_LoanUsanceTot = -1

        Dim Cnn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim _Sql = ""
            _Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' SUM over no matching rows yields NULL, not 0.
            _Sql += "SELECT SUM(A.LoanUsanceTot) AS Sum_LoanUsanceTot" & vbCrLf
            _Sql += "FROM BN_LoanUsance A" & vbCrLf
            _Sql += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            _Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Same loan-group rule as in Get_Count_IsSendSMS_False: a NULL request ID on the given
            ' loan matches no rows.
            _Sql += "AND (L.BN_LoanRequestD_ID = (SELECT BN_L.BN_LoanRequestD_ID FROM BN_Loan BN_L WHERE (BN_L.RowID = @BN_Loan_ID)))" & vbCrLf
            _Sql += "AND (A.LoanUsanceNumber = @LoanUsanceNumber)" & vbCrLf
            _Sql += vbCrLf
            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                .Parameters.AddWithValue("@LoanUsanceNumber", LoanUsanceNumber_)
            End With
            ' -1 is the fallback given to GetNumericValue for the NULL sum, so with no matching
            ' rows the caller can receive -1 rather than 0.
            Dim _Count = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)
            Get_Sum_LoanUsanceTot = _Count
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Sum_LoanUsanceTot"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Sum_LoanUsanceTot"
            End With
        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Edit permission check for a row. It clears Err_, then sets the result to True
    ''' unconditionally. RowID_ is not used and no condition makes the result False, so the message
    ''' branch does not run.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64,
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        With PublicVariables.Err_
            .ClearErr()
            ' Any condition that can block editing would have to set CanEdit to False between
            ' ClearErr and the message line, so that MsgErr can show it when IsShowErrMsg_ is
            ' True.
            CanEdit = True
            If (Not CanEdit And IsShowErrMsg_) Then .MsgErr()
        End With
    End Function
    ''' <summary>
    ''' Delete permission check with the same shape as CanEdit. It clears Err_ and always returns
    ''' True, so MsgErr is never called as written.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64,
                              ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        With PublicVariables.Err_
            .ClearErr()
            CanDelete = True
            If (Not CanDelete And IsShowErrMsg_) Then .MsgErr()
        End With
    End Function
End Class
End Namespace
