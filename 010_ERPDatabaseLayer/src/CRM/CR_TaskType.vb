Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaConnection
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.Common

Namespace CRM
#Region "CR_TaskType"
''' <summary>
''' Data access for the CR_TaskType table. The write methods run on the connection and transaction
''' the caller supplies. The read methods open and close their own connection from
''' PublicVariables.CnString. Every method catches its own exceptions, records them in Err_ and
''' reports failure through its return value instead of throwing.
''' </summary>
Public Class CR_TaskType

#Region "Class Field Names"
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error names this class and the failing method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TaskType."
    ''' <summary>
    ''' Only the SQL_Builder calls use this constant. The hand-written queries in Select_All,
    ''' Select_RowIDsFor_RenumberSortIndex, Get_New_SortIndex and IsUnique_RowName name CR_TaskType
    ''' directly, so renaming the table means editing those strings too.
    ''' </summary>
    Public Const TableName_ As String = "CR_TaskType"
    ''' <summary>
    ''' Column-name constants. They are passed as the field lists to SQL_Builder, so each must equal
    ''' the real column name.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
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
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Used only by Insert_, Update_, Update_SortIndex and Delete_. The select methods ignore both
    ''' fields and read on a separate connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor when the writes must join an open transaction. Both objects stay owned
    ''' by the caller, and this class never commits, rolls back or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. They must be set through the properties
    ''' before any write method. Otherwise ExecuteNonQuery throws, the generic handler records the
    ''' error and the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Exec Functions"
    ''' <summary>
    ''' Adds a row stamped with the current company, the current user, a FarsiDate date string and a
    ''' formatted time. IsActive, RowUpdateVersion and the server date columns are not in the field
    ''' list. Returns True whenever the command runs without an exception.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                               ByVal RowNameEn_ As String, _
                               ByVal SortIndex_ As Decimal, _
                               ByVal RowDesc_ As String, _
                               ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim returnValue As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' Company and user come from global session state, not from parameters. The caller
            ' must have set both before inserting.
            Dim CurrentCompanyID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim UserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim DateInsert_ As String = FarsiDate.strFarsiDate
            Dim TimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields_ and Values_ are paired by position: the nine names match the nine values one
            ' to one. Adding a column means inserting its name and its value at the same index in
            ' both arrays.
            Dim Fields_ As Object() = {GN_Company_ID, RowName, RowNameEn, SortIndex, _
                                       RowDesc, InsertedBy, FDateInsert, FTimeInsert, _
                                       UniqueIdentifierValue}

            Dim Values_ As Object() = {CurrentCompanyID_, RowName_, RowNameEn_, SortIndex_, _
                                       RowDesc_, UserID_, DateInsert_, TimeInsert_, _
                                       UniqueIdentifierValue_}

            Cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_

            ' The affected-row count is not checked. Success here only means no exception was
            ' raised.
            Cmd.ExecuteNonQuery()

            returnValue = True

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            ' The result is a string joining the VB Err number and the SqlException ErrorCode with
            ' a slash, so ErrNumber holds text in this branch and a plain number in the generic
            ' branch.
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on success and failure alike, so the command built by SQL_Builder is always
            ' disposed.
            Cmd.Dispose()
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Rewrites the editable columns and the update audit columns of the row whose RowID matches.
    ''' Company and InsertedBy stay untouched. A RowID that matches nothing updates zero rows and
    ''' still returns True.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                               ByVal RowName_ As String, _
                               ByVal RowNameEn_ As String, _
                               ByVal SortIndex_ As Decimal, _
                               ByVal RowDesc_ As String, _
                               ByVal IsActive_ As Boolean) As Boolean

        Dim returnValue As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim UserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim DateUpdate_ As String = FarsiDate.strFarsiDate
            Dim TimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL text behind the marker prefix, not literal data. GETDATE()
            ' takes the server clock, and (RowUpdateVersion + 1) raises the stored version by one,
            ' so version 4 becomes 5.
            Dim GetDates_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim GetRowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Ten names paired by position with the ten values below. IsActive is first here,
            ' while Insert_ does not set it at all.
            Dim Fields_ As Object() = {IsActive, RowName, RowNameEn, SortIndex, _
                                       RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                       UpdateServerDateTime, RowUpdateVersion}

            Dim Values_ As Object() = {IsActive_, RowName_, RowNameEn_, SortIndex_, _
                                       RowDesc_, UserID_, DateUpdate_, TimeUpdate_, _
                                       GetDates_, GetRowUpdateVersion_}

            ' The WHERE text names @RowID, but the builder is not given its value. That value is
            ' added two lines below, and the parameter name must match exactly.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            returnValue = True

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Cmd.Dispose()
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Changes only SortIndex. It skips the audit columns and leaves RowUpdateVersion alone, so a
    ''' reorder does not look like a user edit.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                     ByVal SortIndex_ As Decimal) As Boolean

        Dim returnValue As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' One name and one value, paired by position as in the other writers.
            Dim Fields_ As Object() = {SortIndex}

            Dim Values_ As Object() = {SortIndex_}

            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            returnValue = True

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Finally
            Cmd.Dispose()
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Removes the row identified by the single RowID field/value pair. Like the other writers, it
    ''' returns True even if no row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim returnValue As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim Fields_ As Object() = {RowID}
            Dim Values_ As Object() = {RowID_}

            ' Unlike the update methods, no @RowID parameter is added here. The RowID value goes
            ' to the builder inside Values_.
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)

            Cmd.Connection = Me.Connection_
            Cmd.Transaction = Me.Transaction_

            Cmd.ExecuteNonQuery()

            returnValue = True

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Cmd.Dispose()
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns all columns of the row with the given RowID. The lookup does not filter by company.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) _
    As DataTable

        Dim objData As New DataSet
        Dim adapter As New SqlClient.SqlDataAdapter
        ' A fresh connection per call. The read is outside any caller transaction and sees only
        ' what that connection can see.
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cnn.Open()

            ' The RowID filter is passed as text naming @RowID, and the parameter is added after
            ' the command is built.
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Cmd.Connection = Cnn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            adapter.SelectCommand = Cmd

            adapter.Fill(objData)

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Cmd.Dispose()
            adapter.Dispose()
            ' Open may have failed, so the connection is closed only when it actually reached the
            ' Open state.
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        ' If Fill never ran because of an error, the DataSet has no tables. An empty, column-less
        ' table is returned instead, so callers can test Rows.Count without a Nothing check. This
        ' means a failed query and a missing row look the same.
        If objData.Tables.Count = 0 Then Return New DataTable
        Return objData.Tables(0)

    End Function
#End Region

    ''' <summary>
    ''' Lists the current company's task types with the names of the inserting and updating users.
    ''' The result can be narrowed by active state and by a raw SQL fragment, and sorted by
    ''' caller-supplied columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) _
        As DataTable

        Dim objData As New DataSet
        Dim adapter As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cnn.Open()
            ' Non and any value not listed below leave this empty, so no IsActive filter is
            ' applied. Yes and No add a condition on A.IsActive equal to 1 or 0.
            Dim STR_IsActiveValue As String = ""

            Select Case IsActive_
                Case Enums.IsActive.Non
                    STR_IsActiveValue = ""

                Case Enums.IsActive.Yes
                    STR_IsActiveValue = "and (A.IsActive=1)"

                Case Enums.IsActive.No
                    STR_IsActiveValue = "and (A.IsActive=0)"

            End Select

            Dim SqlText_Inner As String
            Dim SqlText_Main As String

            SqlText_Inner = ""
            SqlText_Inner &= "SELECT A.*" & vbNewLine
            SqlText_Inner &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlText_Inner &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlText_Inner &= "FROM CR_TaskType A " & vbNewLine
            ' LEFT JOINs keep task types whose InsertedBy or UpdatedBy has no matching SC_UserInfo
            ' row. The matching name column is then NULL.
            SqlText_Inner &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlText_Inner &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' "WHERE (1=1)" lets every later condition begin with AND without caring whether it
            ' comes first.
            SqlText_Inner &= "WHERE (1=1)" & vbNewLine
            SqlText_Inner &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlText_Inner &= STR_IsActiveValue & vbNewLine

            SqlText_Main = ""
            ' The batch switches its session to READ UNCOMMITTED, so the list can include rows
            ' other transactions have not yet committed.
            SqlText_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlText_Main &= "SELECT * FROM " & vbNewLine
            ' The inner query becomes derived table Q. Where_ and SortFileds_ can therefore refer
            ' to computed columns such as InsertedBy_N as well as table columns.
            SqlText_Main &= "(" & SqlText_Inner & ")Q" & vbNewLine
            SqlText_Main &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended verbatim as SQL. It must be empty or begin with AND, for example
            ' "AND (RowName LIKE N'%a%')". A Nothing value concatenates as empty.
            SqlText_Main &= Where_ & vbNewLine
            ' SortFileds_ must not be Nothing: Trim would throw, the generic handler would record
            ' it, and an empty table would come back. A blank value falls back to SortIndex
            ' ascending.
            If SortFileds_.Trim.Length > 0 Then
                SqlText_Main &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlText_Main &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SqlText_Main &= vbNewLine


            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_Main

            ' The company filter is parameterized from the session's current company, so rows of
            ' other companies never appear whatever Where_ contains.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            adapter.SelectCommand = Cmd

            adapter.Fill(objData)

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Cmd.Dispose()
            adapter.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        If objData.Tables.Count = 0 Then Return New DataTable
        Return objData.Tables(0)

    End Function
#Region "SortIndex"
    ''' <summary>
    ''' Same query shape and filters as Select_All, but it returns only RowID and SortIndex. This
    ''' gives the rows in display order so their SortIndex values can be renumbered.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                              ByVal Where_ As String, _
                              ByVal SortFileds_ As String) _
       As DataTable

        Dim objData As New DataSet
        Dim adapter As New SqlClient.SqlDataAdapter
        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cnn.Open()
            Dim STR_IsActiveValue As String = ""

            Select Case IsActive_
                Case Enums.IsActive.Non
                    STR_IsActiveValue = ""

                Case Enums.IsActive.Yes
                    STR_IsActiveValue = "and (A.IsActive=1)"

                Case Enums.IsActive.No
                    STR_IsActiveValue = "and (A.IsActive=0)"

            End Select

            Dim SqlText_Inner As String
            Dim SqlText_Main As String

            SqlText_Inner = ""
            ' Q exposes only RowID and SortIndex, so any column named in Where_ or SortFileds_
            ' must be one of these two, or the query fails and an empty table is returned.
            SqlText_Inner &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            SqlText_Inner &= "FROM CR_TaskType A " & vbNewLine
            SqlText_Inner &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlText_Inner &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SqlText_Inner &= "WHERE (1=1)" & vbNewLine
            SqlText_Inner &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlText_Inner &= STR_IsActiveValue & vbNewLine

            SqlText_Main = ""
            SqlText_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlText_Main &= "SELECT * FROM " & vbNewLine
            SqlText_Main &= "(" & SqlText_Inner & ")Q" & vbNewLine
            SqlText_Main &= "WHERE (1=1) " & vbNewLine
            SqlText_Main &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                SqlText_Main &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                SqlText_Main &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            SqlText_Main &= vbNewLine


            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_Main

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            adapter.SelectCommand = Cmd

            adapter.Fill(objData)

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            ' Errors are recorded under the label "Select_RowIDs", not the full method name.
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Finally
            Cmd.Dispose()
            adapter.Dispose()
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        If objData.Tables.Count = 0 Then Return New DataTable
        Return objData.Tables(0)

    End Function

    ''' <summary>
    ''' Gives the next SortIndex for the current company: the largest existing SortIndex plus one.
    ''' For example, a largest value of 7 gives 8, and a company with no rows gives 1 through
    ''' ISNULL.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Stays 1 if the query fails, so an error still yields a usable index.
        Dim returnValue As Long = 1

        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTxt &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            SqlTxt &= "FROM CR_TaskType A" & vbNewLine
            SqlTxt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlTxt &= "" & vbNewLine

            Cnn.Open()
            Cmd.Connection = Cnn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt

            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The scalar goes through GetNumericValue with 1 as the fallback, then CType to Long.
            ' VB rounds to the nearest even integer here, so a maximum of 2.5 gives 3.5, which
            ' becomes 4. The result is always whole.
            returnValue = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.One), Long)

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Catch ex As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Finally
            ' The connection is closed here. The command is only released, not disposed.
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        Return New Decimal(returnValue)
    End Function

#End Region

    ''' <summary>
    ''' True when no other row of the current company has this name in any of three forms: the name
    ''' as given, and the forms returned by GetFarsi and GetArabic. The row with RowID_ is excluded,
    ''' so editing a row does not collide with itself.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean


        Dim returnValue As Boolean = False

        Dim Cnn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTxt &= "SELECT COUNT(*) " & vbNewLine
            SqlTxt &= "FROM CR_TaskType A" & vbNewLine
            SqlTxt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The parentheses group the three OR comparisons. Without them the company and RowID
            ' conditions would bind only to some of the alternatives.
            SqlTxt &= "AND ((A.RowName = @RowName)" & vbNewLine
            SqlTxt &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlTxt &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            ' For a new record, pass a RowID that no row has, so no existing row is excluded from
            ' the count.
            SqlTxt &= "AND (A.RowID <> @RowID)" & vbNewLine
            SqlTxt &= "" & vbNewLine


            Cnn.Open()
            Cmd.Connection = Cnn
            ' The timeout is in seconds and applies only to this check.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt


            With Cmd

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' A count of 0 means unique. If the scalar cannot be read, the fallback is 0.
                If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, Decimal.Zero), Long) = 0 Then
                    returnValue = True
                Else
                    returnValue = False
                End If

            End With

        Catch sqlExc As SqlException

            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err().Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"


        Catch ex As Exception

            ' On any error returnValue stays False, so a failed check reads as "not unique".
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Finally
            Cmd = Nothing
            If Cnn.State = ConnectionState.Open Then Cnn.Close()
        End Try

        Return returnValue
    End Function
#Region "CanEdit_CanDelete"
    ''' <summary>
    ''' Checks only that the row still exists, by calling Select_By_RowID. No ownership or state
    ''' rule is applied. When IsShowErrMsg_ is True and the row is missing, the message is shown to
    ''' the user.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim returnValue As Boolean = False

        ' Clears the shared error object first, so the not-found message set below is not mixed
        ' with an earlier error.
        PublicVariables.Err_.ClearErr()

        Dim dtCheckCanEdit As DataTable
        dtCheckCanEdit = Select_By_RowID(RowID_)



        ' A failed query in Select_By_RowID also returns an empty table, so it too is reported as
        ' a missing row.
        If dtCheckCanEdit.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            returnValue = True

        End If

        ' Uses non-short-circuit And. Both operands are plain Booleans, so evaluating both changes
        ' nothing.
        If ((Not returnValue) And IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()

        Return returnValue

    End Function

    ''' <summary>
    ''' Same existence-only check as CanEdit, with a deletion-specific message. Rows in other tables
    ''' that refer to this task type are not checked here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim returnValue As Boolean = False

        PublicVariables.Err_.ClearErr()

        Dim dtCheckCanDelete As DataTable
        dtCheckCanDelete = Select_By_RowID(RowID_)

        If dtCheckCanDelete.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            returnValue = True
        End If

        ' The message is shown only on failure and only when the caller asks. Otherwise the text
        ' stays in PublicVariables.Err_ for the caller to read.
        If ((Not returnValue) And IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()
        Return returnValue

    End Function

#End Region

End Class
#End Region
End Namespace
