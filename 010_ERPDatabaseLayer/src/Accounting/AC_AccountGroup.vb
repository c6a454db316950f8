Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaConvert
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace Accounting
Public Class AC_AccountGroup
    ''' <summary>
    ''' Prefix for the routine names written to PublicVariables.Err_.ErrRutine by the methods that
    ''' record errors instead of showing them; the text after the class name identifies the method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AccountGroup."

    ''' <summary>
    ''' The column constants below go to SQL_Builder as field lists and into Select results as
    ''' column names, so each must match its AC_AccountGroup column exactly.
    ''' </summary>
    Public Const TableName_ As String = "AC_AccountGroup"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_Fix_AccountType_ID As String = "AC_Fix_AccountType_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const AC_Fix_AccountGroupType_ID As String = "AC_Fix_AccountGroupType_ID"
    Public Const AC_Fix_AccountTypeLevel2_ID As String = "AC_Fix_AccountTypeLevel2_ID"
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
    Public Const Transfer_RowID As String = "Transfer_RowID"

    ''' <summary>
    ''' The transaction and connection are used only by Insert_, Update_, Update_Transfer_RowID and
    ''' Delete_; every read method opens and closes its own connection from
    ''' PublicVariables.CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' When set, this must belong to Connection; the write methods attach both to their command and
    ''' never begin, commit or roll back, so the caller owns the unit of work.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Must already be open when a write method runs, because none of them calls Open or Close on
    ''' it.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Used when a group is written as part of a larger operation that shares one connection and
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so only the read methods work until both
    ''' properties are assigned.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Adds one group for the session's current company and financial year. It returns True when a
    ''' row was written and False when a SqlException occurred; other exceptions reach the caller.
    ''' </summary>
    Public Function Insert_( _
ByVal AC_Fix_AccountType_ID_ As Integer _
, ByVal AC_Fix_AccountTypeLevel2_ID_ As Object _
, ByVal RowCode_ As String _
, ByVal RowName_ As String _
, ByVal RowDesc_ As String _
, ByVal AC_Fix_AccountGroupType_ID_ As Long _
, ByVal UniqueIdentifierValue_ As String _
) As Boolean
        Dim Result As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            ' -1 means no level-2 type and is written as SQL NULL, which is why this parameter is
            ' Object rather than Integer.
            If AC_Fix_AccountTypeLevel2_ID_ = -1 Then
                AC_Fix_AccountTypeLevel2_ID_ = DBNull.Value
            End If
            ' Company, financial year and the inserting user come from session state in
            ' PublicVariables, not from arguments, so they must be set before Insert_ is called.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = PublicVariables.CurrentFinancialYearInfo_.RowID
            ' RowCodeSort is derived here and again in Update_ with the same length argument of
            ' 10; Select_All's default order and Get_MAX_RowCode depend on it staying consistent
            ' with RowCode.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Date and time of insert are stored as two strings produced in the client process;
            ' InsertServerDateTime is not in the field list.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' ListOfField and ListOfValue are paired by position, 13 entries each. A column added
            ' to one array must go at the same index in the other.
            Dim ListOfField As Object() = New Object() {GN_Company_ID, AC_FinancialYear_ID, AC_Fix_AccountType_ID, RowCode _
                , RowCodeSort, RowName, RowDesc, AC_Fix_AccountGroupType_ID, AC_Fix_AccountTypeLevel2_ID, InsertedBy _
                , FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim ListOfValue As Object() = New Object() {GN_Company_ID_, AC_FinancialYear_ID_, AC_Fix_AccountType_ID_, RowCode_ _
                , RowCodeSort_, RowName_, RowDesc_, AC_Fix_AccountGroupType_ID_, AC_Fix_AccountTypeLevel2_ID_, InsertedBy_ _
                , FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created above, so the
            ' Finally block disposes the built command.
            SQL_ = SQL_Builder.Build_Insert_Command(TableName_, ListOfField, ListOfValue)
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            Dim EffectedRows As Int32 = SQL_.ExecuteNonQuery()
            ' Zero affected rows is reported as False even though no exception was raised.
            If EffectedRows > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            ' The error is shown to the user through Msg rather than recorded in
            ' PublicVariables.Err_, and Result stays False.
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of one row by RowID. Company, financial year, InsertedBy and
    ''' UniqueIdentifierValue are left unchanged, and a RowID that matches no row yields False.
    ''' </summary>
    Public Function Update_( _
ByVal RowID_ As Long _
, ByVal AC_Fix_AccountType_ID_ As Integer _
, ByVal AC_Fix_AccountTypeLevel2_ID_ As Object _
, ByVal RowCode_ As String _
, ByVal RowName_ As String _
, ByVal RowDesc_ As String _
, ByVal AC_Fix_AccountGroupType_ID_ As Long _
, ByVal IsActive_ As Boolean _
) As Boolean
        Dim Result As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            ' Same -1 to NULL mapping as in Insert_.
            If AC_Fix_AccountTypeLevel2_ID_ = -1 Then
                AC_Fix_AccountTypeLevel2_ID_ = DBNull.Value
            End If
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are not data but a marker prefix followed by SQL text: one reads
            ' the server clock via GETDATE() and the other adds one to the stored
            ' RowUpdateVersion. Their effect depends on how Build_Update_Command handles the
            ' marker.
            Dim UpdateServerDateTime_ As String = "<" + "<Sql_Keyword>" + ">" + " GETDATE() "
            Dim RowUpdateVersion_ As String = "<" + "<Sql_Keyword>" + ">" + " (RowUpdateVersion + 1) "

            ' 13 fields and 13 values paired by position; IsActive is fifth in both arrays, unlike
            ' Insert_, which has no IsActive entry.
            Dim ListOfField As Object() = New Object() {AC_Fix_AccountType_ID, RowCode _
                , RowCodeSort, RowName, IsActive, RowDesc, AC_Fix_AccountGroupType_ID, AC_Fix_AccountTypeLevel2_ID _
                , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ListOfValue As Object() = New Object() {AC_Fix_AccountType_ID_, RowCode_, RowCodeSort_, RowName_, IsActive_ _
                , RowDesc_, AC_Fix_AccountGroupType_ID_, AC_Fix_AccountTypeLevel2_ID_, UpdatedBy_ _
                , FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
                , RowUpdateVersion_}

            ' The WHERE text is passed as a literal, so the @RowID it names must be added to the
            ' command afterwards, as the next lines do.
            SQL_ = SQL_Builder.Build_Update_Command(TableName_, ListOfField, ListOfValue, "(RowID = @RowID)")
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            Dim EffectedRows As Int32 = SQL_.ExecuteNonQuery()
            If EffectedRows > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Sets only Transfer_RowID for one row, inside the shared transaction. Errors are stored in
    ''' PublicVariables.Err_ instead of being shown, and any exception returns False.
    ''' </summary>
    Public Function Update_Transfer_RowID(ByVal RowID_ As Long, ByVal Transfer_RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim ListOfField As Object() = New Object() {Transfer_RowID}

            Dim ListOfValue As Object() = New Object() {Transfer_RowID_}

            SQL_ = SQL_Builder.Build_Update_Command(TableName_, ListOfField, ListOfValue, "(RowID = @RowID)")
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            Dim EffectedRows As Int32 = SQL_.ExecuteNonQuery()
            If EffectedRows > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode with a slash;
            ' ErrRutine names this method after the class prefix.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_Transfer_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_Transfer_RowID"
            End With
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Maps a Transfer_RowID back to this table's RowID and returns -1 when nothing matches or an
    ''' error occurs. It runs on its own connection, outside any shared transaction.
    ''' </summary>
    Public Function Get_RowID_By_Transfer_RowID(ByVal Transfer_RowID_ As Long) As Long
        Dim Result As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            ' READ UNCOMMITTED lets this read see rows written by still-open transactions, such as
            ' one running on Connection_, without waiting on their locks.
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SQL &= "SELECT TOP(1) RowID " & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.Transfer_RowID = @Transfer_RowID)" & vbCrLf
            ' Only the current financial year restricts the search; company is not part of this
            ' condition.
            _SQL &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@Transfer_RowID", Transfer_RowID_)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                ' With no matching row ExecuteScalar yields no value, and GetNumericValue is given
                ' -1 as the fallback, so that case matches Result's initial -1.
                Result = CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, -1), Int64)
            End With
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowID"
            End With
        Finally
            SQL_ = Nothing
            ' Closing is guarded because cn.Open may have thrown before the connection opened.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes the single row with the given RowID through the shared transaction. It returns False
    ''' when no row had that ID or when a SqlException was shown.
    ''' </summary>
    Public Function Delete_( _
ByVal RowID_ As Long _
) As Boolean
        Dim Result As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            ' Build_Delete_Command takes field/value arrays like the insert builder; here the only
            ' condition is RowID, with no company or year check.
            Dim ListOfField As Object() = New Object() {RowID}

            Dim ListOfValue As Object() = New Object() {RowID_}

            SQL_ = SQL_Builder.Build_Delete_Command(TableName_, ListOfField, ListOfValue)
            SQL_.Connection = Connection_
            SQL_.Transaction = Transaction_
            Dim EffectedRows As Int32 = SQL_.ExecuteNonQuery()
            If EffectedRows > 0 Then
                Result = True
            End If
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_.Dispose()
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Returns every column of one row looked up by RowID alone. The result is a DataTable in every
    ''' outcome, empty when the row is missing or the query failed.
    ''' </summary>
    Public Function Select_By_RowID( _
ByVal RowID_ As Long _
) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            cn.Open()
            SQL_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SQL_.Connection = cn
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = SQL_
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
            ' After an error an empty table is added, so the Return below yields a DataTable
            ' rather than failing on Tables(0).
            dt.Tables.Add()
        Finally
            SQL_.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Guards the case where Fill produced no table at all.
        If dt.Tables.Count = 0 Then Return New DataTable
        Return dt.Tables(0)
    End Function

    ''' <summary>
    ''' Lists groups for the current company and year with display names and a child count. Where_
    ''' and SortFileds_ are raw SQL fragments applied to the wrapped result, and SortFileds_ must
    ''' not be Nothing because .Trim is called on it.
    ''' </summary>
    Public Function Select_All( _
ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String _
) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim WhereActive_ As String = ""
            ' An enum value outside the three cases leaves WhereActive_ empty, which gives the
            ' same result as All.
            Select Case IsActive_
                Case Enums.IsActive.All : WhereActive_ = ""
                Case Enums.IsActive.OnlyActives : WhereActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNotActives : WhereActive_ = "and (A.IsActive=0)"
            End Select
            Dim Temp_SQL_ As String
            Temp_SQL_ = ""
            Temp_SQL_ &= "SELECT A.*" & vbCrLf
            ' Count_SubItems is the number of AC_AccountTree rows that point at this group, e.g. 3
            ' when three tree entries use it and 0 for an unused group.
            Temp_SQL_ &= ",(SELECT COUNT(*) FROM AC_AccountTree AT WHERE (AT.AC_AccountGroup_ID = A.RowID)) AS Count_SubItems" & vbCrLf
            Temp_SQL_ &= ",AT.RowName AS AC_Fix_AccountType_ID_N" & vbCrLf
            Temp_SQL_ &= ",ATL2.RowName AS AC_Fix_AccountTypeLevel2_ID_N" & vbCrLf
            Temp_SQL_ &= ",AGT.RowName AS AC_Fix_AccountGroupType_ID_N" & vbCrLf
            Temp_SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Temp_SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Temp_SQL_ &= "FROM AC_AccountGroup A " & vbCrLf
            ' LEFT JOINs keep groups whose lookup ID is NULL or unmatched; the matching _N name
            ' column is then NULL instead of the row being dropped.
            Temp_SQL_ &= "LEFT JOIN AC_Fix_AccountType AT ON A.AC_Fix_AccountType_ID = AT.RowID" & vbCrLf
            Temp_SQL_ &= "LEFT JOIN AC_Fix_AccountTypeLevel2 ATL2 ON A.AC_Fix_AccountTypeLevel2_ID = ATL2.RowID" & vbCrLf
            Temp_SQL_ &= "LEFT JOIN AC_Fix_AccountGroupType AGT ON A.AC_Fix_AccountGroupType_ID = AGT.RowID" & vbCrLf
            Temp_SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Temp_SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every following condition, including WhereActive_, begin with AND.
            Temp_SQL_ &= "WHERE (1=1)" & vbCrLf
            Temp_SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Temp_SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Temp_SQL_ &= WhereActive_ & vbCrLf

            Dim strSql_ As String = ""
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ and the ORDER BY refer to computed
            ' aliases such as Count_SubItems and AC_Fix_AccountType_ID_N.
            strSql_ &= "(" & Temp_SQL_ & ")Q" & vbCrLf
            strSql_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as-is after WHERE (1=1), so it must be empty or start with AND,
            ' e.g. "AND (Count_SubItems = 0)".
            strSql_ &= Where_ & vbCrLf
            ' A blank or all-space SortFileds_ falls back to RowCodeSort ascending; otherwise the
            ' text follows ORDER BY verbatim.
            If SortFileds_.Trim.Length > 0 Then
                strSql_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                strSql_ &= "ORDER BY RowCodeSort ASC" & vbCrLf
            End If
            strSql_ &= vbCrLf
            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = strSql_
            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            da.SelectCommand = SQL_
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
            dt.Tables.Add()
        Finally
            SQL_.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If dt.Tables.Count = 0 Then Return New DataTable
        Return dt.Tables(0)
    End Function


    ''' <summary>
    ''' Like Select_All but without lookup joins or ORDER BY, and with company and financial year
    ''' passed in rather than read from the session, so it can query a year other than the current
    ''' one.
    ''' </summary>
    Public Function Select_All_2( _
ByVal IsActive_ As Enums.IsActive, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal Where_ As String _
) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim WhereActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : WhereActive_ = ""
                Case Enums.IsActive.OnlyActives : WhereActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNotActives : WhereActive_ = "and (A.IsActive=0)"
            End Select
            Dim Temp_SQL_ As String
            Temp_SQL_ = ""
            Temp_SQL_ &= "SELECT A.*" & vbCrLf
            Temp_SQL_ &= "FROM AC_AccountGroup A " & vbCrLf
            Temp_SQL_ &= "WHERE (1=1)" & vbCrLf
            Temp_SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Temp_SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Temp_SQL_ &= WhereActive_ & vbCrLf

            Dim strSql_ As String = ""
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql_ &= "SELECT * FROM " & vbCrLf
            strSql_ &= "(" & Temp_SQL_ & ")Q" & vbCrLf
            strSql_ &= "WHERE (1=1) " & vbCrLf
            strSql_ &= Where_ & vbCrLf
            strSql_ &= vbCrLf
            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = strSql_
            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
            End With
            da.SelectCommand = SQL_
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
            dt.Tables.Add()
        Finally
            SQL_.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If dt.Tables.Count = 0 Then Return New DataTable
        Return dt.Tables(0)
    End Function
    ''' <summary>
    ''' Finds a group whose code and name both match, each compared as given and in its GetFarsi and
    ''' GetArabic forms. It returns -1 when none match or a SqlException occurred.
    ''' </summary>
    Public Function Get_RowID(ByVal RowCode_ As String, ByVal RowName_ As String) As Long
        Dim Result As Long = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            _SQL = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SQL &= "SELECT RowID " & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A stored value counts as equal if it matches any of the three variants of the input;
            ' the same three-way test is applied to RowName below.
            _SQL &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            _SQL &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            _SQL &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            _SQL &= "AND ((A.RowName = @RowName)" & vbCrLf
            _SQL &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            _SQL &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                ' Without TOP or ORDER BY, ExecuteScalar returns the RowID from the first row the
                ' server produces when more than one matches.
                Result = CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, -1), Int64)
            End With
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_ = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reports whether RowCode is unused by other groups in the current company and year. Pass the
    ''' edited row's RowID so that row is excluded; for a new row pass an ID that no row has.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            _SQL = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SQL &= "SELECT COUNT(*) " & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SQL &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            _SQL &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            _SQL &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            ' Excluding the row being edited lets an unchanged code pass. For example, editing row
            ' 5 with code "12" counts only other rows; if row 8 also has "12" the count is 1 and
            ' the result is False.
            _SQL &= "AND (A.RowID <> @RowID)" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
                Dim RecordCount As Int64 = CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, 0), Int64)
                ' Only a count of exactly zero means unique.
                If RecordCount = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            ' On error Result stays False, so a failed check reads as not unique.
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_ = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same rule as IsUnique_RowCode, applied to RowName and its GetFarsi and GetArabic forms.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            _SQL = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SQL &= "SELECT COUNT(*) " & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SQL &= "AND ((A.RowName = @RowName)" & vbCrLf
            _SQL &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            _SQL &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            _SQL &= "AND (A.RowID <> @RowID)" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                Dim RecordCount As Int64 = CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, 0), Int64)
                If RecordCount = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Finally
            SQL_ = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns groups in the current company and year whose RowName matches any of the three forms
    ''' of RowName_. No IsActive filter is applied, and Where_ follows the same AND-prefixed rule as
    ''' in Select_All.
    ''' </summary>
    Public Function Select_By_RowName( _
ByVal RowName_ As String, ByVal Where_ As String _
) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Try
            Dim Temp_SQL_ As String
            Temp_SQL_ = ""
            Temp_SQL_ &= "SELECT A.*" & vbCrLf
            Temp_SQL_ &= "FROM AC_AccountGroup A " & vbCrLf
            Temp_SQL_ &= "WHERE (1=1)" & vbCrLf
            Temp_SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Temp_SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Temp_SQL_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Temp_SQL_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Temp_SQL_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Temp_SQL_ &= vbCrLf

            Dim strSql_ As String = ""
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql_ &= "SELECT * FROM " & vbCrLf
            strSql_ &= "(" & Temp_SQL_ & ")Q" & vbCrLf
            strSql_ &= "WHERE (1=1) " & vbCrLf
            strSql_ &= Where_ & vbCrLf
            strSql_ &= vbCrLf
            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = strSql_
            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
            End With
            da.SelectCommand = SQL_
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
            dt.Tables.Add()
        Finally
            SQL_.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If dt.Tables.Count = 0 Then Return New DataTable
        Return dt.Tables(0)
    End Function

    ''' <summary>
    ''' Proposes the next code as one more than the largest RowCode read as an integer in the
    ''' current company and year. It returns "1" for an empty table.
    ''' </summary>
    Public Function Get_New_RowCode() As String
        Dim Result As String = "1"
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            _SQL = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The numeric cast makes codes compare as numbers: codes "1", "2" and "10" give MAX 10
            ' and a result of "11", where a string MAX would pick "2". ISNULL turns an empty table
            ' into 0 + 1.
            _SQL &= "SELECT ISNULL(MAX(CAST(A.RowCode AS BIGINT)),0) + 1" & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Every RowCode in scope must convert to BIGINT; otherwise the CAST raises a
                ' SqlException, Result stays "1" and the error is recorded in
                ' PublicVariables.Err_.
                Result = WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, 1).ToString()
            End With
        Catch ex As SqlClient.SqlException
            ' ErrRutine here holds only the class prefix, without a method name.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_
            End With
        Finally
            SQL_ = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the RowCode of the group with the greatest RowCodeSort in the current company and
    ''' year, or an empty string when there are none or an error occurred.
    ''' </summary>
    Public Function Get_MAX_RowCode() As String
        Dim Result As String = ""
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim _SQL As String = ""
        Try
            _SQL = ""
            _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SQL &= "SELECT TOP(1) A.RowCode" & vbCrLf
            _SQL &= "FROM AC_AccountGroup A" & vbCrLf
            _SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SQL &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' The subquery finds the largest RowCodeSort and the outer query fetches a code
            ' carrying it; TOP(1) keeps a single value if several rows share that sort key.
            _SQL &= "AND (A.RowCodeSort = " & vbCrLf
            _SQL &= "(" & vbCrLf
            _SQL &= "SELECT MAX(MAX_RS.RowCodeSort) " & vbCrLf
            _SQL &= "FROM AC_AccountGroup MAX_RS" & vbCrLf
            _SQL &= "WHERE (MAX_RS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SQL &= "AND (MAX_RS.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _SQL &= "))" & vbCrLf
            _SQL &= vbCrLf

            cn.Open()

            SQL_.Connection = cn
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = _SQL

            With SQL_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' When no row exists ExecuteScalar yields no value, and GetStringValue is given ""
                ' as the fallback, matching Result's initial value.
                Result = WelmeviaValidation.Validating.GetStringValue(SQL_.ExecuteScalar, "").ToString()
            End With
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_
            End With
        Finally
            SQL_ = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result
    End Function
End Class
End Namespace
