Option Explicit On

Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace Banking
''' <summary>
''' Data access for the BN_LoanSMS table. Insert_ and the two Delete methods run on the Connection
''' and Transaction the caller supplies, so they can commit or roll back with the caller's other
''' work. The Select and Get methods open their own short-lived connection from
''' PublicVariables.CnString. No method rethrows: a failure is written into Err_ and the method
''' returns its starting value (False, an empty DataTable, -1 or an empty string), so callers must
''' check the result and then read Err_.
''' </summary>
Public Class BN_LoanSMS

#Region "FIELDS"
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error names the class and the method that failed,
    ''' e.g. "ERP_DatabaseLayer.Banking.BN_LoanSMS.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanSMS."
    ''' <summary>
    ''' Passed to SQL_Builder as the target table. The constants after it are column names, used as
    ''' the entries of the cols_ arrays so SQL text and callers share one spelling.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanSMS"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Loan_ID As String = "BN_Loan_ID"
    Public Const SMS_Text As String = "SMS_Text"
    Public Const FDate As String = "FDate"
    Public Const FTime As String = "FTime"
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
    Public Const Transfer_LoanNo As String = "Transfer_LoanNo"
#End Region

#Region "Properties"

    ''' <summary>
    ''' Set on every write command and never committed or rolled back here. The caller owns its
    ''' lifetime, and the caller decides when the writes become permanent.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Used only by Insert_ and the Delete methods, which neither open nor close it, so it must
    ''' already be open when they run. The read methods ignore it and use their own connection.
    ''' </summary>
    Private Connection_ As SqlConnection
    Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Binds the instance to the caller's open connection and transaction so that a later Insert_
    ''' or Delete_ takes part in that transaction.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The read methods still work, but a write then
    ''' fails at ExecuteNonQuery; the general Catch records that failure and the method returns
    ''' False.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Adds one SMS row for a loan. Company, inserting user and insert date/time come from the
    ''' current session rather than from parameters. IsActive, UpdatedBy and the update columns are
    ''' not in the column list, so this method supplies no value for them.
    ''' </summary>
    Public Function Insert_( _
             ByVal BN_Loan_ID_ As Long _
             , ByVal SMS_Text_ As String _
             , ByVal FDate_ As String _
             , ByVal FTime_ As String _
             , ByVal RowDesc_ As String _
             , ByVal UniqueIdentifierValue_ As String _
             ) As Boolean

        ' Starts as False so that any path ending in a Catch reports failure.
        Insert_ = False

        Dim Cmd_ As New SqlClient.SqlCommand
        Try

            ' Session values are read inside the Try, so an exception while reading them is
            ' recorded in Err_ like a database error.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim cols_(), values_() As Object

            ' cols_ and values_ are paired by position; the builder matches the nth column to the
            ' nth value. A new column must go into the same slot in both arrays, or values land in
            ' the wrong columns.
            cols_ = {GN_Company_ID, BN_Loan_ID, SMS_Text, FDate, FTime, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            values_ = {GN_Company_ID_, BN_Loan_ID_, SMS_Text_, FDate_, FTime_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, cols_, values_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' 300 seconds, longer than the SqlCommand default, because the command may wait on
            ' locks held by the same long transaction.
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()

            ' Reached only if ExecuteNonQuery returned without throwing. The affected row count is
            ' not checked.
            Insert_ = True

        Catch exSql As SqlClient.SqlException
            ' The SqlException branch stores the server message and joins the VB error number with
            ' ErrorCode as "number/code". The error is not rethrown.
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' Any other failure, such as a missing connection or a builder error, is recorded
            ' through the VB Err object instead.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row with the given RowID. It returns True even when no row matched, because the
    ''' row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function Delete_( _
              ByVal RowID_ As Long _
            ) As Boolean

        Delete_ = False

        Dim Cmd_ As New SqlClient.SqlCommand
        Try

            Dim cols_(), values_() As Object

            cols_ = {RowID}
            values_ = {RowID_}

            Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, cols_, values_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()

            Delete_ = True

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes every SMS row of one loan. The only filter is BN_Loan_ID, with no company condition.
    ''' A loan with no SMS rows still returns True.
    ''' </summary>
    Public Function Delete_By_BN_Loan_ID( _
             ByVal BN_Loan_ID_ As Long _
          ) As Boolean

        Delete_By_BN_Loan_ID = False

        Dim Cmd_ As New SqlClient.SqlCommand
        Try

            Dim cols_(), values_() As Object

            cols_ = {BN_Loan_ID}
            values_ = {BN_Loan_ID_}

            Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, cols_, values_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()

            Delete_By_BN_Loan_ID = True

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads one row by RowID on a fresh connection, outside Transaction_, with no company filter.
    ''' It returns an empty table when nothing matches or on error.
    ''' </summary>
    Public Function Select_By_RowID( _
            ByVal RowID_ As Long _
            ) As DataTable

        Dim ds As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Cnn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Cnn_.Open()
            ' The builder produces a select-all with the given condition text. The RowID value is
            ' bound as a parameter below, not placed in the text.
            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cnn_
            Cmd_.CommandTimeout = 2000
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(ds)

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            ' Closes only if Open succeeded. If Open failed, the connection is still closed and
            ' the error is already recorded.
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try

        ' When Fill never ran, the DataSet has no tables. The method returns a new empty DataTable
        ' instead of Nothing, so callers can test Rows.Count directly.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists SMS rows of the current company, joined to account and owner details. Passing -1 for
    ''' BN_Account_ID_ or BN_Loan_ID_ drops that filter.
    ''' </summary>
    Public Function Select_All( _
            ByVal IsActive_ As Enums.IsActive _
            , ByVal BN_Account_ID_ As Long _
            , ByVal BN_Loan_ID_ As Long _
            , ByVal SearchDocs_ As Enums.SearchDocs _
            , ByVal FDate_1_ As String _
            , ByVal FDate_2_ As String _
            , ByVal Where_ As String _
            ) As DataTable

        Dim ds As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Cnn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' Builds the active filter. IsActive.All leaves it empty. The other two compare
            ' A.IsActive with 1 or 0.
            Dim str_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    str_IsActive = ""
                Case Enums.IsActive.Active
                    str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NoActive
                    str_IsActive = "and (A.IsActive=0)"
            End Select

            ' The LEFT JOINs walk from SMS to loan, loan request detail, request header, account,
            ' default owner, customer and person, to fetch the account number and the owner's code
            ' and name. SMS rows still appear if any link is missing; those columns are then null.
            ' An account with two default-owner rows would make each of its SMS rows appear twice.
            Dim cmdTxt_sub1 As String = ""
            cmdTxt_sub1 = cmdTxt_sub1 + "SELECT A.*" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + ",BA.AccountNo" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + ",P.RowName AS GN_Person_ID_N" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + ",U1.RowName AS InsertedBy_N" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + ",U2.RowName AS UpdatedBy_N" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "FROM BN_LoanSMS A " & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_AccountOwner BAOW ON BAOW.BN_Account_ID = BA.RowID AND BAOW.IsDefaultOwner = 'True'" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN BN_Customer C ON BAOW.BN_Customer_ID = C.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Example: BN_Account_ID_ = -1 and BN_Loan_ID_ = 42 adds only the loan clause, so
            ' every account is searched.
            If BN_Account_ID_ <> -1 Then
                cmdTxt_sub1 = cmdTxt_sub1 + "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            End If
            If BN_Loan_ID_ <> -1 Then
                cmdTxt_sub1 = cmdTxt_sub1 + "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            End If
            ' Only ByFDateRange adds a clause, and BETWEEN includes both ends. ByDocDate and
            ' ByDocRowCode add nothing, so with them the date parameters have no effect.
            Select Case SearchDocs_
                Case Enums.SearchDocs.ByFDateRange
                    cmdTxt_sub1 = cmdTxt_sub1 + "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.ByDocDate
                Case Enums.SearchDocs.ByDocRowCode
            End Select
            cmdTxt_sub1 = cmdTxt_sub1 + str_IsActive & vbCrLf

            Dim cmdTxt_sub2 As String = ""
            ' READ UNCOMMITTED lets this read see rows of transactions that are not yet committed,
            ' and it does not wait on their locks. The join is wrapped as derived table Q so that
            ' Where_ can filter on its aliases, such as AccountNo or GN_Person_ID_N. Where_ is
            ' appended verbatim after WHERE (1=1), so it must be empty or begin with AND or OR.
            cmdTxt_sub2 = cmdTxt_sub2 + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "SELECT * FROM " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "(" & cmdTxt_sub1 & ")Q" & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "WHERE (1=1) " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + Where_ & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + vbCrLf

            Cnn_.Open()
            Cmd_.Connection = Cnn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = cmdTxt_sub2
            With Cmd_
                ' All five parameters are always sent, even when their clause was left out. SQL
                ' Server accepts declared parameters that the text does not reference.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
            End With
            Adapter_.SelectCommand = Cmd_
            Adapter_.Fill(ds)

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd_.Dispose()
            Adapter_.Dispose()
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the highest RowID among the current company's SMS rows for the loan. It returns -1
    ''' on error, and -1 is also the fallback passed to GetNumericValue for a NULL MAX when the loan
    ''' has no rows.
    ''' </summary>
    Public Function Get_MAX_RowID( _
             ByVal BN_Loan_ID_ As Long _
            , ByVal Where_ As String _
            ) As Long

        Get_MAX_RowID = -1

        Dim Cnn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim cmdTxt_sub1 As String = ""
            cmdTxt_sub1 = cmdTxt_sub1 + "SELECT MAX(A.RowID) as Max_RowID" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "FROM BN_LoanSMS A " & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            cmdTxt_sub1 = cmdTxt_sub1 + "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            ' Q exposes only the column Max_RowID, so a Where_ filter here can refer to that
            ' column alone.
            cmdTxt_sub1 = cmdTxt_sub1 + vbCrLf

            Dim cmdTxt_sub2 As String = ""
            cmdTxt_sub2 = cmdTxt_sub2 + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "SELECT * FROM " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "(" & cmdTxt_sub1 & ")Q" & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + "WHERE (1=1) " & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + Where_ & vbCrLf
            cmdTxt_sub2 = cmdTxt_sub2 + vbCrLf

            Cnn_.Open()
            Cmd_.Connection = Cnn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = cmdTxt_sub2
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With

            ' ExecuteScalar yields the first column of the first row. Note that an aggregate
            ' without GROUP BY returns one row even when no SMS row matches.
            Get_MAX_RowID = Convert.ToInt64(Validating.GetNumericValue(Cmd_.ExecuteScalar(), -1))

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Finally
            Cmd_.Dispose()
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the FDate of one row of the current company. The result is an empty string when the
    ''' row is missing, belongs to another company, or the query fails.
    ''' </summary>
    Public Function Get_FDate( _
             ByVal RowID_ As Long _
            ) As String

        Get_FDate = ""

        Dim Cnn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim cmdTxt_ As String = ""
            cmdTxt_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            cmdTxt_ += "SELECT A.FDate " & vbCrLf
            cmdTxt_ += "FROM BN_LoanSMS A" & vbCrLf
            cmdTxt_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            cmdTxt_ += "AND (A.RowID = @RowID)" & vbCrLf
            cmdTxt_ += vbCrLf

            Cnn_.Open()
            Cmd_.Connection = Cnn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = cmdTxt_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' The empty string passed as the default covers the case where ExecuteScalar finds no
            ' row.
            Get_FDate = Validating.GetStringValue(Cmd_.ExecuteScalar(), "")

        Catch exSql As SqlClient.SqlException
            Err_.ErrDesc = exSql.Message
            Err_.ErrNumber = Err.Number & "/" & exSql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_FDate"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_FDate"
        Finally
            Cmd_ = Nothing
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Clears any error left in Err_ by an earlier call, then returns True for every RowID. No
    ''' check is made against the row itself.
    ''' </summary>
    Public Function CanEdit( _
           ByVal RowID_ As Long _
           , ByVal IsShowErrMsg_ As Boolean _
            ) As Boolean

        CanEdit = False

        Err_.ClearErr()
        CanEdit = True

        If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()

    End Function

    ''' <summary>
    ''' Works the same way as CanEdit: it clears Err_ and allows the delete for any RowID.
    ''' </summary>
    Public Function CanDelete( _
           ByVal RowID_ As Long _
            , ByVal IsShowErrMsg_ As Boolean _
                ) As Boolean

        CanDelete = False

        Err_.ClearErr()
        CanDelete = True

        If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()

    End Function

End Class
End Namespace
