Option Strict On
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums

Namespace Banking
    ''' <summary>
    ''' BN_SubAccount rows link a main bank account (BN_Account_ID) to a second account
    ''' (BN_Account_ID_2) within a company. Insert_ and Delete_ run on the caller's Connection and
    ''' Transaction, while every read opens and closes its own connection from CnString. Each
    ''' database method catches all exceptions and copies the message, a combined number and
    ''' "ClassFullName_ + method name" into the shared Err_ object. It then returns its default
    ''' (False, -1 or an empty DataTable), so callers must check Err_ after a failure result.
    ''' </summary>
    Public Class BN_SubAccount
#Region "Class & Table Info"
        ''' <summary>
        ''' Prefix for Err_.ErrRutine; each catch appends its method name, giving e.g.
        ''' "ERP_DatabaseLayer.Banking.BN_SubAccount.Insert_".
        ''' </summary>
        Private Const ClassFullName_ = "ERP_DatabaseLayer.Banking.BN_SubAccount."
        ''' <summary>
        ''' These names are passed to the SQL builder in Insert_ and Delete_. They also match the
        ''' columns of the DataTables returned here, since the select queries keep A.* unchanged.
        ''' </summary>
        Public Const TableName_ As String = "BN_SubAccount"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_Account_ID As String = "BN_Account_ID"
        ''' <summary>
        ''' The second account of the pair. IsUnique_BN_Account_ID treats (BN_Account_ID,
        ''' BN_Account_ID_2) as ordered, so (5, 7) and (7, 5) count as different pairs.
        ''' </summary>
        Public Const BN_Account_ID_2 As String = "BN_Account_ID_2"

        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Select_All joins InsertedBy and
        ''' UpdatedBy to SC_UserInfo for user names; no method in this class writes the remaining
        ''' audit columns.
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
#End Region

#Region "Properties"
        ''' <summary>
        ''' Used only by Insert_ and Delete_. When both are set it must belong to Connection_, or
        ''' SqlClient rejects the command.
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
        ''' Must already be open before Insert_ or Delete_, because the class never opens or closes
        ''' it. The select and count methods ignore it and open their own connection.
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

#Region "Constructor"
        ''' <summary>
        ''' Use this form for writes so Insert_ and Delete_ take part in the caller's transaction
        ''' and commit or roll back with it.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. ExecuteNonQuery then throws for lack of a
        ''' connection, so Insert_ and Delete_ return False until both properties are set; reads
        ''' still work.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Insert, Delete, Update"
        ''' <summary>
        ''' Inserts one link row for the current company and user. It returns True once
        ''' ExecuteNonQuery completes without an exception; the affected row count is not checked.
        ''' </summary>
        Public Function Insert_(ByVal BN_Account_ID_ As Int64, ByVal BN_Account_ID_2_ As Int64, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result As Boolean = False
            ' Created up front so the Finally block always has an object to dispose, even if
            ' Build_Insert_Command throws.
            Dim Command As SqlCommand = New SqlCommand
            Try
                ' Company and user come from the shared session info, not from parameters, so the
                ' row always belongs to whoever is logged in.
                Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
                ' Insert date and time are built as strings on the client machine rather than
                ' taken from the server clock.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' ColumnsName and Values are parallel arrays: the column at index i receives the
                ' value at index i. Any added column needs its value at the same position in
                ' Values.
                Dim ColumnsName() As Object = {GN_Company_ID, BN_Account_ID, BN_Account_ID_2, RowDesc, InsertedBy _
                    , FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim Values() As Object = {GN_Company_ID_, BN_Account_ID_, BN_Account_ID_2_, RowDesc_, InsertedBy_ _
                    , FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' The builder returns a new command object, which replaces the placeholder from
                ' the Dim.
                Command = Build_Insert_Command(TableName_, ColumnsName, Values)
                Command.Connection = Me.Connection_
                Command.Transaction = Me.Transaction_
                ' Timeout in seconds.
                Command.CommandTimeout = 300
                Command.ExecuteNonQuery()
                Result = True

            Catch SqlExcp As SqlException
                Err_.ErrDesc = SqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(SqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch Excp As Exception
                ' Non-SQL failures, such as a missing connection, record only the VB error
                ' description and number.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                Command.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Deletes by primary key. A RowID that matches no row still returns True, since the
        ''' affected row count is not checked.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim Result As Boolean = False
            Dim Command As SqlCommand = New SqlCommand
            Try
                Dim Fields() As Object = {RowID}
                Dim Values() As Object = {RowID_}

                Command = Build_Delete_Command(TableName_, Fields, Values)
                Command.Connection = Me.Connection_
                Command.Transaction = Me.Transaction_
                Command.CommandTimeout = 300
                Command.ExecuteNonQuery()
                Result = True

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Command.Dispose()
            End Try
            Return Result
        End Function
#End Region

#Region "Select"
        ''' <summary>
        ''' Reads one row over its own connection, so it does not run inside the caller's
        ''' Transaction. The result holds only the raw BN_SubAccount columns, with no joined names.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Connection.Open()
                ' The filter text refers to @RowID, which is added as a parameter after the
                ' builder returns.
                Command = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command.Connection = Connection
                ' Timeout in seconds, far longer than the 30-second SqlCommand default that
                ' Select_All keeps.
                Command.CommandTimeout = 2000
                Command.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = Command
                da.Fill(ds)

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

            Finally
                Command.Dispose()
                da.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            ' When Fill fails no table exists, so an empty DataTable with no columns is returned.
            ' A lookup that simply finds nothing still returns a table with columns and zero rows.
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's sub-accounts with account numbers, default-owner person
        ''' codes and names for both accounts, and the inserting and updating user names. Passing
        ''' BN_Account_ID_ = -1 lists every main account, and Where_ adds extra conditions.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Account_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim IsActiveStr As String = ""
                ' Maps the enum to an extra predicate. All, and any value not listed here, add
                ' nothing.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveStr = ""

                    Case ERP_Common.Enums.IsActive.Yes
                        IsActiveStr = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.No
                        IsActiveStr = "and (A.IsActive=0)"

                End Select

                Dim QueryStr As String = ""
                QueryStr &= "SELECT A.*" & Chr(13) & Chr(10)
                QueryStr &= ",BA.AccountNo" & Chr(13) & Chr(10)
                QueryStr &= ",P.RowCode AS GN_Person_ID_C" & Chr(13) & Chr(10)
                QueryStr &= ",P.RowName AS GN_Person_ID_N" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)
                QueryStr &= ",BA2.AccountNo AS AccountNo_2" & Chr(13) & Chr(10)
                QueryStr &= ",P2.RowCode AS GN_Person_ID_C_2" & Chr(13) & Chr(10)
                QueryStr &= ",P2.RowName AS GN_Person_ID_N_2" & Chr(13) & Chr(10)
                QueryStr &= ",U1.RowName AS InsertedBy_N" & Chr(13) & Chr(10)
                QueryStr &= ",U2.RowName AS UpdatedBy_N" & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_SubAccount A " & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & Chr(13) & Chr(10)
                ' Only owners flagged IsDefaultOwner are joined. An account with no default owner
                ' gives NULL person columns, and one with two default owners yields two rows for
                ' the same sub-account.
                QueryStr &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)
                ' The second account gets its own alias chain (BA2, BAO2, C2, P2), so both sides
                ' appear in one row, with _2 suffixes on the second side's columns.
                QueryStr &= "LEFT JOIN BN_Account BA2 ON A.BN_Account_ID_2 = BA2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_AccountOwner BAO2 ON BA2.RowID = BAO2.BN_Account_ID AND BAO2.IsDefaultOwner = 'True'" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Customer C2 ON BAO2.BN_Customer_ID = C2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN GN_Person P2 ON C2.GN_Person_ID = P2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)

                ' -1 means no account filter. The @BN_Account_ID parameter is still bound later,
                ' and the server ignores a parameter the text does not use.
                If BN_Account_ID_ <> -1 Then _
                    QueryStr &= "AND (A.BN_Account_ID = @BN_Account_ID)" & Chr(13) & Chr(10)

                QueryStr &= IsActiveStr & Chr(13) & Chr(10)

                Dim MainQueryStr As String = ""
                ' READ UNCOMMITTED lets the read run without waiting on locks, but it can return
                ' rows written by transactions that have not yet committed.
                MainQueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                MainQueryStr &= "SELECT * FROM " & Chr(13) & Chr(10)
                ' Wrapping the query as derived table Q lets Where_ and ORDER BY use the aliased
                ' columns, e.g. Where_ = "AND GN_Person_ID_N_2 LIKE N'A%'".
                MainQueryStr &= "(" & QueryStr & ")Q" & Chr(13) & Chr(10)
                MainQueryStr &= "WHERE (1=1) " & Chr(13) & Chr(10)
                ' Where_ follows "WHERE (1=1)" as written, so it must be empty or start with AND
                ' or OR.
                MainQueryStr &= Where_ & Chr(13) & Chr(10)
                ' RowID here is the sub-account's own RowID, which comes from A.*.
                MainQueryStr &= "ORDER BY RowID ASC" & Chr(13) & Chr(10)
                MainQueryStr &= "" & Chr(13) & Chr(10)

                Connection.Open()
                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = MainQueryStr
                With Command
                    ' @GN_Company_ID is always bound. @BN_Account_ID is bound even when the -1
                    ' case left it out of the text.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With
                da.SelectCommand = Command
                da.Fill(ds)

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_All"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Select_All"

            Finally
                Command.Dispose()
                da.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the given account itself plus every account linked to it as BN_Account_ID_2,
        ''' each with a zero LoanTot column. Example: account 25 with links (25, 20) and (25, 30)
        ''' yields RowIDs 20, 25, 30 after the final sort. The main account is therefore not
        ''' necessarily first.
        ''' </summary>
        Public Function Select_For_Auto_Fake_Loan(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Account_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim IsActiveStr As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveStr = ""

                    Case ERP_Common.Enums.IsActive.Yes
                        IsActiveStr = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.No
                        IsActiveStr = "and (A.IsActive=0)"

                End Select

                Dim QueryStr As String = ""
                ' This first branch reads BN_Account directly, so here A is the account itself,
                ' not a sub-account row.
                QueryStr &= "SELECT A.RowID" & Chr(13) & Chr(10)
                QueryStr &= ",A.AccountNo" & Chr(13) & Chr(10)
                QueryStr &= ",P.RowName AS GN_Person_ID_N" & Chr(13) & Chr(10)
                ' A constant zero typed as MONEY, so that both branches of the union agree on the
                ' column's type.
                QueryStr &= ",CAST(0 AS MONEY) AS LoanTot" & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_Account A " & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_AccountOwner BAO ON A.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                ' There is no -1 shortcut here; the account filter is always applied.
                QueryStr &= "AND (A.RowID = @BN_Account_ID)" & Chr(13) & Chr(10)
                ' In this branch A.IsActive is the account's flag; in the second branch it is the
                ' sub-account row's flag.
                QueryStr &= IsActiveStr & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)
                ' UNION ALL keeps duplicates, so an account that is linked to itself, or linked
                ' twice, appears more than once.
                QueryStr &= "UNION ALL" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)

                ' A UNION takes its column names from the first SELECT, so the aliases AccountNo_2
                ' and GN_Person_ID_N_2 do not appear. The result columns are RowID, AccountNo,
                ' GN_Person_ID_N and LoanTot, and Where_ must use those names.
                QueryStr &= "SELECT A.BN_Account_ID_2 AS RowID" & Chr(13) & Chr(10)
                QueryStr &= ",BA2.AccountNo AS AccountNo_2" & Chr(13) & Chr(10)
                QueryStr &= ",P2.RowName AS GN_Person_ID_N_2" & Chr(13) & Chr(10)
                QueryStr &= ",CAST(0 AS MONEY) AS LoanTot" & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_SubAccount A " & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Account BA2 ON A.BN_Account_ID_2 = BA2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_AccountOwner BAO2 ON BA2.RowID = BAO2.BN_Account_ID AND BAO2.IsDefaultOwner = 'True'" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN BN_Customer C2 ON BAO2.BN_Customer_ID = C2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "LEFT JOIN GN_Person P2 ON C2.GN_Person_ID = P2.RowID" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                QueryStr &= "AND (A.BN_Account_ID = @BN_Account_ID)" & Chr(13) & Chr(10)
                QueryStr &= IsActiveStr & Chr(13) & Chr(10)

                Dim MainQueryStr As String = ""
                MainQueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                MainQueryStr &= "SELECT * FROM " & Chr(13) & Chr(10)
                MainQueryStr &= "(" & QueryStr & ")Q" & Chr(13) & Chr(10)
                MainQueryStr &= "WHERE (1=1) " & Chr(13) & Chr(10)
                ' Same convention as Select_All: Where_ must be empty or start with AND or OR.
                MainQueryStr &= Where_ & Chr(13) & Chr(10)
                MainQueryStr &= "ORDER BY RowID ASC" & Chr(13) & Chr(10)
                MainQueryStr &= "" & Chr(13) & Chr(10)

                Connection.Open()
                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = MainQueryStr
                With Command
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With
                da.SelectCommand = Command
                da.Fill(ds)

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_For_Auto_Fake_Loan"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Select_For_Auto_Fake_Loan"

            Finally
                Command.Dispose()
                da.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function
#End Region

        ''' <summary>
        ''' Returns True when no other row of the current company has the same ordered account pair.
        ''' The row being edited is excluded via RowID_; for a new record, pass a RowID that no row
        ''' uses.
        ''' </summary>
        Public Function IsUnique_BN_Account_ID(ByVal BN_Account_ID_ As Int64, ByVal BN_Account_ID_2_ As Int64, ByVal RowID_ As Int64) As Boolean
            ' Stays False on any exception, so a failed query reads as "not unique".
            Dim Result As Boolean = False
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim QueryStr As String = ""
                QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                QueryStr &= "SELECT COUNT(*) " & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_SubAccount A" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                QueryStr &= "AND (A.BN_Account_ID = @BN_Account_ID)" & Chr(13) & Chr(10)
                QueryStr &= "AND (A.BN_Account_ID_2 = @BN_Account_ID_2)" & Chr(13) & Chr(10)
                ' Excluding RowID_ means that re-saving an unchanged row does not count itself as
                ' a duplicate.
                QueryStr &= "AND (A.RowID <> @RowID)" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)

                Connection.Open()
                With Command
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = QueryStr
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .Parameters.AddWithValue("@BN_Account_ID_2", BN_Account_ID_2_)
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' Any count other than 0 means a duplicate exists.
                    If CType(GetNumericValue(.ExecuteScalar, 0), Int64) = 0 _
                        Then Result = True _
                        Else Result = False
                End With

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Account_ID"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Account_ID"

            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Counts rows in which the account is the main side. There is no GN_Company_ID filter, so
        ''' the count covers all companies; -1 means the query failed, which callers must tell apart
        ''' from 0.
        ''' </summary>
        Public Function Get_Count_By_BN_Account_ID(ByVal BN_Account_ID_ As Int64) As Integer
            Dim Result As Integer = -1
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim QueryStr As String = ""
                QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                QueryStr &= "SELECT COUNT(*) " & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_SubAccount A" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)

                Connection.Open()
                With Command
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = QueryStr
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

                    ' Passes -1 to GetNumericValue, the same value Result keeps when an exception
                    ' occurs.
                    Result = CType(GetNumericValue(.ExecuteScalar, -1), Int32)
                End With

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID"

            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Same as Get_Count_By_BN_Account_ID, but counts rows in which the account is the second
        ''' side; it is also not limited to the current company.
        ''' </summary>
        Public Function Get_Count_By_BN_Account_ID_2(ByVal BN_Account_ID_2_ As Int64) As Integer
            Dim Result As Integer = -1
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim QueryStr As String = ""
                QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                QueryStr &= "SELECT COUNT(*) " & Chr(13) & Chr(10)
                QueryStr &= "FROM BN_SubAccount A" & Chr(13) & Chr(10)
                QueryStr &= "WHERE (A.BN_Account_ID_2 = @BN_Account_ID_2)" & Chr(13) & Chr(10)
                QueryStr &= "" & Chr(13) & Chr(10)

                Connection.Open()
                With Command
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = QueryStr
                    .Parameters.AddWithValue("@BN_Account_ID_2", BN_Account_ID_2_)

                    Result = CType(GetNumericValue(.ExecuteScalar, -1), Int32)
                End With

            Catch sqlExcp As SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = CStr(Err.Number) + "/" + CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID_2"

            Catch Excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID_2"

            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Clears any earlier error in Err_ and then returns True. A False result with
        ''' IsShowErrMsg_ set to True shows Err_'s message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False

            Err_.ClearErr()
            Result = True

            If Result = False And IsShowErrMsg_ = True Then Err_.MsgErr()
            Return Result
        End Function

        ''' <summary>
        ''' Follows the same pattern as CanEdit for deletion: Err_ is cleared and True is returned.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            Err_.ClearErr()
            Result = True

            If Result = False And IsShowErrMsg_ = True Then Err_.MsgErr()
            Return Result
        End Function
    End Class
End Namespace
