Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Banking
Public Class BN_LoanRequestH
    ''' <summary>
    ''' Prefix joined to a method name in every catch block, so the routine recorded in
    ''' PublicVariables.Err_ is the full class path plus the method where the failure happened.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanRequestH."

    ''' <summary>
    ''' Table name handed to the SQL_Builder calls; the hand-written queries below spell
    ''' BN_LoanRequestH out literally, so a rename has to touch both.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanRequestH"

    ''' <summary>
    ''' Column-name constants shared by the column arrays in Insert_ and the Update methods; callers
    ''' can also use them to index the DataTables returned by the Select methods, since those keep
    ''' the same column names.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Account_ID As String = "BN_Account_ID"
    Public Const LoanRequestHNo As String = "LoanRequestHNo"
    Public Const BN_LoanRequestD_ID_Last As String = "BN_LoanRequestD_ID_Last"
    Public Const BN_Fix_LoanRequestHType_ID As String = "BN_Fix_LoanRequestHType_ID"
    Public Const BN_LoanGrantH_ID As String = "BN_LoanGrantH_ID"
    Public Const BN_IntroductionLetterForLoan_ID As String = "BN_IntroductionLetterForLoan_ID"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit and sync columns: Insert_ fills InsertedBy, FDateInsert and FTimeInsert; Update_ fills
    ''' the Update* columns and bumps RowUpdateVersion; the transfer columns are changed only by
    ''' Update_IsTransfered and Update_Transfer_UserName.
    ''' </summary>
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

    ''' <summary>
    ''' Connection and transaction shared by every write method (Insert_, the Update methods,
    ''' Delete_), so several writes can run inside one caller-owned transaction. The read methods
    ''' ignore these fields and open their own connection from PublicVariables.CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Must be set, through this property or the two-argument constructor, before any write method
    ''' is called; otherwise the commands have no connection to run on, the write fails, and the
    ''' method returns False.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Binds the instance to a connection and transaction the caller already opened; this class
    ''' never commits, rolls back or closes them, so the caller keeps that ownership.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction empty; an instance built this way is fit only for the read
    ''' methods, unless the properties are set afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Writes one header row and returns True on success. On failure it returns False and leaves
    ''' the details in PublicVariables.Err_. The new RowID is not returned;
    ''' Get_RowID_By_LoanRequestHNo or Get_MAX_RowID can read it back afterwards.
    ''' </summary>
    Public Function Insert_( _
                                ByVal BN_Account_ID_ As Long, _
                                ByVal LoanRequestHNo_ As Long, _
                                ByVal BN_Fix_LoanRequestHType_ID_ As Enums.BN_Fix_LoanRequestHType, _
                                ByVal BN_IntroductionLetterForLoan_ID_ As Object, _
                                ByVal BN_LoanGrantH_ID_ As Object, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean
        Dim bRes As Boolean = False
        ' Created up front so the Finally block always has an object to dispose, even when the
        ' failure happens before the builder replaces it.
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' -1 is the caller's sentinel for "no linked row"; swapping it for DBNull.Value makes
            ' the foreign-key column NULL instead of pointing at a missing row 0 or -1. Any other
            ' value is written as given.
            If BN_IntroductionLetterForLoan_ID_ = -1 Then BN_IntroductionLetterForLoan_ID_ = DBNull.Value
            If BN_LoanGrantH_ID_ = -1 Then BN_LoanGrantH_ID_ = DBNull.Value

            ' Company and user come from global session state, not from parameters, so every row
            ' is stamped with whoever is logged in. If either RowID can't be converted, the
            ' generic catch records the error and the method returns False.
            Dim CurrentCompany_RowID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim CurrentUser_RowID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' Date and time are client-side strings, not server values. The later update in
            ' Update_ adds a server timestamp through GETDATE(), but the insert stores only these
            ' strings.
            Dim CurrentDate As String = FarsiDate.strFarsiDate
            Dim CurrentTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' ColumnsName and ColumnsValue are matched by position: the Nth name receives the Nth
            ' value. Adding or reordering a column means editing both arrays the same way. RowID
            ' is absent, so the table supplies it.
            Dim ColumnsName() As Object = {GN_Company_ID, _
                                            BN_Account_ID, _
                                            LoanRequestHNo, _
                                            BN_Fix_LoanRequestHType_ID, _
                                            BN_IntroductionLetterForLoan_ID, _
                                            BN_LoanGrantH_ID, _
                                            RowDesc, _
                                            InsertedBy, _
                                            FDateInsert, _
                                            FTimeInsert, _
                                            UniqueIdentifierValue _
                                            }

            Dim ColumnsValue() As Object = {CurrentCompany_RowID, _
                                            BN_Account_ID_, _
                                            LoanRequestHNo_, _
                                            BN_Fix_LoanRequestHType_ID_, _
                                            BN_IntroductionLetterForLoan_ID_, _
                                            BN_LoanGrantH_ID_, _
                                            RowDesc_, _
                                            CurrentUser_RowID, _
                                            CurrentDate, _
                                            CurrentTime, _
                                            UniqueIdentifierValue_ _
                                            }
            ' Replaces the placeholder command with the one built from the two arrays. The
            ' placeholder is not disposed here; Finally disposes only whatever cmd refers to at
            ' that point.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, ColumnsName, ColumnsValue)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Gives the insert up to 300 seconds, well above the SqlCommand default of 30. The
            ' plain Update_ sets no timeout and keeps the default.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and on failure alike. It disposes only the command, never
            ' Connection_ or Transaction_, which stay with the caller.
            cmd.Dispose()
        End Try
        ' Nothing is rethrown, so False is the caller's only sign of failure; the reason must be
        ' read from PublicVariables.Err_.
        Return bRes
    End Function

    ''' <summary>
    ''' Changes only the number and the description, plus the audit columns. Company, account, type
    ''' and the links set in Insert_ are left as they were. Returns True even when no row has that
    ''' RowID, because the affected-row count is not checked.
    ''' </summary>
    Public Function Update_( _
                                ByVal RowID_ As Long, _
                                ByVal LoanRequestHNo_ As Long, _
                                ByVal RowDesc_ As String _
                                ) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim CurrentUser_RowID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim CurrentDate As String = FarsiDate.strFarsiDate
            Dim CurrentTime As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' The text after the <<Sql_Keyword>> marker is a SQL expression rather than a literal.
            ' Here it makes the server's clock, via GETDATE(), the value for UpdateServerDateTime.
            Dim UDF_Server_DateTime As String = "<<Sql_Keyword>> GETDATE() "
            ' Increments the stored version in the database rather than writing a number computed
            ' in the client. A row at version 4 becomes 5, whatever version this caller last read.
            Dim UDF_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Paired by position with ValuesVariant below: LoanRequestHNo takes LoanRequestHNo_,
            ' RowDesc takes RowDesc_, and so on down to RowUpdateVersion, which takes the
            ' increment expression.
            Dim ColumnsName() As Object = {LoanRequestHNo, _
                                  RowDesc, _
                                  UpdatedBy, _
                                  FDateUpdate, _
                                  FTimeUpdate, _
                                  UpdateServerDateTime, _
                                  RowUpdateVersion _
                                  }

            Dim ValuesVariant() As Object = {LoanRequestHNo_, _
                                             RowDesc_, _
                                             CurrentUser_RowID, _
                                             CurrentDate, _
                                             CurrentTime, _
                                             UDF_Server_DateTime, _
                                             UDF_RowUpdateVersion _
                                             }

            ' The filter text names @RowID, but the builder is given no value for it. The
            ' parameter is added separately just below, and the command fails if that line is
            ' removed.
            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName, ValuesVariant, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Supplies the value for the @RowID placeholder written into the WHERE text passed to
            ' Build_Update_Command.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Points the header at a chosen detail row. Passing -1 clears the pointer to NULL.
    ''' Update_BN_LoanRequestD_ID_Last_2 instead works the value out from the detail table.
    ''' </summary>
    Public Function Update_BN_LoanRequestD_ID_Last( _
                                                    ByVal RowID_ As Long, _
                                                    ByVal BN_LoanRequestD_ID_Last_ As Object _
                                                    ) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Same -1 to DBNull convention as in Insert_. With -1 the header keeps no "last
            ' detail", and the LEFT JOINs in the Select methods then return NULL for every LRD
            ' column.
            If BN_LoanRequestD_ID_Last_ = -1 Then BN_LoanRequestD_ID_Last_ = DBNull.Value

            Dim ColumnsName() As Object = {BN_LoanRequestD_ID_Last}
            Dim ValuesVariant() As Object = {BN_LoanRequestD_ID_Last_}
            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName, ValuesVariant, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_BN_LoanRequestD_ID_Last"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_BN_LoanRequestD_ID_Last"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Recomputes the header's last-detail pointer on the server as the highest RowID among its
    ''' BN_LoanRequestD rows, in one batch on the caller's transaction. It therefore sees detail
    ''' rows that transaction has just inserted or deleted.
    ''' </summary>
    Public Function Update_BN_LoanRequestD_ID_Last_2( _
                                                    ByVal RowID_ As Long _
                                                    ) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr As String = ""

            ' The local SQL variable carries the MAX result from the SELECT to the UPDATE inside a
            ' single command, avoiding a round trip to the client.
            SqlStr &= "DECLARE @BN_LoanRequestD_ID_Last AS BIGINT " & vbCrLf
            SqlStr &= "" & vbCrLf
            ' With details 101, 105 and 109 for this header, the variable becomes 109. With no
            ' details, MAX yields NULL and the header's pointer is cleared.
            SqlStr &= "SELECT @BN_LoanRequestD_ID_Last = MAX(A.RowID)" & vbCrLf
            SqlStr &= "FROM BN_LoanRequestD A" & vbCrLf
            SqlStr &= "WHERE (A.BN_LoanRequestH_ID = @BN_LoanRequestH_ID)" & vbCrLf
            SqlStr &= "" & vbCrLf
            ' Targets the same header whose details were just scanned, because both statements use
            ' the one @BN_LoanRequestH_ID parameter.
            SqlStr &= "UPDATE BN_LoanRequestH" & vbCrLf
            SqlStr &= "SET BN_LoanRequestD_ID_Last = @BN_LoanRequestD_ID_Last" & vbCrLf
            SqlStr &= "WHERE (RowID = @BN_LoanRequestH_ID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr
            ' A single parameter serves as the detail filter in the SELECT and as the header key
            ' in the UPDATE.
            cmd.Parameters.AddWithValue("@BN_LoanRequestH_ID", RowID_)

            cmd.ExecuteNonQuery()
            bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_BN_LoanRequestD_ID_Last_2"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_BN_LoanRequestD_ID_Last_2"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Unlike Update_, this method reports success only when at least one row was changed, so a
    ''' RowID that matches nothing returns False with no error recorded.
    ''' </summary>
    Public Function Update_IsTransfered(ByVal RowID_ As Long, _
                                ByVal IsTransfered_ As Boolean _
                                ) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try


            Dim ColumnsName() As Object = {IsTransfered}
            Dim ValuesVariant() As Object = {IsTransfered_}

            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName, ValuesVariant, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the number of affected rows; any count above zero counts as
            ' success.
            If cmd.ExecuteNonQuery > 0 Then bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Same pattern as Update_IsTransfered: only Transfer_UserName changes, and the method returns
    ''' False when no row carries this RowID.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Long, _
                               ByVal Transfer_UserName_ As String _
                               ) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try


            Dim ColumnsName() As Object = {Transfer_UserName}
            Dim ValuesVariant() As Object = {Transfer_UserName_}

            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName, ValuesVariant, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' True only if the row existed and was updated. Neither transfer method touches the
            ' audit columns or RowUpdateVersion.
            If cmd.ExecuteNonQuery > 0 Then bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Deletes the header by RowID only; CanDelete is not consulted here. The method returns True
    ''' whether or not a row was actually removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim bRes As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim ColumnsName() As Object = {RowID}
            Dim ValuesVariant() As Object = {RowID_}
            ' The single name/value pair (RowID, RowID_) becomes the delete's match condition.
            cmd = SQL_Builder.Build_Delete_Command(TableName_, ColumnsName, ValuesVariant)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            bRes = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Reads the whole header row on a fresh connection. It never uses Connection_ or Transaction_,
    ''' and it sets no READ UNCOMMITTED, unlike the other readers.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim apt As New SqlClient.SqlDataAdapter
        ' Each read opens and closes its own connection, so a read can run while no write
        ' connection is set. Finally closes the connection only if Open succeeded.
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()

            ' Build_SelectAll_Command receives the filter text with a placeholder; its value is
            ' attached separately as @RowID below.
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            apt.SelectCommand = cmd
            apt.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            cmd.Dispose()
            apt.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' When Fill never ran, because the query failed, the DataSet has no table and an empty
        ' DataTable with no columns is returned. A missing RowID instead gives a table that has
        ' columns but no rows.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists headers for the current company, each shown with the state of its latest detail row,
    ''' account number, default owner and user names. BN_Account_ID_ = -1 lists every account.
    ''' Where_ is added as raw SQL after the filters built here.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                ByVal BN_Account_ID_ As Long, _
                                ByVal Where_ As String _
                                ) As DataTable
        Dim ds As New DataSet
        Dim apt As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim SqlStr_Where_IsActive As String = ""
            ' Enums.IsActive.All adds no condition; Yes and No add an AND on A.IsActive. The
            ' fragment is appended after every other condition in the inner query.
            Select Case IsActive_
                Case Enums.IsActive.All : SqlStr_Where_IsActive = ""
                Case Enums.IsActive.Yes : SqlStr_Where_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No : SqlStr_Where_IsActive = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Master As String = ""
            SqlStr_Master &= "SELECT A.RowID" & vbCrLf
            ' A constant 0 column, so the returned table always has an AllocatedLoan column for
            ' the caller to work with; no value here is read from the database.
            SqlStr_Master &= ",0 AS AllocatedLoan" & vbCrLf
            SqlStr_Master &= ",A.BN_LoanRequestD_ID_Last" & vbCrLf
            SqlStr_Master &= ",A.LoanRequestHNo" & vbCrLf
            SqlStr_Master &= ",LRD.FDate" & vbCrLf
            SqlStr_Master &= ",LRD.RequestTot" & vbCrLf
            SqlStr_Master &= ",LRD.RequestPaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.Tot" & vbCrLf
            SqlStr_Master &= ",LRD.PaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateAnswer" & vbCrLf
            SqlStr_Master &= ",LRD.RowDesc" & vbCrLf
            SqlStr_Master &= ",LRD.SuspenseDaysCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateFinishSuspense" & vbCrLf
            SqlStr_Master &= ",LRD.WagePercent" & vbCrLf
            SqlStr_Master &= ",FLRDT.Caption AS BN_Fix_LoanRequestDType_ID_N" & vbCrLf
            SqlStr_Master &= ",FLRT.Caption AS BN_Fix_LoanRequestTo_ID_N" & vbCrLf
            SqlStr_Master &= ",BA.AccountNo" & vbCrLf
            SqlStr_Master &= ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
            SqlStr_Master &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_Master &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_Master &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_Master &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            SqlStr_Master &= "FROM BN_LoanRequestH A " & vbCrLf
            ' Joins only the detail row the header points to, not the whole history. A header with
            ' a NULL pointer still appears, with every LRD column NULL.
            SqlStr_Master &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestDType FLRDT ON LRD.BN_Fix_LoanRequestDType_ID = FLRDT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestTo FLRT ON LRD.BN_Fix_LoanRequestTo_ID = FLRT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            ' Keeps only the account's default owner, so each account yields at most one person.
            ' Two owners both flagged as default would duplicate the header row.
            SqlStr_Master &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            ' The UpdatedBy_N shown here is the user who last updated the latest detail row, not
            ' the header. Select_For_Answer joins A.UpdatedBy instead.
            SqlStr_Master &= "LEFT JOIN SC_UserInfo U2 ON LRD.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_Master &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' The account filter is added only for a real ID; with -1 every account of the company
            ' is listed. The @BN_Account_ID parameter is still added below and simply goes unused.
            If BN_Account_ID_ <> -1 Then
                SqlStr_Master &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            End If

            SqlStr_Master &= SqlStr_Where_IsActive & vbCrLf

            Dim SqlStr As String = ""
            ' READ UNCOMMITTED lets the listing read without waiting on locks and may include rows
            ' other transactions have not committed yet.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ refer to output names such as
            ' AccountNo, GN_Person_ID_N or InsertedBy_N, which don't exist as columns of the base
            ' tables.
            SqlStr &= "(" & SqlStr_Master & ")Q" & vbCrLf
            ' "WHERE (1=1)" means Where_ can be empty or begin with AND, for example "AND (Q.RowID
            ' > 10)" or "AND (AccountNo = '...')", without extra checks.
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            With cmd
                ' Company comes from the session, not from a parameter, so a caller can only ever
                ' list the logged-in company's headers.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            apt.SelectCommand = cmd
            apt.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            cmd.Dispose()
            apt.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other header of the current company uses this number. For a new header,
    ''' pass a RowID that matches no row so that nothing is excluded. With number 12 stored on row
    ''' 40, the check gives True for row 40 and False for row 41.
    ''' </summary>
    Public Function IsUnique_LoanRequestHNo(ByVal LoanRequestHNo_ As Long, _
                    ByVal RowID_ As Long) As Boolean
        Dim bRet As Boolean = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try


            Dim SqlStr As String = ""


            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "AND (A.LoanRequestHNo = @LoanRequestHNo)" & vbCrLf
            ' Excluding the row being edited lets that row keep its own number without counting as
            ' a duplicate of itself.
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr


            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@LoanRequestHNo", LoanRequestHNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) is zero only when no other row holds the number. If the query fails, bRet
            ' stays False, so an error reads the same as "not unique".
            If CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(0)), Int64) = 0 Then bRet = True Else bRet = False
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_LoanRequestHNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_LoanRequestHNo"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the RowID of the current company's header that has this number. The result is -1
    ''' when the lookup fails, and -1 is also the fallback given to GetNumericValue for the no-row
    ''' case. If several rows share the number, the first row the server returns wins.
    ''' </summary>
    Public Function Get_RowID_By_LoanRequestHNo(ByVal LoanRequestHNo_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.RowID " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "AND (A.LoanRequestHNo = @LoanRequestHNo)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@LoanRequestHNo", LoanRequestHNo_)
            End With

            ' ExecuteScalar reads the first column of the first row. -1 is the fallback handed to
            ' GetNumericValue when there is no usable value.
            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID_By_LoanRequestHNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID_By_LoanRequestHNo"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Reads the stored last-detail pointer of one header. The method returns -1 on failure, and -1
    ''' is also the fallback given to GetNumericValue when the header is missing or the pointer is
    ''' NULL.
    ''' </summary>
    Public Function Get_BN_LoanRequestD_ID_Last(ByVal RowID_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.BN_LoanRequestD_ID_Last " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' The value is converted through Decimal to Int64, so any RowID in BIGINT range fits.
            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_LoanRequestD_ID_Last"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_LoanRequestD_ID_Last"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Returns the account a header belongs to, with -1 on failure or as the GetNumericValue
    ''' fallback. Same single-column lookup as the other Get_ methods, differing only in the column
    ''' selected.
    ''' </summary>
    Public Function Get_BN_Account_ID(ByVal RowID_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.BN_Account_ID " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_Account_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_Account_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Returns the linked grant header ID. Insert_ stores NULL when given -1, and -1 is also the
    ''' fallback passed to GetNumericValue, so callers can test for -1 as they pass it.
    ''' </summary>
    Public Function Get_BN_LoanGrantH_ID(ByVal RowID_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.BN_LoanGrantH_ID " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_LoanGrantH_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_LoanGrantH_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Returns the linked introduction-letter ID, with the same -1 handling as
    ''' Get_BN_LoanGrantH_ID.
    ''' </summary>
    Public Function Get_BN_IntroductionLetterForLoan_ID(ByVal RowID_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.BN_IntroductionLetterForLoan_ID " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_IntroductionLetterForLoan_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_IntroductionLetterForLoan_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Returns the highest header RowID for an account, searched across all companies since only
    ''' the account is filtered. -1 is the result on failure and the fallback given to
    ''' GetNumericValue.
    ''' </summary>
    Public Function Get_MAX_RowID(ByVal BN_Account_ID_ As Long) As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' MAX over zero rows gives NULL rather than raising an error, so an account with no
            ' headers takes the fallback path.
            SqlStr &= "SELECT MAX(A.RowID) " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Proposes the next request number for the current company as the highest existing number plus
    ''' one. Nothing is reserved, so the value is only a proposal until Insert_ stores it. The
    ''' method returns -1 on failure.
    ''' </summary>
    Public Function Get_NEW_LoanRequestHNo() As Long
        Dim lRet As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the empty-company case into 0 + 1 = 1. With numbers 1, 2 and 7 already
            ' stored, MAX is 7 and the result is 8; gaps are not reused.
            SqlStr &= "SELECT ISNULL(MAX(A.LoanRequestHNo),0) + 1 " & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            lRet = CType(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)), Int64)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_NEW_LoanRequestHNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_NEW_LoanRequestHNo"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Same listing as Select_All, narrowed to a required detail type and an optional target.
    ''' BN_Fix_LoanRequestTo_ID_ = -1 and BN_Account_ID_ = -1 each drop their filter, but the detail
    ''' type is always applied.
    ''' </summary>
    Public Function Select_For_AcceptOrReject( _
                                             ByVal IsActive_ As Enums.IsActive, _
                                             ByVal BN_Fix_LoanRequestDType_ID_ As Long, _
                                             ByVal BN_Fix_LoanRequestTo_ID_ As Long, _
                                             ByVal BN_Account_ID_ As Long, _
                                             ByVal Where_ As String _
                                             ) As DataTable
        Dim ds As New DataSet
        Dim apt As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim SqlStr_Where_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlStr_Where_IsActive = ""
                Case Enums.IsActive.Yes : SqlStr_Where_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No : SqlStr_Where_IsActive = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Master As String = ""
            SqlStr_Master &= "SELECT A.RowID" & vbCrLf
            SqlStr_Master &= ",0 AS AllocatedLoan" & vbCrLf
            SqlStr_Master &= ",A.BN_LoanRequestD_ID_Last" & vbCrLf
            SqlStr_Master &= ",A.LoanRequestHNo" & vbCrLf
            SqlStr_Master &= ",LRD.FDate" & vbCrLf
            SqlStr_Master &= ",LRD.RequestTot" & vbCrLf
            SqlStr_Master &= ",LRD.RequestPaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.Tot" & vbCrLf
            SqlStr_Master &= ",LRD.PaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateAnswer" & vbCrLf
            SqlStr_Master &= ",LRD.RowDesc" & vbCrLf
            SqlStr_Master &= ",LRD.SuspenseDaysCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateFinishSuspense" & vbCrLf
            SqlStr_Master &= ",LRD.WagePercent" & vbCrLf
            SqlStr_Master &= ",FLRDT.Caption AS BN_Fix_LoanRequestDType_ID_N" & vbCrLf
            SqlStr_Master &= ",FLRT.Caption AS BN_Fix_LoanRequestTo_ID_N" & vbCrLf
            SqlStr_Master &= ",BA.AccountNo" & vbCrLf
            SqlStr_Master &= ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
            SqlStr_Master &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_Master &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_Master &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_Master &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            SqlStr_Master &= "FROM BN_LoanRequestH A " & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestDType FLRDT ON LRD.BN_Fix_LoanRequestDType_ID = FLRDT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestTo FLRT ON LRD.BN_Fix_LoanRequestTo_ID = FLRT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Account_ID = BA.RowID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN SC_UserInfo U2 ON LRD.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_Master &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' This condition is always added, so a header with no latest detail row is left out
            ' even though LRD is LEFT JOINed: the comparison against NULL is never true.
            SqlStr_Master &= "AND (LRD.BN_Fix_LoanRequestDType_ID = @BN_Fix_LoanRequestDType_ID)" & vbCrLf
            ' Optional filter. -1 omits the condition, and the @BN_Fix_LoanRequestTo_ID parameter
            ' is still added further down.
            If BN_Fix_LoanRequestTo_ID_ <> -1 Then
                SqlStr_Master &= "AND (LRD.BN_Fix_LoanRequestTo_ID = @BN_Fix_LoanRequestTo_ID)" & vbCrLf
            End If

            If BN_Account_ID_ <> -1 Then
                SqlStr_Master &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            End If

            SqlStr_Master &= SqlStr_Where_IsActive & vbCrLf

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SqlStr_Master & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Fix_LoanRequestDType_ID", BN_Fix_LoanRequestDType_ID_)
                ' All four parameters are always added, even when the matching conditions were
                ' left out of the text; an unreferenced parameter does not change the result.
                .Parameters.AddWithValue("@BN_Fix_LoanRequestTo_ID", BN_Fix_LoanRequestTo_ID_)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            apt.SelectCommand = cmd
            apt.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AcceptOrReject"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_AcceptOrReject"
            End With
        Finally
            cmd.Dispose()
            apt.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists one account's headers with all their own columns plus the latest detail's figures, for
    ''' answering requests. BN_Account_ID_ is always applied, so -1 matches no account here. Unlike
    ''' Select_All, errors are rethrown to the caller.
    ''' </summary>
    Public Function Select_For_Answer( _
                                         ByVal IsActive_ As Enums.IsActive, _
                                         ByVal BN_Account_ID_ As Long, _
                                         ByVal Where_ As String _
                                         ) As DataTable
        Dim ds As New DataSet
        Dim apt As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim SqlStr_Where_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : SqlStr_Where_IsActive = ""
                Case Enums.IsActive.Yes : SqlStr_Where_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No : SqlStr_Where_IsActive = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_Master As String = ""
            ' A.* returns every header column, so the detail's RowDesc is renamed below; otherwise
            ' the result would hold two RowDesc columns.
            SqlStr_Master &= "SELECT A.*" & vbCrLf
            SqlStr_Master &= ",FLRT.Caption AS BN_Fix_LoanRequestTo_ID_N" & vbCrLf
            SqlStr_Master &= ",FLRDT.Caption AS BN_Fix_LoanRequestDType_ID_N " & vbCrLf
            SqlStr_Master &= ",LRD.FDate" & vbCrLf
            SqlStr_Master &= ",LRD.RequestTot" & vbCrLf
            SqlStr_Master &= ",LRD.RequestPaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateAnswer" & vbCrLf
            SqlStr_Master &= ",LRD.Tot" & vbCrLf
            SqlStr_Master &= ",LRD.PaymentCount" & vbCrLf
            SqlStr_Master &= ",LRD.SuspenseDaysCount" & vbCrLf
            SqlStr_Master &= ",LRD.FDateFinishSuspense" & vbCrLf
            ' Renamed to RowDesc_D so callers can tell the detail's description apart from the
            ' header's RowDesc.
            SqlStr_Master &= ",LRD.RowDesc AS RowDesc_D" & vbCrLf
            SqlStr_Master &= ",BA.AccountNo" & vbCrLf
            SqlStr_Master &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_Master &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_Master &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_Master &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            SqlStr_Master &= "FROM BN_LoanRequestH A " & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestDType FLRDT ON LRD.BN_Fix_LoanRequestDType_ID = FLRDT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Fix_LoanRequestTo FLRT ON LRD.BN_Fix_LoanRequestTo_ID = FLRT.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_AccountOwner BAOW ON BAOW.BN_Account_ID = BA.RowID AND BAOW.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_Customer C ON BAOW.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_Master &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

            SqlStr_Master &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            ' Here UpdatedBy_N names the user who last updated the header itself, not the detail
            ' row as in Select_All.
            SqlStr_Master &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_Master &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' No -1 check is done, so the caller must pass a real account; a -1 yields an empty
            ' table.
            SqlStr_Master &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            ' Excludes headers whose latest detail has type ID 6. Headers without a latest detail
            ' also drop out, because the comparison against NULL is not true.
            SqlStr_Master &= "AND (LRD.BN_Fix_LoanRequestDType_ID <> 6)" & vbCrLf

            SqlStr_Master &= SqlStr_Where_IsActive & vbCrLf

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SqlStr_Master & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            apt.SelectCommand = cmd
            apt.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_Answer"
            End With
            ' After recording the error, the exception is rethrown, so the caller receives it
            ' instead of an empty result; Finally still closes the connection first.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_Answer"
            End With
            Throw
        Finally
            cmd.Dispose()
            apt.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Reached only when Fill succeeded, because both catch blocks rethrow, so Tables(0) is
        ' present.
        Return ds.Tables(0)
    End Function

    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim bRes As Boolean = False
        PublicVariables.Err_.ClearErr()
        bRes = True
        If bRes = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return bRes
    End Function

    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim bRes As Boolean = False
        PublicVariables.Err_.ClearErr()
        bRes = True
        If bRes = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return bRes
    End Function

    ''' <summary>
    ''' Returns the latest-detail type of each header on one account, keeping only types 1, 2, 4 and
    ''' 5. The company is not filtered, and errors are rethrown as in Select_For_Answer.
    ''' </summary>
    Public Function Select_BN_Fix_LoanRequestDType_ID_ForOne_BN_Account(ByVal BN_Account_ID_ As Long, _
                                                     ByVal Where_ As String _
                                                     ) As DataTable
        Dim ds As New DataSet
        Dim apt As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try


            Dim SqlStr_Master As String = ""
            SqlStr_Master &= "SELECT " & vbCrLf

            SqlStr_Master &= "LRD.BN_Fix_LoanRequestDType_ID" & vbCrLf
            SqlStr_Master &= "FROM BN_LoanRequestH A" & vbCrLf
            SqlStr_Master &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr_Master &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            ' The IN list keeps rows whose latest detail has one of those four type IDs. Rows
            ' without a detail are dropped because LRD.BN_Fix_LoanRequestDType_ID is then NULL.
            SqlStr_Master &= "AND (LRD.BN_Fix_LoanRequestDType_ID IN (1,2,4,5))" & vbCrLf

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SqlStr_Master & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

            apt.SelectCommand = cmd
            apt.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_BN_Fix_LoanRequestDType_ID_ForOne_BN_Account"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_BN_Fix_LoanRequestDType_ID_ForOne_BN_Account"
            End With
            Throw
        Finally
            cmd.Dispose()
            apt.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Safe to index here only because any failure was rethrown before this line. An account
        ' with no matching headers gives a table with one column and no rows.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the type ID of a header's latest detail as an Integer. The method returns -1 on
    ''' failure, and -1 is also the fallback passed to GetNumericValue, which covers a missing
    ''' header and a header with no latest detail.
    ''' </summary>
    Public Function Get_BN_Fix_LoanRequestDType_ID(ByVal RowID_ As Long) As Integer
        Dim iRet As Integer = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT " & vbCrLf
            SqlStr &= "LRD.BN_Fix_LoanRequestDType_ID" & vbCrLf
            SqlStr &= "FROM BN_LoanRequestH A" & vbCrLf
            ' The LEFT JOIN keeps a header with no latest detail, and the selected type column is
            ' then NULL.
            SqlStr &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' CInt converts the Decimal result; a type ID above Integer range would overflow,
            ' reach the generic catch, and leave iRet at -1.
            iRet = CInt(Validating.GetNumericValue(cmd.ExecuteScalar, CDec(-1)))
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestDType_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestDType_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return iRet
    End Function

End Class
End Namespace
