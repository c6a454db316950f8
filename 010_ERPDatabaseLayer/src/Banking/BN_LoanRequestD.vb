Option Explicit On

Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common

Namespace Banking
''' <summary>
''' Data access for BN_LoanRequestD rows. The write methods (Insert_, Update_, Update_IsTransfered,
''' Update_Transfer_UserName, Delete_) run on the caller's Connection and Transaction, so they
''' commit or roll back with the caller's other work. The read methods open and close their own
''' connection from PublicVariables.CnString. Exceptions raised inside each Try block are not
''' rethrown. The message, number and routine name go into the shared PublicVariables.Err_ record,
''' and the method returns False, -1, an empty string or an empty table. Callers must check the
''' return value before trusting the result, then read Err_ for the cause.
''' </summary>
Public Class BN_LoanRequestD
    ''' <summary>
    ''' Prefix for Err_.ErrRutine. Each Catch appends its own method name, giving for example
    ''' "ERP_DatabaseLayer.Banking.BN_LoanRequestD.Insert_". A renamed method must also change the
    ''' literal in its Catch blocks, or errors will report the old name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanRequestD."

    ''' <summary>
    ''' Passed to SQL_Builder by Insert_, Update_, the two flag updates, Delete_ and
    ''' Select_By_RowID. The hand-written queries in Select_All and the Get_ methods spell
    ''' "BN_LoanRequestD" out literally, so renaming the table means changing both this constant and
    ''' those strings.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanRequestD"
    ''' <summary>
    ''' Column-name constants. The builder calls put them straight into the column list, so each
    ''' string must match the database column exactly. Callers can also use them to index the
    ''' DataTable columns returned by the select methods.
    ''' </summary>
    Public Const RowID = "RowID", GN_Company_ID = "GN_Company_ID", BN_LoanRequestH_ID = "BN_LoanRequestH_ID" _
                , BN_Fix_LoanRequestTo_ID = "BN_Fix_LoanRequestTo_ID", BN_Fix_LoanRequestDType_ID = "BN_Fix_LoanRequestDType_ID", FDate = "FDate", Tot = "Tot", PaymentCount = "PaymentCount" _
                , FDateAnswer = "FDateAnswer", SuspenseDaysCount = "SuspenseDaysCount" _
                , FDateFinishSuspense = "FDateFinishSuspense", RequestTot = "RequestTot" _
                , RequestPaymentCount = "RequestPaymentCount", WagePercent = "WagePercent" _
                , BN_Fix_LoanWageType_ID = "BN_Fix_LoanWageType_ID", BN_Fix_LoanType2_ID = "BN_Fix_LoanType2_ID"
    ''' <summary>
    ''' Audit and transfer columns. Insert_ fills InsertedBy, FDateInsert, FTimeInsert, RowDesc and
    ''' UniqueIdentifierValue. Update_ fills RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate,
    ''' UpdateServerDateTime and RowUpdateVersion. IsTransfered and Transfer_UserName each have
    ''' their own update method. IsActive and InsertServerDateTime are not written anywhere in this
    ''' class.
    ''' </summary>
    Public Const IsActive = "IsActive", RowDesc = "RowDesc", InsertedBy = "InsertedBy", UpdatedBy = "UpdatedBy", FDateInsert = "FDateInsert", FDateUpdate = "FDateUpdate", FTimeInsert = "FTimeInsert", FTimeUpdate = "FTimeUpdate", InsertServerDateTime = "InsertServerDateTime", UpdateServerDateTime = "UpdateServerDateTime", RowUpdateVersion = "RowUpdateVersion", UniqueIdentifierValue = "UniqueIdentifierValue", IsTransfered = "IsTransfered", Transfer_UserName = "Transfer_UserName"

    ''' <summary>
    ''' Transaction attached to every write command. It may be Nothing, and then writes run directly
    ''' on Connection_. If Connection_ already has an open transaction, SqlClient requires the
    ''' command to carry that same transaction. Otherwise ExecuteNonQuery throws, and the write
    ''' returns False with Err_ filled.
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
    ''' Connection used only by the write methods. This class never opens or closes it, so the
    ''' caller owns its lifetime and must keep it open across the writes. The read methods ignore it
    ''' and use PublicVariables.CnString instead.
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

#Region " Methods "


    ''' <summary>
    ''' Sets connection and transaction together, for a unit of work in which several writes must
    ''' succeed or fail as one.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods and
    ''' CanEdit/CanDelete. A write called before the properties are set fails in ExecuteNonQuery
    ''' because there is no connection, and returns False with the error in Err_.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Adds one detail row under header BN_LoanRequestH_ID_. The four Object parameters take -1 to
    ''' mean "no value" and store NULL for it. Returns True as soon as the statement executes,
    ''' without checking the affected row count. Returns False, with Err_ set, on any caught
    ''' exception.
    ''' </summary>
    Public Function Insert_(ByVal BN_LoanRequestH_ID_ As Long, ByVal BN_Fix_LoanRequestDType_ID_ As Integer, ByVal BN_Fix_LoanRequestTo_ID_ As Object, ByVal FDate_ As String, ByVal Tot_ As Decimal, ByVal PaymentCount_ As Integer, ByVal SuspenseDaysCount_ As Integer, ByVal FDateAnswer_ As String, ByVal FDateFinishSuspense_ As String, ByVal RequestTot_ As Decimal, ByVal RequestPaymentCount_ As Integer, ByVal WagePercent_ As Object, ByVal BN_Fix_LoanWageType_ID_ As Object, ByVal BN_Fix_LoanType2_ID_ As Object, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Res_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' These checks compare an Object with -1 at run time, so the caller must pass -1, not
            ' Nothing, to get NULL. For example, WagePercent_ = -1 writes NULL, while 0 writes 0
            ' and 12.5 writes 12.5. The same rule applies to the three ID parameters below.
            If BN_Fix_LoanRequestTo_ID_ = -1 Then
                BN_Fix_LoanRequestTo_ID_ = DBNull.Value
            End If

            If BN_Fix_LoanWageType_ID_ = -1 Then
                BN_Fix_LoanWageType_ID_ = DBNull.Value
            End If

            If BN_Fix_LoanType2_ID_ = -1 Then
                BN_Fix_LoanType2_ID_ = DBNull.Value
            End If

            If WagePercent_ = -1 Then
                WagePercent_ = DBNull.Value
            End If

            ' Company and inserting user come from the session globals, not from parameters. Every
            ' row is therefore stamped with the logged-in company and user, and Select_All, which
            ' filters on the current company, will see it.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' Insert date and time strings are produced in this process by library helpers, not by
            ' the database server. Two clients with different clocks can therefore stamp rows
            ' differently.
            Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' The two arrays are matched by position: value n is written to column n, and both
            ' currently hold 20 entries. A column added to or removed from one array must be added
            ' to or removed from the other at the same index. Otherwise values land in the wrong
            ' columns or the builder gets unequal lists. Columns not listed are not set by this
            ' statement.
            Dim ColumnNames_() As Object = {GN_Company_ID, BN_LoanRequestH_ID, BN_Fix_LoanRequestDType_ID, BN_Fix_LoanRequestTo_ID, FDate, Tot, PaymentCount, SuspenseDaysCount, FDateAnswer, FDateFinishSuspense, RequestTot, RequestPaymentCount, WagePercent, BN_Fix_LoanWageType_ID, BN_Fix_LoanType2_ID, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim ColumnValues_() As Object = {GN_Company_ID_, BN_LoanRequestH_ID_, BN_Fix_LoanRequestDType_ID_, BN_Fix_LoanRequestTo_ID_, FDate_, Tot_, PaymentCount_, SuspenseDaysCount_, FDateAnswer_, FDateFinishSuspense_, RequestTot_, RequestPaymentCount_, WagePercent_, BN_Fix_LoanWageType_ID_, BN_Fix_LoanType2_ID_, RowDesc_, InsertedBy_, strFarsiDate, FTimeInsert_, UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created at the top of the
            ' method. The Finally block disposes whichever command Cmd holds by then.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnNames_, ColumnValues_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' 5 * 60 = 300 seconds. This overrides the SqlCommand default of 30 seconds, so a long
            ' wait on locks held by other transactions does not abort the insert early.
            Cmd.CommandTimeout = 5 * 60
            Cmd.ExecuteNonQuery()
            Res_ = True
        Catch exp As SqlClient.SqlException
            ' Err.Number is the Visual Basic error number for the caught exception, and ErrorCode
            ' is the HRESULT of the SqlException. They are joined with "/" so both can be read
            ' from ErrNumber.
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch exp As Exception
            ' Non-SQL failures, such as a missing connection or a failed CInt on the session ids,
            ' land here and record only the Visual Basic error number.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res_
    End Function


    ''' <summary>
    ''' Rewrites the editable fields of row RowID_. It leaves the header link, company, WagePercent,
    ''' BN_Fix_LoanWageType_ID and BN_Fix_LoanType2_ID unchanged, so those keep the values Insert_
    ''' wrote. Unlike Update_IsTransfered, it returns True once the statement runs, even when no row
    ''' has that RowID.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal BN_Fix_LoanRequestDType_ID_ As Integer, ByVal BN_Fix_LoanRequestTo_ID_ As Object, ByVal FDate_ As String, ByVal Tot_ As Decimal, ByVal PaymentCount_ As Integer, ByVal SuspenseDaysCount_ As Integer, ByVal FDateAnswer_ As String, ByVal FDateFinishSuspense_ As String, ByVal RequestTot_ As Decimal, ByVal RequestPaymentCount_ As Integer, ByVal RowDesc_ As String) As Boolean

        Dim Res_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Same -1-to-NULL rule as Insert_; here it applies only to BN_Fix_LoanRequestTo_ID_.
            If BN_Fix_LoanRequestTo_ID_ = -1 Then
                BN_Fix_LoanRequestTo_ID_ = DBNull.Value
            End If

            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are not plain data. Each is the "<<Sql_Keyword>>" marker followed
            ' by SQL text, handed to SQL_Builder in the same slot as any other value. The text
            ' names the server clock for UpdateServerDateTime and the current RowUpdateVersion
            ' plus one, so a row at version 3 is meant to go to 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Sixteen names matched by position with sixteen values on the next line. Keep both
            ' arrays the same length and order when editing.
            Dim ColumnNames_() As Object = {BN_Fix_LoanRequestDType_ID, BN_Fix_LoanRequestTo_ID, FDate, Tot, PaymentCount, SuspenseDaysCount, FDateAnswer, FDateFinishSuspense, RequestTot, RequestPaymentCount, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ColumnValues_() As Object = {BN_Fix_LoanRequestDType_ID_, BN_Fix_LoanRequestTo_ID_, FDate_, Tot_, PaymentCount_, SuspenseDaysCount_, FDateAnswer_, FDateFinishSuspense_, RequestTot_, RequestPaymentCount_, RowDesc_, UpdatedBy_, strFarsiDate, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The filter refers to @RowID, but the builder receives only the text. The parameter
            ' is therefore added to the returned command after building. Without it, execution
            ' fails because @RowID is undeclared.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, ColumnValues_, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_


            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies,
            ' unlike the 300 seconds used by Insert_ and Delete_.
            Cmd.ExecuteNonQuery()
            Res_ = True
        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Sets only the IsTransfered flag of one row and changes no audit columns. Success requires at
    ''' least one affected row. A RowID that matches nothing returns False without writing Err_, so
    ''' a False result with no new error recorded means the row was not found.
    ''' </summary>
    Public Function Update_IsTransfered(ByVal RowID_ As Long, ByVal IsTransfered_ As Boolean) As Boolean
        Dim Res_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim ColumnNames_() As Object = {IsTransfered}
            Dim ColumnValues_() As Object = {IsTransfered_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, ColumnValues_, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_


            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteNonQuery returns the number of rows affected. Because the filter is on RowID,
            ' this is 1 for an existing row and 0 otherwise.
            If Cmd.ExecuteNonQuery > 0 Then
                Res_ = True
            End If

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsTransfered"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsTransfered"
        Finally
            Cmd.Dispose()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Same pattern as Update_IsTransfered, for the Transfer_UserName column. The row-count check
    ''' means a missing RowID yields False with no error recorded.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Long, ByVal Transfer_UserName_ As String) As Boolean
        Dim Res_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim ColumnNames_() As Object = {Transfer_UserName}
            Dim ColumnValues_() As Object = {Transfer_UserName_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, ColumnValues_, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_


            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd.ExecuteNonQuery > 0 Then
                Res_ = True
            End If

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
        Finally
            Cmd.Dispose()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Deletes by RowID, passed to the builder as the only column/value pair. Returns True once the
    ''' statement runs, even if no row matched. A database refusal, for example a reference from
    ''' another table, arrives as a SqlException and is recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Res_ As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim ColumnNames_() As Object = {RowID}
            Dim ColumnValues_() As Object = {RowID_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnNames_, ColumnValues_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 5 * 60
            Cmd.ExecuteNonQuery()
            Res_ = True
        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Returns every column of one row as a DataTable, on its own connection. It sets no isolation
    ''' level, so it reads under the connection's default, unlike Select_All and the Get_ methods,
    ''' which prefix READ UNCOMMITTED. A missing RowID gives a table with columns and zero rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Da As New SqlClient.SqlDataAdapter
        Dim Dt As New DataTable
        Dim Ds As New DataSet
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' The private connection is opened here. Finally closes it only if it actually reached
            ' the Open state, so a failed Open does not trigger a second error there.
            Cn.Open()

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 5 * 60

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            ' Fill adds the result set to Ds as its first table. If an exception comes before or
            ' during Fill, Ds may stay empty.
            Da.Fill(Ds)

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' On success, returns the filled table, with zero rows if nothing matched. When no table
        ' was added, returns the blank Dt, which has no columns. Callers that read columns by name
        ' should treat a column-less table as a failure and check Err_.
        Return If(Ds.Tables.Count > 0, Ds.Tables(0), Dt)
    End Function



    ''' <summary>
    ''' Lists the detail rows of one header, adding captions for the request-to and type lookups,
    ''' the header number and last-detail id, the account number, the default owner's person code
    ''' and name, and the inserting and updating user names. Account, request-to and type filters
    ''' are skipped when passed -1. BN_LoanRequestH_ID_ is always applied, so -1 there matches only
    ''' rows whose header id is -1.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Account_ID_ As Long, ByVal BN_Fix_LoanRequestTo_ID_ As Integer, ByVal BN_Fix_LoanRequestDType_ID_ As Integer, ByVal BN_LoanRequestH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Dt As New DataTable
        Dim Ds As New DataSet
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim StrIsActive As String = ""
            ' Builds the IsActive condition on alias A. Any enum value other than the three listed
            ' leaves it empty, which behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All : StrIsActive = ""
                Case Enums.IsActive.OnlyActives : StrIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyInActives : StrIsActive = "and (A.IsActive=0)"
            End Select


            Dim SqlStr_Select As String = ""
            ' Inner query. The aliases given here (BN_Fix_LoanRequestTo_ID_N, GN_Person_ID_C,
            ' AccountNo and so on) become the column names of the returned table and of the outer
            ' query Q.
            SqlStr_Select &= "SELECT A.*" & vbCrLf
            SqlStr_Select &= ",FLRT.Caption AS BN_Fix_LoanRequestTo_ID_N" & vbCrLf
            SqlStr_Select &= ",FLRDT.Caption AS BN_Fix_LoanRequestDType_ID_N" & vbCrLf
            SqlStr_Select &= ",LRH.LoanRequestHNo" & vbCrLf
            SqlStr_Select &= ",LRH.BN_LoanRequestD_ID_Last" & vbCrLf
            SqlStr_Select &= ",BA.AccountNo" & vbCrLf
            SqlStr_Select &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlStr_Select &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf


            SqlStr_Select &= "FROM BN_LoanRequestD A " & vbCrLf
            SqlStr_Select &= "LEFT JOIN BN_Fix_LoanRequestTo FLRT ON A.BN_Fix_LoanRequestTo_ID = FLRT.RowID" & vbCrLf
            SqlStr_Select &= "LEFT JOIN BN_Fix_LoanRequestDType FLRDT ON A.BN_Fix_LoanRequestDType_ID = FLRDT.RowID" & vbCrLf
            SqlStr_Select &= "LEFT JOIN BN_LoanRequestH LRH ON A.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            ' The account is reached through the header (LRH), not through the detail row. That is
            ' why the account filter below tests LRH.BN_Account_ID.
            SqlStr_Select &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            ' Only owner rows with IsDefaultOwner = 'True' are joined. GN_Person_ID_C and
            ' GN_Person_ID_N therefore come from the default owner, and are NULL when the account
            ' has none.
            SqlStr_Select &= "LEFT JOIN BN_AccountOwner BAOW ON BAOW.BN_Account_ID = BA.RowID AND BAOW.IsDefaultOwner = 'True'" & vbCrLf
            SqlStr_Select &= "LEFT JOIN BN_Customer C ON BAOW.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_Select &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf


            ' Company is taken from the session through @GN_Company_ID, so rows of other companies
            ' never appear, whatever the caller passes.
            SqlStr_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The -1 sentinel skips a filter. For example, BN_Account_ID_ = -1 lists details for
            ' every account, while 57 keeps only details whose header belongs to account 57.
            If BN_Account_ID_ <> -1 Then SqlStr_Select &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            If BN_Fix_LoanRequestTo_ID_ <> -1 Then SqlStr_Select &= "AND (A.BN_Fix_LoanRequestTo_ID = @BN_Fix_LoanRequestTo_ID)" & vbCrLf
            If BN_Fix_LoanRequestDType_ID_ <> -1 Then SqlStr_Select &= "AND (A.BN_Fix_LoanRequestDType_ID = @BN_Fix_LoanRequestDType_ID)" & vbCrLf
            SqlStr_Select &= "AND (A.BN_LoanRequestH_ID = @BN_LoanRequestH_ID)" & vbCrLf
            SqlStr_Select &= "" & StrIsActive & vbCrLf
            Dim Sql_Str = ""
            ' READ UNCOMMITTED lets the query read rows that other transactions have not yet
            ' committed, including rows written through Connection_ before the caller commits. It
            ' also keeps the query from waiting on those transactions' locks.
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ refer to the aliased output
            ' columns, such as GN_Person_ID_N or AccountNo. Because of "WHERE (1=1)", Where_ must
            ' be empty or begin with AND, for example "AND (RequestTot > 0)". Where_ is appended
            ' as raw SQL text.
            Sql_Str &= "(" & SqlStr_Select & ")Q" & vbCrLf
            Sql_Str &= "WHERE (1=1) " & vbCrLf
            Sql_Str &= "" & Where_ & vbCrLf
            Sql_Str &= "" & vbCrLf
            Cn.Open()


            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str

            ' All five parameters are added even when their filter line was skipped. A parameter
            ' the text never references does no harm, so the list need not follow the filters.
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@BN_Fix_LoanRequestTo_ID", BN_Fix_LoanRequestTo_ID_)
                .Parameters.AddWithValue("@BN_Fix_LoanRequestDType_ID", BN_Fix_LoanRequestDType_ID_)
                .Parameters.AddWithValue("@BN_LoanRequestH_ID", BN_LoanRequestH_ID_)
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return If(Ds.Tables.Count > 0, Ds.Tables(0), Dt)
    End Function


    ''' <summary>
    ''' Reads one column of one row. All single-value readers below share this shape: a private
    ''' connection, READ UNCOMMITTED, a 2000-second timeout, ExecuteScalar, and a fallback value for
    ''' GetNumericValue. Res_ keeps its initial -1 when an exception is caught.
    ''' </summary>
    Public Function Get_BN_Fix_LoanRequestDType_ID(ByVal RowID_ As Long) As Long
        Dim Res_ As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.BN_Fix_LoanRequestDType_ID " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar returns the first column of the first row, or Nothing when RowID
            ' matches no row. The raw value goes to GetNumericValue with -1 as the fallback before
            ' CLng converts it.
            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestDType_ID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestDType_ID"
        Finally
            ' The command is released by dropping the reference rather than by Dispose. Closing Cn
            ' on the next line is what ends the database session.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Same reader as above, for BN_Fix_LoanRequestTo_ID. A detail stored with NULL there, from a
    ''' -1 passed to Insert_ or Update_, has no numeric value to return.
    ''' </summary>
    Public Function Get_BN_Fix_LoanRequestTo_ID(ByVal RowID_ As Long) As Long
        Dim Res_ As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.BN_Fix_LoanRequestTo_ID " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestTo_ID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanRequestTo_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function


    ''' <summary>
    ''' Here the fallback passed to GetNumericValue is 0, while Res_ starts at -1. A caught
    ''' exception therefore returns -1, and the value returned for a missing or empty result comes
    ''' from the 0 fallback, unlike the other numeric readers.
    ''' </summary>
    Public Function Get_RequestTot(ByVal RowID_ As Long) As Decimal
        Dim Res_ As Decimal = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.RequestTot " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CDec(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RequestTot"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RequestTot"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Reads RequestPaymentCount, with -1 both as the initial value and as the fallback, so -1
    ''' covers both a failure and no usable value.
    ''' </summary>
    Public Function Get_RequestPaymentCount(ByVal RowID_ As Long) As Integer
        Dim Res_ As Integer = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.RequestPaymentCount " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RequestPaymentCount"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RequestPaymentCount"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' String reader. Both the initial value and the fallback are "", so an empty result cannot be
    ''' told apart from a failure without checking Err_.
    ''' </summary>
    Public Function Get_FDateAnswer(ByVal RowID_ As Long) As String
        Dim Res_ As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.FDateAnswer " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDateAnswer"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDateAnswer"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Finds the header a detail belongs to. Its result can be passed to Get_MAX_RowID,
    ''' Get_Count_RowID or Select_All to work on the sibling details.
    ''' </summary>
    Public Function Get_BN_LoanRequestH_ID(ByVal RowID_ As Long) As Long
        Dim Res_ As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.BN_LoanRequestH_ID " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_LoanRequestH_ID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_LoanRequestH_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Reads the wage-type id. NULL is stored there when Insert_ received -1, so -1 here mirrors
    ''' that sentinel.
    ''' </summary>
    Public Function Get_BN_Fix_LoanWageType_ID(ByVal RowID_ As Long) As Integer
        Dim Res_ As Integer = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.BN_Fix_LoanWageType_ID " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanWageType_ID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanWageType_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Reads BN_Fix_LoanType2_ID, with the same -1 conventions as the wage-type reader above.
    ''' </summary>
    Public Function Get_BN_Fix_LoanType2_ID(ByVal RowID_ As Long) As Integer
        Dim Res_ As Integer = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.BN_Fix_LoanType2_ID " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanType2_ID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_BN_Fix_LoanType2_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Decimal reader for WagePercent with -1 as the fallback. A stored 0 and a missing value can
    ''' therefore be told apart: 0 versus -1.
    ''' </summary>
    Public Function Get_WagePercent(ByVal RowID_ As Long) As Decimal
        Dim Res_ As Decimal = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT A.WagePercent " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Res_ = CDec(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WagePercent"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WagePercent"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function


    ''' <summary>
    ''' Highest RowID among one header's details. MAX over a header with no details yields a single
    ''' NULL row, which is passed to GetNumericValue with -1 as the fallback.
    ''' </summary>
    Public Function Get_MAX_RowID(ByVal BN_LoanRequestH_ID_ As Long) As Long
        Dim Res_ As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT MAX(A.RowID) " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.BN_LoanRequestH_ID = @BN_LoanRequestH_ID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@BN_LoanRequestH_ID", BN_LoanRequestH_ID_)

            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function


    ''' <summary>
    ''' COUNT(*) always returns one number, 0 for a header with no details. Here, -1 therefore comes
    ''' only from the initial Res_ after a caught exception.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal BN_LoanRequestH_ID_ As Long) As Integer
        Dim Res_ As Integer = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT COUNT(*) " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestD A" & vbCrLf
            Sql_Str &= "WHERE (A.BN_LoanRequestH_ID = @BN_LoanRequestH_ID)" & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str
            Cmd.Parameters.AddWithValue("@BN_LoanRequestH_ID", BN_LoanRequestH_ID_)

            Res_ = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function


    ''' <summary>
    ''' Sums RequestTot over the current company's headers for one account, taking only the detail
    ''' each header names in BN_LoanRequestD_ID_Last, and only when that detail's type is 1, 2, 4 or
    ''' 5. For example, two headers whose last details have RequestTot 1000 with type 1 and 500 with
    ''' type 3 give 1000.
    ''' </summary>
    Public Function Get_SUM_RequestTot_For_LoanRequest_n_Percent_Banned(ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As Decimal
        Dim Res_ As Decimal = 0
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_Str = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the SUM of no rows into 0. An account with no qualifying headers
            ' therefore returns 0, not NULL.
            Sql_Str &= "SELECT ISNULL(SUM(LRD.RequestTot),0) AS SUM_RequestTot " & vbCrLf
            Sql_Str &= "FROM BN_LoanRequestH A" & vbCrLf
            ' Although this is a LEFT JOIN, the WHERE condition on LRD below drops any header
            ' without a matching last detail, so such headers never add to the sum.
            Sql_Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID_Last = LRD.RowID" & vbCrLf
            Sql_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Str &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            Sql_Str &= "AND (LRD.BN_Fix_LoanRequestDType_ID IN(1,2,4,5))" & vbCrLf
            ' Where_ is appended as raw SQL after the type condition. It must be empty or begin
            ' with AND, and may refer to aliases A and LRD.
            Sql_Str &= "" & Where_ & vbCrLf
            Sql_Str &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Sql_Str

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            ' Res_ starts at 0 here, so a caught exception also returns 0, the same as an account
            ' with nothing to sum. Only Err_ distinguishes the two.
            Res_ = CDec(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0))

        Catch exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number.ToString & "/" & exp.ErrorCode.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SUM_RequestTot_For_LoanRequest_n_Percent_Banned"
        Catch exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number.ToString
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SUM_RequestTot_For_LoanRequest_n_Percent_Banned"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res_
    End Function

    ''' <summary>
    ''' Clears the shared error record first, so a message later shown by MsgErr belongs to this
    ''' check and not to an earlier call. A message is shown only when the check fails and
    ''' IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Res_ As Boolean = False

        PublicVariables.Err_.ClearErr()


        Res_ = True

        If Res_ = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Res_
    End Function

    ''' <summary>
    ''' Same structure as CanEdit, for deletion: Err_ is cleared up front, and MsgErr runs only on a
    ''' False result when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Res_ As Boolean = False

        PublicVariables.Err_.ClearErr()


        Res_ = True

        If Res_ = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Res_
    End Function


#End Region


End Class
End Namespace
