Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary

Namespace QuameFen
''' <summary>
''' Reads and writes rows of SK_CertificatePatternTables, each tied to the current company and to
''' one certificate pattern and placed by a TableOrder number. The write methods run on the
''' Connection and Transaction the caller hands in, stamp audit columns from the current user and
''' company, and on any exception record it in PublicVariables.Err_ and return False instead of
''' throwing. The read methods open their own connection from PublicVariables.CnString, record
''' errors the same way and then rethrow. A caller typically takes a TableOrder from
''' Get_New_TableOrder, checks it with IsUnique_TableOrder, and checks that the row still exists
''' with CanEdit or CanDelete before calling Update_ or Delete_.
''' </summary>
Public Class SK_CertificatePatternTables
    ''' <summary>
    ''' Prefix for ErrRutine, so a recorded error names this class and the failing method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificatePatternTables."

    ''' <summary>
    ''' Table and column names used to build commands; callers can also use them to read columns
    ''' from the returned DataTables.
    ''' </summary>
    Public Const TableName_ As String = "SK_CertificatePatternTables"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SK_CertificatePattern_ID As String = "SK_CertificatePattern_ID"
    Public Const TableOrder As String = "TableOrder"
    Public Const LevelCount As String = "LevelCount"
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

    ''' <summary>
    ''' Shared by Insert_, Update_ and Delete_ only; the select and check methods declare their own
    ''' local connection and ignore these.
    ''' </summary>
    Dim Transaction_ As SqlTransaction
    Dim Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Insert_, Update_ and Delete_ need both values set, here or through the properties, with an
    ''' open connection. If that connection has a pending local transaction, ADO.NET rejects a
    ''' command whose Transaction isn't that one.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' With this constructor the Connection property must be set before any write method runs.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Insert,Update,Delete,Select,..."
    ''' <summary>
    ''' Returns True once the insert executes without an exception; the affected row count isn't
    ''' checked. IsActive, the server timestamp columns and RowUpdateVersion aren't in the column
    ''' list, so their values come from whatever the table supplies on insert.
    ''' </summary>
    Public Function Insert_( _
                ByVal SK_CertificatePattern_ID_ As Int64, _
                ByVal TableOrder_ As Int64, _
                ByVal LevelCount_ As Int32, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String _
    ) As Boolean

        Dim Ret_ As Boolean = False

        ' This command object is replaced by the one the builder returns; if the builder throws
        ' first, this is the one Finally disposes.
        Dim Command_ As New SqlCommand
        Try
            ' Company and inserting user come from the session in PublicVariables, not from the
            ' caller, so a row is always filed under the current company.
            Dim CurrentCompanyInfo_RowID As Int32 = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim CurrentUserInfo_RowID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim UTIL_FDateInsert As String = FarsiDate.strFarsiDate
            Dim UTIL_FTimeInsert As String = MyFormatTime()

            ' Names and values are matched by position, so both arrays must keep the same order
            ' and length.
            Dim _ColumnNames() As Object = {GN_Company_ID, SK_CertificatePattern_ID, TableOrder, LevelCount, RowDesc, _
            InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim _ColumnValues() As Object = {CurrentCompanyInfo_RowID, SK_CertificatePattern_ID_, TableOrder_, LevelCount_, RowDesc_, _
            CurrentUserInfo_RowID, UTIL_FDateInsert, UTIL_FTimeInsert, UniqueIdentifierValue_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _ColumnNames, _ColumnValues)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            Command_.ExecuteNonQuery()
            Ret_ = True
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Only LevelCount, IsActive, RowDesc and the audit columns change; the company, pattern and
    ''' TableOrder of a row are never rewritten here. Returns True only when at least one row
    ''' matched RowID_.
    ''' </summary>
    Public Function Update_( _
            ByVal RowID_ As Int64, _
            ByVal LevelCount_ As Int32, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean _
          ) As Boolean

        Dim Ret_ As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            Dim CurrentUserInfo_RowID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim UTIL_FDateUpdate As String = FarsiDate.strFarsiDate
            Dim UTIL_FTimeUpdate As String = MyFormatTime()
            ' These two values hold SQL expression text rather than client values, so the update
            ' time comes from the server clock and RowUpdateVersion rises by one per update, based
            ' on the stored value.
            Dim SERVER_UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim SERVER_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim _ColumnNames() As Object = {LevelCount, IsActive, RowDesc, _
            UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim _ColumnValues() As Object = {LevelCount_, IsActive_, RowDesc_, _
            CurrentUserInfo_RowID, UTIL_FDateUpdate, UTIL_FTimeUpdate, SERVER_UpdateServerDateTime, SERVER_RowUpdateVersion}
            ' The filter names the @RowID parameter, which is added after the builder returns;
            ' adding it before execution is what binds the filter.
            Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _ColumnNames, _ColumnValues, "(" & RowID & " = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            If Command_.ExecuteNonQuery > 0 Then
                Ret_ = True
            End If
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Returns True only when at least one row was removed; a RowID that matches nothing gives
    ''' False with no error recorded.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Ret_ As Boolean = False

        Dim Command_ As New SqlCommand
        Try
            ' The one name/value pair here is what the builder turns into the delete condition.
            Dim _ColumnNames() As Object = {RowID}
            Dim _ColumnValues() As Object = {RowID_}
            Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _ColumnNames, _ColumnValues)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            If Command_.ExecuteNonQuery > 0 Then
                Ret_ = True
            End If
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Runs on a new connection from PublicVariables.CnString, outside any Transaction set on this
    ''' object. Returns all columns of the matching row, or an empty table when none matches; errors
    ''' are recorded and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ret_ As New DataSet()

        Dim SqlDataAdapter_ As New SqlDataAdapter
        ' This local hides the Connection_ field for the rest of the method.
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try
            Connection_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            SqlDataAdapter_.SelectCommand = Command_
            SqlDataAdapter_.Fill(Ret_)
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            ' The connection is closed here whether the fill succeeded or threw.
            Command_.Dispose()
            SqlDataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Ret_.Tables(0)
    End Function
    ''' <summary>
    ''' Lists rows of one pattern in the current company, with the inserting and updating users'
    ''' names added as InsertedBy_N and UpdatedBy_N. Where_ is appended unchanged after "WHERE
    ''' (1=1)" of the outer query, so it must be empty or begin with AND, and may use the added name
    ''' columns.
    ''' </summary>
    Public Function Select_All( _
            ByVal IsActive_ As ERP_Common.Enums.IsActive, _
            ByVal SK_CertificatePattern_ID_ As Int64, _
            ByVal Where_ As String _
          ) As DataTable

        Dim Ret_ As New DataSet()

        Dim SqlDataAdapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try
            ' Any IsActive_ value outside the three cases leaves this empty, which gives the same
            ' result as All.
            Dim strIsActive_ As String = ""

            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive_ = ""
                Case Enums.IsActive.JustActive
                    strIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.JustDeactive
                    strIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim _SelectText_1 As String = ""
            _SelectText_1 &= "SELECT A.*" & vbCrLf
            _SelectText_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            _SelectText_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _SelectText_1 &= "FROM SK_CertificatePatternTables A " & vbCrLf
            ' LEFT JOINs keep a row even when its InsertedBy or UpdatedBy has no matching user,
            ' with the name columns then NULL.
            _SelectText_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SelectText_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            _SelectText_1 &= "WHERE (1=1)" & vbCrLf
            _SelectText_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SelectText_1 &= "AND (A.SK_CertificatePattern_ID = @SK_CertificatePattern_ID)" & vbCrLf
            _SelectText_1 &= strIsActive_ & vbCrLf
            _SelectText_1 &= vbCrLf

            Dim Str_SQL_ As String = ""
            ' Reads without waiting on other sessions' locks, so rows from uncommitted
            ' transactions can appear.
            Str_SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_SQL_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ filter on the computed name columns as
            ' well as on table columns.
            Str_SQL_ &= "(" & _SelectText_1 & ")" & "Q" & vbCrLf
            Str_SQL_ &= "WHERE (1=1) " & vbCrLf
            Str_SQL_ &= Where_ & vbCrLf
            Str_SQL_ &= vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Str_SQL_
            With Command_
                ' Company and pattern go in as parameters; only the IsActive fragment and Where_
                ' are part of the text.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePattern_ID", SK_CertificatePattern_ID_)
            End With
            SqlDataAdapter_.SelectCommand = Command_
            SqlDataAdapter_.Fill(Ret_)
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            SqlDataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Ret_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the same company and pattern has TableOrder_. RowID_
    ''' excludes the row being edited from the count; for a new row pass a RowID that matches
    ''' nothing. Example: rows (RowID 7, order 3) and (RowID 9, order 4); checking order 3 with
    ''' RowID_ 7 counts 0 and returns True, with RowID_ 9 counts 1 and returns False. Any error
    ''' leaves the result False.
    ''' </summary>
    Public Function IsUnique_TableOrder( _
            ByVal SK_CertificatePattern_ID_ As Int64, _
            ByVal TableOrder_ As Int64, _
            ByVal RowID_ As Int64 _
        ) As Boolean
        Dim Ret_ As Boolean = False

        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim _SelectText_1 As String = ""
            _SelectText_1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SelectText_1 &= "SELECT COUNT(*) " & vbCrLf
            _SelectText_1 &= "FROM SK_CertificatePatternTables A" & vbCrLf
            _SelectText_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SelectText_1 &= "AND (A.SK_CertificatePattern_ID = @SK_CertificatePattern_ID)" & vbCrLf
            _SelectText_1 &= "AND (A.TableOrder = @TableOrder)" & vbCrLf
            _SelectText_1 &= "AND (A.RowID <> @RowID)" & vbCrLf
            _SelectText_1 &= "" & vbCrLf

            Connection_.Open()
            With Command_
                .Connection = Connection_
                ' Timeout is in seconds.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SelectText_1
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@SK_CertificatePattern_ID", SK_CertificatePattern_ID_)
                    .AddWithValue("@TableOrder", TableOrder_)
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            ' The count is read through GetNumericValue with 0 as its second argument; only an
            ' exact 0 is unique.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                Ret_ = True
            Else
                Ret_ = False
            End If
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_TableOrder"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_TableOrder"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Suggests the next TableOrder for a pattern as its highest order plus one. Example: orders 1,
    ''' 2 and 5 give 6; a pattern with no rows gives ISNULL(NULL,0) + 1 = 1. On any error the
    ''' initial 1 is returned. The dirty read means two callers at once can get the same number,
    ''' which IsUnique_TableOrder can catch before saving.
    ''' </summary>
    Public Function Get_New_TableOrder( _
            ByVal SK_CertificatePattern_ID_ As Int64 _
        ) As Int64
        Dim Ret_ As Int64 = 1

        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim _SelectText_1 As String = ""
            _SelectText_1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SelectText_1 &= "SELECT ISNULL(MAX(A.TableOrder),0) + 1" & vbCrLf
            _SelectText_1 &= "FROM SK_CertificatePatternTables A" & vbCrLf
            _SelectText_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SelectText_1 &= "AND (A.SK_CertificatePattern_ID = @SK_CertificatePattern_ID)" & vbCrLf
            _SelectText_1 &= "" & vbCrLf

            Connection_.Open()
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SelectText_1
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@SK_CertificatePattern_ID", SK_CertificatePattern_ID_)
                End With
            End With

            Ret_ = CLng(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 1))
        Catch SqlExcept As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & SqlExcept.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_TableOrder"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_New_TableOrder"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Ret_
    End Function

    ''' <summary>
    ''' Only checks that the row still exists. Err_ is cleared first, so after a True result it
    ''' holds no stale error. Exceptions from Select_By_RowID aren't caught here and reach the
    ''' caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret_ As Boolean = False

        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Ret_ = True
        End If
        ' The message is shown only when asked for; otherwise the caller can read it from Err_.
        If Not Ret_ And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Ret_
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit, with a not-found message that names deletion; no dependent
    ''' records are checked before a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret_ As Boolean = False

        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Ret_ = True
        End If
        If Not Ret_ And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Ret_
    End Function
#End Region

End Class
End Namespace
