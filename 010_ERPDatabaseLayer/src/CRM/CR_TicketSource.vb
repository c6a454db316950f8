#Region "Imports"
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common
Imports ERP_Common
#End Region
Namespace CRM
''' <summary>
''' Data access for the CR_TicketSource table. The four write methods run on the caller's Connection
''' and Transaction. Every read opens and closes its own connection built from CnString. Insert_
''' stamps each new row with the current company, and the list queries filter by it. Select_All and
''' Select_RowIDsFor_RenumberSortIndex record a failure in Err_ and then rethrow it. The other
''' methods record the failure in Err_ and return False, an empty table or a default value.
''' </summary>
Public Class CR_TicketSource
#Region "CR_TicketSource"
#Region "Constants"
    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, e.g. ClassFullName_ &amp;
    ''' "Insert_" gives "ERP_DatabaseLayer.CRM.CR_TicketSource.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketSource."
    ''' <summary>
    ''' Table name handed to the Build_ command helpers. The hand-written queries below spell
    ''' CR_TicketSource out in their text, so a rename must change both places.
    ''' </summary>
    Public Const TableName_ As String = "CR_TicketSource"
    ''' <summary>
    ''' Primary Key, Identity in database, IsNotNull
    ''' Etc: کلید اصلی - همسان در پایگاه داده - ضروری
    ''' </summary>
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Etc: کد شرکت
    ''' Numeric(38,0), IsNotNull
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Etc: عنوان
    ''' Nvarchar(200,0), IsNull
    ''' </summary>
    Public Const RowName As String = "RowName"
    ''' <summary>
    ''' Etc: عنوان انگلیسی
    ''' Nvarchar(200,0), IsNull
    ''' </summary>
    Public Const RowNameEn As String = "RowNameEn"
    ''' <summary>
    ''' Etc: اولویت مرتب سازی
    ''' Numeric(18,2), IsNotNull, Default: 10
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    ''' <summary>
    ''' Etc: فعال
    ''' Binary(1,0), IsNotNull, Default: __
    ''' </summary>
    Public Const IsActive As String = "IsActive"
    ''' <summary>
    ''' Etc: شرح
    ''' Nvarchar(1000,0), IsNull
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' Etc: درج کننده
    ''' Numeric(19,0), IsNotNull
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' Etc: بروز رسان
    ''' Numeric(19,0), IsNull
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"
    ''' <summary>
    ''' Etc: تاریخ درج
    ''' Nvarchar(10,0), IsNotNull
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"
    ''' <summary>
    ''' Etc: تاریخ  بروزرسانی
    ''' Nvarchar(10,0), IsNull
    ''' </summary>
    Public Const FDateUpdate As String = "FDateUpdate"
    ''' <summary>
    ''' Etc: زمان درج
    ''' Numeric(6,0), IsNotNull
    ''' </summary>
    Public Const FTimeInsert As String = "FTimeInsert"
    ''' <summary>
    ''' Etc: زمان بروزرسانی
    ''' Numeric(6,0), IsNull
    ''' </summary>
    Public Const FTimeUpdate As String = "FTimeUpdate"
    ''' <summary>
    ''' Etc: زمان سرور در هنگام درج
    ''' DateTime, IsNotNull, Default: {fn Now()}
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    ''' <summary>
    ''' Etc: زمان سرور در هنگام بروزرسانی
    ''' DateTime, IsNull
    ''' </summary>
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Etc: نگارش سطر
    ''' TimeStamp, IsNotNull
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Etc: مقدار شناسه یکتا
    ''' Nvarchar(38,0), IsNull
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region
#Region "Constructors"
    ''' <summary>
    ''' Used only by Insert_, Update_, Update_SortIndex and Delete_. The read methods ignore it and
    ''' work on a connection of their own.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Overload for write work. The write methods assign Connection_ and Transaction_ to each
    ''' command unchanged, so the connection must be set and open before any write. Otherwise
    ''' ExecuteNonQuery throws, the general catch records it in Err_, and the method returns False.
    ''' </summary>
    Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read, uniqueness and
    ''' CanEdit/CanDelete methods, which never touch them.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region
#Region "دستورات اصلی"
    ''' <summary>
    ''' Insert Row in CR_TicketSource - Returns True if if successfull, else returns False
    ''' EtcDesc: عمومی: درج در CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Becomes True only once ExecuteNonQuery returns without throwing. Both catch blocks leave
        ' it False, so callers must read Err_ to learn why.
        Dim Succeed_ As Boolean = False
        Dim SQLC_ As New SqlCommand
        Try
            ' Company and inserting user come from the global session info, not from parameters,
            ' so this method cannot insert a row for another company or user.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            ' Insert date and time are taken on the client through FarsiDate and MyFormatTime.
            ' RowID, IsActive and InsertServerDateTime are not in the column list, so the database
            ' fills them from the identity or the column defaults.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            ' _______________فقط بخش مقداردهی را دستکاری کنید
            Dim Column_() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            ' Column_ and Value_ are parallel: element n of one belongs with element n of the
            ' other. Add or remove entries at the same position in both arrays, or values land in
            ' the wrong columns.
            Dim Value_() As Object = {GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            ' _______________لازم به تغییر نیست
            SQLC_ = Build_Insert_Command(TableName_, Column_, Value_)
            ' Connection and transaction are attached after the builder returns, so the insert
            ' joins whatever transaction the caller holds. Commit or rollback stays with the
            ' caller.
            SQLC_.Connection = Connection_
            SQLC_.Transaction = Transaction_
            ' The affected-row count is discarded. Success means only that no exception was
            ' raised.
            SQLC_.ExecuteNonQuery()
            Succeed_ = True
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            ' ErrNumber joins the VB runtime Err.Number and SqlException.ErrorCode with a slash
            ' between them.
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whatever command SQLC_ holds at this point, on success and failure alike.
            ' The connection belongs to the caller and is left open.
            SQLC_.Dispose()
        End Try
        Return Succeed_
    End Function

    ''' <summary>
    ''' Update Row in CR_TicketSource - Returns True if if successfull, else returns False
    ''' EtcDesc: عمومی: تغییر در CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Succeed_ As Boolean = False
        Dim SQLC_ As New SqlCommand
        Try
            ' Only UpdatedBy and the update date and time come from the session. GN_Company_ID,
            ' InsertedBy and the insert stamps are absent from the column list, so they keep the
            ' values written at insert.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are not literal data. They are strings carrying the <<Sql_Keyword>>
            ' prefix followed by SQL expression text, placed in Value_ beside the ordinary values.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            ' _______________فقط بخش مقداردهی را دستکاری کنید
            ' Can Use: UserName, UserID, Date, Time
            Dim Column_() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Value_() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' _______________لازم به تغییر نیست
            SQLC_ = Build_Update_Command(TableName_, Column_, Value_, "(RowID = @RowID)")
            SQLC_.Connection = Connection_
            SQLC_.Transaction = Transaction_
            SQLC_.Parameters.AddWithValue("@RowID", RowID_)
            ' A RowID that matches no row updates nothing and still returns True.
            SQLC_.ExecuteNonQuery()
            Succeed_ = True
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SQLC_.Dispose()
        End Try
        Return Succeed_
    End Function

    ''' <summary>
    ''' Update SortIndex of Row in CR_TicketSource - Returns True if if successfull, else returns False
    ''' EtcDesc: عمومی: تغییر ترتیب نمایش در CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
        ' Changes SortIndex alone. UpdatedBy, the update stamps and the version columns stay
        ' untouched, so a reorder is not recorded as an edit. Select_RowIDsFor_RenumberSortIndex
        ' returns exactly the RowID and SortIndex pairs this method takes.
        Dim Succeed_ As Boolean = False
        Dim SQLC_ As New SqlCommand
        Try
            ' _______________فقط بخش مقداردهی را دستکاری کنید
            Dim Column_() As Object = {SortIndex}
            Dim Value_() As Object = {SortIndex_}
            ' _______________لازم به تغییر نیست
            SQLC_ = Build_Update_Command(TableName_, Column_, Value_, "(RowID = @RowID)")
            SQLC_.Connection = Connection_
            SQLC_.Transaction = Transaction_
            SQLC_.Parameters.AddWithValue("@RowID", RowID_)
            ' As in Update_, a missing RowID affects no row and still yields True.
            SQLC_.ExecuteNonQuery()
            Succeed_ = True
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            SQLC_.Dispose()
        End Try
        Return Succeed_
    End Function
    ''' <summary>
    ''' Delete Row in CR_TicketSource - Returns True if if successfull, else returns False
    ''' EtcDesc: عمومی: حذف از CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Succeed_ As Boolean = False
        Dim SQLC_ As New SqlCommand
        Try
            ' _______________لازم به تغییر نیست
            Dim Column_() As Object = {RowID}
            Dim Value_() As Object = {RowID_}
            SQLC_ = Build_Delete_Command(TableName_, Column_, Value_)
            SQLC_.Connection = Connection_
            SQLC_.Transaction = Transaction_
            SQLC_.ExecuteNonQuery()
            Succeed_ = True
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SQLC_.Dispose()
        End Try
        Return Succeed_
    End Function

#End Region
#Region "Select"
    ''' <summary>
    ''' EtcDesc: عمومی: انتخاب سطری در CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        ' Reads outside the caller's transaction on a connection built from CnString, opened and
        ' closed in this method. No company filter is applied; the row is found by RowID alone.
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim SQLC_ As New SqlCommand
        Try
            CN_.Open()
            ' The condition text carries @RowID, whose value is added after the builder returns
            ' and before Fill runs.
            SQLC_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SQLC_.Connection = CN_
            SQLC_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = SQLC_
            DA_.Fill(DS_)
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            SQLC_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try
        ' If Fill was not reached or added no table, an empty DataTable with no columns is
        ' returned instead of throwing. CanEdit and CanDelete treat that result the same as a
        ' missing row.
        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' EtcDesc: عمومی: خواندن همه سطرهای CR_TicketSource
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim SQLC_ As New SqlCommand
        Try
            ' Any value other than the three listed members leaves the filter empty, which behaves
            ' like All.
            Dim IsActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : IsActiveWhere_ = ""
                Case Enums.IsActive.Active : IsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : IsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            ' The inner query returns the table's own columns plus the inserting and updating user
            ' names from SC_UserInfo, limited to the current company and the active filter. LEFT
            ' JOIN keeps rows whose user id matches no user; their _N columns come back NULL.
            Dim Query_Select_ As String = ""
            Query_Select_ &= "SELECT A.*" & vbNewLine
            Query_Select_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Query_Select_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Query_Select_ &= "FROM CR_TicketSource A " & vbNewLine
            Query_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Query_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Query_Select_ &= "WHERE (1=1)" & vbNewLine
            Query_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query_Select_ &= IsActiveWhere_ & vbNewLine

            ' The outer SELECT wraps the inner one as Q, so Where_ and SortFileds_ refer to Q's
            ' columns, including InsertedBy_N and UpdatedBy_N, without the A. prefix. Where_ is
            ' appended after WHERE (1=1) as it stands, so it must be empty or begin with AND/OR,
            ' e.g. "AND (RowName LIKE N'%x%')".
            Dim Query_ As String = ""
            ' READ UNCOMMITTED lets this batch read rows that other sessions have not committed
            ' yet, without waiting on their locks.
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Query_ &= "SELECT * FROM " & vbNewLine
            Query_ &= "(" & Query_Select_ & ")Q" & vbNewLine
            Query_ &= "WHERE (1=1) " & vbNewLine
            Query_ &= Where_ & vbNewLine
            ' SortFileds_ must not be Nothing, because .Trim is called on it. An empty or
            ' all-blank value falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                Query_ &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Query_ &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Query_ &= vbNewLine

            CN_.Open()
            SQLC_.Connection = CN_
            SQLC_.CommandType = CommandType.Text
            SQLC_.CommandText = Query_
            ' The company id is bound as a parameter; only Where_ and SortFileds_ are spliced into
            ' the query text.
            SQLC_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            DA_.SelectCommand = SQLC_
            DA_.Fill(DS_)
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' Unlike Select_By_RowID, this method rethrows after filling Err_. The Return below is
            ' reached only on success, and callers receive the exception.
            Throw
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            SQLC_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try
        ' After a successful Fill, Tables(0) exists even when no rows match, since the SELECT
        ' still yields a result set.
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' EtcDesc: انتخاب آی دی های رکوردهای مربوطه جهت ریشماره گذاری اولویت مرتب سازی
    ''' SubSystem: [CRM]
    ''' TableName: CR_TicketSource
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        ' Applies the same company, active, Where_ and ordering rules as Select_All, but returns
        ' only RowID and SortIndex. Where_ and SortFileds_ therefore apply to a Q that has just
        ' those two columns. A Where_ written for Select_All that uses RowName or InsertedBy_N
        ' fails in SQL and is rethrown.
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim SQLC_ As New SqlCommand
        Try
            Dim IsActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : IsActiveWhere_ = ""
                Case Enums.IsActive.Active : IsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : IsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            Dim Query_Select_ As String = ""
            Query_Select_ &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            Query_Select_ &= "FROM CR_TicketSource A " & vbNewLine
            Query_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Query_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Query_Select_ &= "WHERE (1=1)" & vbNewLine
            Query_Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query_Select_ &= IsActiveWhere_ & vbNewLine

            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Query_ &= "SELECT * FROM " & vbNewLine
            Query_ &= "(" & Query_Select_ & ")Q" & vbNewLine
            Query_ &= "WHERE (1=1) " & vbNewLine
            Query_ &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                Query_ &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Query_ &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Query_ &= vbNewLine

            CN_.Open()
            SQLC_.Connection = CN_
            SQLC_.CommandType = CommandType.Text
            SQLC_.CommandText = Query_
            SQLC_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            DA_.SelectCommand = SQLC_
            DA_.Fill(DS_)
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Finally
            SQLC_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one more than the highest SortIndex among the current company's rows, active or not.
    ''' A maximum of 12 gives 13; with no rows, ISNULL turns the NULL maximum into 0, giving 1. On
    ''' any failure Result_ keeps its starting value of 1.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        Dim Result_ As Int64 = 1
        Dim CN_ As New SqlConnection(CnString)
        Dim SQLC_ As New SqlCommand
        Try
            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Query_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            Query_ &= "FROM CR_TicketSource A" & vbNewLine
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query_ &= vbNewLine
            CN_.Open()
            SQLC_.Connection = CN_
            SQLC_.CommandType = CommandType.Text
            SQLC_.CommandText = Query_
            SQLC_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' GetNumericValue is passed 1 as its fallback argument, the same as Result_'s starting
            ' value.
            Result_ = GetNumericValue(SQLC_.ExecuteScalar(), 1)
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            SQLC_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try
        Return CDec(Result_)
    End Function
#End Region
#Region "IsUnique"
    ''' <summary>
    ''' Returns True when no other row of the current company holds this name as given or in its
    ''' GetFarsi or GetArabic form. RowID_ excludes one row from the count: "X" stored in row 5 and
    ''' checked with RowID_ 5 counts 0 and returns True. The same check with a RowID_ that no row
    ''' has counts 1 and returns False.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Dim Result_ As Boolean = False
        Dim CN_ As New SqlConnection(CnString)
        Dim SQLC_ As New SqlCommand
        Try
            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Query_ &= "SELECT COUNT(*) " & vbNewLine
            Query_ &= "FROM CR_TicketSource A" & vbNewLine
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            Query_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            Query_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            Query_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            Query_ &= vbNewLine
            CN_.Open()
            SQLC_.Connection = CN_
            SQLC_.CommandTimeout = 2000 ' 2000 Seconds
            SQLC_.CommandType = CommandType.Text
            SQLC_.CommandText = Query_
            With SQLC_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' GetNumericValue receives 0 as its fallback argument. Any exception leaves Result_ at
            ' False, so a failed check reads as "not unique".
            Dim TempResult_ As Int64 = GetNumericValue(SQLC_.ExecuteScalar(), 0)
            If TempResult_ = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If
        Catch SqlExc_ As SqlException
            Err_.ErrDesc = SqlExc_.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & SqlExc_.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch Exc_ As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            SQLC_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try
        Return Result_
    End Function
#End Region
#Region "CanDelete / CanEdit"
    ''' <summary>
    ''' Checks only that the row still exists, via Select_By_RowID. Err_ is cleared first so an
    ''' earlier error does not leak into this result. When the table comes back empty, whether the
    ''' row is missing or the read failed, the not-found text overwrites ErrDesc. It is shown only
    ''' when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        PublicVariables.Err_.ClearErr()
        Dim ReturnTable_ As DataTable = Select_By_RowID(RowID_)
        If ReturnTable_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If
        If (Result_ = False) And (IsShowErrMsg_ = True) Then PublicVariables.Err_.MsgErr()
        Return Result_
    End Function
    ''' <summary>
    ''' Performs the same existence test as CanEdit, with a delete-specific message. A True result
    ''' does not guarantee Delete_ will succeed, since no other rule is checked here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        PublicVariables.Err_.ClearErr()
        Dim ReturnTable_ As DataTable = Select_By_RowID(RowID_)
        If ReturnTable_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If
        If (Result_ = False) And (IsShowErrMsg_ = True) Then PublicVariables.Err_.MsgErr()
        Return Result_
    End Function
#End Region
#End Region

End Class
End Namespace
