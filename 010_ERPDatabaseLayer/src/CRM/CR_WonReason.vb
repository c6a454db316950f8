Option Strict Off
Option Explicit On

Imports ERP_Common

Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_WonReason table for the company held in
''' PublicVariables.CurrentCompanyInfo_, and exposes the column names as constants so callers and
''' the SQL built here share one spelling. Insert_, Update_, Update_SortIndex and Delete_ run on the
''' Connection and Transaction the caller supplies, so several writes can share one transaction. The
''' select, sort-index and uniqueness methods instead open their own connection from
''' PublicVariables.CnString and close it before returning. No method lets an exception escape: each
''' records the message, number and method name in PublicVariables.Err_ and returns False, an empty
''' table or a default value. CanEdit and CanDelete clear Err_ and then use Select_By_RowID to check
''' that the row still exists.
''' </summary>
Public Class CR_WonReason

    ''' <summary>
    ''' Prefix for ErrRutine, so each recorded error names the class path followed by the method,
    ''' e.g. ERP_DatabaseLayer.CRM.CR_WonReason.Insert_.
    ''' </summary>
    Private Const ClassFullName_ = "ERP_DatabaseLayer.CRM.CR_WonReason."

    Public Const TableName_ = "CR_WonReason"

    Public Const RowID = "RowID"
    Public Const GN_Company_ID = "GN_Company_ID"
    Public Const RowName = "RowName"
    Public Const RowNameEn = "RowNameEn"
    Public Const SortIndex = "SortIndex"
    Public Const IsActive = "IsActive"
    Public Const RowDesc = "RowDesc"
    Public Const InsertedBy = "InsertedBy"
    Public Const UpdatedBy = "UpdatedBy"
    Public Const FDateInsert = "FDateInsert"
    Public Const FDateUpdate = "FDateUpdate"
    Public Const FTimeInsert = "FTimeInsert"
    Public Const FTimeUpdate = "FTimeUpdate"
    Public Const InsertServerDateTime = "InsertServerDateTime"
    Public Const UpdateServerDateTime = "UpdateServerDateTime"
    Public Const RowUpdateVersion = "RowUpdateVersion"
    Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

    ''' <summary>
    ''' Set by the caller and only borrowed. No method here opens, commits, rolls back or closes
    ''' them, and only the four write methods use them.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Set them before calling a write method; the
    ''' select methods work without them.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function Insert_(ByVal RowName_ As String,
                            ByVal RowNameEn_ As String,
                            ByVal SortIndex_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False unless ExecuteNonQuery completes, so any failure yields False, with the
        ' details in PublicVariables.Err_.
        Dim Ret_ As Boolean = False

        ' Created up front so the Finally block has an object to dispose even if an exception
        ' occurs before the builder returns. The builder's command then replaces this one.
        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            ' Company and user come from session state, not from the caller, so every inserted row
            ' is stamped with the logged-in company and user.
            Dim LoginCompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Parallel arrays: item i of _Values is written to column i of _Fields, so both must
            ' keep the same length and order. RowID, IsActive, InsertServerDateTime and
            ' RowUpdateVersion are not written here.
            Dim _Fields() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc,
                                       InsertedBy, FDateInsert, FTimeInsert,
                                       UniqueIdentifierValue}
            Dim _Values() As Object = {LoginCompanyID_, RowName_, RowNameEn_, SortIndex_, RowDesc_,
                                       CurrentUserID_, FDateInsert_, FTimeInsert_,
                                       UniqueIdentifierValue_}

            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _Fields, _Values)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            ' The affected row count is ignored; success means only that no exception occurred.
            SqlCmd.ExecuteNonQuery()

            Ret_ = True

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Joins the Visual Basic Err number and the SqlException ErrorCode as
                ' "number/code", so ErrNumber is text here but a plain number in the general
                ' handler below.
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
            SqlCmd.Dispose()
        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Overwrites every editable column of one row chosen by RowID, and stamps the updating user,
    ''' local date and time, and server time. GN_Company_ID is not part of the filter, so RowID_
    ''' alone picks the row.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long,
                            ByVal RowName_ As String,
                            ByVal RowNameEn_ As String,
                            ByVal SortIndex_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal IsActive_ As Boolean) As Boolean

        Dim Ret_ As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL expressions tagged with the <<Sql_Keyword>> marker for
            ' SQL_Builder, not literals. The server time comes from GETDATE(), and the version is
            ' computed from the column's current value, so 4 becomes 5.
            Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim _Fields() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc,
                                       UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim _Values() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_,
                                       CurrentUserID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The filter refers to @RowID, which this call does not supply; it is added to the
            ' command two lines below, and the command cannot run without it.
            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _Fields, _Values, "(" & RowID & " = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            SqlCmd.ExecuteNonQuery()

            Ret_ = True

        Catch ex As SqlClient.SqlException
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
            SqlCmd.Dispose()
        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Writes only SortIndex, leaving the user, date, server time and version columns untouched. A
    ''' caller can pair it with Select_RowIDsFor_RenumberSortIndex to renumber rows one by one.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long,
                                     ByVal SortIndex_ As Decimal) As Boolean

        Dim Ret_ As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            Dim _Fields() As Object = {SortIndex}
            Dim _Values() As Object = {SortIndex_}

            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _Fields, _Values, "(" & RowID & " = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_

            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            SqlCmd.ExecuteNonQuery()

            Ret_ = True

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            SqlCmd.Dispose()
        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Deletes by RowID alone; SQL_Builder turns the single field/value pair into the delete
    ''' filter. A RowID that matches no row raises no exception, so the method still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Ret_ As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            Dim _Fields() As Object = {RowID}
            Dim _Values() As Object = {RowID_}

            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _Fields, _Values)
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_

            SqlCmd.ExecuteNonQuery()

            Ret_ = True

        Catch ex As SqlClient.SqlException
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
            SqlCmd.Dispose()

        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Returns the row with the given RowID, or an empty DataTable when none matches or the query
    ''' fails. CanEdit and CanDelete treat both cases as "not found", and only PublicVariables.Err_
    ''' tells them apart. The company is not checked.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dst As New DataSet
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sqlcn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            ' Opened here and closed in Finally, independently of Connection_ and Transaction_.
            Sqlcn.Open()

            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @RowID")
            SqlCmd.Connection = Sqlcn
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(Dst)

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            SqlCmd.Dispose()
            SqlDa.Dispose()
            If Sqlcn.State = ConnectionState.Open Then Sqlcn.Close()
        End Try

        ' Fill adds no table when the query fails first, so this guard returns an empty table
        ' instead of failing on Tables(0).
        If Dst.Tables.Count = 0 Then Return New DataTable
        Return Dst.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's rows with the names of the inserting and updating users. Rows
    ''' are filtered by IsActive_ and Where_, and sorted by SortFileds_, or by SortIndex when
    ''' SortFileds_ is blank.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive,
                               ByVal Where_ As String,
                               ByVal SortFileds_ As String) As DataTable

        Dim Dst As New DataSet
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sqlcn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            Dim Where_IsActive_ = ""

            ' Any value other than Active or DeActive, including All, adds no IsActive condition.
            Select Case IsActive_
                Case Enums.IsActive.All
                    Where_IsActive_ = ""
                Case Enums.IsActive.Active
                    Where_IsActive_ = "and (A." & IsActive & "=1)"
                Case Enums.IsActive.DeActive
                    Where_IsActive_ = "and (A." & IsActive & "=0)"
            End Select

            Dim Str_Select = ""
            Str_Select = Str_Select & "SELECT A.*" & vbCrLf

            ' Adds InsertedBy_N and UpdatedBy_N from SC_UserInfo. LEFT JOIN keeps rows whose user
            ' is missing or whose UpdatedBy is null, giving them a null name.
            Str_Select = Str_Select & ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf
            Str_Select = Str_Select & ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf

            Str_Select = Str_Select & "FROM " & TableName_ & " A " & vbCrLf

            Str_Select = Str_Select & "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
            Str_Select = Str_Select & "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf

            ' WHERE (1=1) lets every later condition start with AND, whether or not an earlier
            ' optional one was added.
            Str_Select = Str_Select & "WHERE (1=1)" & vbCrLf
            Str_Select = Str_Select & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf

            Str_Select = Str_Select & Where_IsActive_ & vbCrLf

            Dim StrSql = ""

            ' Setting this isolation level at the start of the batch lets the read go ahead
            ' without waiting on rows other transactions have locked, at the price of possibly
            ' returning uncommitted data.
            StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql = StrSql & "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ and SortFileds_ name computed columns such as
            ' InsertedBy_N, which the inner WHERE cannot see.
            StrSql = StrSql & "(" & Str_Select & ")Q" & vbCrLf

            StrSql = StrSql & "WHERE (1=1) " & vbCrLf

            ' Where_ is added as raw SQL after WHERE (1=1), so it must be empty or start with AND,
            ' and it may use only columns of Q, e.g. "AND IsActive = 1".
            StrSql = StrSql & Where_ & vbCrLf

            ' SortFileds_ must not be Nothing, since Trim is called on it; otherwise the exception
            ' is caught and an empty table is returned.
            If SortFileds_.Trim.Length > 0 Then
                StrSql = StrSql & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                StrSql = StrSql & "ORDER BY " & SortIndex & " ASC" & vbCrLf

            End If

            StrSql = StrSql & vbCrLf

            Sqlcn.Open()

            SqlCmd.Connection = Sqlcn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = StrSql
            SqlCmd.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(Dst)

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            SqlCmd.Dispose()
            SqlDa.Dispose()
            If Sqlcn.State = ConnectionState.Open Then Sqlcn.Close()
        End Try

        If Dst.Tables.Count = 0 Then Return New DataTable
        Return Dst.Tables(0)

    End Function

    ''' <summary>
    ''' Filters and sorts like Select_All, but Q holds only RowID and SortIndex, so Where_ and
    ''' SortFileds_ may use only those two columns. The user joins add no columns here, and errors
    ''' are recorded under the name Select_RowIDs.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive,
                                                       ByVal Where_ As String,
                                                       ByVal SortFileds_ As String) As DataTable

        Dim Dst As New DataSet
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sqlcn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            Dim Where_IsActive_ = ""

            Select Case IsActive_
                Case Enums.IsActive.All
                    Where_IsActive_ = ""
                Case Enums.IsActive.Active
                    Where_IsActive_ = "and (A." & IsActive & "=1)"
                Case Enums.IsActive.DeActive
                    Where_IsActive_ = "and (A." & IsActive & "=0)"
            End Select

            Dim Str_Select = ""
            Str_Select = Str_Select & "SELECT A." & RowID & ", A." & SortIndex & " " & vbCrLf
            Str_Select = Str_Select & "FROM " & TableName_ & " A " & vbCrLf
            Str_Select = Str_Select & "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
            Str_Select = Str_Select & "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf
            Str_Select = Str_Select & "WHERE (1=1)" & vbCrLf
            Str_Select = Str_Select & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Str_Select = Str_Select & Where_IsActive_ & vbCrLf

            Dim StrSql = ""
            StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql = StrSql & "SELECT * FROM " & vbCrLf
            StrSql = StrSql & "(" & Str_Select & ")Q" & vbCrLf
            StrSql = StrSql & "WHERE (1=1) " & vbCrLf
            StrSql = StrSql & Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                StrSql = StrSql & "ORDER BY " & SortFileds_ & vbCrLf
            Else
                StrSql = StrSql & "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If

            StrSql = StrSql & vbCrLf

            Sqlcn.Open()

            SqlCmd.Connection = Sqlcn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = StrSql
            SqlCmd.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

            SqlDa.SelectCommand = SqlCmd
            SqlDa.Fill(Dst)

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            SqlCmd.Dispose()
            SqlDa.Dispose()
            If Sqlcn.State = ConnectionState.Open Then Sqlcn.Close()
        End Try

        If Dst.Tables.Count = 0 Then Return New DataTable
        Return Dst.Tables(0)

    End Function

    ''' <summary>
    ''' Returns one more than the company's largest SortIndex, or 1 when the company has no rows,
    ''' because ISNULL turns the empty MAX into 0. For sort indexes 1, 2 and 5 the result is 6.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal

        ' Held as Long, so a fractional result is rounded by CLng. For example, MAX 2.5 gives 3.5,
        ' which banker's rounding turns into 4. The value stays 1 when the query fails.
        Dim Ret_ As Long = 1
        Dim Sqlcn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd = New SqlClient.SqlCommand

        Try

            Dim StrSql = ""

            StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql = StrSql & "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbCrLf
            StrSql = StrSql & "FROM " & TableName_ & " A" & vbCrLf
            StrSql = StrSql & "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            StrSql = StrSql & vbCrLf
            Sqlcn.Open()

            SqlCmd.Connection = Sqlcn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = StrSql
            SqlCmd.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

            ' 1D is passed to GetNumericValue as the fallback for the scalar, matching the
            ' starting value of Ret_.
            Ret_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 1D))

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            SqlCmd = Nothing
            If Sqlcn.State = ConnectionState.Open Then Sqlcn.Close()
        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has a RowName equal to RowName_ or to
    ''' either of the forms GetFarsi and GetArabic return for it. The row with RowID_ is left out,
    ''' so a row being edited does not clash with itself. Any failure returns False, the same as
    ''' "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean

        Dim Ret_ As Boolean = False
        Dim Sqlcn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd = New SqlClient.SqlCommand

        Try

            Dim StrSql = ""

            StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql = StrSql & "SELECT COUNT(*) " & vbCrLf
            StrSql = StrSql & "FROM " & TableName_ & " A" & vbCrLf
            StrSql = StrSql & "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbCrLf

            ' The three alternatives treat a name stored in any of the three computed spellings as
            ' taken.
            StrSql = StrSql & "AND ((A.RowName = @RowName)" & vbCrLf
            StrSql = StrSql & "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            StrSql = StrSql & "OR (A.RowName = @RowName_Arabic))" & vbCrLf

            ' For a new row, pass a RowID that no row has, so this condition excludes nothing.
            StrSql = StrSql & "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            StrSql = StrSql & vbCrLf

            Sqlcn.Open()

            SqlCmd.Connection = Sqlcn
            ' Timeout in seconds for this count.
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = StrSql

            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))

                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            ' The count is read with a fallback of 0, and any count above 0 means the name is
            ' taken.
            If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 0D)) = 0 Then
                Ret_ = True
            Else
                Ret_ = False
            End If

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            SqlCmd = Nothing
            If Sqlcn.State = ConnectionState.Open Then Sqlcn.Close()
        End Try

        Return Ret_

    End Function


    ''' <summary>
    ''' Clears PublicVariables.Err_, then reports whether the row still exists. When it does not,
    ''' ErrDesc gets a fixed message. If the lookup itself failed, ErrNumber and ErrRutine keep the
    ''' values Select_By_RowID recorded.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long,
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Ret_ As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Ret_ = True
        End If

        ' The And evaluates both Booleans; MsgErr runs only when the row is missing and
        ' IsShowErrMsg_ is True.
        If Not Ret_ And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If

        Return Ret_

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, differing only in the fixed message text stored in ErrDesc.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long,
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

End Class
End Namespace
