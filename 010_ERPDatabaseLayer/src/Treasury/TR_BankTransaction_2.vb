Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Treasury
Public Class TR_BankTransaction_2
    ''' <summary>
    ''' Each catch block joins this prefix with the method name into Err_.ErrRutine, so a logged
    ''' error names the routine that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankTransaction_2."

#Region "Constants & Properties"
    ''' <summary>
    ''' TableName_ goes to every SQL_Builder call. The column constants below are the names used in
    ''' the Columns_ arrays and in DataRow lookups, so each must match its database column exactly.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankTransaction_2"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_BankTransactionType_ID As String = "TR_BankTransactionType_ID"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const DocNo As String = "DocNo"
    Public Const Tot As String = "Tot"
    Public Const FDate As String = "FDate"
    Public Const FDate2 As String = "FDate2"
    Public Const FishNo As String = "FishNo"
    Public Const Babat As String = "Babat"
    Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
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

    ''' <summary>
    ''' Only Insert_, Update_, Delete_ and Delete_By_BN_AccountTransaction_ID use these two fields.
    ''' The select, lookup and CanEdit/CanDelete methods each open their own connection from
    ''' PublicVariables.CnString. Writes therefore run inside whatever connection and transaction
    ''' the caller supplies, and the caller keeps control of opening, committing, rolling back and
    ''' closing them.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Use this constructor for write operations, passing the open connection and its active
    ''' transaction so the writes join that unit of work.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor Connection_ and Transaction_ stay Nothing. That is enough for the read
    ''' and check methods. A write method called on such an instance fails when it executes; the
    ''' failure is caught, recorded in PublicVariables.Err_, and the method returns False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one row. Company and inserting user come from the session in PublicVariables, not
    ''' from parameters. Returns True only when ExecuteNonQuery reports at least one affected row.
    ''' Every exception is recorded in PublicVariables.Err_ and not rethrown, so a False result
    ''' means the caller must read Err_ for the reason.
    ''' </summary>
    Public Function Insert_(ByVal TR_BankTransactionType_ID_ As Long, ByVal TR_BankAccount_ID_ As Long,
                          ByVal Tot_ As Decimal, ByVal Babat_ As String,
                          ByVal FDate_ As String, ByVal DocNo_ As Long,
                          ByVal FDate2_ As String, ByVal FishNo_ As String,
                          ByVal RowDesc_ As String,
                          ByVal BN_AccountTransaction_ID_ As Object,
                          ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim result As Boolean = False
        Dim Sql_Command As New SqlCommand
        Try

            ' -1 is the caller's marker for "no banking link"; it is turned into DBNull so the
            ' column is stored as NULL. Select_For_AutoDoc relies on that NULL through its IS NULL
            ' filter, and CanEdit/CanDelete treat any value other than -1 read back as a generated
            ' row.
            If BN_AccountTransaction_ID_ = -1 Then
                BN_AccountTransaction_ID_ = System.DBNull.Value
            End If

            ' The insert stamp takes the current company and user IDs, the string from
            ' FarsiDate.strFarsiDate and the client time from MyFormatTime.
            Dim CurrentCompany_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUser_ID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strFarsiDate As String = FarsiDate.strFarsiDate
            Dim strTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Columns_ and Values_ are parallel arrays of 15 entries each; entry i of one pairs
            ' with entry i of the other. Adding or reordering a column in one array without the
            ' same change in the other writes values into the wrong columns.
            Dim Columns_() As Object = {GN_Company_ID, TR_BankAccount_ID, TR_BankTransactionType_ID, Tot, Babat, FDate, DocNo, RowDesc, UniqueIdentifierValue, FDate2, FishNo, BN_AccountTransaction_ID, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_() As Object = {CurrentCompany_ID, TR_BankAccount_ID_, TR_BankTransactionType_ID_, Tot_, Babat_, FDate_, DocNo_, RowDesc_, UniqueIdentifierValue_, FDate2_, FishNo_, BN_AccountTransaction_ID_, CurrentUser_ID, strFarsiDate, strTime}
            ' The builder returns a new command that replaces the empty one created above, and the
            ' Finally block disposes that returned command.
            Sql_Command = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            Sql_Command.Connection = Connection_
            ' ADO.NET requires a command on a connection with a pending local transaction to carry
            ' that transaction, so this assignment must stay whenever Transaction_ is set.
            Sql_Command.Transaction = Transaction_
            If Sql_Command.ExecuteNonQuery() > 0 Then
                result = True
            End If

        Catch ex As SqlException
            ' For SQL errors the stored number combines the VB Err.Number with the SqlException
            ' ErrorCode, separated by "/"; other exceptions store only the Err values. Neither
            ' branch rethrows.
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
            ' Disposes whichever command the builder produced, on success and on failure alike.
            Sql_Command.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates the editable columns of one row by RowID. Company, the insert stamp,
    ''' BN_AccountTransaction_ID and UniqueIdentifierValue are left untouched. The argument order
    ''' differs from Insert_: here the bank account comes before the transaction type. Errors are
    ''' recorded in Err_ and not rethrown.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal TR_BankAccount_ID_ As Long, ByVal TR_BankTransactionType_ID_ As Long,
                           ByVal Tot_ As Decimal, ByVal Babat_ As String,
                           ByVal FDate_ As String, ByVal DocNo_ As Long,
                           ByVal FDate2_ As String, ByVal FishNo_ As String, ByVal RowDesc_ As String) As Boolean
        Dim result As Boolean = False
        Dim Sql_Command As New SqlCommand
        Try

            Dim CurrentUser_ID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strFarsiDate As String = FarsiDate.strFarsiDate
            Dim strTime As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values start with the <<Sql_Keyword>> marker and carry SQL expressions
            ' (GETDATE() and RowUpdateVersion + 1) in place of plain data. Whether they are
            ' emitted as expressions depends on SQL_Builder.Build_Update_Command. RowUpdateVersion
            ' goes up by one on each successful update.
            Dim strUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim strRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Same parallel-array rule as in Insert_: the 14 columns and 14 values pair by
            ' position.
            Dim Columns_() As Object = {TR_BankAccount_ID, TR_BankTransactionType_ID, Tot, Babat, FDate, FDate2, FishNo, DocNo, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_() As Object = {TR_BankAccount_ID_, TR_BankTransactionType_ID_, Tot_, Babat_, FDate_, FDate2_, FishNo_, DocNo_, RowDesc_, CurrentUser_ID, strFarsiDate, strTime, strUpdateServerDateTime, strRowUpdateVersion}
            ' The WHERE text refers to @RowID. That parameter is not produced by the builder; it
            ' is added to the command right after, and the command fails without it.
            Sql_Command = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            ' A RowID that matches no row affects zero rows, so the method returns False while
            ' Err_ is left unchanged.
            If Sql_Command.ExecuteNonQuery() > 0 Then
                result = True
            End If

        Catch ex As SqlException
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
            Sql_Command.Dispose()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Deletes by RowID through the builder's delete command. Unlike Insert_ and Update_, the
    ''' result is True whenever execution does not throw, so deleting a RowID that no longer exists
    ''' also returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim result As Boolean = False

        Dim Sql_Command As New SqlCommand
        Try
            ' A single-column match on RowID. The constant is qualified with the class name, which
            ' resolves it to the field RowID rather than to anything else of that name.
            Dim Columns_() As Object = {TR_BankTransaction_2.RowID}
            Dim Values_() As Object = {RowID_}
            Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.ExecuteNonQuery()
            result = True
        Catch ex As SqlException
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
            Sql_Command.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Removes every row whose BN_AccountTransaction_ID equals the argument, which may be zero, one
    ''' or many rows. It returns True as long as no exception occurs, and runs in the caller's
    ''' transaction like the other writes.
    ''' </summary>
    Public Function Delete_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Long) As Boolean
        Dim result As Boolean = False

        Dim Sql_Command As New SqlCommand
        Try
            Dim Columns_() As Object = {BN_AccountTransaction_ID}
            Dim Values_() As Object = {BN_AccountTransaction_ID_}
            Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.ExecuteNonQuery()
            result = True
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Reads one row on a separate, newly opened connection, not in the caller's transaction.
    ''' Errors are recorded in Err_ and then rethrown, unlike the write methods, so callers such as
    ''' Get_BN_AccountTransaction_ID and CanEdit see the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Temp_DtSet As New DataSet
        Dim Temp_Sql_DataAdapter As New SqlDataAdapter
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Temp_Sql_Connection.Open()

            ' Filters on RowID and binds the value as @RowID instead of building it into the text.
            Temp_Sql_Command = SQL_Builder.Build_SelectAll_Command(TableName_, TR_BankTransaction_2.RowID & " = @RowID")
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Temp_Sql_DataAdapter.SelectCommand = Temp_Sql_Command
            Temp_Sql_DataAdapter.Fill(Temp_DtSet)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Temp_Sql_Command.Dispose()
            Temp_Sql_DataAdapter.Dispose()
            ' Closes the private connection only if Open() succeeded, so a failure while opening
            ' does not cause a second error here.
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        ' Fill on a single SELECT yields one table, so Tables(0) exists even when no row matches;
        ' the caller then gets a table with zero rows.
        Return Temp_DtSet.Tables(0)
    End Function

    ''' <summary>
    ''' Lists transactions of one fixed type for the current company between FDate1_ and FDate2_.
    ''' Account, type, user and accounting-document names are joined in. The core query is wrapped
    ''' in an outer SELECT so that Where_ can filter on the derived columns, such as
    ''' TR_BankAccount_ID_N or DocH_DocNo, as well as on table columns.
    ''' </summary>
    Public Function Select_All(TR_Fix_BankTransactionType_ID_ As Enums.TR_Fix_BankTransactionType, ByVal TR_BankAccount_ID_ As Long, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal Where_ As String) As DataTable
        Dim Temp_DtSet As New DataSet
        Dim Temp_Sql_DataAdapter As New SqlDataAdapter
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Dim strSql0 As String = ""

            strSql0 &= "SELECT A.*" & vbCrLf
            strSql0 &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            strSql0 &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            strSql0 &= ",BTT.RowName AS TR_BankTransactionType_ID_N" & vbCrLf
            strSql0 &= vbCrLf
            strSql0 &= ",DD.AC_DocH_ID " & vbCrLf
            strSql0 &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            strSql0 &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            strSql0 &= ",DH.AC_FinancialYear_ID" & vbCrLf
            strSql0 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSql0 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSql0 &= "FROM TR_BankTransaction_2 A " & vbCrLf
            strSql0 &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' Only Receipt and Payment add the join that defines alias DD. The DD columns in the
            ' select list and the DH join below reference DD, so callers must pass one of these
            ' two values. Each branch links the row to AC_DocD through AutoDocID with its own
            ' AC_Fix_AutoDoc_ID value.
            Select Case TR_Fix_BankTransactionType_ID_
                Case Enums.TR_Fix_BankTransactionType.Receipt
                    strSql0 &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 28 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Case Enums.TR_Fix_BankTransactionType.Payment
                    strSql0 &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 29 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            End Select
            ' DH and FY hang off DD. When no accounting line matches, the doc number, financial
            ' year and AC_DocH_ID columns come back NULL instead of the row being dropped.
            strSql0 &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            strSql0 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Because this test on BTT is in the WHERE clause, a row whose transaction type has no
            ' match in TR_BankTransactionType is excluded even though BTT is LEFT JOINed.
            strSql0 &= "AND (BTT.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            strSql0 &= "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' Any account ID of -1 or lower means "all accounts". The @TR_BankAccount_ID parameter
            ' is still added further down; when the condition is absent it is unused and has no
            ' effect.
            If TR_BankAccount_ID_ > -1 Then
                strSql0 &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            End If
            strSql0 &= vbCrLf

            Dim strSql As String = ""
            ' READ UNCOMMITTED lets this read go ahead without waiting for locks held by other
            ' open transactions, and so it can also return rows those transactions have not
            ' committed.
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT * FROM " & vbCrLf
            ' SQL Server requires an alias on a derived table, hence the Q after the closing
            ' parenthesis.
            strSql &= "(" & strSql0 & ")Q" & vbCrLf
            ' (1=1) gives Where_ a condition to attach to. Where_ is appended as raw SQL text, so
            ' it must be empty or begin with AND/OR, for example "AND (DocNo > 10)".
            strSql &= "WHERE (1=1) " & vbCrLf
            strSql &= Where_ & vbCrLf
            strSql &= vbCrLf

            Temp_Sql_Connection.Open()
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.CommandType = CommandType.Text
            Temp_Sql_Command.CommandText = strSql
            With Temp_Sql_Command
                ' Company, type and dates are bound as parameters. Only Where_ is concatenated
                ' into the text.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)
            End With

            Temp_Sql_DataAdapter.SelectCommand = Temp_Sql_Command
            Temp_Sql_DataAdapter.Fill(Temp_DtSet)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Temp_Sql_Command.Dispose()
            Temp_Sql_DataAdapter.Dispose()
            ' Same cleanup rule as Select_By_RowID; errors are rethrown after being recorded.
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        Return Temp_DtSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns this company's transactions of one fixed type that have no matching AC_DocD line and
    ''' no BN_AccountTransaction link. There is no date or account filter here; any narrowing comes
    ''' only from Where_, which follows the same AND-prefixed rule as in Select_All.
    ''' </summary>
    Public Function Select_For_AutoDoc(TR_Fix_BankTransactionType_ID_ As Enums.TR_Fix_BankTransactionType, ByVal Where_ As String) As DataTable
        Dim Temp_DtSet As New DataSet
        Dim Temp_Sql_DataAdapter As New SqlDataAdapter
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Dim strSql0 As String = ""

            strSql0 &= "SELECT A.*" & vbCrLf
            strSql0 &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            strSql0 &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            strSql0 &= ",BTT.RowName AS TR_BankTransactionType_ID_N" & vbCrLf
            strSql0 &= vbCrLf
            strSql0 &= ",DD.AC_DocH_ID " & vbCrLf
            strSql0 &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            strSql0 &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            strSql0 &= ",DH.AC_FinancialYear_ID" & vbCrLf
            strSql0 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSql0 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSql0 &= "FROM TR_BankTransaction_2 A " & vbCrLf
            strSql0 &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Select Case TR_Fix_BankTransactionType_ID_
                Case Enums.TR_Fix_BankTransactionType.Receipt
                    strSql0 &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 28 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Case Enums.TR_Fix_BankTransactionType.Payment
                    strSql0 &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 29 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            End Select
            strSql0 &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            strSql0 &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            ' With DD LEFT JOINed, DD.RowID is NULL exactly when no accounting line matched, so
            ' this keeps only rows that have no accounting line of the chosen kind.
            strSql0 &= "WHERE (DD.RowID IS NULL)" & vbCrLf
            strSql0 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql0 &= "AND (BTT.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            ' Rows inserted with a real BN_AccountTransaction_ID are left out; Insert_ stores NULL
            ' when the caller passes -1.
            strSql0 &= "AND (A.BN_AccountTransaction_ID IS NULL)" & vbCrLf
            strSql0 &= vbCrLf

            Dim strSql As String = ""
            ' Same READ UNCOMMITTED prefix and outer wrapper as Select_All, so Where_ can use the
            ' joined alias columns.
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT * FROM " & vbCrLf
            strSql &= "(" & strSql0 & ")Q" & vbCrLf
            strSql &= "WHERE (1=1) " & vbCrLf
            strSql &= Where_ & vbCrLf
            strSql &= vbCrLf

            Temp_Sql_Connection.Open()
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.CommandType = CommandType.Text
            Temp_Sql_Command.CommandText = strSql
            With Temp_Sql_Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
            End With

            Temp_Sql_DataAdapter.SelectCommand = Temp_Sql_Command
            Temp_Sql_DataAdapter.Fill(Temp_DtSet)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Finally
            Temp_Sql_Command.Dispose()
            Temp_Sql_DataAdapter.Dispose()
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        Return Temp_DtSet.Tables(0)
    End Function

    ''' <summary>
    ''' Looks up the fixed type of one row through its transaction type. The result is 0 when
    ''' ExecuteScalar finds nothing, when GetNumericValue falls back to its default of 0, or when an
    ''' error occurs. Errors are recorded in Err_ and not rethrown.
    ''' </summary>
    Public Function Get_TR_Fix_BankTransactionType_ID(ByVal RowID_ As Long) As Integer
        Dim result As Long = 0
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT BTT.TR_Fix_BankTransactionType_ID " & vbCrLf
            strSql &= "FROM TR_BankTransaction_2 A" & vbCrLf
            ' LEFT JOIN keeps the row even when its type is missing; the selected column is then
            ' NULL.
            strSql &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            strSql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSql &= vbCrLf

            Temp_Sql_Connection.Open()
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.CommandType = CommandType.Text
            Temp_Sql_Command.CommandText = strSql
            Temp_Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            result = Validating.GetNumericValue(Temp_Sql_Command.ExecuteScalar, 0)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_TR_Fix_BankTransactionType_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_TR_Fix_BankTransactionType_ID"
            End With
        Finally
            Temp_Sql_Command = Nothing
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Proposes the next document number as the highest DocNo plus one, counted separately for each
    ''' fixed type within the current company. Example: Receipt rows numbered 7 and 12 give 13,
    ''' while Payment numbering is unaffected. ISNULL turns the empty case into 0 + 1 = 1. If an
    ''' exception occurs, the method returns its initial -1.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal TR_Fix_BankTransactionType_ID_ As Enums.TR_Fix_BankTransactionType) As Long
        Dim result As Long = -1
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The value is only read, not reserved; IsUnique_DocNo can check the number again
            ' before it is saved.
            strSql &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            strSql &= "FROM TR_BankTransaction_2 A" & vbCrLf
            strSql &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            strSql &= "WHERE (BTT.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            strSql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql &= vbCrLf

            Temp_Sql_Connection.Open()
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.CommandType = CommandType.Text
            Temp_Sql_Command.CommandText = strSql
            With Temp_Sql_Command
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' 1 is the fallback passed to GetNumericValue, the same number the query gives for the
            ' first document.
            result = Validating.GetNumericValue(Temp_Sql_Command.ExecuteScalar, 1)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            Temp_Sql_Command = Nothing
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Checks that no other row of the same fixed type and company already uses DocNo_. RowID_
    ''' excludes the row being edited, so re-saving row 5 with its own number 13 counts 0 and
    ''' returns True. For a new row, pass a RowID that matches no row, such as -1.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal TR_Fix_BankTransactionType_ID_ As Enums.TR_Fix_BankTransactionType, ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean
        Dim result As Boolean = False
        Dim Temp_Sql_Connection As New SqlConnection(PublicVariables.CnString)
        Dim Temp_Sql_Command As New SqlCommand
        Try
            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT COUNT(*) " & vbCrLf
            strSql &= "FROM TR_BankTransaction_2 A" & vbCrLf
            strSql &= "LEFT JOIN TR_BankTransactionType BTT ON A.TR_BankTransactionType_ID = BTT.RowID" & vbCrLf
            strSql &= "WHERE (BTT.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            strSql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excluding the row's own RowID is what makes an unchanged number pass during an edit.
            strSql &= "AND (A.RowID <> @RowID)" & vbCrLf
            strSql &= vbCrLf

            Temp_Sql_Connection.Open()
            Temp_Sql_Command.Connection = Temp_Sql_Connection
            Temp_Sql_Command.CommandType = CommandType.Text
            Temp_Sql_Command.CommandText = strSql
            With Temp_Sql_Command
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' Any count other than 0 means the number is taken. If an exception occurs, result
            ' keeps its initial False, so a failed check reads as "not unique".
            Dim MyC As Long = Validating.GetNumericValue(Temp_Sql_Command.ExecuteScalar, 0)
            If MyC = 0 Then
                result = True
            Else
                result = False
            End If
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Finally
            Temp_Sql_Command = Nothing
            If Temp_Sql_Connection.State = ConnectionState.Open Then Temp_Sql_Connection.Close()
        End Try
        Return result
    End Function

#Region "AutoDoc Related Functions"

    ''' <summary>
    ''' Returns the stored banking link, or -1 when the row is missing or the column is NULL (-1 is
    ''' the fallback given to GetNumericValue). Select_By_RowID rethrows, so database errors pass
    ''' through to the caller here.
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Long) As Long
        Dim result As Long = -1
        Dim Temp_Data As DataTable = Select_By_RowID(RowID_)
        If Temp_Data.Rows.Count > 0 Then
            result = Validating.GetNumericValue(Temp_Data.Rows(0)(BN_AccountTransaction_ID), -1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs these checks in order: the row exists, it has no banking link, and any accounting
    ''' document generated from it is neither locked nor outside the current financial year. The
    ''' first failing check puts a message in Err_.ErrDesc and jumps to ExitProcess. A row without
    ''' an accounting document passes the document checks.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim result As Boolean = False
        ' Clears Err_ first so that a leftover message from an earlier call is not shown for this
        ' check.
        PublicVariables.Err_.ClearErr()

        Dim MyData_ As DataTable = Select_By_RowID(RowID_)
        Dim MyTR_Fix_BankTransactionType_ID As Integer = -1
        Dim MyTR_BankTransactionType_ID As Long = -1
        If MyData_.Rows.Count > 0 Then
            MyTR_BankTransactionType_ID = Validating.GetNumericValue(MyData_.Rows(0)(TR_BankTransaction_2.TR_BankTransactionType_ID), -1)
        Else
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitProcess
        End If
        ' If the transaction type row is missing, the fixed type stays -1. No Select Case branch
        ' then matches, AC_DocH_ID_ stays -1, and the lock and year checks are skipped.
        Dim DO_TR_BankTransactionType As New TR_BankTransactionType
        Dim MyData2_ As DataTable = DO_TR_BankTransactionType.Select_By_RowID(MyTR_BankTransactionType_ID)
        If MyData2_.Rows.Count > 0 Then
            MyTR_Fix_BankTransactionType_ID = Validating.GetNumericValue(MyData2_.Rows(0)("TR_Fix_BankTransactionType_ID"), -1)
        End If

        ' Get_BN_AccountTransaction_ID reads the same row again through a second Select_By_RowID
        ' call.
        If (Get_BN_AccountTransaction_ID(RowID_) <> -1) Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            GoTo ExitProcess
        End If

        Dim DO_AC_DocD As New Accounting.AC_DocD
        Dim DO_AC_DocH As New Accounting.AC_DocH
        Dim AC_DocH_ID_ As Long = -1
        ' The fixed type is compared with the literal values 1 and 2, which are paired with the
        ' AutoDoc kinds DarYaftBank and PardakhtBank when the document header ID is looked up.
        Select Case MyTR_Fix_BankTransactionType_ID
            Case 1 'دریافت وجه
                AC_DocH_ID_ = DO_AC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.DarYaftBank, RowID_)
            Case 2 'پرداخت وجه
                AC_DocH_ID_ = DO_AC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PardakhtBank, RowID_)
        End Select
        ' -1 from Get_AC_DocH_ID means no accounting document was found, and the document checks
        ' below are skipped.
        If AC_DocH_ID_ <> -1 Then
            Dim MyData3_ As DataTable = DO_AC_DocH.Select_By_RowID(AC_DocH_ID_)
            ' If the document header row is missing, the year stays -1. That differs from the
            ' current year's RowID unless that RowID is also -1, so the year check below fails.
            Dim MyAC_FinancialYear_ID As Long = -1
            If MyData3_.Rows.Count > 0 Then
                MyAC_FinancialYear_ID = Validating.GetNumericValue(MyData3_.Rows(0)("AC_FinancialYear_ID"), -1)
            End If

            ' The lock check comes before the year check, so a locked document reports the lock
            ' message even when its year is also wrong.
            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitProcess
            End If

            ' Only documents in the session's current financial year,
            ' PublicVariables.CurrentFinancialYearInfo_, may be changed through this row.
            If MyAC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                GoTo ExitProcess
            End If
        End If

        result = True
' Reached either by falling through with result True or by a GoTo with result still False.
ExitProcess:
        ' The message set by the failing check is shown only when the caller asks for it.
        ' Otherwise the caller can read Err_.ErrDesc itself.
        If Not (result) And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs the same checks, in the same order and with the same exits, as CanEdit; only the
    ''' messages differ. A change to one method's rules would need the same change in the other for
    ''' edit and delete to stay consistent.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim result As Boolean = False
        ' Clears earlier error state so that only this check's message can be shown or read.
        PublicVariables.Err_.ClearErr()

        Dim MyData_ As DataTable = Select_By_RowID(RowID_)
        Dim MyTR_Fix_BankTransactionType_ID As Integer = -1
        Dim MyTR_BankTransactionType_ID As Long = -1
        If MyData_.Rows.Count > 0 Then
            MyTR_BankTransactionType_ID = Validating.GetNumericValue(MyData_.Rows(0)(TR_BankTransaction_2.TR_BankTransactionType_ID), -1)
        Else
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitProcess
        End If
        Dim DO_TR_BankTransactionType As New TR_BankTransactionType
        ' As in CanEdit, a missing type row leaves the fixed type at -1, and the
        ' accounting-document checks below are then skipped.
        Dim MyData2_ As DataTable = DO_TR_BankTransactionType.Select_By_RowID(MyTR_BankTransactionType_ID)
        If MyData2_.Rows.Count > 0 Then
            MyTR_Fix_BankTransactionType_ID = Validating.GetNumericValue(MyData2_.Rows(0)("TR_Fix_BankTransactionType_ID"), -1)
        End If

        ' Rows carrying a banking link cannot be deleted here; this test reads the row again
        ' through Get_BN_AccountTransaction_ID.
        If (Get_BN_AccountTransaction_ID(RowID_) <> -1) Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
            GoTo ExitProcess
        End If

        Dim DO_AC_DocD As New Accounting.AC_DocD
        Dim DO_AC_DocH As New Accounting.AC_DocH
        Dim AC_DocH_ID_ As Long = -1
        ' Chooses the AutoDoc kind from the fixed type, 1 or 2. Any other value leaves AC_DocH_ID_
        ' at -1.
        Select Case MyTR_Fix_BankTransactionType_ID
            Case 1 'دریافت وجه
                AC_DocH_ID_ = DO_AC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.DarYaftBank, RowID_)
            Case 2 'پرداخت وجه
                AC_DocH_ID_ = DO_AC_DocD.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PardakhtBank, RowID_)
        End Select
        If AC_DocH_ID_ <> -1 Then
            Dim MyData3_ As DataTable = DO_AC_DocH.Select_By_RowID(AC_DocH_ID_)
            Dim MyAC_FinancialYear_ID As Long = -1
            If MyData3_.Rows.Count > 0 Then
                MyAC_FinancialYear_ID = Validating.GetNumericValue(MyData3_.Rows(0)("AC_FinancialYear_ID"), -1)
            End If

            ' A document that IsLocked reports for AC_DocH blocks the deletion before the year is
            ' checked.
            If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo ExitProcess
            End If

            ' A missing header leaves the year at -1, which fails this comparison in the same way
            ' as a document from another year.
            If MyAC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                GoTo ExitProcess
            End If
        End If

        ' Only reached when every check has passed.
        result = True
ExitProcess:
        ' A message is shown only for a failed check and only when IsShowErrMsg_ is True.
        If Not (result) And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return result
    End Function

#End Region

End Class
End Namespace
