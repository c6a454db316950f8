Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace CRM
''' <summary>
''' Stores and reads the deal-type rows of the CR_DealType table for the current company, whose
''' RowID comes from CurrentCompanyInfo_. Insert_, Update_, Update_SortIndex and Delete_ build
''' commands through SQL_Builder and run them on the Connection and Transaction the caller supplies.
''' Every reading method opens its own connection from CnString, the hand-written queries run under
''' READ UNCOMMITTED, and each method closes its connection in Finally. No method with a Try block
''' rethrows: a failure is written into the shared Err_ object with this class name plus the method
''' as ErrRutine, and the caller sees False, 1 or an empty DataTable. CanEdit and CanDelete reuse
''' Select_By_RowID to check that a row still exists before a change.
''' </summary>
Public Class CR_DealType
    '----------------------------------------------------------------------------------------------------------------------------
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_DealType."
    '----------------------------------------------------------------------------------------------------------------------------
    Public Const TableName_ As String = "CR_DealType"
    '
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Every hand-written query filters on this column with the current company's RowID, and
    ''' Insert_ fills it from CurrentCompanyInfo_; Select_By_RowID, Update_, Update_SortIndex and
    ''' Delete_ find a row by RowID alone.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
    ''' <summary>
    ''' SortIndex is the default ORDER BY of both list queries, and Get_New_SortIndex hands out the
    ''' next value as the largest one plus one.
    ''' </summary>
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
    ''' <summary>
    ''' Update_ raises this by one in SQL on every call; Insert_ and Update_SortIndex do not touch
    ''' it.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Insert_ writes the caller's value here, and no method in this class changes it afterwards.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '----------------------------------------------------------------------------------------------------------------------------    
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Connection_ and Transaction_ are used only by the four writing methods, which neither open
    ''' nor close them, so the caller must open the connection, and begin any transaction on that
    ''' same connection, before calling them.
    ''' </summary>
    Private Connection_ As SqlConnection
    '
    Public Property Transaction() As SqlTransaction 'Call by Reference
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Setting these properties after construction has the same effect as the two-argument
    ''' constructor; each write uses whatever is set at the moment of the call.
    ''' </summary>
    Public Property Connection() As SqlConnection   'Call by Reference
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    '----------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Use this constructor for writes; the empty constructor leaves both fields Nothing, which
        ' is enough for the reading methods because they ignore these fields, while a write then
        ' fails inside ExecuteNonQuery and returns False.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '----------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
    End Sub
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal _
        , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Insert_ stays False unless ExecuteNonQuery finishes, because the Catch blocks only fill
        ' Err_ and then fall out of the function.
        Insert_ = False

        Dim Cmd As New SqlCommand

        Try
            ' Company, user, Farsi date text and formatted time are taken at call time, so the
            ' caller supplies only the descriptive values.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID

            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = Common.MyFormatTime()

            ' Fields_ and FieldsValue_ are matched by position, so a column added to one array
            ' needs its value at the same index in the other; here nine names pair with nine
            ' values.
            Dim Fields_() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc _
                , InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FieldsValue_() As Object = {_GN_Company_ID, RowName_, RowNameEn_, SortIndex_, RowDesc_ _
                , _InsertedBy, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

            ' The command returned by SQL_Builder replaces the one created above, and Finally
            ' disposes whichever object Cmd holds when the Try ends.
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, FieldsValue_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()
            Return True

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                ' Inside a Catch block the VB Err object reflects the caught exception, so
                ' ErrNumber joins its Number and the SqlException's ErrorCode with a slash.
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With [Err_]
                ' For failures other than SQL errors, such as a connection left Nothing, only
                ' Err's description and number are kept.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String _
        , ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        '
        Update_ = False
        '
        Dim Cmd As New SqlCommand
        '
        Try
            ' Update_ leaves GN_Company_ID, InsertedBy and the insert date and time alone; it
            ' rewrites the editable values and the update audit columns.
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = Common.MyFormatTime()
            ' These two values are text with a <<Sql_Keyword>> prefix holding an SQL expression,
            ' GETDATE() and the column plus one, rather than plain data like the other values; a
            ' row at RowUpdateVersion 4 ends at 5.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
            '
            Dim Fields_() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc _
                , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsValue_() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_ _
                , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

            ' The WHERE clause names the row only by RowID through the @RowID placeholder, whose
            ' value is added after the builder returns.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, FieldsValue_ _
                , "(" & RowID & " = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            ' If no row has this RowID the statement changes nothing and the method still returns
            ' True, since the affected-row count from ExecuteNonQuery is not checked.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            '
            Cmd.ExecuteNonQuery()
            Return True
            '
        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
        Update_SortIndex = False
        '
        Dim Cmd As New SqlCommand
        '
        Try
            ' Only SortIndex is written; the audit columns and RowUpdateVersion keep their values,
            ' unlike in Update_.
            Dim Fields_() As Object = {SortIndex}
            Dim FieldsValue_() As Object = {SortIndex_}
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, FieldsValue_ _
                , "(" & RowID & " = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            '
            Cmd.ExecuteNonQuery()
            Return True
            '
        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        '
        Dim Cmd As New SqlCommand
        '
        Try
            Dim Fields_() As Object = {RowID}
            Dim FieldsValue_() As Object = {RowID_}
            ' The delete condition is built from the single pair RowID = RowID_; as with the
            ' updates, a RowID that matches nothing still returns True.
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, FieldsValue_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            '
            Cmd.ExecuteNonQuery()
            Return True
            '
        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cmd.Dispose()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DS As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        ' Reads open a fresh connection from CnString rather than using Connection_, so they run
        ' outside the caller's Transaction.
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cn.Open()
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            Cmd.Connection = Cn

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Adapter.SelectCommand = Cmd
            ' Fill finds Cn already open and leaves it open, so the Finally block is what closes
            ' it.
            Adapter.Fill(DS)

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd.Dispose()
            Adapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' When the query fails before Fill adds a table, the caller gets a new DataTable with no
        ' columns and no rows; a RowID that matches nothing gives a table with columns but no
        ' rows.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)

    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '-----------------------------------
            Dim _Where As String = ""
            ' An IsActive_ value outside the three cases leaves _Where empty, so it behaves like
            ' All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    _Where = ""
                Case Enums.IsActive.Active
                    _Where = "and (A.IsActive=1)"
                Case Enums.IsActive.None_Active
                    _Where = "and (A.IsActive=0)"
            End Select
            '-----------------------------------
            Dim _SQL_Inside As String = ""
            _SQL_Inside &= "SELECT A.*" & vbNewLine
            _SQL_Inside &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            _SQL_Inside &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            ' The inner query adds the user names as InsertedBy_N and UpdatedBy_N through LEFT
            ' JOINs, so a row whose user id matches no SC_UserInfo row still appears, with DBNull
            ' in that name column.
            _SQL_Inside &= "FROM CR_DealType A " & vbNewLine
            _SQL_Inside &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            _SQL_Inside &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            _SQL_Inside &= "WHERE (1=1)" & vbNewLine

            _SQL_Inside &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            _SQL_Inside &= _Where & vbNewLine

            '-----------------------------------
            Dim _SQL As String = ""
            ' READ UNCOMMITTED applies to this session, letting the read see rows other
            ' transactions have not committed yet, including rows just written through Connection_
            ' inside an open Transaction.
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            _SQL &= "SELECT * FROM " & vbNewLine
            ' Wrapping the query as Q lets Where_ and SortFileds_ refer to the output column
            ' names, including InsertedBy_N, without the A. prefix.
            _SQL &= "(" & _SQL_Inside & ")Q" & vbNewLine

            _SQL &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or begin with
            ' AND or OR, for example "AND (IsActive = 1)".
            _SQL &= Where_ & vbNewLine

            ' A Nothing SortFileds_ makes Trim throw, which the general Catch records before an
            ' empty DataTable is returned; a blank string falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                _SQL &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                _SQL &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            _SQL &= vbNewLine

            '-----------------------------------
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _SQL

            ' The company id is read from the shared PublicVariables at call time, not stored in
            ' this object.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            Adapter.SelectCommand = Cmd
            Adapter.Fill(DS)

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            Adapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)

    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '-----------------------------------
            Dim _Where As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _Where = ""
                Case Enums.IsActive.Active
                    _Where = "and (A.IsActive=1)"
                Case Enums.IsActive.None_Active
                    _Where = "and (A.IsActive=0)"
            End Select
            '-----------------------------------
            Dim _SQL_Inside As String = ""
            ' Only RowID and SortIndex are returned, so Where_ and SortFileds_ can refer only to
            ' these two columns; the user joins add no columns here.
            _SQL_Inside &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            _SQL_Inside &= "FROM CR_DealType A " & vbNewLine
            _SQL_Inside &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            _SQL_Inside &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            _SQL_Inside &= "WHERE (1=1)" & vbNewLine
            _SQL_Inside &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            _SQL_Inside &= _Where & vbNewLine

            '-----------------------------------
            Dim _SQL As String = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL &= "SELECT * FROM " & vbNewLine
            _SQL &= "(" & _SQL_Inside & ")Q" & vbNewLine
            _SQL &= "WHERE (1=1) " & vbNewLine
            _SQL &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                _SQL &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                _SQL &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            _SQL &= vbNewLine
            '-----------------------------------
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _SQL

            Cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            Adapter.SelectCommand = Cmd
            Adapter.Fill(DS)

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                ' Errors from this method are logged under the routine name Select_RowIDs.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With

        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            Cmd.Dispose()
            Adapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)

    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function Get_New_SortIndex() As Decimal
        ' ID_ starts at 1, so a failure before ExecuteScalar returns 1; GetNumericValue is also
        ' given 1D as its fallback.
        Dim ID_ As Long = 1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim _SQL As String = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL turns the MAX of an empty set into 0, so the first row of a company gets 1;
            ' with SortIndex values 3 and 7 the query returns 8, and inactive rows count too,
            ' since there is no IsActive filter.
            _SQL &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            _SQL &= "FROM CR_DealType A" & vbNewLine
            _SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            _SQL &= vbNewLine

            '-----------------------------------
            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _SQL
            Cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            '
            ID_ = Convert.ToInt64(Validating.GetNumericValue(Cmd.ExecuteScalar(), 1D))

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            ' Cmd is released by setting it to Nothing instead of calling Dispose, and the
            ' connection is closed only if it reached the Open state.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Convert.ToInt64 rounds a Decimal to the nearest integer with ties to even, so a maximum
        ' of 7.5 gives 8.5 and then 8, and the Long then widens back to Decimal for the return
        ' type.
        Return ID_
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Result begins False, so a failed query reports the name as not unique.
        Dim Result As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            '-----------------------------------
            Dim _SQL As String = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL &= "SELECT COUNT(*) " & vbNewLine
            _SQL &= "FROM CR_DealType A" & vbNewLine
            _SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' A row matches if its RowName equals the given text or either of the two forms
            ' Validating.GetFarsi and Validating.GetArabic return for it.
            _SQL &= "AND ((A.RowName = @RowName)" & vbNewLine
            _SQL &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            _SQL &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            ' Excluding RowID_ lets an edited row keep its own name; the count covers both active
            ' and inactive rows of the company.
            _SQL &= "AND (A.RowID <> @RowID)" & vbNewLine
            _SQL &= vbNewLine
            '-----------------------------------
            Cn.Open()
            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so this count may wait up to 2000 seconds.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = _SQL
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' A count of 0 means unique; GetNumericValue is given 0D as its fallback for the
            ' scalar.
            If Convert.ToInt64(Validating.GetNumericValue(Cmd.ExecuteScalar, 0D)) = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch EX As SqlException
            With [Err_]
                .ErrDesc = EX.Message
                .ErrNumber = Err.Number & "/" & EX.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With [Err_]
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        '
        ERP_Common.PublicVariables.Err_.ClearErr()
        ' ClearErr runs first, so any Err_ content afterwards comes from this check; a failed read
        ' also yields no rows and is then reported as a missing row, with ErrDesc replaced by the
        ' fixed message below.
        Dim dt_ As DataTable = Select_By_RowID(RowID_)
        '
        If dt_.Rows.Count = 0 Then
            ' This fixed message stays in Err_.ErrDesc for the caller, or MsgErr shows it when
            ' asked to.
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        '
        If (CanEdit = False) And IsShowErrMsg_ = True Then
            ' The message is shown only when the row is missing and the caller passed True;
            ' otherwise the caller reads Err_ itself.
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' CanDelete applies the same existence test as CanEdit and checks no other tables; only
        ' the message text differs.
        CanDelete = False
        '
        ERP_Common.PublicVariables.Err_.ClearErr()
        Dim dt_ As DataTable = Select_By_RowID(RowID_)
        '
        If dt_.Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        '
        If (CanDelete = False) And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
    End Function
    '----------------------------------------------------------------------------------------------------------------------------
End Class
End Namespace
