Imports ERP_Common

Namespace Banking
''' <summary>
''' Maps the BN_LoanGrantD table. Its column-name constants feed two paths: the parallel key/value
''' arrays handed to a shared SQL builder for inserts and deletes, and the hand-written read
''' queries. Insert_ and Delete_ run on the Connection and Transaction supplied through the
''' constructor or properties, so the caller must open that connection, and begin any transaction,
''' before calling them. The select and lookup methods open their own connection from
''' PublicVariables.CnString and close it in Finally. Each data-access method catches exceptions
''' instead of throwing, writes the message, number and routine name into PublicVariables.Err_, and
''' returns False, an empty table or -1.
''' </summary>
Public Class BN_LoanGrantD

    ''' <summary>
    ''' Joined with a method name to fill ErrRutine, so a recorded error names the routine that
    ''' raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanGrantD."
    ''' <summary>
    ''' Used as the target table for the builder calls and as the name of the empty DataTable
    ''' returned when a read produces no result set.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanGrantD"

#Region "Columns"
    ''' <summary>
    ''' These values are literal database column names, so they must match the schema exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_LoanGrantH_ID As String = "BN_LoanGrantH_ID"
    Public Const BN_LoanRequestD_ID As String = "BN_LoanRequestD_ID"
    Public Const GrantedTot As String = "GrantedTot"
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

    '-----------------------------------------------------------------
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    '-----------------------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '-----------------------------------------------------------------
    Public Sub New()
    End Sub
    '-----------------------------------------------------------------

    Public Function Insert_(ByVal BN_LoanGrantH_ID_ As Long, _
                            ByVal BN_LoanRequestD_ID_ As Long, _
                            ByVal GrantedTot_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        ' This False is the result whenever either Catch runs, because only the successful path
        ' returns True.
        Insert_ = False
        Dim Command As New SqlClient.SqlCommand

        Try
            ' Company and user come from global session state rather than parameters, so each row
            ' is stamped with the current company and logged-in user, and the caller cannot choose
            ' them.
            Dim xc As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim uc As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' The date and the time are separate strings from the helpers, taken on the client at
            ' call time, not from the server clock.
            Dim xDateStr As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim xTimeStr As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' KeyAr and ValueAr are parallel: index i of one names the column whose value sits at
            ' index i of the other. Adding a column means raising both upper bounds (8 gives nine
            ' slots) and keeping the order aligned.
            Dim KeyAr(8) As Object
            KeyAr(0) = GN_Company_ID
            KeyAr(1) = BN_LoanGrantH_ID
            KeyAr(2) = BN_LoanRequestD_ID
            KeyAr(3) = GrantedTot
            KeyAr(4) = RowDesc
            KeyAr(5) = InsertedBy
            KeyAr(6) = FDateInsert
            KeyAr(7) = FTimeInsert
            KeyAr(8) = UniqueIdentifierValue

            Dim ValueAr(8) As Object
            ValueAr(0) = xc
            ValueAr(1) = BN_LoanGrantH_ID_
            ValueAr(2) = BN_LoanRequestD_ID_
            ValueAr(3) = GrantedTot_
            ValueAr(4) = RowDesc_
            ValueAr(5) = uc
            ValueAr(6) = xDateStr
            ValueAr(7) = xTimeStr
            ValueAr(8) = UniqueIdentifierValue_

            ' The builder produces the INSERT text from the two arrays; connection, transaction
            ' and a 300-second timeout are attached afterwards.
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, KeyAr, ValueAr)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            ' The affected-row count is not inspected, so any statement that runs without an
            ' exception counts as success.
            Command.ExecuteNonQuery()

            Return True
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
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Filters on RowID alone, with no company condition. A RowID that matches no row still returns
    ''' True, since the affected-row count is ignored.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim KeyAr(0) As Object
            KeyAr(0) = RowID

            Dim ValueAr(0) As Object
            ValueAr(0) = RowID_

            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, KeyAr, ValueAr)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.CommandTimeout = 300

            Command.ExecuteNonQuery()

            Return True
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
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs on its own connection, outside the Transaction property. The result is the first table
    ''' filled, normally zero or one row because RowID is the filter.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Connection.Open()

            ' The builder receives only the filter text; the id is bound separately as the @RowID
            ' parameter.
            Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command.Connection = Connection
            Command.CommandTimeout = PublicVariables.CnCmdTimeOutVal
            Command.Parameters.AddWithValue("@RowID", RowID_)
            Adapter.SelectCommand = Command
            Adapter.Fill(ds)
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
            Command.Dispose()
            Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' If Fill never produced a table, for example after an error, an empty table is returned
        ' instead of Nothing, so callers can detect a failure only through PublicVariables.Err_.
        If ds.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Always filters on the current company and the given header id. BN_Account_ID_ = -1 disables
    ''' the account filter. Where_ is appended after the wrapper's WHERE (1=1).
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                            ByVal BN_LoanGrantH_ID_ As Long, _
                            ByVal BN_Account_ID_ As Long, _
                            ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim ActiveCriteria As String = ""
            ' None adds no condition. Active and InActive add a test on A.IsActive, which is
            ' applied inside the inner query.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.None
                    ActiveCriteria = ""
                Case ERP_Common.Enums.IsActive.Active
                    ActiveCriteria = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    ActiveCriteria = "and (A.IsActive=0)"
            End Select


            Dim Sql_Str As String = ""
            ' Joins each grant line to its request line, the request header, the account, that
            ' account's default owner, the customer, the person and the insert/update users. LEFT
            ' JOINs keep a grant row even when a link is missing, with nulls in the joined
            ' columns. Because IsDefaultOwner sits in the ON clause, an account without a default
            ' owner still returns its row; an account with two default owners would return the row
            ' twice.
            Sql_Str += "SELECT A.*
,LRD.Tot
,LRD.PaymentCount
,LRD.WagePercent
,BA.AccountNo
,P.RowCode AS GN_Person_ID_C
,P.RowName AS GN_Person_ID_N
,U1.RowName AS InsertedBy_N
,U2.RowName AS UpdatedBy_N
FROM BN_LoanGrantD A 
LEFT JOIN BN_LoanGrantH LGH ON A.BN_LoanGrantH_ID = LGH.RowID
LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID
LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID
LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID
LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'
LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID
LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID
LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID
LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID
WHERE (A.GN_Company_ID = @GN_Company_ID)
AND (A.BN_LoanGrantH_ID = @BN_LoanGrantH_ID)
"
            ' The parameter @BN_Account_ID is added below in every case and simply goes unused
            ' when -1 leaves this clause out.
            If BN_Account_ID_ <> -1 Then
                Sql_Str += "AND (LRH.BN_Account_ID = @BN_Account_ID)"
                Sql_Str += vbCrLf
            End If
            Sql_Str += ActiveCriteria
            Sql_Str += vbCrLf


            ' Wrapping the query as derived table Q lets Where_ refer to output aliases such as
            ' AccountNo or GN_Person_ID_N. Where_ must begin with a connector like AND, or be
            ' empty. The isolation-level statement makes this batch read uncommitted data.
            Dim Sql_Str_F As String = ""
            Sql_Str_F += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str_F += "SELECT * FROM " & vbCrLf
            Sql_Str_F += "(" & Sql_Str & ")Q" & vbCrLf
            Sql_Str_F += "WHERE (1=1) " & vbCrLf
            Sql_Str_F += Where_ + vbCrLf
            Sql_Str_F += vbCrLf

            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = Sql_Str_F

            With Command
                ' The company id again comes from session state, matching the value Insert_
                ' stores.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_LoanGrantH_ID", BN_LoanGrantH_ID_)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With
            Adapter.SelectCommand = Command
            Adapter.Fill(ds)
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
            Command.Dispose()
            Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return ds.Tables(0)
    End Function

#Region "************************* Get_RowID_By... *************************"
    ''' <summary>
    ''' Returns the RowID of the current company's grant line for a loan request line, or -1 when
    ''' none exists or an error occurred. If several rows match, ExecuteScalar yields the first
    ''' row's value.
    ''' </summary>
    Public Function Get_RowID_By_BN_LoanRequestD_ID(ByVal BN_LoanRequestD_ID_ As Long) As Long
        Dim Bank_ID As Long = -1L
        Dim Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim Sql_Str As String = ""
            Sql_Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str += "SELECT A.RowID " & vbCrLf
            Sql_Str += "FROM BN_LoanGrantD A" & vbCrLf
            Sql_Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str += "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
            Sql_Str += vbCrLf

            Connection.Open()
            Command.Connection = Connection
            ' Uses a 2000-second timeout here, unlike the 300 seconds in Insert_ and Delete_ and
            ' the configured value in the select methods.
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = Sql_Str

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
            End With
            ' ExecuteScalar returns Nothing when no row matches; the helper is given -1 as its
            ' fallback, matching the initial value.
            Bank_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), -1)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_LoanRequestD_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_LoanRequestD_ID"
            End With
        Finally
            ' Only the reference is cleared here; the connection is closed if it is open.
            Command = Nothing
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        Return Bank_ID
    End Function
#End Region

#Region "************************* CanEdit *************************"
    ''' <summary>
    ''' Clears Err_ first, so a stale error from an earlier call is not shown. Result is set to True
    ''' before the check, so this method returns True for any RowID and MsgErr is not reached.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False

        PublicVariables.Err_.ClearErr()

        Result = True


        If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result
    End Function
#End Region

#Region "************************* CanDelete *************************"
    ''' <summary>
    ''' Follows the same pattern as CanEdit: Err_ is cleared and Result is set to True, so the
    ''' message branch does not fire.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False

        PublicVariables.Err_.ClearErr()

        Result = True

        If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result
    End Function
#End Region

End Class
End Namespace
