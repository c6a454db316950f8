Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common

Namespace Banking
''' <summary>
''' Data access for the BN_Account table. Writes (Insert_, Update_, the narrow Update_* methods and
''' Delete_) run on the Connection and Transaction the caller supplies, so several writes can share
''' one transaction. Reads (Select_*, Get_*, IsUnique_*, IsExist_*, the sums and AccountReport_1)
''' each open and close their own SqlConnection built from PublicVariables.CnString. No method
''' throws. On failure each one fills PublicVariables.Err_ and returns the default it assigned on
''' entry: False, -1, 0, "" or an empty DataTable.
''' </summary>
Public Class BN_Account

#Region "CLASS INFO"
    ''' <summary>
    ''' Prefix for the routine name written to PublicVariables.Err_.ErrRutine. Most catch blocks
    ''' append the method name to it, so the recorded routine reads as namespace, class and method.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Account."
    ''' <summary>
    ''' Table name passed to the WelmeviaLibrary SQL_Builder calls. Hand-written SQL in the read
    ''' methods spells BN_Account literally, so renaming the table means changing both places.
    ''' </summary>
    Public Const TableName_ = "BN_Account"
    ''' <summary>
    ''' Key column. Every single-row update, delete and read filters on it, and Delete_ passes it as
    ''' the only field to Build_Delete_Command.
    ''' </summary>
    Public Const RowID = "RowID"
    ''' <summary>
    ''' Never taken from a caller. Insert_ fills it from PublicVariables.CurrentCompanyInfo_.RowID,
    ''' and every company-wide query filters on the same global value, so rows of other companies
    ''' never show up.
    ''' </summary>
    Public Const GN_Company_ID = "GN_Company_ID"
    ''' <summary>
    ''' The two fixed account-type ids are passed to Insert_ and Update_ as Int32 and are always
    ''' written as given. Unlike the legal, customer, float and deposit-type ids, they have no -1 to
    ''' NULL mapping.
    ''' </summary>
    Public Const BN_Fix_AccountType1_ID = "BN_Fix_AccountType1_ID"
    Public Const BN_Fix_AccountType2_ID = "BN_Fix_AccountType2_ID"
    ''' <summary>
    ''' Nullable through the -1 rule in Insert_ and Update_: a caller passes -1 to store NULL.
    ''' </summary>
    Public Const BN_Fix_AccountPaymentType_ID = "BN_Fix_AccountPaymentType_ID"
    Public Const BN_Fix_LegalAccountType_ID = "BN_Fix_LegalAccountType_ID"
    ''' <summary>
    ''' Also mapped from -1 to NULL on write. Select_All shows its RowName through a LEFT JOIN, so a
    ''' NULL id gives a NULL caption rather than dropping the row.
    ''' </summary>
    Public Const BN_LegalAccountType_ID = "BN_LegalAccountType_ID"
    ''' <summary>
    ''' Mapped from -1 to NULL on write. Select_All requires an exact match on it, so an account
    ''' stored with NULL here never appears in Select_All.
    ''' </summary>
    Public Const BN_Customer_ID = "BN_Customer_ID"
    ''' <summary>
    ''' Stored as text. Get_NEW_AccountNo considers only values made purely of digits, and
    ''' IsUnique_AccountNo and Get_RowID_By_AccountNo compare it as an exact string.
    ''' </summary>
    Public Const AccountNo = "AccountNo"
    ''' <summary>
    ''' Stored as a string and compared as text. There is exact equality for daily counts, the first
    ''' 8 characters for monthly counts, and &lt;= in AccountReport_1, so every value must share one
    ''' fixed-width format for these comparisons to order correctly.
    ''' </summary>
    Public Const FDateOpen = "FDateOpen"
    Public Const BankMellatID = "BankMellatID"
    Public Const PaymentTypeInfo = "PaymentTypeInfo"
#End Region

#Region "Legal Account Info"
    'اطلاعات حقوقی
    Public Const LegalAccCaption = "LegalAccCaption"
    ''' <summary>
    ''' The legal-account columns are plain text. Only Insert_ and Update_ write them, always all
    ''' together.
    ''' </summary>
    Public Const LegalAccActivityPlace = "LegalAccActivityPlace"
    Public Const LegalAccActivityType = "LegalAccActivityType"
    Public Const LegalAccRegisterNo = "LegalAccRegisterNo"
    Public Const LegalAccMoreInfo = "LegalAccMoreInfo"
#End Region

    ''' <summary>
    ''' Points at one BN_AccountTransaction row. It is written by
    ''' Update_BN_AccountTransaction_ID_Last (caller value) and by the two _2 variants (derived in
    ''' SQL). The closed-account counts and AccountReport_1 join through it to read that
    ''' transaction's FDate and RemainedPrice.
    ''' </summary>
    Public Const BN_AccountTransaction_ID_Last = "BN_AccountTransaction_ID_Last"
    ''' <summary>
    ''' Set only by Insert_. Update_ does not list it, so after insert it changes only outside this
    ''' class. IsExist_AC_AccountFloat_ID checks it within the current company.
    ''' </summary>
    Public Const AC_AccountFloat_ID = "AC_AccountFloat_ID"
    ''' <summary>
    ''' BannedTot, BannedReason and BannedBy are always written together by Update_BannedTot, with
    ''' the reason cleared whenever the amount ends up zero.
    ''' </summary>
    Public Const BannedTot = "BannedTot"
    Public Const BannedReason = "BannedReason"
    Public Const BannedBy = "BannedBy"
    ''' <summary>
    ''' Each transfer column has its own update method. Those two methods return True only when the
    ''' UPDATE touched at least one row.
    ''' </summary>
    Public Const Transfer_UserName = "Transfer_UserName"
    Public Const Transfer_AccountNo = "Transfer_AccountNo"
    ''' <summary>
    ''' Holds a counter that Update_LastRadifDaftarche advances and wraps back to 1 past the limit
    ''' read from GN_AppSetting.
    ''' </summary>
    Public Const LastRadifDaftarche = "LastRadifDaftarche"
    ''' <summary>
    ''' Select_For_BN_Account_SMS_Duration lists only rows where this is 'True'.
    ''' Update_IsSendTransactionSMS and Get_IsSendTransactionSMS write and read it one row at a
    ''' time.
    ''' </summary>
    Public Const IsSendTransactionSMS = "IsSendTransactionSMS"
    ''' <summary>
    ''' Nullable through the -1 rule on write. Select_DepositAccountsToPay LEFT JOINs it to
    ''' BN_DepositAccountType to fetch RowName and DefaultInterest.
    ''' </summary>
    Public Const BN_DepositAccountType_ID = "BN_DepositAccountType_ID"
    ''' <summary>
    ''' The limit, its reason and the user who set it are written together by
    ''' Update_DailyWithdrawalLimit, under the same clamp-and-clear rules as BannedTot.
    ''' </summary>
    Public Const DailyWithdrawalLimit = "DailyWithdrawalLimit"
    Public Const DailyWithdrawalLimitReason = "DailyWithdrawalLimitReason"
    Public Const DailyWithdrawalLimitBy = "DailyWithdrawalLimitBy"
    ''' <summary>
    ''' Never written by this class. The select and report methods turn Enums.IsActive into an "and
    ''' (A.IsActive=1)" or "=0" fragment, or into no filter for All.
    ''' </summary>
    Public Const IsActive = "IsActive"
    Public Const RowDesc = "RowDesc"
    ''' <summary>
    ''' InsertedBy, FDateInsert and FTimeInsert are filled by Insert_ from the current user and the
    ''' client clock. Update_ fills the matching Updated/Update columns. InsertServerDateTime is not
    ''' listed in any write here.
    ''' </summary>
    Public Const InsertedBy = "InsertedBy"
    Public Const UpdatedBy = "UpdatedBy"
    Public Const FDateInsert = "FDateInsert"
    Public Const FDateUpdate = "FDateUpdate"
    Public Const FTimeInsert = "FTimeInsert"
    Public Const FTimeUpdate = "FTimeUpdate"
    Public Const InsertServerDateTime = "InsertServerDateTime"
    Public Const UpdateServerDateTime = "UpdateServerDateTime"
    ''' <summary>
    ''' Only the full Update_ bumps this, by sending the expression RowUpdateVersion + 1. The narrow
    ''' Update_* methods leave it unchanged.
    ''' </summary>
    Public Const RowUpdateVersion = "RowUpdateVersion"
    ''' <summary>
    ''' Supplied by the caller at insert and never touched by any update in this class.
    ''' </summary>
    Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

#Region "CLASS CONNECTION"
    ''' <summary>
    ''' Used only by the write methods. Read methods ignore both fields and open their own
    ''' connection.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    ''' <summary>
    ''' Must be the transaction currently open on Connection, or Nothing when that connection has
    ''' none. ADO.NET rejects a command whose Transaction does not match the connection's pending
    ''' local transaction.
    ''' </summary>
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' The caller owns this connection. Write methods assign it to the command but never open or
    ''' close it, so it must already be open when a write method runs.
    ''' </summary>
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this overload before calling any write method, so both fields are set in one step.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, which
    ''' build their own connection, but a write method called on such an instance ends in its catch
    ''' block and returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region


    ''' <summary>
    ''' Inserts one account row for the current company and user. It returns True once
    ''' ExecuteNonQuery completes without an exception. The new RowID is not returned, so a caller
    ''' that needs it can look it up afterwards, for example with Get_RowID_By_AccountNo.
    ''' </summary>
    Public Function Insert_(ByVal BN_Fix_AccountType1_ID_ As Int32, ByVal BN_DepositAccountType_ID_ As Object _
                            , ByVal BN_Fix_AccountType2_ID_ As Int32 _
                            , ByVal BN_Fix_AccountPaymentType_ID_ As Int32 _
                            , ByVal BN_Fix_LegalAccountType_ID_ As Object _
                            , ByVal BN_LegalAccountType_ID_ As Object _
                            , ByVal BN_Customer_ID_ As Object _
                            , ByVal AccountNo_ As String _
                            , ByVal FDateOpen_ As String _
                            , ByVal BankMellatID_ As String _
                            , ByVal PaymentTypeInfo_ As String _
                            , ByVal LegalAccCaption_ As String _
                            , ByVal LegalAccActivityPlace_ As String _
                            , ByVal LegalAccActivityType_ As String _
                            , ByVal LegalAccRegisterNo_ As String _
                            , ByVal LegalAccMoreInfo_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal AC_AccountFloat_ID_ As Object _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Set first so that every catch path falls through and returns False.
        Insert_ = False

        ' Created up front so the Finally block always has an object to dispose, even when the
        ' failure happens before Build_Insert_Command returns a command.
        Dim Comm_ As New SqlCommand


        Try

            ' -1 is the "no value" sentinel for the Object-typed ids. It becomes DBNull.Value, so
            ' the column is stored as NULL. Any other value, including 0, is written as given.
            ' That is why these parameters are Object instead of Int32.
            If BN_Fix_LegalAccountType_ID_ = -1 Then
                BN_Fix_LegalAccountType_ID_ = DBNull.Value
            End If

            If BN_LegalAccountType_ID_ = -1 Then
                BN_LegalAccountType_ID_ = DBNull.Value
            End If

            ' Same sentinel rule for the customer id: -1 stores NULL.
            If BN_Customer_ID_ = -1 Then
                BN_Customer_ID_ = DBNull.Value
            End If

            ' The float id and the deposit-type id follow the same rule. Of the two, only the
            ' deposit type can be changed again later through Update_.
            If AC_AccountFloat_ID_ = -1 Then
                AC_AccountFloat_ID_ = DBNull.Value
            End If

            If BN_DepositAccountType_ID_ = -1 Then
                BN_DepositAccountType_ID_ = DBNull.Value
            End If

            ' Company and inserting user come from global state, not from parameters.
            ' PublicVariables.CurrentCompanyInfo_ and CurrentUserInfo_ must be set before this
            ' call.
            Dim _GN_Company_ID As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are strings produced on the client at call time by
            ' FarsiDate.strFarsiDate and Common.MyFormatTime, not by the database server.
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Column names and values are two parallel arrays of 23 entries each, matched by
            ' position. Their order differs from the parameter order of this method (for example,
            ' the deposit type is the second parameter but the 18th column). Adding or moving a
            ' column means editing both arrays at the same index.
            Dim FildsName_ As Object() = {GN_Company_ID, BN_Fix_AccountType1_ID, BN_Fix_AccountType2_ID, BN_Fix_AccountPaymentType_ID _
            , BN_Fix_LegalAccountType_ID, BN_LegalAccountType_ID, BN_Customer_ID, AccountNo, FDateOpen, BankMellatID, PaymentTypeInfo _
            , LegalAccCaption, LegalAccActivityPlace, LegalAccActivityType, LegalAccRegisterNo, LegalAccMoreInfo _
            , AC_AccountFloat_ID, BN_DepositAccountType_ID, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            ' Must stay in exactly the same order as FildsName_ above. A shift of one place would
            ' silently write each value into its neighbour's column.
            Dim FieldsValue As Object() = {_GN_Company_ID, BN_Fix_AccountType1_ID_, BN_Fix_AccountType2_ID_, BN_Fix_AccountPaymentType_ID_ _
            , BN_Fix_LegalAccountType_ID_, BN_LegalAccountType_ID_, BN_Customer_ID_, AccountNo_, FDateOpen_, BankMellatID_, PaymentTypeInfo_ _
            , LegalAccCaption_, LegalAccActivityPlace_, LegalAccActivityType_, LegalAccRegisterNo_, LegalAccMoreInfo_ _
            , AC_AccountFloat_ID_, BN_DepositAccountType_ID_, RowDesc_, _InsertedBy, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

            ' The builder returns a new SqlCommand holding the INSERT text. Connection,
            ' transaction and timeout are attached afterwards.
            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FildsName_, FieldsValue)

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            ' Enrols the insert in the caller's transaction, so it commits or rolls back with the
            ' caller's other writes.
            Comm_.Transaction = Transaction_
            ' 300 seconds, longer than the 30-second SqlCommand default that the Update_* methods
            ' keep.
            Comm_.CommandTimeout = 300

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            ' Reached only after ExecuteNonQuery returns. The number of affected rows is not
            ' inspected.
            Insert_ = True

        Catch SQLExcept As SqlException
            ' For SqlException, the recorded number joins the VB Err.Number and the exception's
            ' ErrorCode with a slash, for example "5/-2146232060".
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' Any other exception is recorded through the VB Err object's description and number
            ' instead of the exception object.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure alike. It disposes the command but not the shared
            ' connection or transaction, which remain owned by the caller.
            Comm_.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Overwrites every editable column of the row whose RowID is RowID_, plus the update audit
    ''' columns. GN_Company_ID, AC_AccountFloat_ID, UniqueIdentifierValue and the insert audit
    ''' columns are not listed, so they keep their stored values. Returns True after execution even
    ''' if no row had that RowID.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal BN_Fix_AccountType1_ID_ As Int32 _
                            , ByVal BN_DepositAccountType_ID_ As Object _
                            , ByVal BN_Fix_AccountType2_ID_ As Int32 _
                            , ByVal BN_Fix_AccountPaymentType_ID_ As Int32 _
                            , ByVal BN_Fix_LegalAccountType_ID_ As Object _
                            , ByVal BN_LegalAccountType_ID_ As Object _
                            , ByVal BN_Customer_ID_ As Object _
                            , ByVal AccountNo_ As String _
                            , ByVal FDateOpen_ As String _
                            , ByVal BankMellatID_ As String _
                            , ByVal PaymentTypeInfo_ As String _
                            , ByVal LegalAccCaption_ As String _
                            , ByVal LegalAccActivityPlace_ As String _
                            , ByVal LegalAccActivityType_ As String _
                            , ByVal LegalAccRegisterNo_ As String _
                            , ByVal LegalAccMoreInfo_ As String _
                            , ByVal RowDesc_ As String) As Boolean

        Update_ = False

        Dim Comm_ As New SqlCommand

        Try

            ' Same -1 to NULL rule as Insert_, applied to the four nullable ids that Update_ can
            ' change.
            If BN_Fix_LegalAccountType_ID_ = -1 Then
                BN_Fix_LegalAccountType_ID_ = DBNull.Value
            End If

            If BN_LegalAccountType_ID_ = -1 Then
                BN_LegalAccountType_ID_ = DBNull.Value
            End If


            If BN_Customer_ID_ = -1 Then
                BN_Customer_ID_ = DBNull.Value
            End If

            If BN_DepositAccountType_ID_ = -1 Then
                BN_DepositAccountType_ID_ = DBNull.Value
            End If

            ' The user who made the change comes from PublicVariables.CurrentUserInfo_. Date and
            ' time are client-side strings, as in Insert_.
            Dim _UpdatedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Instead of a client value, this passes the text of a SQL expression tagged with the
            ' <<Sql_Keyword>> prefix. How the prefix is turned into SQL is handled inside
            ' Build_Update_Command.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            ' A server-side increment of the existing value, tagged the same way: a row at version
            ' 4 is stored as 5. Only this full update advances the version.
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' 22 names, matched by position with the 22 values below. The same rule applies as in
            ' Insert_: both arrays change together or not at all.
            Dim FildsName_ As Object() = {BN_Fix_AccountType1_ID, BN_Fix_AccountType2_ID, BN_Fix_AccountPaymentType_ID, BN_Fix_LegalAccountType_ID _
                                     , BN_LegalAccountType_ID, BN_Customer_ID, AccountNo, FDateOpen, BankMellatID, PaymentTypeInfo, LegalAccCaption, LegalAccActivityPlace _
                                     , LegalAccActivityType, LegalAccRegisterNo, LegalAccMoreInfo, BN_DepositAccountType_ID _
                                     , RowDesc _
                                     , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue As Object() = {BN_Fix_AccountType1_ID_, BN_Fix_AccountType2_ID_, BN_Fix_AccountPaymentType_ID_, BN_Fix_LegalAccountType_ID_ _
                                     , BN_LegalAccountType_ID_, BN_Customer_ID_, AccountNo_, FDateOpen_, BankMellatID_, PaymentTypeInfo_, LegalAccCaption_ _
                                     , LegalAccActivityPlace_, LegalAccActivityType_, LegalAccRegisterNo_, LegalAccMoreInfo_, BN_DepositAccountType_ID_ _
                                     , RowDesc_ _
                                     , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

            ' The WHERE text refers to @RowID, but the builder is not given its value. The
            ' parameter is added to the returned command below, under exactly this name.
            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            ' No CommandTimeout is set here, so this update uses the SqlCommand default of 30
            ' seconds.
            Comm_.Transaction = Transaction_
            ' RowID_ is an Int64, so AddWithValue sends it as bigint.
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_ = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores a caller-chosen transaction id as the account's last-transaction pointer. Passing -1
    ''' clears the pointer to NULL.
    ''' </summary>
    Public Function Update_BN_AccountTransaction_ID_Last(ByVal RowID_ As Int64 _
                                                         , ByVal BN_AccountTransaction_ID_Last_ As Object) As Boolean

        Update_BN_AccountTransaction_ID_Last = False

        Dim Comm_ As New SqlCommand

        Try

            ' Same -1 sentinel as in Insert_: the pointer column becomes NULL.
            If BN_AccountTransaction_ID_Last_ = -1 Then
                BN_AccountTransaction_ID_Last_ = DBNull.Value
            End If

            Dim FildsName_ As Object() = {BN_AccountTransaction_ID_Last}

            Dim FieldsValue As Object() = {BN_AccountTransaction_ID_Last_}

            ' Updates this one column only. RowUpdateVersion and the update audit columns are left
            ' as they are.
            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_BN_AccountTransaction_ID_Last = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the last-transaction pointer on the server in one batch instead of taking it from
    ''' the caller. Running on the caller's transaction, it sees transactions that caller inserted
    ''' earlier in the same transaction.
    ''' </summary>
    Public Function Update_BN_AccountTransaction_ID_Last_2(ByVal RowID_ As Int64 _
                                                          ) As Boolean

        Update_BN_AccountTransaction_ID_Last_2 = False

        Dim Comm_ As New SqlCommand

        Try
            Dim SQL_Text As String = ""
            ' Declared without a value, so the variable starts as NULL and stays NULL if the
            ' SELECT below matches nothing.
            SQL_Text += "DECLARE @BN_AccountTransaction_ID_Last AS BIGINT " & vbNewLine
            SQL_Text += "" & vbNewLine
            ' Picks the transaction with the highest SortIndex, not the highest RowID. With rows
            ' (RowID 7, SortIndex 3) and (RowID 5, SortIndex 9), RowID 5 wins. If the account has
            ' no transactions, no assignment happens and the UPDATE writes NULL.
            SQL_Text += "SELECT TOP(1) @BN_AccountTransaction_ID_Last = A.RowID" & vbNewLine
            SQL_Text += "FROM BN_AccountTransaction A" & vbNewLine
            SQL_Text += "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            SQL_Text += "ORDER BY A.SortIndex DESC" & vbNewLine
            SQL_Text += "" & vbNewLine

            ' One parameter, @BN_Account_ID, feeds both the SELECT filter and this WHERE, so the
            ' pointer is always taken from the same account it is stored on.
            SQL_Text += "UPDATE BN_Account" & vbNewLine
            SQL_Text += "SET BN_AccountTransaction_ID_Last = @BN_AccountTransaction_ID_Last" & vbNewLine
            SQL_Text += "WHERE (RowID = @BN_Account_ID)" & vbNewLine
            SQL_Text += "" & vbNewLine

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SQL_Text
            ' This batch names its parameter @BN_Account_ID, unlike the @RowID used by the
            ' builder-based updates.
            Comm_.Parameters.AddWithValue("@BN_Account_ID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_BN_AccountTransaction_ID_Last_2 = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last_2"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last_2"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same batch as Update_BN_AccountTransaction_ID_Last_2, except that the newest transaction is
    ''' chosen by RowID rather than by SortIndex.
    ''' </summary>
    Public Function Update_BN_AccountTransaction_ID_Last_2_______(ByVal RowID_ As Int64 _
                                                          ) As Boolean

        Update_BN_AccountTransaction_ID_Last_2_______ = False

        Dim Comm_ As New SqlCommand

        Try
            Dim SQL_Text As String = ""
            SQL_Text += "DECLARE @BN_AccountTransaction_ID_Last AS BIGINT " & vbNewLine
            SQL_Text += "" & vbNewLine
            ' MAX(RowID) chooses the most recently numbered row. With the rows from the previous
            ' example, this picks 7 instead of 5. With no rows, MAX returns NULL, so the pointer
            ' is cleared.
            SQL_Text += "SELECT @BN_AccountTransaction_ID_Last = MAX(A.RowID)" & vbNewLine
            SQL_Text += "FROM BN_AccountTransaction A" & vbNewLine
            SQL_Text += "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            SQL_Text += "" & vbNewLine

            SQL_Text += "UPDATE BN_Account" & vbNewLine
            SQL_Text += "SET BN_AccountTransaction_ID_Last = @BN_AccountTransaction_ID_Last" & vbNewLine
            SQL_Text += "WHERE (RowID = @BN_Account_ID)" & vbNewLine
            SQL_Text += "" & vbNewLine

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SQL_Text
            Comm_.Parameters.AddWithValue("@BN_Account_ID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_BN_AccountTransaction_ID_Last_2_______ = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last_2"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Last_2"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the banned amount, its reason and the banning user on one account. A negative amount is
    ''' stored as zero, and a zero amount always clears the reason.
    ''' </summary>
    Public Function Update_BannedTot(ByVal RowID_ As Int64 _
                                   , ByVal BannedTot_ As Decimal _
                                   , ByVal BannedReason_ As String) As Boolean
        Update_BannedTot = False

        Dim Comm_ As New SqlCommand

        Try
            ' Negative amounts are clamped: -50 becomes 0, which in turn clears the reason in the
            ' next step.
            If BannedTot_ < 0 Then
                BannedTot_ = 0
            End If

            ' With no amount left, any reason text the caller passed is discarded, so a zero
            ' amount is never stored with a reason.
            If BannedTot_ = 0 Then
                BannedReason_ = ""
            End If

            ' BannedBy is overwritten with the current user on every call, including calls that
            ' clear the amount to zero.
            Dim _BannedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID

            ' Three parallel entries. RowUpdateVersion and the update audit columns are not
            ' touched.
            Dim FildsName_ As Object() = {BannedTot, BannedReason, BannedBy}
            Dim FieldsValue As Object() = {BannedTot_, BannedReason_, _BannedBy}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_BannedTot = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BannedTot"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_BannedTot"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Update_BannedTot, applied to the daily withdrawal limit, its reason and the
    ''' user who set it.
    ''' </summary>
    Public Function Update_DailyWithdrawalLimit(ByVal RowID_ As Int64 _
                                   , ByVal DailyWithdrawalLimit_ As Decimal _
                                   , ByVal DailyWithdrawalLimitReason_ As String) As Boolean
        Update_DailyWithdrawalLimit = False

        Dim Comm_ As New SqlCommand

        Try

            ' A negative limit is clamped to 0. For example, -10 is stored as 0 with an empty
            ' reason.
            If DailyWithdrawalLimit_ < 0 Then
                DailyWithdrawalLimit_ = 0
            End If

            ' A zero limit, whether passed or produced by the clamp, always stores an empty
            ' reason.
            If DailyWithdrawalLimit_ = 0 Then
                DailyWithdrawalLimitReason_ = ""
            End If

            ' Recorded on every call, including calls that reset the limit to zero.
            Dim _DailyWithdrawalLimitBy As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FildsName_ As Object() = {DailyWithdrawalLimit, DailyWithdrawalLimitReason, DailyWithdrawalLimitBy}
            Dim FieldsValue As Object() = {DailyWithdrawalLimit_, DailyWithdrawalLimitReason_, _DailyWithdrawalLimitBy}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_DailyWithdrawalLimit = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            Comm_.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' The caller passes the current counter value (for example from Get_LastRadifDaftarche). The
    ''' method stores the next value, wrapping back to 1 once it passes the configured limit.
    ''' </summary>
    Public Function Update_LastRadifDaftarche(ByVal RowID_ As Int64 _
                                            , ByVal LastRadifDaftarche_ As Int32) As Boolean

        Update_LastRadifDaftarche = False

        Dim Comm_ As New SqlCommand

        Try

            ' The increment happens here, before the limit check. Passing 12 stores 13 unless 13
            ' exceeds the limit.
            LastRadifDaftarche_ = LastRadifDaftarche_ + 1
            ' The limit is read from GN_AppSetting through a new instance created with its
            ' parameterless constructor on every call.
            Dim GN_AppSetting_ As New ERP_DatabaseLayer.General.GN_AppSetting
            Dim LastRadifDaftarcheNumber_ As Int32 = GN_AppSetting_.Get_BN_LastRadifDaftarcheNumber
            ' Wraps to 1 past the limit. With a limit of 30: 30 becomes 31, which is > 30, so 1 is
            ' stored; 29 becomes 30 and is stored as 30. A limit of 0 or less makes every
            ' non-negative input wrap to 1.
            If LastRadifDaftarche_ > LastRadifDaftarcheNumber_ Then
                LastRadifDaftarche_ = 1
            End If

            Dim _UpdatedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID

            ' Writes only the counter column; no audit columns are written with it.
            Dim FildsName_ As Object() = {LastRadifDaftarche}
            Dim FieldsValue As Object() = {LastRadifDaftarche_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_LastRadifDaftarche = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_LastRadifDaftarche"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_LastRadifDaftarche"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the SMS flag of one row as given. The return value is True after execution even when
    ''' RowID_ matched nothing.
    ''' </summary>
    Public Function Update_IsSendTransactionSMS(ByVal RowID_ As Int64 _
                                            , ByVal IsSendTransactionSMS_ As Boolean) As Boolean

        Update_IsSendTransactionSMS = False

        Dim Comm_ As New SqlCommand

        Try
            Dim FildsName_ As Object() = {IsSendTransactionSMS}
            Dim FieldsValue As Object() = {IsSendTransactionSMS_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Update_IsSendTransactionSMS = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsSendTransactionSMS"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsSendTransactionSMS"
        Finally
            Comm_.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Unlike most writes in this class, the result reflects the row count. False means either an
    ''' error (see PublicVariables.Err_) or that no row had this RowID.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Int64 _
                                            , ByVal Transfer_UserName_ As String) As Boolean

        Update_Transfer_UserName = False

        Dim Comm_ As New SqlCommand

        Try
            Dim FildsName_ As Object() = {Transfer_UserName}
            Dim FieldsValue As Object() = {Transfer_UserName_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Dim Res_ As Integer = Comm_.ExecuteNonQuery()
            ' ExecuteNonQuery returns the number of rows the UPDATE touched. Only a positive count
            ' turns the result to True.
            If Res_ > 0 Then
                Update_Transfer_UserName = True
            End If

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same row-count rule as Update_Transfer_UserName, applied to Transfer_AccountNo.
    ''' </summary>
    Public Function Update_Transfer_AccountNo(ByVal RowID_ As Int64 _
                                            , ByVal Transfer_AccountNo_ As String) As Boolean

        Update_Transfer_AccountNo = False

        Dim Comm_ As New SqlCommand

        Try
            Dim FildsName_ As Object() = {Transfer_AccountNo}
            Dim FieldsValue As Object() = {Transfer_AccountNo_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FildsName_, FieldsValue, "(RowID = @RowID)")

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            ' Running Query ...
            Dim Res_ As Integer = Comm_.ExecuteNonQuery()
            ' Zero affected rows leaves the result False without filling PublicVariables.Err_.
            ' Callers can tell "no such row" from an error by checking whether Err_ was set.
            If Res_ > 0 Then
                Update_Transfer_AccountNo = True
            End If

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_AccountNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_AccountNo"
        Finally
            Comm_.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Deletes the row with RowID_ on the caller's connection and transaction. True means the
    ''' DELETE ran without an exception, whether or not a row existed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False

        Dim Comm_ As New SqlCommand

        Try

            ' The only field handed to Build_Delete_Command is the RowID column and its value, so
            ' only the row with that key is targeted.
            Dim FildsName_ As Object() = {RowID}
            Dim FieldsValue As Object() = {RowID_}

            Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FildsName_, FieldsValue)

            ' Setting Command's Properties ...
            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            ' Same 300-second timeout as Insert_.
            Comm_.CommandTimeout = 300

            ' Running Query ...
            Comm_.ExecuteNonQuery()

            Delete_ = True

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Comm_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the row with RowID_ as a DataTable. It runs on its own short-lived
    ''' connection, not on the Connection/Transaction pair used by writes.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand
        Try

            ' The connection is opened explicitly and closed in Finally. The adapter's Fill does
            ' not own its lifetime here.
            cn_.Open()
            'Running Query ...
            comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            comm_.Connection = cn_
            ' 2000 seconds, the long timeout used by all the read methods that set one.
            comm_.CommandTimeout = 2000

            ' Setting Command's Properties ...
            comm_.Parameters.AddWithValue("@RowID", RowID_)

            da_.SelectCommand = comm_
            ' Fill adds the result as the DataSet's first table. An empty result still yields a
            ' table with columns and no rows.
            da_.Fill(ds_)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            ' Cleanup runs whether Fill succeeded or not. Closing is guarded because Open may
            ' itself be what failed.
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        ' The DataSet has no table only when an exception occurred before Fill created one. The
        ' method then returns a new empty DataTable, so callers never get Nothing.
        If ds_.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's accounts of one customer, with lookup captions and user names
    ''' added. Where_ is raw SQL appended to the outer query, so it must start with AND (or be
    ''' empty) and can use any column of the inner select by its output name.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Customer_ID_ As Int64, ByVal Where_ As String) As DataTable

        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try
            Dim _IsActive As String = ""
            ' Turns the enum into a WHERE fragment. An enum value outside the three listed cases
            ' leaves the fragment empty, which behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All : _IsActive = ""
                Case Enums.IsActive.Active : _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NotActive : _IsActive = "and (A.IsActive=0)"
            End Select

            Dim SQL_Inner As String = ""

            ' A.* keeps every account column. The extra columns carry an _N suffix and hold
            ' captions or names from the joined lookup tables.
            SQL_Inner += "SELECT A.*" & vbNewLine
            SQL_Inner += ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbNewLine
            SQL_Inner += ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbNewLine
            SQL_Inner += ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbNewLine
            SQL_Inner += ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbNewLine
            SQL_Inner += ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbNewLine
            SQL_Inner += ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQL_Inner += ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQL_Inner += "FROM BN_Account A " & vbNewLine
            ' All joins are LEFT JOINs, so an account with a NULL or unmatched lookup id still
            ' appears, with NULL in that _N column.
            SQL_Inner += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON A.BN_Fix_AccountType1_ID = FAT1.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Fix_AccountType2 FAT2 ON A.BN_Fix_AccountType2_ID = FAT2.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON A.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Fix_LegalAccountType FLAT ON A.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_LegalAccountType LAT ON A.BN_LegalAccountType_ID = LAT.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' Company and customer are both bound as parameters. The IsActive fragment that
            ' follows starts with "and" so it can attach directly after them.
            SQL_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL_Inner += "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbNewLine
            SQL_Inner += _IsActive & vbNewLine

            Dim SQl_Text As String = ""

            ' READ UNCOMMITTED applies to this session. The read does not wait for locks held by
            ' open writers, including a caller's pending transaction, and may return rows those
            ' writers have not committed yet.
            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' Wrapping the select as derived table Q lets Where_ filter on computed names such as
            ' BN_Fix_AccountType1_ID_N. Starting with WHERE (1=1) means an empty Where_ still
            ' gives valid SQL.
            SQl_Text += "SELECT * FROM " & vbNewLine
            SQl_Text += "(" & SQL_Inner & ")Q" & vbNewLine
            SQl_Text += "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()


            comm_.Connection = cn_
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                ' @GN_Company_ID always comes from the global current company. Only the customer
                ' id comes from the caller.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
            End With

            da_.SelectCommand = comm_
            da_.Fill(ds_)


        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        ' Same empty-DataTable fallback as Select_By_RowID when an exception prevented Fill from
        ' creating a table.
        If ds_.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's accounts whose BN_Fix_AccountType1_ID equals 4, with their
    ''' deposit type, default interest and the latest FDateLastSarresidInterest found on their
    ''' transactions. Where_ is appended to the outer query after WHERE (1=1) and must start with
    ''' AND.
    ''' </summary>
    Public Function Select_DepositAccountsToPay(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable

        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try
            Dim _IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : _IsActive = ""
                Case Enums.IsActive.Active : _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NotActive : _IsActive = "and (A.IsActive=0)"
            End Select

            Dim SQL_Inner As String = ""

            ' Only a fixed set of columns is returned, not A.*, so callers filtering through
            ' Where_ can refer only to the names produced by this select.
            SQL_Inner += "SELECT A.RowID " & vbNewLine
            SQL_Inner += ",A.AccountNo" & vbNewLine
            SQL_Inner += ",A.FDateOpen" & vbNewLine
            SQL_Inner += ",DAT.RowName AS BN_DepositAccountType_ID_N" & vbNewLine
            SQL_Inner += ",DAT.DefaultInterest " & vbNewLine
            ' InterestPrice, FDateStart, FDateStartPlusOneMonth, DateDiffDays and MustPaid are
            ' constants cast to fixed SQL types: 0, an empty CHAR(10) and False. Every row gets
            ' these columns with those types and starting values.
            SQL_Inner += ",InterestPrice = CAST(0 AS MONEY) " & vbNewLine
            ' A correlated subquery taking the MAX over the account's transactions whose
            ' BN_Fix_AccountTransactionType_ID equals 15. It returns NULL when the account has no
            ' such transaction.
            SQL_Inner += ",FDateLastInterestPaid = (SELECT MAX(BAT.FDateLastSarresidInterest) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID) AND (BAT.BN_Fix_AccountTransactionType_ID = 15)) " & vbNewLine
            SQL_Inner += ",FDateStart = CAST('' AS CHAR(10))" & vbNewLine
            SQL_Inner += ",FDateStartPlusOneMonth = CAST('' AS CHAR(10))" & vbNewLine
            SQL_Inner += ",DateDiffDays = CAST(0 AS BIGINT) " & vbNewLine
            SQL_Inner += ",MustPaid = CAST('False' AS BIT) " & vbNewLine
            SQL_Inner += "FROM BN_Account A " & vbNewLine
            ' LEFT JOIN keeps accounts with no deposit type. For them, BN_DepositAccountType_ID_N
            ' and DefaultInterest come back NULL.
            SQL_Inner += "LEFT JOIN BN_DepositAccountType DAT ON A.BN_DepositAccountType_ID = DAT.RowID" & vbNewLine
            SQL_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Hard-coded type filter, applied before the IsActive fragment, which begins with
            ' "and" so it chains after it.
            SQL_Inner += "AND (A.BN_Fix_AccountType1_ID = 4) " & vbNewLine
            SQL_Inner += _IsActive & vbNewLine

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT * FROM " & vbNewLine
            SQl_Text += "(" & SQL_Inner & ")Q" & vbNewLine
            SQl_Text += "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()


            comm_.Connection = cn_
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                ' Only the company parameter is needed. Unlike Select_All, this query is not
                ' restricted to one customer.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            da_.SelectCommand = comm_
            da_.Fill(ds_)


        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_DepositAccountsToPay"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_DepositAccountsToPay"
        Finally
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        If ds_.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other account of the current company already uses AccountNo_. The row with
    ''' RowID_ is excluded, so an edited account may keep its own number. For a new account, pass a
    ''' RowID that matches no row.
    ''' </summary>
    Public Function IsUnique_AccountNo(ByVal AccountNo_ As String, ByVal RowID_ As Int64) As Boolean
        IsUnique_AccountNo = False

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' Counts duplicates rather than fetching them, so the scalar is always a single
            ' number.
            SQl_Text += "SELECT COUNT(*) " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += "AND (A.AccountNo = @AccountNo)" & vbNewLine
            ' The exclusion that makes edits work. If RowID 5 holds "100", checking ("100", 5)
            ' counts 0 and gives True, while ("100", 7) counts 1 and gives False.
            SQl_Text += "AND (A.RowID <> @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AccountNo", AccountNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Any non-zero count means the number is taken. On an exception, the result keeps its
            ' initial False, so an error also reads as "not unique".
            Dim Res_ As Int64 = CLng(GetNumericValue(comm_.ExecuteScalar, 0))
            If Res_ = 0 Then
                IsUnique_AccountNo = True
            Else
                IsUnique_AccountNo = False
            End If

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_AccountNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_AccountNo"
        Finally
            ' The command reference is only dropped here, not disposed. The connection is closed
            ' only if Open succeeded.
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Looks up an account's RowID by its exact AccountNo within the current company. Returns -1 on
    ''' error, and -1 is also passed as the fallback for an empty result.
    ''' </summary>
    Public Function Get_RowID_By_AccountNo(ByVal AccountNo_ As String) As Int64
        Get_RowID_By_AccountNo = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.RowID " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' There is no ORDER BY. If the same number exists twice in the company, ExecuteScalar
            ' returns the RowID from whichever row the server produces first.
            SQl_Text += "AND (A.AccountNo = @AccountNo)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AccountNo", AccountNo_)
            End With

            ' ExecuteScalar yields Nothing when no row matches. -1 is passed to GetNumericValue
            ' alongside it, matching the initial return value.
            Get_RowID_By_AccountNo = CLng(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_AccountNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_AccountNo"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored last-transaction pointer. A NULL pointer or an unknown RowID_ reaches
    ''' GetNumericValue with -1 as the fallback, and an error leaves the initial -1.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID_Last(ByVal RowID_ As Int64) As Int64
        Get_BN_AccountTransaction_ID_Last = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.BN_AccountTransaction_ID_Last " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_BN_AccountTransaction_ID_Last = CLng(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_AccountTransaction_ID_Last"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_AccountTransaction_ID_Last"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads AC_AccountFloat_ID for one row. Because Insert_ stores -1 as NULL, passing -1 as the
    ''' fallback here lets a caller read "no float account" back as -1.
    ''' </summary>
    Public Function Get_AC_AccountFloat_ID(ByVal RowID_ As Int64) As Int64
        Get_AC_AccountFloat_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.AC_AccountFloat_ID " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_AC_AccountFloat_ID = CLng(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountFloat_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountFloat_ID"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored counter, or 0 when it is NULL, the row is missing or an error occurs.
    ''' Passing that 0 to Update_LastRadifDaftarche stores 1.
    ''' </summary>
    Public Function Get_LastRadifDaftarche(ByVal RowID_ As Int64) As Int32
        Get_LastRadifDaftarche = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.LastRadifDaftarche " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_LastRadifDaftarche = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_LastRadifDaftarche"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_LastRadifDaftarche"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the SMS flag. A NULL column, a missing row or an error all yield False.
    ''' </summary>
    Public Function Get_IsSendTransactionSMS(ByVal RowID_ As Int64) As Boolean
        Get_IsSendTransactionSMS = False

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.IsSendTransactionSMS " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_IsSendTransactionSMS = GetBooleanValue(comm_.ExecuteScalar, False)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsSendTransactionSMS"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsSendTransactionSMS"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Proposes the next numeric account number for the current company: one more than the largest
    ''' AccountNo that consists only of digits, or 1 when there is none. Returns -1 on error.
    ''' </summary>
    Public Function Get_NEW_AccountNo() As Int64
        Get_NEW_AccountNo = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns the empty case into 0, so a company with no numeric account numbers
            ' gets 1.
            SQl_Text += "SELECT ISNULL(MAX(V.AccountNo),0) + 1" & vbNewLine
            SQl_Text += "FROM" & vbNewLine
            SQl_Text += "(" & vbNewLine
            ' Strings with a non-digit character become NULL before the CAST, and MAX ignores
            ' NULLs. Values "105", "12" and "-4" give 105 and 12 (the "-4" has a minus sign), so
            ' the result is 106. As BIGINT, 105 beats 12, whereas a text MAX would pick "12".
            SQl_Text += "SELECT CAST(CASE WHEN A.AccountNo NOT LIKE '%[^0-9]%' THEN A.AccountNo END AS BIGINT) AS AccountNo " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' ISNUMERIC prefilters rows. It also accepts forms such as "-4", which the CASE above
            ' then turns into NULL, so only the CASE decides what is counted.
            SQl_Text += "AND (ISNUMERIC(A.AccountNo)=1)" & vbNewLine
            SQl_Text += "AND (A.AccountNo IS NOT NULL)" & vbNewLine
            ' Rows containing a decimal point are dropped here as well, for example "3.5".
            SQl_Text += "AND (NOT(A.AccountNo LIKE N'%.%'))" & vbNewLine
            SQl_Text += ")V" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            Get_NEW_AccountNo = CLng(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_NEW_AccountNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_NEW_AccountNo"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the current company's accounts whose FDateOpen is exactly the given string. A value
    ''' in another format or with extra spaces does not match.
    ''' </summary>
    Public Function Get_COUNT_FDateOpen_OneDay(ByVal FDateOpen_ As String) As Int32
        Get_COUNT_FDateOpen_OneDay = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) AS CountRecords" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += "AND (A.FDateOpen = @FDateOpen)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDateOpen", FDateOpen_)
            End With

            Get_COUNT_FDateOpen_OneDay = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_FDateOpen_OneDay"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_FDateOpen_OneDay"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the current company's accounts whose FDateOpen starts with the given 8 characters.
    ''' The caller must pass exactly that prefix.
    ''' </summary>
    Public Function Get_COUNT_FDateOpen_OneMonth(ByVal FDateOpen_ As String) As Int32
        Get_COUNT_FDateOpen_OneMonth = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) AS CountRecords" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' In SQL Server, SUBSTRING(x, 0, 9) covers positions 0 to 8, and position 0 lies
            ' before the first character, so it returns the first 8 characters. For "ABCDEFGHIJ"
            ' it gives "ABCDEFGH".
            SQl_Text += "AND (SUBSTRING(A.FDateOpen,0,9) = @FDateOpen)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDateOpen", FDateOpen_)
            End With

            Get_COUNT_FDateOpen_OneMonth = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_FDateOpen_OneDay"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_FDateOpen_OneDay"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the current company's accounts whose last-transaction pointer leads to a transaction
    ''' with the given FDate and a RemainedPrice of zero.
    ''' </summary>
    Public Function Get_COUNT_ClosedAccounts_OneDay(ByVal FDate_ As String) As Int32
        Get_COUNT_ClosedAccounts_OneDay = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) AS CountRecords" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            ' Although the join is LEFT, the WHERE conditions on AT drop accounts whose pointer is
            ' NULL or matches no transaction, because comparing a NULL FDate or RemainedPrice is
            ' never true.
            SQl_Text += "LEFT JOIN BN_AccountTransaction AT ON A.BN_AccountTransaction_ID_Last = AT.RowID" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += "AND (AT.FDate = @FDate)" & vbNewLine
            ' Only the pointed-to transaction is checked. An account whose balance reached zero
            ' earlier but has a newer transaction is not counted.
            SQl_Text += "AND (AT.RemainedPrice = 0)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate", FDate_)
            End With

            Get_COUNT_ClosedAccounts_OneDay = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts_OneDay"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts_OneDay"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Monthly version of the closed-account count: the same join, with the first 8 characters of
    ''' the transaction's FDate compared to the given string.
    ''' </summary>
    Public Function Get_COUNT_ClosedAccounts_OneMonth(ByVal FDate_ As String) As Int32
        Get_COUNT_ClosedAccounts_OneMonth = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) AS CountRecords" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "LEFT JOIN BN_AccountTransaction AT ON A.BN_AccountTransaction_ID_Last = AT.RowID" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Same SUBSTRING(…, 0, 9) rule as the monthly open count: the first 8 characters of
            ' FDate must equal @FDate exactly.
            SQl_Text += "AND (SUBSTRING(AT.FDate,0,9) = @FDate)" & vbNewLine
            SQl_Text += "AND (AT.RemainedPrice = 0)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate", FDate_)
            End With

            Get_COUNT_ClosedAccounts_OneMonth = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts_OneMonth"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts_OneMonth"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the current company's accounts with extra conditions from Where_, which is appended
    ''' as raw SQL after the company filter. It must start with AND and refers to the table through
    ''' alias A.
    ''' </summary>
    Public Function Get_COUNT(ByVal Where_ As String) As Int32
        Get_COUNT = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' An empty Where_ counts all accounts of the company.
            SQl_Text += "" & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            Get_COUNT = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the current company's accounts joined to their last transaction as AT. The query adds
    ''' no balance condition of its own, so what counts as closed depends entirely on the AND
    ''' conditions the caller passes in Where_, using aliases A and AT.
    ''' </summary>
    Public Function Get_COUNT_ClosedAccounts(ByVal Where_ As String) As Int32
        Get_COUNT_ClosedAccounts = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) AS CountRecords" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "LEFT JOIN BN_AccountTransaction AT ON A.BN_AccountTransaction_ID_Last = AT.RowID" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += "" & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            Get_COUNT_ClosedAccounts = CInt(GetNumericValue(comm_.ExecuteScalar, 0))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_COUNT_ClosedAccounts"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' True when at least one account of the current company uses this float account id. Accounts
    ''' of other companies are ignored. An error leaves False.
    ''' </summary>
    Public Function IsExist_AC_AccountFloat_ID(ByVal AC_AccountFloat_ID_ As Int64) As Boolean
        IsExist_AC_AccountFloat_ID = False

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT COUNT(*) " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += "AND (A.AC_AccountFloat_ID = @AC_AccountFloat_ID) " & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
            End With

            Dim Res_ As Int64 = CLng(GetNumericValue(comm_.ExecuteScalar, 0))
            ' Any positive count means the id is in use. Duplicates do not change the answer.
            If Res_ > 0 Then
                IsExist_AC_AccountFloat_ID = True
            Else
                IsExist_AC_AccountFloat_ID = False
            End If

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsExist_AC_AccountFloat_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsExist_AC_AccountFloat_ID"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sums the InPrice of each account's first transaction (lowest RowID) over the current
    ''' company's accounts selected by Where_, counting only positive amounts. Returns 0 when
    ''' nothing qualifies or on error.
    ''' </summary>
    Public Function Get_SUM_InPrice_OpenedAccounts(ByVal Where_ As String) As Decimal
        Get_SUM_InPrice_OpenedAccounts = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT" & vbNewLine
            SQl_Text += "ISNULL(SUM(BAT.InPrice),0) AS SUM_InPrice" & vbNewLine
            SQl_Text += "FROM" & vbNewLine
            SQl_Text += "(" & vbNewLine
            SQl_Text += "SELECT A.AccountNo" & vbNewLine
            SQl_Text += ",A.FDateOpen " & vbNewLine
            ' The first transaction is taken by MIN(RowID). An account with transactions 10
            ' (InPrice 500) and 11 (InPrice 200) contributes 500.
            SQl_Text += ",(SELECT MIN(BAT.RowID) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID)) AS Min_BN_AccountTransactionRowID" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Where_ is inserted inside the derived table V, after the company filter, so it must
            ' start with AND and can refer to BN_Account through alias A.
            SQl_Text += "" & Where_ & vbNewLine
            SQl_Text += ")V" & vbNewLine
            SQl_Text += "LEFT JOIN BN_AccountTransaction BAT ON V.Min_BN_AccountTransactionRowID = BAT.RowID" & vbNewLine
            ' Accounts without any transaction have a NULL minimum and are dropped here.
            SQl_Text += "WHERE (V.Min_BN_AccountTransactionRowID IS NOT NULL)" & vbNewLine
            ' A first transaction whose InPrice is zero or negative adds nothing. With the two-row
            ' example above but an InPrice of 0 on row 10, that account contributes 0 rather than
            ' 200.
            SQl_Text += "AND (BAT.InPrice > 0)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            ' The scalar is assigned straight to the Decimal result. The outer ISNULL already
            ' turns "no rows" into 0.
            Get_SUM_InPrice_OpenedAccounts = GetNumericValue(comm_.ExecuteScalar, 0)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Sums the OutPrice of each account's newest transaction (highest RowID) in the current
    ''' company, where that transaction has a positive OutPrice and leaves RemainedPrice at zero.
    ''' </summary>
    Public Function Get_SUM_OutPrice_ClosedAccounts(ByVal Where_ As String) As Decimal
        Get_SUM_OutPrice_ClosedAccounts = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT" & vbNewLine
            SQl_Text += "ISNULL(SUM(BAT.OutPrice),0) AS SUM_OutPrice" & vbNewLine
            SQl_Text += "FROM" & vbNewLine
            SQl_Text += "(" & vbNewLine
            SQl_Text += "SELECT A.AccountNo" & vbNewLine
            ' The newest transaction is picked by MAX(RowID). For transactions 10 and 11, only 11
            ' is examined.
            SQl_Text += ",(SELECT MAX(BAT.RowID) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = A.RowID)) AS Max_BN_AccountTransactionRowID" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Text += ")V" & vbNewLine
            SQl_Text += "LEFT JOIN BN_AccountTransaction BAT ON V.Max_BN_AccountTransactionRowID = BAT.RowID" & vbNewLine
            SQl_Text += "WHERE (V.Max_BN_AccountTransactionRowID IS NOT NULL)" & vbNewLine
            ' Both conditions apply to that one newest transaction. An account whose last row is
            ' (OutPrice 300, RemainedPrice 0) adds 300, and one whose last row is (OutPrice 300,
            ' RemainedPrice 50) adds nothing.
            SQl_Text += "AND (BAT.OutPrice > 0)" & vbNewLine
            SQl_Text += "AND (BAT.RemainedPrice = 0)" & vbNewLine
            ' Unlike the InPrice sum, Where_ is appended to the outer query here. It must start
            ' with AND and can refer only to V (AccountNo, Max_BN_AccountTransactionRowID) and
            ' BAT, not to alias A.
            SQl_Text += "" & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            Get_SUM_OutPrice_ClosedAccounts = GetNumericValue(comm_.ExecuteScalar, 0)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the caption of the account's BN_Fix_AccountType1 row. The LEFT JOIN gives NULL for
    ''' an unmatched type, and that NULL, a missing account and an error all end up as "".
    ''' </summary>
    Public Function Get_BN_Fix_AccountType1_Caption(ByVal RowID_ As Int64) As String
        Get_BN_Fix_AccountType1_Caption = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT FAT1.Caption " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON A.BN_Fix_AccountType1_ID = FAT1.RowID" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_BN_Fix_AccountType1_Caption = GetStringValue(comm_.ExecuteScalar, "")

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountType1_Caption"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountType1_Caption"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Reads the stored banned amount. NULL, a missing row or an error give 0, the same value
    ''' Update_BannedTot stores when nothing is banned.
    ''' </summary>
    Public Function Get_BannedTot(ByVal RowID_ As Int64) As Decimal
        Get_BannedTot = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.BannedTot " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_BannedTot = GetNumericValue(comm_.ExecuteScalar, 0)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BannedTot"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BannedTot"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored daily withdrawal limit. NULL, a missing row or an error give 0.
    ''' </summary>
    Public Function Get_DailyWithdrawalLimit(ByVal RowID_ As Int64) As Decimal
        Get_DailyWithdrawalLimit = 0

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.DailyWithdrawalLimit " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_DailyWithdrawalLimit = GetNumericValue(comm_.ExecuteScalar, 0)

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the id of the user who last set the banned amount, or -1 when it is NULL, the row is
    ''' missing or an error occurs. The value passes through CInt before widening to the Int64
    ''' return.
    ''' </summary>
    Public Function Get_BannedBy(ByVal RowID_ As Int64) As Int64
        Get_BannedBy = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.BannedBy " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_BannedBy = CInt(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BannedBy"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BannedBy"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the id of the user who last set the daily limit, under the same -1 and CInt rules as
    ''' Get_BannedBy.
    ''' </summary>
    Public Function Get_DailyWithdrawalLimitBy(ByVal RowID_ As Int64) As Int64
        Get_DailyWithdrawalLimitBy = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.DailyWithdrawalLimitBy " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_DailyWithdrawalLimitBy = CInt(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Reads the fixed type-1 id of one account, or -1 when the row is missing or an error occurs.
    ''' </summary>
    Public Function Get_BN_Fix_AccountType1_ID(ByVal RowID_ As Int64) As Int32
        Get_BN_Fix_AccountType1_ID = -1

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.BN_Fix_AccountType1_ID " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_BN_Fix_AccountType1_ID = CInt(GetNumericValue(comm_.ExecuteScalar, -1))

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountType1_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountType1_ID"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored FDateOpen string as is, or "" when it is NULL, the row is missing or an
    ''' error occurs.
    ''' </summary>
    Public Function Get_FDateOpen(ByVal RowID_ As Int64) As String
        Get_FDateOpen = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.FDateOpen " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_FDateOpen = GetStringValue(comm_.ExecuteScalar, "")

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDateOpen"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDateOpen"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored AccountNo string, or "" when it is NULL, the row is missing or an error
    ''' occurs.
    ''' </summary>
    Public Function Get_AccountNo(ByVal RowID_ As Int64) As String
        Get_AccountNo = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try


            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT A.AccountNo " & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_AccountNo = GetStringValue(comm_.ExecuteScalar, "")

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AccountNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AccountNo"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the RowName of the person behind the account's default owner. The chain runs
    ''' account, then BN_AccountOwner flagged IsDefaultOwner, then BN_Customer, then GN_Person.
    ''' </summary>
    Public Function Get_DefaultAccountOwnerName(ByVal RowID_ As Int64) As String
        Get_DefaultAccountOwnerName = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT P.RowName" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            ' The default-owner condition sits in the ON clause, so an account without a default
            ' owner still yields one row with a NULL name, which becomes "". If several owners are
            ' flagged, ExecuteScalar returns the first row the server produces.
            SQl_Text += "LEFT JOIN BN_AccountOwner BAO ON A.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
            SQl_Text += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
            SQl_Text += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_DefaultAccountOwnerName = GetStringValue(comm_.ExecuteScalar, "")

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DefaultAccountOwnerName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DefaultAccountOwnerName"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same owner chain as Get_DefaultAccountOwnerName, returning the person's MobileForSMS
    ''' instead. It returns "" when there is no default owner or no number.
    ''' </summary>
    Public Function Get_DefaultAccountOwnerMobileForSMS(ByVal RowID_ As Int64) As String
        Get_DefaultAccountOwnerMobileForSMS = ""

        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT P.MobileForSMS" & vbNewLine
            SQl_Text += "FROM BN_Account A" & vbNewLine
            SQl_Text += "LEFT JOIN BN_AccountOwner BAO ON A.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbNewLine
            SQl_Text += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbNewLine
            SQl_Text += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
            SQl_Text += "WHERE (A.RowID = @RowID)" & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()

            comm_.Connection = cn_
            comm_.CommandTimeout = 2000
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_DefaultAccountOwnerMobileForSMS = GetStringValue(comm_.ExecuteScalar, "")

        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DefaultAccountOwnerName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DefaultAccountOwnerName"
        Finally
            comm_ = Nothing
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns RowID, AccountNo, Transfer_AccountNo and BN_Fix_AccountType1_ID for the current
    ''' company's accounts. Where_ must start with AND and uses those output names.
    ''' </summary>
    Public Function Select_For_Convert(ByVal Where_ As String) As DataTable

        Dim DT_ As New DataTable
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try
            Dim SQl_Inner As String = ""
            SQl_Inner += "SELECT A.RowID, A.AccountNo, A.Transfer_AccountNo, A.BN_Fix_AccountType1_ID " & vbNewLine
            SQl_Inner += "FROM BN_Account A " & vbNewLine
            SQl_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQl_Inner += "" & vbNewLine

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT * FROM " & vbNewLine
            SQl_Text += "(" & SQl_Inner & ")Q" & vbNewLine
            ' An empty Where_ returns every account of the company.
            SQl_Text += "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()


            comm_.Connection = cn_
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            da_.SelectCommand = comm_
            ' Fill targets the DataTable directly, so no DataSet check is needed afterwards.
            da_.Fill(DT_)


        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_Convert"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_Convert"
        Finally
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        ' On an exception before Fill, this is the new, column-less DataTable created at the
        ' start, never Nothing.
        Return DT_
    End Function

    ''' <summary>
    ''' Returns only the RowID of the current company's accounts whose IsSendTransactionSMS is
    ''' 'True', further narrowed by Where_, which starts with AND.
    ''' </summary>
    Public Function Select_For_BN_Account_SMS_Duration(ByVal Where_ As String) As DataTable

        Dim DT_ As New DataTable
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try
            Dim SQl_Inner As String = ""
            SQl_Inner += "SELECT A.RowID " & vbNewLine
            SQl_Inner += "FROM BN_Account A " & vbNewLine
            SQl_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The flag is compared with the literal 'True', which SQL Server converts to 1 for a
            ' bit column.
            SQl_Inner += "AND (A.IsSendTransactionSMS = 'True')" & vbNewLine
            SQl_Inner += "" & vbNewLine

            Dim SQl_Text As String = ""

            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT * FROM " & vbNewLine
            SQl_Text += "(" & SQl_Inner & ")Q" & vbNewLine
            SQl_Text += "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()


            comm_.Connection = cn_
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            da_.SelectCommand = comm_
            da_.Fill(DT_)


        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_BN_Account_SMS_Duration"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_BN_Account_SMS_Duration"
        Finally
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        Return DT_
    End Function

    ''' <summary>
    ''' Builds an account report for the current company with one row per account that has at least
    ''' one owner. Each row carries owner contact data, the remaining balance from the last
    ''' transaction, and optional balance, loan and consistency columns. The flags choose which SQL
    ''' fragments are added. Where_ filters the final rows by their output names.
    ''' </summary>
    Public Function AccountReport_1(ByVal IsActive_ As Enums.IsActive _
                                    , ByVal IsFDateOpen_LessThanOrEquel_ As Boolean _
                                    , ByVal FDateOpen_LessThanOrEquel_ As String _
                                    , ByVal IsShowLoanInfo_ As Boolean _
                                    , ByVal IsBalanceIncorrect_ As Boolean _
                                    , ByVal cboRemainedPriceUnitl_SelectedIndex_ As Integer _
                                    , ByVal FDateUtil_ As String _
                                    , ByVal Where_ As String _
                                    ) As DataTable

        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim comm_ As New SqlCommand

        Try
            Dim _IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : _IsActive = ""
                Case Enums.IsActive.Active : _IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NotActive : _IsActive = "and (A.IsActive=0)"
            End Select

            Dim SQL_Inner As String = ""
            ' The outermost SELECT inside SQL_Inner reads from the derived table Q1, so the
            ' columns defined in Q1 can be combined here by name.
            SQL_Inner += "SELECT Q1.* " & vbNewLine
            ' When the date-limited sums are computed, Balance_1 is inflow minus outflow up to
            ' that date: 1000 in and 300 out give 700. Otherwise both sums are 0, so Balance_1 is
            ' 0.
            SQL_Inner += ",Balance_1 = Q1.Sum_InPrice_1 - Q1.Sum_OutPrice_1 " & vbNewLine

            SQL_Inner += " " & vbNewLine

            ' Both branches emit the same three column names, so the report always has the same
            ' columns whether or not loan data is requested.
            If IsShowLoanInfo_ = True Then
                SQL_Inner += ",CASE  " & vbNewLine
                ' The share of remaining balance against the unsettled loan total, guarded against
                ' division by zero. RemainedPrice 250 with DueTot_NotIsSettlement 1000 gives 25.
                ' Either value being 0 or negative gives 0.
                SQL_Inner += "         WHEN ((Q1.DueTot_NotIsSettlement) > 0 AND (Q1.RemainedPrice > 0)) THEN ((Q1.RemainedPrice * 100) / Q1.DueTot_NotIsSettlement) " & vbNewLine
                SQL_Inner += "         ELSE 0" & vbNewLine
                SQL_Inner += "END AS DueTot_NotIsSettlement_RemainedPrice_Percent " & vbNewLine
                SQL_Inner += "" & vbNewLine
                ' What is still owed on unsettled loans: a total of 1000 with 400 paid gives 600.
                SQL_Inner += ",DueTot_RemainedPrice = (Q1.DueTot_NotIsSettlement - Q1.SUM_LoanPaymentTot) " & vbNewLine
                SQL_Inner += "" & vbNewLine
                SQL_Inner += ",CASE  " & vbNewLine
                ' Same guarded percentage, measured against the unpaid part. With the numbers
                ' above, 250 * 100 / 600 is about 41.67.
                SQL_Inner += "         WHEN ((Q1.DueTot_NotIsSettlement - Q1.SUM_LoanPaymentTot) > 0 AND (Q1.RemainedPrice > 0)) THEN ((Q1.RemainedPrice * 100) / (Q1.DueTot_NotIsSettlement - Q1.SUM_LoanPaymentTot)) " & vbNewLine
                SQL_Inner += "         ELSE 0" & vbNewLine
                SQL_Inner += "END AS DueTot_RemainedPrice_RemainedPrice_Percent " & vbNewLine
            Else
                ' With loan info off, the percentages and the unpaid amount are constant zeros,
                ' even though Q1 still provides the loan columns as zeros.
                SQL_Inner += ",DueTot_NotIsSettlement_RemainedPrice_Percent = 0 " & vbNewLine
                SQL_Inner += ",DueTot_RemainedPrice = 0 " & vbNewLine
                SQL_Inner += ",DueTot_RemainedPrice_RemainedPrice_Percent = 0 " & vbNewLine
            End If

            SQL_Inner += " " & vbNewLine
            SQL_Inner += "FROM " & vbNewLine
            SQL_Inner += "( " & vbNewLine
            ' The account id comes from the owner grouping V and is renamed RowID, so each report
            ' row is keyed like a BN_Account row.
            SQL_Inner += "SELECT V.BN_Account_ID AS RowID" & vbNewLine
            SQL_Inner += ",V.BN_Customer_ID" & vbNewLine
            SQL_Inner += ",BA.AccountNo" & vbNewLine
            SQL_Inner += ",BA.FDateOpen" & vbNewLine
            SQL_Inner += ",BA.AC_AccountFloat_ID" & vbNewLine
            SQL_Inner += ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbNewLine
            SQL_Inner += ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbNewLine
            SQL_Inner += ",BA.LegalAccCaption" & vbNewLine
            SQL_Inner += ",P.RowID AS GN_Person_ID" & vbNewLine
            SQL_Inner += ",P.RowCode AS GN_Person_ID_C" & vbNewLine
            SQL_Inner += ",P.RowName AS GN_Person_ID_N" & vbNewLine
            SQL_Inner += ",P.HomePhoneNumber " & vbNewLine
            SQL_Inner += ",P.WorkPhoneNumber " & vbNewLine
            SQL_Inner += ",P.HomeMobileNumber " & vbNewLine
            SQL_Inner += ",P.WorkMobileNumber " & vbNewLine
            SQL_Inner += ",P.MobileForSMS " & vbNewLine
            SQL_Inner += ",P.NationalNumber" & vbNewLine
            SQL_Inner += ",P.HomeAddress" & vbNewLine
            SQL_Inner += ",P.WorkAddress" & vbNewLine
            ' The balance stored on the transaction that BN_AccountTransaction_ID_Last points to.
            ' It is NULL when the pointer is empty.
            SQL_Inner += ",AT.RemainedPrice " & vbNewLine
            ' Index 1 makes the inflow and outflow sums and the latest transaction date stop at
            ' @FDateUtil. Any other index skips those subqueries. Dates are compared as text.
            If cboRemainedPriceUnitl_SelectedIndex_ = 1 Then
                SQL_Inner += ",Sum_InPrice_1 = (SELECT ISNULL(SUM(BAT.InPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = V.BN_Account_ID) " & vbNewLine
                SQL_Inner += "AND (BAT.FDate <= @FDateUtil)" & vbNewLine
                SQL_Inner += ")" & vbNewLine
                SQL_Inner += ",Sum_OutPrice_1 = (SELECT ISNULL(SUM(BAT.OutPrice),0) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = V.BN_Account_ID) " & vbNewLine
                SQL_Inner += "AND (BAT.FDate <= @FDateUtil)" & vbNewLine
                SQL_Inner += ")" & vbNewLine
                ' The latest transaction date on or before @FDateUtil, or NULL when the account
                ' has none by then.
                SQL_Inner += ",BN_AccountTransaction_FDate = (SELECT MAX(AT2.FDate) FROM BN_AccountTransaction AT2 WHERE (AT2.BN_Account_ID = V.BN_Account_ID)" & vbNewLine
                SQL_Inner += "AND (AT2.FDate <= @FDateUtil)" & vbNewLine
                SQL_Inner += ")" & vbNewLine
            Else
                ' Without a date limit, the sums are typed zeros and the date is the FDate of the
                ' last transaction pointed to by the account.
                SQL_Inner += ",Sum_InPrice_1 = CAST(0 AS MONEY) " & vbNewLine
                SQL_Inner += ",Sum_OutPrice_1 = CAST(0 AS MONEY) " & vbNewLine
                SQL_Inner += ",BN_AccountTransaction_FDate = AT.FDate" & vbNewLine
            End If
            ' The loan subqueries link loans to this account through BN_LoanRequestD and then
            ' BN_LoanRequestH, whose BN_Account_ID must match.
            If IsShowLoanInfo_ Then
                SQL_Inner += ",DueTot_NotIsSettlement = " & vbNewLine
                SQL_Inner += "(" & vbNewLine
                SQL_Inner += "SELECT ISNULL(SUM(A.DueTot),0)" & vbNewLine
                SQL_Inner += "FROM BN_LOAN A" & vbNewLine
                SQL_Inner += "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SQL_Inner += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                SQL_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL_Inner += "AND (LRH.BN_Account_ID = V.BN_Account_ID)" & vbNewLine
                ' Only loans whose BN_Fix_LoanStatus_ID equals 3 are summed.
                SQL_Inner += "AND (A.BN_Fix_LoanStatus_ID = 3)" & vbNewLine
                ' A NULL IsSettlement is treated as 'False', so loans that were never marked count
                ' as unsettled.
                SQL_Inner += "AND (ISNULL(A.IsSettlement,'False') = 'False')" & vbNewLine
                SQL_Inner += ")" & vbNewLine
                SQL_Inner += "" & vbNewLine
                ' Payments are summed over the same set of loans (status 3, not settled), so the
                ' unpaid amount compares like with like.
                SQL_Inner += ",SUM_LoanPaymentTot = " & vbNewLine
                SQL_Inner += "(" & vbNewLine
                SQL_Inner += "SELECT ISNULL(SUM(A.LoanPaymentTot),0)" & vbNewLine
                SQL_Inner += "FROM BN_LoanPayment A" & vbNewLine
                SQL_Inner += "LEFT JOIN  BN_LOAN L ON A.BN_Loan_ID = L.RowID" & vbNewLine
                SQL_Inner += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbNewLine
                SQL_Inner += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbNewLine
                SQL_Inner += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL_Inner += "AND (LRH.BN_Account_ID = V.BN_Account_ID)" & vbNewLine
                SQL_Inner += "AND (L.BN_Fix_LoanStatus_ID = 3)" & vbNewLine
                SQL_Inner += "AND (ISNULL(L.IsSettlement,'False') = 'False')" & vbNewLine
                SQL_Inner += ")" & vbNewLine
            Else
                SQL_Inner += ",DueTot_NotIsSettlement = CAST(0 AS MONEY)" & vbNewLine
                SQL_Inner += ",SUM_LoanPaymentTot = CAST(0 AS MONEY)" & vbNewLine
            End If
            ' RemainedPrice_In_Accounting and RemainedPrice_Conflict_With_Accounting are constant
            ' MONEY zeros in every row.
            SQL_Inner += ",CAST(0 AS MONEY) AS RemainedPrice_In_Accounting " & vbNewLine
            SQL_Inner += ",CAST(0 AS MONEY) AS RemainedPrice_Conflict_With_Accounting " & vbNewLine

            ' When checking balances, OnlineRemainedPrice recomputes the balance from all of the
            ' account's transactions. Otherwise it is a constant 0.
            If IsBalanceIncorrect_ = True Then
                ' For an account with no transactions, both SUMs are NULL, so OnlineRemainedPrice
                ' is NULL.
                SQL_Inner += ",OnlineRemainedPrice = (SELECT SUM(BAT.InPrice) - SUM(BAT.OutPrice) FROM BN_AccountTransaction BAT WHERE (BAT.BN_Account_ID = V.BN_Account_ID))" & vbNewLine
            Else
                SQL_Inner += ",OnlineRemainedPrice = CAST(0 AS MONEY)" & vbNewLine
            End If

            SQL_Inner += "FROM" & vbNewLine
            SQL_Inner += "(" & vbNewLine
            ' V returns one row per account that appears in BN_AccountOwner. MAX picks the highest
            ' customer id among its owners as the one shown. Accounts with no owner rows never
            ' reach the report.
            SQL_Inner += "SELECT A.BN_Account_ID" & vbNewLine
            SQL_Inner += ",MAX(A.BN_Customer_ID) AS BN_Customer_ID" & vbNewLine
            SQL_Inner += "FROM BN_AccountOwner A" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbNewLine
            SQL_Inner += "GROUP BY A.BN_Account_ID " & vbNewLine
            SQL_Inner += ")V" & vbNewLine
            ' The LEFT JOIN to BN_Account is narrowed by the company condition below, so owner
            ' rows pointing to a missing account or to another company drop out.
            SQL_Inner += "LEFT JOIN BN_Account BA ON BA.RowID = V.BN_Account_ID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Customer C ON C.RowID = V.BN_Customer_ID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbNewLine
            SQL_Inner += "LEFT JOIN BN_AccountTransaction AT ON BA.BN_AccountTransaction_ID_Last = AT.RowID" & vbNewLine
            SQL_Inner += "WHERE (BA.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Optional opening-date cut-off, compared as text against @FDateOpen.
            If IsFDateOpen_LessThanOrEquel_ = True Then
                SQL_Inner += "AND (BA.FDateOpen <=  @FDateOpen )" & vbNewLine
            End If
            SQL_Inner += _IsActive & vbNewLine
            SQL_Inner += ")Q1 " & vbNewLine

            ' Keeps only accounts whose stored balance differs from the recomputed one. Stored 500
            ' against 800 in minus 200 out, which is 600, is kept. Rows where either side is NULL
            ' are dropped, since <> with NULL is never true.
            If IsBalanceIncorrect_ = True Then
                SQL_Inner += "WHERE (Q1.RemainedPrice <> Q1.OnlineRemainedPrice) " & vbNewLine
            End If
            SQL_Inner += " " & vbNewLine

            Dim SQl_Text As String = ""

            ' Same READ UNCOMMITTED session setting as the other reads, applied to the whole
            ' report batch.
            SQl_Text += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQl_Text += "SELECT * FROM " & vbNewLine
            SQl_Text += "(" & SQL_Inner & ")Q" & vbNewLine
            ' Where_ must start with AND and can filter on any output column, for example
            ' Balance_1 or DueTot_RemainedPrice_RemainedPrice_Percent.
            SQl_Text += "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine
            SQl_Text += "" & vbNewLine

            cn_.Open()


            comm_.Connection = cn_
            comm_.CommandType = CommandType.Text
            comm_.CommandText = SQl_Text

            ' Setting Command's Properties ...
            With comm_
                ' All three parameters are added on every call, whether or not the chosen
                ' fragments reference @FDateOpen or @FDateUtil.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDateOpen", FDateOpen_LessThanOrEquel_)
                .Parameters.AddWithValue("@FDateUtil", FDateUtil_)
            End With

            da_.SelectCommand = comm_
            da_.Fill(ds_)


        Catch SQLExcept As SqlException
            PublicVariables.Err_.ErrDesc = SQLExcept.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(SQLExcept.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "AccountReport_1"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "AccountReport_1"
        Finally
            comm_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then
                cn_.Close()
            End If
        End Try

        ' Same empty-DataTable fallback as the other DataSet-based selects when an exception
        ' prevented Fill.
        If ds_.Tables.Count = 0 Then
            Return New DataTable
        End If
        Return ds_.Tables(0)
    End Function

End Class
End Namespace
