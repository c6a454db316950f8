#Region "Option"
Option Strict On
Option Explicit On
Option Infer Off
#End Region

#Region "Imports"
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
#End Region

Namespace General
    ''' <summary>
    ''' Data access for the GN_TitleType table. Writes (insert, update, sort-index update, delete)
    ''' run on the Connection and Transaction the caller supplies. Reads and checks open their own
    ''' short-lived connection from CnString, so they run outside that transaction. Every query that
    ''' touches the table by company is scoped to CurrentCompanyInfo_.RowID.
    ''' </summary>
    Public Class GN_TitleType

#Region "Const"
        ''' <summary>
        ''' Every name below is a column name; SQL text, field arrays and parameter names are all
        ''' built from these constants, so renaming a column means changing only its constant here.
        ''' </summary>
        Public Const TableName_ As String = "GN_TitleType"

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

#Region "Def"

        ''' <summary>
        ''' Prefix written to Err_.ErrRutine so each logged failure names this class plus the
        ''' method, e.g. "ERP_DatabaseLayer.General.GN_TitleType.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_TitleType."

        ''' <summary>
        ''' Used only by Insert_, Update_, Update_SortIndex and Delete_; the caller must set an open
        ''' connection (and a transaction on it, if one is wanted) before calling them, because
        ''' these methods never open or close it.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

#End Region

#Region "Property"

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

#Region "New"
        ''' <summary>
        ''' Use this constructor for write operations so both members are ready; the parameterless
        ''' one suits callers that only read, since reads build their own connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        Public Sub New()

        End Sub
#End Region

#Region "Insert"
        ''' <summary>
        ''' Adds one row for the current company and user and returns True only if ExecuteNonQuery
        ''' completes; any exception is recorded in Err_ and swallowed, so callers must check the
        ''' result rather than expect a throw.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try

                ' Company and inserting user come from the session objects, not parameters, so the
                ' row is always attributed to whoever is logged in when the call runs.
                Dim GN_Company_ID_Value_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim InsertedBy_Value_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateInsert_Value_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' FieldsArray_ and ValuesArray_ are paired by position: the nth column name
                ' receives the nth value, so adding a column means inserting at the same index in
                ' both arrays. IsActive, the server timestamps and RowUpdateVersion are not
                ' supplied here and take whatever the table gives them.
                Dim FieldsArray_ As Object() = New Object() {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim ValuesArray_ As Object() = New Object() {GN_Company_ID_Value_, RowName_, RowNameEn_, SortIndex_, RowDesc_, InsertedBy_Value_, FDateInsert_Value_, FTimeInsert_Value_, UniqueIdentifierValue_}

                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsArray_, ValuesArray_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                ' Runs inside Transaction_ when one is set, so the row only becomes permanent when
                ' the caller commits.
                Command_.ExecuteNonQuery()

                Result_ = True

            Catch ex As SqlException
                ' SQL errors record both the VB Err.Number and the provider ErrorCode as
                ' "number/code"; other exceptions record only Err.Number and Err.Description.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                ' Disposes whichever command Command_ holds at this point: the builder's command
                ' on success, or the initial empty one if the builder itself threw.
                Command_.Dispose()

            End Try
            Return Result_
        End Function

#End Region

#Region "Update"
        ''' <summary>
        ''' Overwrites the editable fields and audit columns of the row with RowID_; returns True
        ''' when at least one row changed, so a missing RowID gives False with no error set in Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim UpdatedBy_Value_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values carry the <<Sql_Keyword>> marker rather than plain data, so
                ' they are meant for the builder to treat as SQL expressions. The row then gets
                ' the server's time and its version goes up by one (5 becomes 6), instead of
                ' literal text being stored.
                Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsArray_ As Object() = New Object() {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim ValuesArray_ As Object() = New Object() {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_Value_, FDateUpdate_Value_, FTimeUpdate_Value_, UpdateServerDateTime_Value_, RowUpdateVersion_Value_}

                ' The WHERE text becomes "(RowID = @RowID)"; the builder is given only the
                ' placeholder, so the matching parameter has to be added afterwards.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @" & RowID & ")")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                ' Must be added before ExecuteNonQuery, otherwise the @RowID placeholder in the
                ' WHERE clause has no value and the command fails.
                Command_.Parameters.AddWithValue("@" & RowID, RowID_)
                Dim UpdateCount_ As Integer = Command_.ExecuteNonQuery
                If UpdateCount_ > 0 Then Result_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Command_.Dispose()

            End Try
            Return Result_
        End Function

#End Region

#Region "Update_SortIndex"
        ''' <summary>
        ''' Changes only SortIndex for one row, leaving the audit columns and RowUpdateVersion
        ''' untouched, so reordering rows does not count as an edit. True means at least one row
        ''' matched.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim FieldsArray_ As Object() = New Object() {SortIndex}
                Dim ValuesArray_ As Object() = New Object() {SortIndex_}

                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @" & RowID & ")")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                Command_.Parameters.AddWithValue("@" & RowID, RowID_)
                Dim UpdateCount_ As Integer = Command_.ExecuteNonQuery
                If UpdateCount_ > 0 Then Result_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Finally
                Command_.Dispose()

            End Try
            Return Result_
        End Function

#End Region

#Region "Delete"
        ''' <summary>
        ''' Deletes by RowID using the builder's delete form, where the field/value arrays describe
        ''' the match condition rather than columns to set; True means at least one row was removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try

                Dim FieldsArray_ As Object() = New Object() {RowID}
                Dim ValuesArray_ As Object() = New Object() {RowID_}

                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsArray_, ValuesArray_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Dim AffectedRows_ As Integer = Command_.ExecuteNonQuery
                If AffectedRows_ > 0 Then Result_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Command_.Dispose()

            End Try
            Return Result_
        End Function

#End Region

#Region "Select"
        ''' <summary>
        ''' Returns every column of the row with RowID_ as a DataTable, which is empty when no row
        ''' matches; this is the existence test CanEdit and CanDelete rely on. No company filter is
        ''' applied here.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As DataSet = New DataSet, DB_Adapter_ As SqlDataAdapter = New SqlDataAdapter
            Dim CN_ As SqlConnection = New SqlConnection(CnString)
            Dim Command_ As SqlCommand = New SqlCommand
            Try
                CN_.Open()
                ' The condition text names the @RowID placeholder, which is filled on the next
                ' lines.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command_.Connection = CN_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                DB_Adapter_.SelectCommand = Command_
                DB_Adapter_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, read failures are recorded in Err_ and then rethrown,
                ' so callers see the exception as well.
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                Command_.Dispose()
                DB_Adapter_.Dispose()
                ' The connection is closed only if Open succeeded; a failed Open leaves it closed
                ' and nothing is left to release.
                If CN_.State = ConnectionState.Open Then CN_.Close()

            End Try
            ' Fill creates the first table of Ds_, and this line is reached only when no exception
            ' was raised, so Tables(0) exists.
            Return Ds_.Tables(0)
        End Function
#End Region

#Region "Select_All"
        ''' <summary>
        ''' Lists the company's rows with creator and editor names, optionally filtered by active
        ''' state. Where_ and SortFileds_ are inserted into the SQL text verbatim.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As DataSet = New DataSet, DB_Adapter_ As SqlDataAdapter = New SqlDataAdapter
            Dim CN_ As SqlConnection = New SqlConnection(CnString)
            Dim Command_ As SqlCommand = New SqlCommand
            Dim SQL_ As String
            Try
                Dim IsActiveQuery_ As String = ""
                ' Turns the enum into an extra condition on the inner query. For example,
                ' JustActive yields "and (A.IsActive=1)", while All adds nothing, so both active
                ' and inactive rows are returned.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case Enums.IsActive.JustActive
                        IsActiveQuery_ = "and (A." & IsActive & "=1)"
                    Case Enums.IsActive.JustDeActive
                        IsActiveQuery_ = "and (A." & IsActive & "=0)"
                End Select

                ' Inner query: the two LEFT JOINs to SC_UserInfo resolve InsertedBy and UpdatedBy
                ' to names. A row whose user is missing or null still appears, with a null
                ' InsertedBy_N or UpdatedBy_N.
                Dim SqlStr_Selected As String = ""
                SqlStr_Selected += "SELECT A.*" & vbNewLine
                SqlStr_Selected += ",U1.RowName AS InsertedBy_N" & vbNewLine
                SqlStr_Selected += ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SqlStr_Selected += "FROM " & TableName_ & " A " & vbNewLine
                SqlStr_Selected += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SqlStr_Selected += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                ' "(1=1)" lets every following condition start with AND regardless of which ones
                ' are present.
                SqlStr_Selected += "WHERE (1=1)" & vbNewLine
                SqlStr_Selected += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlStr_Selected += IsActiveQuery_ & vbNewLine

                SQL_ = ""
                ' Reads with READ UNCOMMITTED, so rows that other sessions have not yet committed
                ' can appear and locks held by writers do not block this query.
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL_ += "SELECT * FROM " & vbNewLine
                ' Wrapping the inner query as derived table Q lets Where_ and SortFileds_ refer to
                ' the computed columns InsertedBy_N and UpdatedBy_N as plain column names.
                SQL_ += "(" & SqlStr_Selected & ")Q" & vbNewLine
                SQL_ += "WHERE (1=1) " & vbNewLine
                ' Where_ follows "WHERE (1=1)" directly, so it must be empty or begin with AND/OR,
                ' e.g. "AND RowName LIKE N'%x%'". A Nothing value concatenates as empty text.
                SQL_ += Where_ & vbNewLine
                ' SortFileds_ must not be Nothing: Trim would throw, and the exception is recorded
                ' and rethrown. Blank or whitespace-only text falls back to ordering by SortIndex
                ' ascending.
                If SortFileds_.Trim.Length > 0 Then
                    SQL_ += "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    SQL_ += "ORDER BY " & SortIndex & " ASC" & vbNewLine
                End If
                SQL_ += vbNewLine

                CN_.Open()
                Command_.Connection = CN_
                Command_.CommandType = CommandType.Text
                Command_.CommandText = SQL_

                ' Only the company ID is passed as a parameter; the IsActive filter, Where_ and
                ' ORDER BY are already part of the command text.
                Command_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                DB_Adapter_.SelectCommand = Command_
                DB_Adapter_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                Command_.Dispose()
                DB_Adapter_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()

            End Try
            Return Ds_.Tables(0)
        End Function
#End Region

#Region "Select_RowIDsFor_RenumberSortIndex"
        ''' <summary>
        ''' Same filtering and ordering contract as Select_All, but returns only RowID and
        ''' SortIndex, the minimal data a caller needs to walk rows in order and rewrite SortIndex
        ''' via Update_SortIndex.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As DataSet = New DataSet, DB_Adapter_ As SqlDataAdapter = New SqlDataAdapter
            Dim CN_ As SqlConnection = New SqlConnection(CnString)
            Dim Command_ As SqlCommand = New SqlCommand
            Dim SQL_ As String
            Try
                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case Enums.IsActive.JustActive
                        IsActiveQuery_ = "and (A." & IsActive & "=1)"
                    Case Enums.IsActive.JustDeActive
                        IsActiveQuery_ = "and (A." & IsActive & "=0)"
                End Select

                Dim SqlStr_Selected As String = ""
                SqlStr_Selected += "SELECT A.RowID, A." & SortIndex & " " & vbNewLine
                SqlStr_Selected += "FROM " & TableName_ & " A " & vbNewLine
                SqlStr_Selected += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SqlStr_Selected += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                SqlStr_Selected += "WHERE (1=1)" & vbNewLine
                SqlStr_Selected += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlStr_Selected += IsActiveQuery_ & vbNewLine

                SQL_ = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL_ += "SELECT * FROM " & vbNewLine
                SQL_ += "(" & SqlStr_Selected & ")Q" & vbNewLine
                SQL_ += "WHERE (1=1) " & vbNewLine
                SQL_ += Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    SQL_ += "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    SQL_ += "ORDER BY " & SortIndex & " ASC" & vbNewLine
                End If
                SQL_ += vbNewLine

                CN_.Open()
                Command_.Connection = CN_
                Command_.CommandType = CommandType.Text
                Command_.CommandText = SQL_

                Command_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                DB_Adapter_.SelectCommand = Command_
                DB_Adapter_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                ' Errors from this method are recorded under the routine name "Select_RowIDs", not
                ' the full method name, which matters when searching error logs.
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw

            Finally
                Command_.Dispose()
                DB_Adapter_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()

            End Try
            Return Ds_.Tables(0)
        End Function
#End Region

#Region "Get_New_SortIndex"
        ''' <summary>
        ''' Returns the next SortIndex for the current company as MAX(SortIndex)+1, so a new row
        ''' goes last. With no rows ISNULL turns the null MAX into 0 and the result is 1. On any
        ''' error the exception is recorded, not rethrown, and the initial value 1 is returned.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal
            Dim Result_ As Long = 1
            Dim CN_ As SqlConnection = New SqlConnection(CnString)
            Dim Command_ As SqlCommand = New SqlCommand
            Try
                Dim SQL_ As String = ""
                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' Because this runs on its own connection with READ UNCOMMITTED, it also counts
                ' rows inserted in the caller's still-open transaction.
                SQL_ += "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbNewLine
                SQL_ += "FROM " & TableName_ & " A" & vbNewLine
                SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL_ += vbNewLine

                CN_.Open()
                Command_.Connection = CN_
                Command_.CommandType = CommandType.Text
                Command_.CommandText = SQL_
                Command_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' CLng rounds half to even: if the largest SortIndex is 7.5 the query yields 8.5
                ' and the result becomes 8, not 9. A null scalar falls back to 1 through
                ' GetNumericValue.
                Result_ = CLng(GetNumericValue(Command_.ExecuteScalar, 1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Finally
                Command_ = Nothing
                If CN_.State = ConnectionState.Open Then CN_.Close()

            End Try
            Return Result_
        End Function
#End Region

#Region "IsUnique_RowName"
        ''' <summary>
        ''' True when no other row of the current company has this name in any of three spellings:
        ''' as given, as returned by GetFarsi, and as returned by GetArabic. The row with RowID_ is
        ''' excluded so that saving an existing row does not clash with itself. On any error the
        ''' result stays False, so a failed check reads as "not unique".
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim CN_ As SqlConnection = New SqlConnection(CnString)
            Dim Command_ As SqlCommand = New SqlCommand
            Try
                Dim SQL_ As String = ""

                SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL_ += "SELECT COUNT(*) " & vbNewLine
                SQL_ += "FROM " & TableName_ & " A" & vbNewLine
                SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' The three equality tests are grouped in one pair of parentheses so the OR
                ' alternatives do not escape the company and RowID conditions around them.
                SQL_ += "AND ((A." & RowName & " = @RowName)" & vbNewLine
                SQL_ += "OR (A." & RowName & " = @RowName_Farsi)" & vbNewLine
                SQL_ += "OR (A." & RowName & " = @RowName_Arabic))" & vbNewLine
                SQL_ += "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
                SQL_ += vbNewLine

                CN_.Open()
                Command_.Connection = CN_
                ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds
                ' before failing.
                Command_.CommandTimeout = 2000
                Command_.CommandType = CommandType.Text
                Command_.CommandText = SQL_
                With Command_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' "@" & RowName produces "@RowName", matching the placeholder written into the
                    ' SQL above.
                    .Parameters.AddWithValue("@" & RowName, RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    ' COUNT(*) always returns a row, so the fallback 0 applies only if the scalar
                    ' cannot be read as a number.
                    Dim ItemCount_ As Long = CLng(GetNumericValue(Command_.ExecuteScalar, 0))
                    If ItemCount_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number.ToString
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

            Finally
                Command_ = Nothing
                If CN_.State = ConnectionState.Open Then CN_.Close()

            End Try
            Return Result_
        End Function
#End Region

#Region "CanEdit"
        ''' <summary>
        ''' Clears Err_ first so that a False result reports only this check's reason. Because
        ''' Select_By_RowID rethrows database errors, a connection failure surfaces as an exception
        ''' here rather than as False.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Err_.ClearErr()

            If (Select_By_RowID(RowID_).Rows.Count = 0) Then
                ' The user-facing message says the selected record was not found in the database,
                ' so it cannot be edited.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Line_Exit_
            End If

            Result_ = True
Line_Exit_:
            ' Shows the message stored in Err_ only when the check failed and the caller asked for
            ' it; with IsShowErrMsg_ False the reason stays in Err_.ErrDesc for the caller to use.
            If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result_
        End Function
#End Region

#Region "CanDelete"
        ''' <summary>
        ''' Mirrors CanEdit with a deletion message; the only rule checked is that the row still
        ''' exists, so no dependent rows are looked for before allowing a delete.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Err_.ClearErr()

            If (Select_By_RowID(RowID_).Rows.Count = 0) Then
                ' The user-facing message says the selected record was not found in the database,
                ' so it cannot be deleted.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Line_Exit_
            End If

            Result_ = True

Line_Exit_:
            If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result_
        End Function
#End Region

    End Class
End Namespace
