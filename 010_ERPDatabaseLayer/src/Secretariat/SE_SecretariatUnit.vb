Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Namespace Secretariat
    Public Class SE_SecretariatUnit

#Region "///////////////////////////////////////////////////// Constants "
        ''' <summary>
        ''' Prefix for ErrRutine in every error handler below, so a recorded error names the method
        ''' that failed, e.g. "ERP_DatabaseLayer.Secretariat.SE_SecretariatUnit.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Secretariat.SE_SecretariatUnit."
        Public Const TableName_ As String = "SE_SecretariatUnit"
        ''' <summary>
        ''' These constants are column names, not values; the write methods place them in Cols
        ''' arrays and pair each one by position with the ColsVal entry at the same index.
        ''' </summary>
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

#End Region

        ''' <summary>
        ''' Only Insert_, Update_ and Delete_ use this transaction and the Connection below; the
        ''' select and lookup methods open their own connection from CnString and run outside it.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
#Region "///////////////////////////////////////////////////// Property Transaction() As SqlTransaction  : این فیلد ترنزاکشن برای تراکنشی است که از بیرون به کلاس پاس داده می شود"
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Private Transaction_ As SqlTransaction
#End Region

        ''' <summary>
        ''' The write methods attach this connection to their command without opening or closing it,
        ''' so the caller must supply an open connection that matches Transaction before calling
        ''' them.
        ''' </summary>
        Public Property Connection() As SqlConnection
#Region "///////////////////////////////////////////////////// Property Connection() As SqlConnection  : این فیلد کانکشن برای تراکنشی است که از بیرون به کلاس پاس داده می شود"
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
        Private Connection_ As SqlConnection
#End Region

        ''' <summary>
        ''' Lets a caller enlist the write methods in a transaction it already holds, so several
        ''' writes can be committed or rolled back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, _
                                      ByVal _Connection As SqlConnection)
#Region "///////////////////////////////////////////////////// Sub New"
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
#End Region

        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing; set both properties before calling a write
        ''' method, while the select methods work without them.
        ''' </summary>
        Public Sub New()
        End Sub

#Region "///////////////////////////////////////////////////// Insert_"
        ''' <summary>
        ''' Adds one row for the current company and user, stamped with the current Farsi date and
        ''' formatted time, and returns True once ExecuteNonQuery completes without an exception.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) _
                                             As Boolean
            Dim bl As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try
                ' Company, user, date and time come from shared state rather than parameters, so
                ' callers cannot insert a row for another company or user through this method.
                Dim GN_Company_ID_ As Integer = publicvariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' Order matters: the first column name here pairs with the first value in ColsVal,
                ' so a column added to one array must be added at the same position in the other.
                Dim Cols() As Object =
                    {GN_Company_ID, _
                    RowName,
                    RowDesc, _
                    UniqueIdentifierValue, _
                    InsertedBy, _
                    FDateInsert, _
                    FTimeInsert}

                Dim ColsVal() As Object =
                    {GN_Company_ID_, _
                    RowName_, _
                    RowDesc_, _
                    UniqueIdentifierValue_, _
                    InsertedBy_, _
                    FDateInsert_, _
                    FTimeInsert_}

                ' The builder returns a new command that replaces the one created above, and this
                ' is the command the Finally block disposes.
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Cols, ColsVal)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.ExecuteNonQuery()

                Return True : Exit Function

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combines the VB error number and the SQL error code, e.g. "5/-2146232060",
                    ' so ErrNumber is text in this branch but a plain number in the general
                    ' branch.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
                Return False : Exit Function
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
                Return False : Exit Function
            Finally
                cmd.Dispose()
            End Try
            Return bl
        End Function
#End Region

#Region "///////////////////////////////////////////////////// Update_"
        ''' <summary>
        ''' Changes the name, description and active flag of the row whose RowID matches, and
        ''' records who changed it and when; company and insert fields are left untouched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                    ByVal RowName_ As String, _
                                    ByVal RowDesc_ As String, _
                                    ByVal IsActive_ As Boolean) _
                                                 As Boolean
            Dim bl As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two values hold SQL expression text marked with a "<<Sql_Keyword>>" prefix
                ' instead of data, so the server time and the current version plus one, e.g. 3
                ' becoming 4, are taken on the server.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Cols() As Object =
                    {RowName,
                    IsActive,
                    RowDesc, _
                    UpdatedBy, _
                    FDateUpdate, _
                    FTimeUpdate, _
                    UpdateServerDateTime, _
                    RowUpdateVersion}

                Dim ColsVal() As Object =
                    {RowName_,
                    IsActive_,
                    RowDesc_, _
                    UpdatedBy_, _
                    FDateUpdate_, _
                    FTimeUpdate_, _
                    UpdateServerDateTime_, _
                    RowUpdateVersion_}

                ' The filter refers to @RowID, and that parameter is added below after the command
                ' is built; dropping it would leave @RowID undeclared and the update would fail.
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols, ColsVal, "(RowID = @RowID)")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                cmd.ExecuteNonQuery()

                Return True : Exit Function

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
                Return False : Exit Function
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
                Return False : Exit Function
            Finally
                cmd.Dispose()
            End Try
            Return bl
        End Function
#End Region

#Region "///////////////////////////////////////////////////// Delete_"
        ''' <summary>
        ''' Passes only the RowID column and its value to the delete builder, so the delete is keyed
        ''' on that single identifier and returns True even if no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim bl As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try

                Dim Cols() As Object = {RowID}
                Dim ColsVal() As Object = {RowID_}
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Cols, ColsVal)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.ExecuteNonQuery()

                Return True : Exit Function

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
                Return False : Exit Function
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
                Return False : Exit Function
            Finally
                cmd.Dispose()
            End Try
            Return bl
        End Function
#End Region

#Region "///////////////////////////////////////////////////// Select"
        ''' <summary>
        ''' Reads all columns of one row on a separate connection; a missing id yields an empty
        ''' table rather than an error, which CanEdit and CanDelete rely on.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                cn.Open()
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(ds)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw

            Finally
                cmd.Dispose()
                da.Dispose()
                ' Closes only a connection that actually opened, because Open itself may have been
                ' what failed.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return ds.Tables(0)
        End Function

#Region "Select_All"
        ''' <summary>
        ''' Returns the current company's rows with the names of the inserting and updating users,
        ''' filtered by the active-state choice and by extra caller-supplied SQL conditions.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim strIsActive As String = ""
                ' Maps the enum to a filter fragment; All adds nothing, so both active and
                ' inactive rows come back, and any value not listed here also leaves the filter
                ' empty.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : strIsActive = ""
                    Case ERP_Common.Enums.IsActive.ActiveOnly : strIsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.InActiveOnly : strIsActive = "and (A.IsActive=0)"
                End Select

                Dim strSQL As String = ""
                strSQL &= "SELECT A.*" & vbCrLf
                strSQL &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                strSQL &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                strSQL &= "FROM SE_SecretariatUnit A " & vbCrLf
                ' Both joins are LEFT JOINs so a row whose InsertedBy or UpdatedBy has no matching
                ' user is still returned, with a Null name column.
                strSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                strSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                strSQL &= "WHERE (1=1)" & vbCrLf
                strSQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= strIsActive & vbCrLf

                Dim SqlText As String = ""
                ' Reads without waiting on locks held by other sessions, so the result can include
                ' rows another transaction has not yet committed.
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ refer to the computed columns
                ' InsertedBy_N and UpdatedBy_N, which an inner WHERE could not reach.
                SqlText &= "(" & strSQL & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or begin
                ' with AND, for example "AND (RowName LIKE N'A%')".
                SqlText &= Where_ & vbCrLf
                SqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlText
                cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                da.SelectCommand = cmd
                da.Fill(ds)

            Catch SqlExp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw

            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return ds.Tables(0)
        End Function
#End Region

#End Region

#Region "///////////////////////////////////////////////////// Usefull Function"

        ''' <summary>
        ''' Returns True when no other row of the current company has this name or its GetFarsi or
        ''' GetArabic form, so a name typed with either set of characters counts as a duplicate.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim bl As Boolean = False
            Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT COUNT(*) " & vbCrLf
                SqlText &= "FROM SE_SecretariatUnit A" & vbCrLf
                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText &= "AND ((A.RowName = @RowName)" & vbCrLf
                SqlText &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SqlText &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' Excludes the row being edited, so saving a record under its own unchanged name
                ' does not count as a clash with itself.
                SqlText &= "AND (A.RowID <> @RowID)" & vbCrLf
                SqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                ' Command timeout is in seconds, so this query may run for over half an hour
                ' before giving up.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlText
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)

                    Dim obj As Object = .ExecuteScalar
                    ' A Null or non-numeric result becomes 0 and is treated as unique; any count
                    ' above zero, e.g. 2 matching rows, returns False.
                    Dim Num As Long = CType(GetNumericValue(obj, 0), Long)
                    If Num = 0 Then bl = True Else bl = False
                End With
                Return bl : Exit Function

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
                ' A failed check also returns False, the same as a duplicate name, so callers can
                ' tell the two apart only by inspecting Err_.
                Return False : Exit Function
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
                Return False : Exit Function
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return bl
        End Function

        ''' <summary>
        ''' Returns the stored name for the id, or an empty string when the row is missing, its name
        ''' is Null, or the query fails with Err_ filled.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            Dim str As String = ""
            Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT A.RowName " & vbCrLf
                SqlText &= "FROM SE_SecretariatUnit A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlText
                With cmd
                    .Parameters.AddWithValue("@RowID", RowID_)

                    str = GetStringValue(.ExecuteScalar, "")
                End With
                Return str : Exit Function

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
                Return str : Exit Function
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
                Return str : Exit Function
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return str
        End Function

        ''' <summary>
        ''' Allows editing only when the row still exists, checked with a fresh read; an exception
        ''' from Select_By_RowID is not caught here and reaches the caller.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Status As Boolean = False

            ' Clears the shared error first so a message left by an earlier call is not shown or
            ' mistaken for this check's result.
            PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Status = True
            End If

            ' The message is shown only when the check failed and the caller asked for it;
            ' otherwise the caller can read the description from Err_ itself.
            If Status = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Status
        End Function

        ''' <summary>
        ''' Applies the same existence check as CanEdit with its own message, so at present a row
        ''' that can be edited can also be deleted.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Status As Boolean = False

            PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Status = True
            End If

            If Status = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Status
        End Function

#End Region

    End Class
End Namespace
