Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Workflow
''' <summary>
''' Keeps the WF_Workflow table. Insert_, Update_ and Delete_ run on the Connection and Transaction
''' supplied by the caller and report failure only by returning False. The Select methods and
''' IsUnique_RowName open their own connection, and every query is limited to the current company.
''' </summary>
Public Class WF_Workflow

    Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_Workflow."

    ''' <summary>
    ''' These constants are the table and column names. They are handed to SQL_Builder as the column
    ''' side of field/value pairs.
    ''' </summary>
    Public Const TableName_ As String = "WF_Workflow"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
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

#Region "بخش خصوصی"
    'این قسمت زمانی که بخواهیم تغییرات در بیش از یک جدول در یک تراکنش انجام گیرد استفاده می شود
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this transaction to their commands, so several tables
    ''' can be written and then committed or rolled back together by the caller.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    'این قسمت زمانی که بخواهیم تغییرات در بیش از یک جدول در یک تراکنش انجام گیرد استفاده می شود
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' This connection must be assigned and open before any write method is called. The read
    ''' methods declare a local Connection_ that hides this field, so they do not use it.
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
    ''' The transaction must belong to the given connection. Otherwise ExecuteNonQuery throws, and
    ''' the write method returns False.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        'این قسمت زمانی که بخواهیم تغییرات در بیش از یک جدول در یک تراکنش انجام گیرد استفاده می شود
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, but
    ''' writes need both properties set first.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Company and user come from PublicVariables, and the insert date and time come from
    ''' strFarsiDate and MyFormatTime. RowUpdateVersion and the server date columns are not in the
    ''' list, so they are left to the database.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        'این تابع عمل درج را در جدول انجام می دهد و در صورت انجام موفق مقدار صحیح بر می گرداند
        Dim IsDone_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' FrmFld and ToFld are paired by position: GN_Company_ID gets GN_Company_ID_, RowName
            ' gets RowName_, and so on. Adding a column means inserting it at the same index in
            ' both arrays.
            Dim FrmFld() As Object = {GN_Company_ID, RowName, UniqueIdentifierValue, RowDesc, _
                                      InsertedBy, FDateInsert, FTimeInsert}
            Dim ToFld() As Object = {GN_Company_ID_, RowName_, UniqueIdentifierValue_, RowDesc_, _
                                     InsertedBy_, FDateInsert_, FTimeInsert_}

            ' Command_ is replaced by the command the builder returns, and that command is the one
            ' executed and disposed.
            Command_ = SQL_Builder.Build_Insert_Command(TableName_, FrmFld, ToFld)

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            ' Success means at least one row was affected. Exceptions are caught and recorded in
            ' Err_ but not rethrown, so the caller learns of a failure only through the False
            ' return value.
            If Command_.ExecuteNonQuery() > 0 Then
                'اگر تمام محاسبات مقدار صحیح بازگشتی داشت عمل درج به طور کامل انجام شده است و تراکنش قبول می شود
                IsDone_ = True
            End If

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return IsDone_
    End Function

    ''' <summary>
    ''' Writes the name, description, active flag and update audit fields of one row, found by
    ''' RowID_. Insert-time columns and GN_Company_ID are left unchanged.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        'این تابع عمل به روز کردن رکورد انجام می دهد و در صورت اجرای موفق مقدار صحیح بر می گرداند
        Dim IsDone_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()


            'جهت استفاده از زمان سرور و افزایش نسخه ردیف
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FrmFld() As Object = {RowName, RowDesc, IsActive, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ToFld() As Object = {RowName_, RowDesc_, IsActive_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text names @RowID, but the builder is not given its value, so the
            ' parameter is added to the returned command afterwards.
            Command_ = SQL_Builder.Build_Update_Command(TableName_, FrmFld, ToFld, "(RowID = @RowID)")

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' A RowID_ that matches no row affects 0 rows and returns False, just as an error
            ' does.
            If Command_.ExecuteNonQuery() > 0 Then
                'اگر تمام محاسبات مقدار صحیح بازگشتی داشت عمل درج به طور کامل انجام شده است و تراکنش قبول می شود
                IsDone_ = True
            End If

        Catch ex As SqlException
            ' در هر صورت ما از تراکنش استفاده خواهیم کرد بنابراین نیاز به بازگشت به حالت قبل نداریم
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return IsDone_
    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_, passing the column/value pair to SQL_Builder. The
    ''' command runs on the shared Connection and Transaction.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        'این تابع عمل حذف رکورد را انجام می دهد و در صورت اجرای موفق مقدار صحیح بر می گرداند
        Dim IsDone_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim FrmFld() As Object = {RowID}
            Dim ToFld() As Object = {RowID_}

            Command_ = SQL_Builder.Build_Delete_Command(TableName_, FrmFld, ToFld)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' Deleting a RowID that is already gone affects 0 rows, so the method returns False.
            If Command_.ExecuteNonQuery() > 0 Then
                'اگر تمام محاسبات مقدار صحیح بازگشتی داشت عمل درج به طور کامل انجام
                'شده است و تراکنش قبول می شود
                IsDone_ = True
            End If

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return IsDone_
    End Function

    ''' <summary>
    ''' Runs on its own new connection, outside the instance's Transaction. A RowID that matches no
    ''' row gives a table with no rows, not an error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        'این تابع در صورتی که موفق به اجرای دستور شودد یک دیتا تیبل بر می گرداند
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Command_ As New SqlClient.SqlCommand
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Try
            Connection_.Open()

            ' The filter RowID = @RowID is passed to the builder, and its parameter is bound on
            ' the next lines.
            Command_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Command_.Connection() = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' IsActive_ picks the IsActive filter: Yes adds IsActive=1, No adds IsActive=0, and All or any
    ''' other value adds nothing. Where_ is applied to the outer derived table, so it can also use
    ''' InsertedBy_N and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        'این تابع در صورتی که موفق به اجرای دستور شودد یک دیتا تیبل بر می گرداند
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Command_ As New SqlClient.SqlCommand
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Try
            Dim IsActiveStr_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr_ = ""
                Case ERP_Common.Enums.IsActive.Yes
                    IsActiveStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActiveStr_ = "and (A.IsActive=0)"
            End Select

            Dim Sql_ As String = ""
            ' Every workflow column comes back, plus the names of the inserting and updating
            ' users. A user id with no SC_UserInfo row gives a null name.
            Sql_ &= "SELECT A.*" & vbNewLine
            Sql_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Sql_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            Sql_ &= "FROM WF_Workflow A " & vbNewLine
            Sql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_ &= IsActiveStr_ & vbNewLine

            Dim qSql_ As String = ""
            ' Reads without waiting on locks, as the report does. Where_ must be empty or begin
            ' with AND/OR because it follows WHERE (1=1).
            qSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            qSql_ &= "SELECT * FROM " & vbNewLine
            qSql_ &= "(" & Sql_ & ")Q" & vbNewLine
            qSql_ &= "WHERE (1=1) " & vbNewLine
            qSql_ &= Where_ & vbNewLine
            qSql_ &= "" & vbNewLine
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = qSql_
            Command_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Counts workflows in the current company whose RowName equals the given name, or its GetFarsi
    ''' or GetArabic form, leaving out RowID_. When an existing record is checked, passing its own
    ''' RowID stops it from matching itself.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim IsUnique_ As Boolean = False
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT COUNT(*) " & vbNewLine
            Sql_ &= "FROM WF_Workflow A" & vbNewLine
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The three name tests are grouped in parentheses so the company and RowID conditions
            ' apply to each of them.
            Sql_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            Sql_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            Sql_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            Sql_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            Sql_ &= "" & vbNewLine

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Sql_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' A null scalar becomes 0 through GetNumericValue. Any count above zero means the name
            ' is taken, so a count of 1 returns False.
            Dim Count_ As Long = Convert.ToInt64(GetNumericValue(Command_.ExecuteScalar(), 0D))

            If Count_ = 0 Then
                IsUnique_ = True
            Else
                IsUnique_ = False
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return IsUnique_
    End Function

End Class
End Namespace
