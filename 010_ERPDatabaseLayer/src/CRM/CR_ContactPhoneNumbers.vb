Imports ERP_Common
Imports WelmeviaLibrary

Namespace CRM
''' <summary>
''' Data-access class for the CR_ContactPhoneNumbers table. The write methods (Insert_, Update_,
''' Update_SortIndex, Update_IsPrimary_To_False, Delete_) run on the Connection and Transaction held
''' by the instance. The read methods open and close their own connection from
''' PublicVariables.CnString. Every method catches its own exceptions, records them in
''' PublicVariables.Err_, and reports failure through its return value instead of throwing.
''' </summary>
Public Class CR_ContactPhoneNumbers

    ''' <summary>
    ''' Prefix written to Err_.ErrRutine so that each recorded error names this class followed by
    ''' the method that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_ContactPhoneNumbers."

    ''' <summary>
    ''' Table name handed to the SQL_Builder helpers; the hand-written queries below repeat the
    ''' literal name instead of using this constant.
    ''' </summary>
    Public Const TableName_ As String = "CR_ContactPhoneNumbers"

    ''' <summary>
    ''' Column-name constants. They are used both as the field lists given to SQL_Builder and, with
    ''' an "@" prefix, as parameter names, so each constant must match the database column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Contact_ID As String = "CR_Contact_ID"
    Public Const GN_PhoneNumberType_ID As String = "GN_PhoneNumberType_ID"
    Public Const GN_Country_ID As String = "GN_Country_ID"
    Public Const PhoneNumber As String = "PhoneNumber"
    Public Const InternalPhoneNumber As String = "InternalPhoneNumber"
    Public Const IsPrimary As String = "IsPrimary"
    Public Const SortIndex As String = "SortIndex"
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

    ''' <summary>
    ''' Written only by Insert_; Update_ never touches this column, so it keeps the value given at
    ''' insert time.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Shared by all the write methods; when a transaction is set, it must belong to Connection_ or
    ''' the commands will be rejected when they run.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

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
    ''' Use this constructor when the writes must join a caller's open connection and transaction.
    ''' The caller keeps ownership of both and must commit or roll back itself.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The read methods still work, but each write
    ''' method fails until Connection is set, because ExecuteNonQuery throws, the general Catch
    ''' records the error and the method returns False.
    ''' </summary>
    Public Sub New()

    End Sub



    ''' <summary>
    ''' Adds one phone-number row for a contact and returns True once the command has executed. The
    ''' company and the current user are taken from PublicVariables, not from parameters. Audit date
    ''' and time come from the client through FarsiDate and MyFormatTime.
    ''' </summary>
    Public Function Insert_(ByVal CR_Contact_ID_ As Int64, ByVal GN_PhoneNumberType_ID_ As Int64, ByVal GN_Country_ID_ As Object, ByVal PhoneNumber_ As String, ByVal InternalPhoneNumber_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Starts as False so that any path through a Catch block reports failure.
        Insert_ = False

        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' -1 is the sentinel for "no country"; it is replaced by DBNull so the column is
            ' stored as NULL rather than as -1.
            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value

            ' InsertedBy_ holds the company RowID and UpdatedBy_ the user RowID. The arrays below
            ' pair them by position, so the company ID goes to GN_Company_ID and the user ID goes
            ' to InsertedBy.
            Dim InsertedBy_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' strFields and strValues are matched index by index, each holding 13 entries; adding
            ' a column means inserting at the same position in both arrays.
            Dim strFields() As Object = New Object() {CR_ContactPhoneNumbers.GN_Company_ID, CR_ContactPhoneNumbers.CR_Contact_ID, CR_ContactPhoneNumbers.GN_PhoneNumberType_ID, CR_ContactPhoneNumbers.GN_Country_ID, CR_ContactPhoneNumbers.PhoneNumber, CR_ContactPhoneNumbers.InternalPhoneNumber, CR_ContactPhoneNumbers.IsPrimary, CR_ContactPhoneNumbers.SortIndex, CR_ContactPhoneNumbers.RowDesc, CR_ContactPhoneNumbers.InsertedBy, CR_ContactPhoneNumbers.FDateInsert, CR_ContactPhoneNumbers.FTimeInsert, CR_ContactPhoneNumbers.UniqueIdentifierValue}
            Dim strValues() As Object = New Object() {InsertedBy_, CR_Contact_ID_, GN_PhoneNumberType_ID_, GN_Country_ID_, PhoneNumber_, InternalPhoneNumber_, IsPrimary_, SortIndex_, RowDesc_, UpdatedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            ' The builder returns a new command object, which replaces the one created at the top
            ' of the method; the Finally block disposes whichever object Cmd refers to at that
            ' point.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(CR_ContactPhoneNumbers.TableName_, strFields, strValues)

            ' Attaching the instance's connection and transaction makes the insert part of
            ' whatever unit of work the caller opened.
            Cmd.Connection = Me.Connection
            Cmd.Transaction = Me.Transaction
            Cmd.ExecuteNonQuery()

            ' Reached only if ExecuteNonQuery did not throw; the affected-row count is not checked
            ' here, unlike in Update_ and Delete_.
            Insert_ = True

        Catch SqlExcept As SqlClient.SqlException
            ' SQL errors store the server message, and a number built as "Err.Number/ErrorCode",
            ' so callers can tell them apart from other failures.
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch Ex As Exception
            ' Non-SQL failures, such as a missing connection, are described through the VB Err
            ' object, which the Catch has filled from Ex.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on success and on failure, so the command is disposed even when
            ' Build_Insert_Command or ExecuteNonQuery throws.
            Cmd.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Rewrites every editable column of the row identified by RowID_, including IsActive, and
    ''' stamps the update audit columns. Returns True only if at least one row changed, so a RowID
    ''' that no longer exists yields False with no error recorded.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal CR_Contact_ID_ As Int64, ByVal GN_PhoneNumberType_ID_ As Int64, ByVal GN_Country_ID_ As Object, ByVal PhoneNumber_ As String, ByVal InternalPhoneNumber_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Update_ = False

        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Same -1 to NULL rule as in Insert_, so a country can be cleared by passing -1.
            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expression text behind the same marker rather than client
            ' data. The update time comes from the server's GETDATE(), and RowUpdateVersion is
            ' raised from its stored value, for example 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Unlike Insert_, the GN_Company_ID and InsertedBy columns are absent here, so an
            ' update never moves a row to another company or changes its recorded creator.
            Dim strFields() As Object = New Object() {CR_ContactPhoneNumbers.IsActive, CR_ContactPhoneNumbers.CR_Contact_ID, CR_ContactPhoneNumbers.GN_PhoneNumberType_ID, CR_ContactPhoneNumbers.GN_Country_ID, CR_ContactPhoneNumbers.PhoneNumber, CR_ContactPhoneNumbers.InternalPhoneNumber, CR_ContactPhoneNumbers.IsPrimary, CR_ContactPhoneNumbers.SortIndex, CR_ContactPhoneNumbers.RowDesc, CR_ContactPhoneNumbers.UpdatedBy, CR_ContactPhoneNumbers.FDateUpdate, CR_ContactPhoneNumbers.FTimeUpdate, CR_ContactPhoneNumbers.UpdateServerDateTime, CR_ContactPhoneNumbers.RowUpdateVersion}
            Dim strValues() As Object = New Object() {IsActive_, CR_Contact_ID_, GN_PhoneNumberType_ID_, GN_Country_ID_, PhoneNumber_, InternalPhoneNumber_, IsPrimary_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text names the @RowID parameter but does not add it; it is attached after
            ' the builder returns.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(CR_ContactPhoneNumbers.TableName_, strFields, strValues, "(" & RowID & " = @" & RowID & ")")

            Cmd.Connection = Me.Connection
            Cmd.Transaction = Me.Transaction
            ' This parameter must be added before execution because the filter built above refers
            ' to it by name.
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' A zero count leaves the result False, which covers both a missing row and an
            ' unchanged key.
            If Cmd.ExecuteNonQuery > 0 Then Update_ = True

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Cmd.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Changes only SortIndex for one row, leaving the audit columns and RowUpdateVersion
    ''' untouched. It relies on the instance's Connection and Transaction in the same way as
    ''' Update_.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
        Update_SortIndex = False

        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strFields() As Object = New Object() {CR_ContactPhoneNumbers.SortIndex}
            Dim strValues() As Object = New Object() {SortIndex_}

            ' Uses the same "(RowID = @RowID)" filter as Update_, with the parameter value
            ' supplied two lines below.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(CR_ContactPhoneNumbers.TableName_, strFields, strValues, "(" & RowID & " = @" & RowID & ")")

            Cmd.Connection = Me.Connection
            Cmd.Transaction = Me.Transaction
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            ' Returns True only when the row existed and was updated.
            If Cmd.ExecuteNonQuery > 0 Then Update_SortIndex = True

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Finally
            Cmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Sets IsPrimary to False on every phone-number row of the given contact. The filter is only
    ''' CR_Contact_ID, so there is no company or RowID condition.
    ''' </summary>
    Public Function Update_IsPrimary_To_False(ByVal CR_Contact_ID_ As Int64) As Boolean
        Update_IsPrimary_To_False = False

        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim strFields() As Object = New Object() {CR_ContactPhoneNumbers.IsPrimary}
            Dim strValues() As Object = New Object() {False}

            ' The builder receives the filter text with the @CR_Contact_ID placeholder; the value
            ' is bound after the connection is attached.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(CR_ContactPhoneNumbers.TableName_, strFields, strValues, "(" & CR_ContactPhoneNumbers.CR_Contact_ID & " = @" & CR_ContactPhoneNumbers.CR_Contact_ID & ")")

            Cmd.Connection = Me.Connection
            Cmd.Transaction = Me.Transaction
            Cmd.Parameters.AddWithValue("@" & CR_ContactPhoneNumbers.CR_Contact_ID, CR_Contact_ID_)
            ' The affected-row count is ignored on purpose, because a contact with no phone rows
            ' is not treated as a failure.
            Cmd.ExecuteNonQuery()

            ' True here means only that the statement ran without error; for example, a contact
            ' with zero rows still returns True.
            Update_IsPrimary_To_False = True

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"

        Finally
            Cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Deletes the row whose RowID matches and returns True only if something was removed. Run
    ''' CanDelete first when the permission and ownership rules must apply, because Delete_ itself
    ''' checks neither.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False

        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strFields() As Object = New Object() {CR_ContactPhoneNumbers.RowID}
            Dim strValues() As Object = New Object() {RowID_}

            ' The RowID column and its value are given as a field/value pair; the builder turns
            ' them into the delete condition.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(CR_ContactPhoneNumbers.TableName_, strFields, strValues)

            Cmd.Connection = Me.Connection
            Cmd.Transaction = Me.Transaction
            ' Zero rows affected, for example a RowID already deleted, leaves the result False
            ' without recording an error.
            If Cmd.ExecuteNonQuery > 0 Then Delete_ = True

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Cmd.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads the full row for one RowID on a separate connection that ignores the instance's
    ''' Connection and Transaction. Returns an empty DataTable, never Nothing, when the row is
    ''' missing or the query fails.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        ' A fresh connection per call means this read runs outside any transaction set on the
        ' instance.
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Cn.Open()

            ' The filter text is "RowID = @RowID"; the leading "" only forces string
            ' concatenation.
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(CR_ContactPhoneNumbers.TableName_, "" & CR_ContactPhoneNumbers.RowID & " = @" & CR_ContactPhoneNumbers.RowID)

            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@" & CR_ContactPhoneNumbers.RowID, RowID_)

            Da.SelectCommand = Cmd
            ' Fill opens nothing here because Cn is already open; it adds one table to Ds, even
            ' when that table has zero rows.
            Da.Fill(Ds)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Cmd.Dispose()
            Da.Dispose()
            ' The connection is closed only if Open succeeded, so a failure in Cn.Open does not
            ' cause a second exception here.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        ' Ds has no tables only when the query failed before Fill, so callers get an empty table
        ' instead of an index error.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)

    End Function
    ''' <summary>
    ''' Lists one contact's phone numbers in the current company, together with lookup names for
    ''' phone type, country, creator and last updater. Where_ and SortFileds_ are appended to the
    ''' outer query as raw SQL text, so they may reference any column of the derived table Q,
    ''' including the *_N aliases and CountryCallingCode.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strIsActive As String = ""
            Dim strColumns As String
            Dim strWhere As String

            ' Maps the active filter to an extra condition on the inner query. Any enum value
            ' other than the three listed leaves strIsActive empty, which behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.True_
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.False_
                    strIsActive = "and (A.IsActive=0)"
            End Select

            ' Despite its name, strColumns holds the complete inner SELECT, including its FROM,
            ' its joins and its WHERE.
            strColumns = ""
            strColumns &= "SELECT A.*" & vbNewLine
            strColumns &= ",PNT.RowName AS GN_PhoneNumberType_ID_N" & vbNewLine
            strColumns &= ",CO.RowName AS GN_Country_ID_N" & vbNewLine
            strColumns &= ",CO.CountryCallingCode" & vbNewLine
            strColumns &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strColumns &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            ' LEFT JOINs keep rows whose type, country or users are NULL or missing; the
            ' lookup-name columns are then NULL rather than the row being dropped.
            strColumns &= "FROM CR_ContactPhoneNumbers A " & vbNewLine
            strColumns &= "LEFT JOIN GN_PhoneNumberType PNT ON A.GN_PhoneNumberType_ID = PNT.RowID" & vbNewLine
            strColumns &= "LEFT JOIN GN_Country CO ON A.GN_Country_ID = CO.RowID" & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' Starting with (1=1) lets each following condition, including strIsActive, begin with
            ' AND.
            strColumns &= "WHERE (1=1)" & vbNewLine
            strColumns &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strColumns &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbNewLine
            strColumns &= strIsActive & vbNewLine

            ' strWhere holds the full batch that gets executed: the isolation setting, then the
            ' outer query over Q, then the caller's filter and the ordering.
            strWhere = ""
            ' Sets the session to READ UNCOMMITTED, so this read does not wait for locks held by
            ' other transactions and may return uncommitted rows.
            strWhere &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strWhere &= "SELECT * FROM " & vbNewLine
            strWhere &= "(" & strColumns & ")Q" & vbNewLine
            strWhere &= "WHERE (1=1) " & vbNewLine
            ' Where_ follows "WHERE (1=1)" directly, so a non-empty value must begin with AND or
            ' OR, for example "AND IsPrimary = 1". An empty string adds no condition.
            strWhere &= Where_ & vbNewLine

            ' A blank or whitespace-only sort string falls back to SortIndex ascending; otherwise
            ' the text is used verbatim after ORDER BY. SortFileds_ must not be Nothing, since
            ' Trim is called on it.
            If SortFileds_.Trim.Length > 0 Then
                strWhere &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                strWhere &= "ORDER BY SortIndex ASC" & vbNewLine
            End If

            strWhere &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn

            Cmd.CommandType = CommandType.Text
            ' The whole batch is sent as a single text command; only the company and contact
            ' values are bound as parameters.
            Cmd.CommandText = strWhere
            With Cmd
                ' The company always comes from the logged-in session, so rows of other companies
                ' are never returned, whatever CR_Contact_ID is given.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Ds)


        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        ' As in Select_By_RowID, a failure before Fill produces an empty DataTable instead of
        ' Nothing.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Same columns and joins as Select_All, but restricted to rows marked primary. With no ORDER
    ''' BY, if more than one row of the contact is marked primary, the order of the result is not
    ''' fixed.
    ''' </summary>
    Public Function Select_Contact_Primary_Record(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Int64, ByVal Where_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strIsActive As String = ""
            Dim strColumns As String
            Dim strWhere As String

            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.True_
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.False_
                    strIsActive = "and (A.IsActive=0)"
            End Select

            strColumns = ""
            strColumns &= "SELECT A.*" & vbNewLine
            strColumns &= ",PNT.RowName AS GN_PhoneNumberType_ID_N" & vbNewLine
            strColumns &= ",CO.RowName AS GN_Country_ID_N" & vbNewLine
            strColumns &= ",CO.CountryCallingCode" & vbNewLine
            strColumns &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            strColumns &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            strColumns &= "FROM CR_ContactPhoneNumbers A " & vbNewLine
            strColumns &= "LEFT JOIN GN_PhoneNumberType PNT ON A.GN_PhoneNumberType_ID = PNT.RowID" & vbNewLine
            strColumns &= "LEFT JOIN GN_Country CO ON A.GN_Country_ID = CO.RowID" & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            strColumns &= "WHERE (1=1)" & vbNewLine
            strColumns &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strColumns &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbNewLine
            ' IsPrimary is compared with the string 'True', which SQL Server converts when the
            ' column is a bit.
            strColumns &= "AND (A.IsPrimary = 'True')" & vbNewLine
            strColumns &= strIsActive & vbNewLine


            ' The outer query applies only Where_; callers that want a single row must either rely
            ' on there being one primary row or add their own filter.
            strWhere = ""
            strWhere &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strWhere &= "SELECT * FROM " & vbNewLine
            strWhere &= "(" & strColumns & ")Q" & vbNewLine
            strWhere &= "WHERE (1=1) " & vbNewLine
            strWhere &= Where_ & vbNewLine

            strWhere &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn

            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strWhere
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Ds)


        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"

        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for one contact's rows, filtered and ordered as in
    ''' Select_All, so a caller can walk the rows in display order and rewrite their SortIndex
    ''' values through Update_SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strIsActive As String = ""
            Dim strColumns As String
            Dim strWhere As String

            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.True_
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.False_
                    strIsActive = "and (A.IsActive=0)"
            End Select

            strColumns = ""
            ' Only these two columns come from the inner query, so Where_ and SortFileds_ may
            ' reference only RowID and SortIndex.
            strColumns &= "SELECT A.RowID, A.SortIndex " & vbNewLine

            strColumns &= "FROM CR_ContactPhoneNumbers A " & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strColumns &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            strColumns &= "WHERE (1=1)" & vbNewLine
            strColumns &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strColumns &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbNewLine
            strColumns &= strIsActive & vbNewLine

            strWhere = ""
            strWhere &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strWhere &= "SELECT * FROM " & vbNewLine
            strWhere &= "(" & strColumns & ")Q" & vbNewLine
            strWhere &= "WHERE (1=1) " & vbNewLine

            strWhere &= Where_ & vbNewLine
            ' Defaults to SortIndex ascending, which keeps the current display order when the
            ' caller renumbers; for example, stored values 2, 5 and 9 come back in that order.
            If SortFileds_.Trim.Length > 0 Then
                strWhere &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                strWhere &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            strWhere &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strWhere
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Ds)


        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            ' Errors from this method are recorded under the routine name "Select_RowIDs", not the
            ' method's full name.
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Computes the next SortIndex for a new row of the contact as the highest existing value plus
    ''' one, read on a separate connection. Returns 1 when the query fails.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Int64) As Decimal

        ' Initialised to 1 so that a failure before ExecuteScalar still returns a usable first
        ' position.
        Dim NewSortIndex_ As Int64 = 1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strCommandText As String = ""

            strCommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns "no rows yet" into 0, giving 1. With existing values 1, 2 and 4 the
            ' result is 5, so gaps are not filled. The count covers inactive rows too, since there
            ' is no IsActive filter.
            strCommandText &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            strCommandText &= "FROM CR_ContactPhoneNumbers A" & vbNewLine
            strCommandText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strCommandText &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbNewLine
            strCommandText &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strCommandText
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
            End With

            ' The scalar passes through GetNumericValue with 1 as its fallback argument before
            ' being stored in the Int64 and returned as Decimal.
            NewSortIndex_ = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        ' A fractional maximum is truncated or rounded by the Int64 variable; for whole-number
        ' sort indexes the value is unchanged.
        Return NewSortIndex_

    End Function

    ''' <summary>
    ''' Looks up which contact owns a phone row. The result is -1 if the query fails, and -1 is also
    ''' the fallback given to GetNumericValue when the scalar is empty, for example when the RowID
    ''' does not exist.
    ''' </summary>
    Public Function Get_CR_Contact_ID(ByVal RowID_ As Int64) As Int64

        ' Assigning the function name sets the return value, so -1 stands unless the lookup below
        ' succeeds.
        Get_CR_Contact_ID = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strCommandText As String = ""

            strCommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strCommandText &= "SELECT A.CR_Contact_ID " & vbNewLine
            strCommandText &= "FROM CR_ContactPhoneNumbers A" & vbNewLine
            strCommandText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strCommandText &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so this single-row lookup may wait far longer than the
            ' default of 30 before failing.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strCommandText

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar returns Nothing when no row matches; the -1 argument is the value
            ' GetNumericValue falls back to.
            Get_CR_Contact_ID = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Same single-column lookup as Get_CR_Contact_ID, returning the row's phone-number type ID, or
    ''' -1 when the lookup fails or finds nothing usable.
    ''' </summary>
    Public Function Get_GN_PhoneNumberType_ID(ByVal RowID_ As Int64) As Int64

        Get_GN_PhoneNumberType_ID = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strCommandText As String = ""

            strCommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strCommandText &= "SELECT A.GN_PhoneNumberType_ID " & vbNewLine
            strCommandText &= "FROM CR_ContactPhoneNumbers A" & vbNewLine
            strCommandText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strCommandText &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strCommandText

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_GN_PhoneNumberType_ID = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_PhoneNumberType_ID"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_PhoneNumberType_ID"

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Returns the row's country ID through the same pattern; -1 is the fallback passed to
    ''' GetNumericValue and the value kept when the query throws.
    ''' </summary>
    Public Function Get_GN_Country_ID(ByVal RowID_ As Int64) As Int64

        Get_GN_Country_ID = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strCommandText As String = ""

            strCommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strCommandText &= "SELECT A.GN_Country_ID " & vbNewLine
            strCommandText &= "FROM CR_ContactPhoneNumbers A" & vbNewLine
            strCommandText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strCommandText &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strCommandText

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_GN_Country_ID = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Country_ID"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Country_ID"

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Returns the user ID stored in InsertedBy for the row. CanEdit and CanDelete compare it with
    ''' the current user to decide ownership; -1 means the lookup failed or found nothing.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Int64) As Int64

        Get_InsertedBy = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim strCommandText As String = ""

            strCommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strCommandText &= "SELECT A.InsertedBy " & vbNewLine
            strCommandText &= "FROM CR_ContactPhoneNumbers A" & vbNewLine
            strCommandText &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strCommandText &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = strCommandText

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_InsertedBy = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

        Catch SqlExcept As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExcept.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"

        Catch Ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Decides whether the current user may edit the row. The row must exist, and then either the
    ''' IsAccess check passes or the current user inserted the row. On refusal the reason is left in
    ''' Err_.ErrDesc and, if IsShowErrMsg_ is True, shown through MsgErr.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False

        ' Clears any earlier error first, so the IsNullOrEmpty test below only sees errors raised
        ' during this check.
        PublicVariables.Err_.ClearErr()

        '' Check the existance of row in db
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' Overwrites any database error recorded by Select_By_RowID, because a failed read
            ' also yields zero rows and is reported as the row not being found.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

            '' Check for access
        ElseIf General.Functions.IsAccess(98002, False) = False Then
            ''check for owner 
            If Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
                ' The ownership message is written only if ErrDesc is still empty. If
                ' Get_InsertedBy failed, it returned -1 and recorded its own error, and that error
                ' is what the user sees.
                If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & _
                                               "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
            Else
                CanEdit = True
            End If

        Else
            ' Users who pass the IsAccess check may edit any existing row, whoever inserted it.
            CanEdit = True

        End If

        ' The message is shown only on refusal; a successful check shows nothing, even when
        ' IsShowErrMsg_ is True.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

    End Function

    ''' <summary>
    ''' Delete counterpart of CanEdit, with the same existence, access and ownership rules but a
    ''' different access code passed to IsAccess. Delete_ performs none of these checks, so callers
    ''' run this first.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False

        PublicVariables.Err_.ClearErr()

        '' Check the existance of row in db
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            '' Check for access
        ElseIf General.Functions.IsAccess(98005, False) = False Then
            ''check for owner 
            If Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
                ' As in CanEdit, an error already recorded by Get_InsertedBy takes precedence over
                ' the ownership message.
                If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & _
                                               "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
            Else
                CanDelete = True
            End If

        Else
            CanDelete = True

        End If

        ' MsgErr displays whatever ErrDesc was left by the branch that refused the delete.
        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

    End Function

End Class
End Namespace
