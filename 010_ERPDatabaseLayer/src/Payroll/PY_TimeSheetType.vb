Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Payroll

    ''' <summary>
    ''' Data-access class for the attendance-sheet type table (PY_TimeSheetType). It inserts,
    ''' updates and deletes rows through commands built by WelmeviaSQL.SQL_Builder and reads rows
    ''' back as DataTables. The write methods run on the Connection and Transaction the caller
    ''' assigns, so those must be set, and the connection open, before any write is called. The read
    ''' and check methods open their own connection from CnString instead. Every method records
    ''' failures in the shared Err_ object under ClassFullName_ plus its own name. Write and lookup
    ''' methods then return False or "", while the Select methods also rethrow.
    ''' </summary>
    Public Class PY_TimeSheetType

        ''' <summary>
        ''' کلاس لایه دسترسی به اطلاعات- جدول نوع فرم حضور و غیاب
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_TimeSheetType."
        ''' <summary>
        ''' The table name is used by every command built here, both in builder calls and in
        ''' hand-written SQL.
        ''' </summary>
        Public Const TableName_ As String = "PY_TimeSheetType"

#Region "Constructor"

        ''' <summary>
        ''' Only Insert_, Update_ and Delete_ use this transaction. The Select and check methods run
        ''' on their own connections, outside it.
        ''' </summary>
        Public Property [Transaction]() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Private Transaction_ As SqlTransaction

        Public Property [Connection]() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
        Private Connection_ As SqlConnection

        ''' <summary>
        ''' Sets the connection and transaction in one step, so writes can join a transaction the
        ''' caller already controls.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' With this constructor, the Connection and Transaction properties must be assigned before
        ''' any write method is called.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "CRUD- Functions"

        ''' <summary>
        ''' Column names of the table. The builder field lists and the hand-written SQL below rely
        ''' on them matching the schema exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert; Update_ fills the
        ''' update-side columns and RowUpdateVersion.
        ''' </summary>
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

#Region "Add_"

        ''' <summary>
        ''' Returns True only when ExecuteNonQuery completes without an exception. Any failure is
        ''' written to Err_ and swallowed, so callers must check the result and read Err_.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, _
       ByVal UniqueIdentifierValue_ As String) As Boolean
            '*************************************************
            Dim Result_ As Boolean = False
            Dim Comm_ As New SqlCommand

            Try
                ' The company and the user come from the current session, not from parameters, so
                ' the new row always belongs to the logged-in company and user.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' The names and values arrays are paired by position, so reordering one without
                ' the other puts values into the wrong columns. IsActive and RowID are not listed,
                ' so the database supplies their values.
                Dim ListFieldName_() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
                Dim ListFieldValue_() As Object = {GN_Company_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, UserID_, FDateInsert_, FTimeInsert_}
                ' The builder returns a new command, which replaces the one created above. The
                ' Finally block therefore disposes the built command, or the original one if the
                ' builder throws.
                Comm_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ListFieldName_, ListFieldValue_)

                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                ' The row count is not checked. Success means only that the statement raised no
                ' error.
                Comm_.ExecuteNonQuery()

                Result_ = True


            Catch ex As System.Data.SqlClient.SqlException
                ' For SQL errors, ErrNumber joins the VB Err.Number and the SqlException error
                ' code with a slash, for example "5/-2146232060".
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposing the command here leaves Connection_ and Transaction_ open, because the
                ' caller owns and closes them.
                Comm_.Dispose()
            End Try

            Return Result_
        End Function

#End Region

#Region "Update_"
        ''' <summary>
        ''' Updates the row's editable fields and audit columns, matched only by RowID. No company
        ''' filter is applied, and no check is made that a row was actually affected.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, _
    ByVal IsActive_ As Boolean) As Boolean
            '*************************************************
            Dim Result_ As Boolean = False
            Dim Comm_ As New SqlCommand

            Try

                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are strings that carry a marker followed by a SQL expression.
                ' They ask for the server time and for the column's current value plus one, rather
                ' than client-side values. How they reach the SQL text depends on
                ' Build_Update_Command.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim ListFieldName_() As Object = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, _
                                                   FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim ListFieldValue_() As Object = {RowName_, IsActive_, RowDesc_, UserID_, FDateUpdate_, _
                                                   FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                '-----------------
                Comm_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ListFieldName_, ListFieldValue_, "(RowID = @RowID)")
                '-----------------
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                ' The parameter is added after the command is built because the WHERE text passed
                ' to the builder refers to @RowID. The two names must stay identical.
                Comm_.Parameters.AddWithValue("@RowID", RowID_)
                Comm_.ExecuteNonQuery()

                Result_ = True

            Catch ex As System.Data.SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Comm_.Dispose()
            End Try
            Return Result_
        End Function

#End Region

#Region "Delete_"

        ''' <summary>
        ''' Deletes by RowID alone. The single name/value pair below is the only criterion given to
        ''' the builder, and the result, like Insert_, reflects only the absence of an exception.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            '****************************************************
            Dim Result_ As Boolean = False
            Dim Comm_ As New SqlCommand

            Try


                ' Only the key column is passed, so the company is not part of the delete
                ' criteria.
                Dim ListFieldName_() As Object = {RowID}
                Dim ListFieldValue_() As Object = {RowID_}

                '-----------------
                Comm_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ListFieldName_, ListFieldValue_)
                '-----------------
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                Comm_.ExecuteNonQuery()

                Result_ = True


            Catch ex As System.Data.SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Comm_.Dispose()
            End Try

            Return Result_
        End Function

#End Region

#End Region

#Region "Select- Functions"

        ''' <summary>
        ''' Reads one row by key on a fresh connection. When no row matches, it returns an empty
        ''' table with the table's columns, not Nothing. CanEdit and CanDelete depend on that.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            ' اطلاعات ثبت شده به عنوان نوع فرم حضور و غیاب در سیستم
            '*************************************************
            Dim DT_ As New DataSet
            Dim DA_ As New SqlDataAdapter
            ' A separate connection is opened here, so this read does not run inside Transaction_.
            Dim CN_ As New SqlConnection(CnString)
            Dim CM_ As New SqlCommand

            Try
                CN_.Open()

                CM_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

                CM_.Connection = CN_
                CM_.Parameters.AddWithValue("@RowID", RowID_)
                DA_.SelectCommand = CM_
                ' Fill puts the result into the DataSet's first table, which is read at the end of
                ' the method.
                DA_.Fill(DT_)

            Catch ex As System.Data.SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, errors are rethrown after Err_ is filled, so callers
                ' see the exception.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                CM_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try

            ' Runs after the Finally block has closed the connection. The filled DataSet stays
            ' usable without it.
            Return DT_.Tables(0)
        End Function

        ''' <summary>
        ''' Builds a query of the current company's rows, with the names of the inserting and
        ''' updating users. It wraps that query in an outer SELECT so the caller's Where_ can filter
        ''' on any of its columns, including InsertedBy_N and UpdatedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
            '*************************************************
            Dim DT_ As New DataSet
            Dim DA_ As New SqlDataAdapter
            Dim CN_ As New SqlConnection(CnString)
            Dim CM_ As New SqlCommand
            Try
                'شرط فعال بودن یا نبودن رکورد
                Dim where_IsActive_ As String = ""

                ' An IsActive_ value outside the three cases leaves the filter empty and so acts
                ' like All. For example, ActiveRows appends "and (A.IsActive=1)" to the inner
                ' WHERE.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        where_IsActive_ = ""

                    Case Enums.IsActive.ActiveRows
                        where_IsActive_ = "and (A.IsActive=1)"

                    Case Enums.IsActive.NoneActiveRows
                        where_IsActive_ = "and (A.IsActive=0)"
                End Select
                '------------------------------
                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.*" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM " & TableName_ & " A " & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SQL_ &= "WHERE (1=1)" & vbCrLf

                ' The company filter is always applied, whatever Where_ holds.
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                '----------
                SQL_ &= where_IsActive_ & vbCrLf
                '----------------------------
                Dim sel_SQL_ As String = ""
                ' READ UNCOMMITTED lets the read skip locks held by other transactions, at the
                ' cost of possibly returning rows that are not yet committed.
                sel_SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                sel_SQL_ &= "SELECT * FROM " & vbCrLf
                sel_SQL_ &= "(" & SQL_ & ")Q" & vbCrLf
                sel_SQL_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended after "WHERE (1=1)", so it must start with AND or OR and
                ' refer to the columns of Q. For example, "AND (Q.IsActive=1)" works, and an empty
                ' string adds no filter.
                sel_SQL_ &= Where_ & vbCrLf
                sel_SQL_ &= "" & vbCrLf

                '------------------------
                CN_.Open()
                CM_.Connection = CN_
                CM_.CommandType = CommandType.Text
                CM_.CommandText = sel_SQL_
                ' The company ID is bound as a parameter here, not placed in the SQL text.
                CM_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                DA_.SelectCommand = CM_
                DA_.Fill(DT_)

            Catch ex As System.Data.SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                CM_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try

            Return DT_.Tables(0)
        End Function

#End Region

#Region "Public_Methods"

        ''' <summary>
        ''' Returns True when no other row of the current company has this name. Pass the edited
        ''' row's RowID to exclude it, or a value that matches no row when adding. On any error it
        ''' returns False with Err_ filled, so a failed check reads as "not unique".
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            '*************************************************
            Dim Result_ As Boolean = False
            Dim CN_ As New SqlConnection(CnString)
            Dim CM_ As New SqlCommand

            Try
                Dim SQL_ As String = ""
                SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SQL_ &= "SELECT COUNT(*) " & vbCrLf
                SQL_ &= "FROM " & TableName_ & " A" & vbCrLf
                SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' A name counts as a duplicate if it matches as typed or in the forms returned by
                ' Validating.GetFarsi and Validating.GetArabic. This catches names that differ
                ' only in those variant spellings.
                SQL_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                SQL_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SQL_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' This excludes the row being edited, so saving a record under its own unchanged
                ' name still counts as unique.
                SQL_ &= "AND (A.RowID <> @RowID)" & vbCrLf

                SQL_ &= "" & vbCrLf

                '--------------------------
                CN_.Open()
                CM_.Connection = CN_
                ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds
                ' before timing out.
                CM_.CommandTimeout = 2000
                CM_.CommandType = CommandType.Text
                CM_.CommandText = SQL_
                With CM_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                '-----------------------
                Dim Count_ As Long = Validating.GetNumericValue(CM_.ExecuteScalar, 0)
                ' For example, if the edited row is the only one with the name, the RowID filter
                ' removes it. The count is then 0 and the result is True.
                If Count_ = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If

            Catch ex As System.Data.SqlClient.SqlException
                ' Errors are not rethrown here, so callers see only a False result and the details
                ' in Err_.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                CM_ = Nothing
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Looks up a name by key with no company filter. It returns "" when the row is missing,
        ''' and also after an error, which is recorded in Err_.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            '********************************************************
            Dim Result_ As String = ""
            Dim CN_ As New SqlConnection(CnString)
            Dim CM_ As New SqlCommand

            Try
                Dim SQL_ As String = ""
                SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SQL_ &= "SELECT A.RowName " & vbCrLf
                SQL_ &= "FROM " & TableName_ & " A" & vbCrLf
                ' RowID alone identifies the row, so the name is found whichever company owns it.
                SQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                SQL_ &= "" & vbCrLf

                '--------------------------
                CN_.Open()
                CM_.Connection = CN_
                CM_.CommandTimeout = 2000
                CM_.CommandType = CommandType.Text
                CM_.CommandText = SQL_
                With CM_
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                '-----------------------
                Result_ = Validating.GetStringValue(CM_.ExecuteScalar, "")

            Catch ex As System.Data.SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Finally
                CM_ = Nothing
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Checks only that the row still exists. Err_ is cleared first so that a False result
        ''' carries only this check's message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Err_.ClearErr()

            ' Select_By_RowID rethrows database errors, so a failed read ends CanEdit with an
            ' exception instead of returning False.
            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            If DT_.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result_ = True
            End If

            ' The message is shown only when the check fails and the caller asked for it.
            ' Otherwise the text stays in Err_ for the caller to read.
            If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result_
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a delete-specific message. It adds no rule about
        ''' other records that may depend on this row.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Err_.ClearErr()

            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            If DT_.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result_ = True
            End If

            If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result_
        End Function

#End Region

    End Class

End Namespace
