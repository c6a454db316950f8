Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common

Namespace QuameFen

    ''' <summary>
    ''' Provides data access for the SK_CertificatePattern table, with insert, update, delete,
    ''' lookup, name-uniqueness and existence checks, each scoped to the current company and user
    ''' held in PublicVariables. Insert_, Update_ and Delete_ run on the Connection and Transaction
    ''' the caller assigns, so a caller can group several writes into one transaction. The select,
    ''' check and get methods ignore those and open their own connection from
    ''' PublicVariables.CnString, closing it in Finally. Every method records failures in the shared
    ''' PublicVariables.Err_ object, tagged with ClassFullName_ plus the method name. The two select
    ''' methods rethrow after recording, while the others swallow the error and return a default
    ''' value.
    ''' </summary>
    Public Class SK_CertificatePattern
        ''' <summary>
        ''' Prefix for ErrRutine, so a recorded error reads as this namespace-qualified class name
        ''' followed by the method that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificatePattern."

#Region "Columns"
        ''' <summary>
        ''' Column-name constants passed to the SQL builder in the write methods, so field names are
        ''' spelled in one place.
        ''' </summary>
        Public Const TableName_ As String = "SK_CertificatePattern"
        Public Const RowID = "RowID"
        Public Const GN_Company_ID = "GN_Company_ID"
        Public Const RowName = "RowName"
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
#End Region

        ''' <summary>
        ''' Set only by the constructor or the properties. Nothing in this class opens, commits or
        ''' closes them, so the caller owns their lifetime.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

#Region "Properties"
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
#End Region

#Region "New"
        ''' <summary>
        ''' Binds the write methods to a caller's open connection and transaction, letting several
        ''' writes commit or roll back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. They must be assigned before calling
        ''' Insert_, Update_ or Delete_, whose commands otherwise get no connection.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region "Insert"
        ''' <summary>
        ''' Returns True only when at least one row was inserted. Any exception is recorded in
        ''' PublicVariables.Err_ and the method returns False instead of throwing.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim ret As Boolean = False
            Dim cmd_insert As New SqlClient.SqlCommand
            Try
                ' Company and user come from global session state, not parameters, so the row is
                ' always stamped with the current company and user.
                Dim myCompanyRowID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim CurrentUserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Names and values are matched by position, so both arrays must keep the same
                ' order and length. IsActive, RowID and the server-time and version columns are
                ' not supplied here.
                Dim FieldsName() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
                Dim FieldsValue() As Object = {myCompanyRowID, RowName_, RowDesc_, UniqueIdentifierValue_, CurrentUserRowID_, FDateInsert_, FTimeInsert_}
                cmd_insert = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsName, FieldsValue)
                cmd_insert.Connection = Connection_
                cmd_insert.Transaction = Transaction_

                If cmd_insert.ExecuteNonQuery() > 0 Then ret = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Joins the VB Err number and the SqlException error code with a slash, for
                    ' example 5 and -2146232060 give "5/-2146232060".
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
                cmd_insert.Dispose()
            End Try

            Return ret
        End Function
#End Region
#Region "Update"
        ''' <summary>
        ''' Sets the name, description and active flag of the row identified by RowID_. It stamps
        ''' the updating user, local Farsi date and time, server time, and an incremented version.
        ''' Returns False both when no row matched and when an error was recorded.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim ret As Boolean = False
            Dim cmd_update As New SqlClient.SqlCommand
            Try
                Dim CurrentUserRowID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Despite their Insert names, these two values fill the FDateUpdate and
                ' FTimeUpdate columns below.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are SQL expressions rather than data, carried in the values
                ' array with the marker prefix handed to Build_Update_Command.
                Dim ServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                ' The version is bumped relative to the stored value, so a row at version 3
                ' becomes 4 after one successful update.
                Dim UpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsName() As Object = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldsValue() As Object = {RowName_, IsActive_, RowDesc_, CurrentUserRowID_, FDateInsert_, FTimeInsert_, ServerDateTime, UpdateVersion}
                ' The filter uses RowID only, not GN_Company_ID, so the row is found regardless of
                ' which company is current.
                Dim Where_ As String = "(RowID = @RowID)"
                cmd_update = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, Where_)
                cmd_update.Connection = Connection_
                cmd_update.Transaction = Transaction_
                ' The @RowID parameter is added after the builder returns, so it must match the
                ' name written in Where_ above.
                cmd_update.Parameters.AddWithValue("@RowID", RowID_)


                If cmd_update.ExecuteNonQuery() > 0 Then ret = True
            Catch ex As SqlException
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
                cmd_update.Dispose()
            End Try

            Return ret
        End Function
#End Region
#Region "Delete"
        ''' <summary>
        ''' Returns True when at least one row was removed. A missing RowID gives False without any
        ''' recorded error, since no exception occurs.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim ret As Boolean = False
            Dim cmd_delete As New SqlClient.SqlCommand
            Try
                ' The single name/value pair identifying the row is handed to
                ' Build_Delete_Command, with no company filter.
                Dim FieldsName() As Object = {RowID}
                Dim FieldsValue() As Object = {RowID_}
                cmd_delete = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)
                cmd_delete.Connection = Connection_
                cmd_delete.Transaction = Transaction_

                If cmd_delete.ExecuteNonQuery() > 0 Then ret = True
            Catch ex As SqlException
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
                cmd_delete.Dispose()
            End Try

            Return ret
        End Function
#End Region
#Region "Select"
        ''' <summary>
        ''' Fetches all columns for one RowID on a fresh connection, outside any Transaction set on
        ''' this instance. An unknown RowID yields an empty table rather than Nothing.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim myResult As New DataSet
            Dim myDataAdapter As New SqlDataAdapter
            Dim mycnstring As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                mycnstring.Open()
                cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = mycnstring
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                myDataAdapter.SelectCommand = cmd
                myDataAdapter.Fill(myResult)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Unlike the write methods, errors here are recorded and then rethrown, so callers
                ' such as CanEdit see the exception.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                myDataAdapter.Dispose()
                If mycnstring.State = ConnectionState.Open Then mycnstring.Close()
            End Try

            Return myResult.Tables(0)
        End Function
#Region "Select_All"
        ''' <summary>
        ''' Builds a two-level query. The inner query adds the inserting and updating user names and
        ''' applies the company and IsActive filters. The outer query wraps it as Q so that Where_
        ''' can also filter on InsertedBy_N and UpdatedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim myResult As New DataSet
            Dim myDataAdapter As New SqlDataAdapter
            Dim mycnstring As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim _Where As String = ""
                ' For example, OnlyActived appends "and (A.IsActive=1)". A value matching no case
                ' leaves the filter empty, the same as All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        _Where = ""
                    Case Enums.IsActive.OnlyActived
                        _Where = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyDeActived
                        _Where = "and (A.IsActive=0)"
                End Select

                Dim SQL_Select As String = ""
                SQL_Select &= "SELECT A.*" & vbCrLf
                SQL_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_Select &= "FROM SK_CertificatePattern A " & vbCrLf
                ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user, with a
                ' null name column.
                SQL_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SQL_Select &= "WHERE (1=1)" & vbCrLf
                SQL_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_Select &= _Where & vbCrLf

                Dim SQL_Where As String = ""
                ' The isolation level is set inside the batch, so reads on this connection may
                ' include uncommitted rows from other transactions.
                SQL_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_Where &= "SELECT * FROM " & vbCrLf
                SQL_Where &= "(" & SQL_Select & ")Q" & vbCrLf
                SQL_Where &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after "WHERE (1=1)", so it must start with AND or
                ' OR, or be empty to return every row for the company.
                SQL_Where &= Where_ & vbCrLf
                SQL_Where &= vbCrLf

                mycnstring.Open()
                cmd.Connection = mycnstring
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SQL_Where
                cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                myDataAdapter.SelectCommand = cmd
                myDataAdapter.Fill(myResult)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                myDataAdapter.Dispose()
                If mycnstring.State = ConnectionState.Open Then mycnstring.Close()
            End Try

            Return myResult.Tables(0)
        End Function
#End Region
#End Region
#Region "Control"
        ''' <summary>
        ''' Returns True when no other row in the current company has this name, either as typed or
        ''' in the forms returned by GetFarsi and GetArabic. On any error it records the failure and
        ''' falls through to the Boolean default, False.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim myCount As Long = 0
            Dim mycnstring As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SQL_Where As String = ""
                SQL_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_Where &= "SELECT COUNT(*) " & vbCrLf
                SQL_Where &= "FROM SK_CertificatePattern A" & vbCrLf
                SQL_Where &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_Where &= "AND ((A.RowName = @RowName)" & vbCrLf
                SQL_Where &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SQL_Where &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' Excludes the row being edited, so saving a row under its own unchanged name does
                ' not count as a clash.
                SQL_Where &= "AND (A.RowID <> @RowID)" & vbCrLf
                SQL_Where &= vbCrLf

                mycnstring.Open()
                cmd.Connection = mycnstring
                ' The 2000-second timeout applies only to this command and overrides the provider
                ' default.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SQL_Where
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)


                    ' ExecuteScalar returns the COUNT, which GetNumericValue converts with 0 as
                    ' its fallback. For example, one clashing row gives 1, so the method returns
                    ' False.
                    myCount = CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0D))
                    If myCount = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            Catch ex As SqlException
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
                ' The command is released by dropping the reference, not by Dispose. The
                ' connection is still closed if it was opened.
                cmd = Nothing
                If mycnstring.State = ConnectionState.Open Then mycnstring.Close()
            End Try
        End Function
#End Region
#Region "Get_Methods"
#Region "Get_RowName"
        ''' <summary>
        ''' Returns the stored name for RowID_. It returns "" when the row is missing, the value is
        ''' null, or an error was recorded, so the result cannot distinguish those cases. No company
        ''' filter is applied.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            Dim myCount As String = ""
            Dim mycnstring As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim SQL_Where As String = ""
                SQL_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_Where &= "SELECT A.RowName " & vbCrLf
                SQL_Where &= "FROM SK_CertificatePattern A" & vbCrLf
                SQL_Where &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL_Where &= vbCrLf

                mycnstring.Open()
                cmd.Connection = mycnstring
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SQL_Where
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' GetStringValue is given "" as its fallback for the raw scalar, which is Nothing
                ' when no row matches.
                myCount = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
                Return myCount
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                cmd = Nothing
                If mycnstring.State = ConnectionState.Open Then mycnstring.Close()
            End Try
            Return myCount
        End Function
#End Region
#End Region
#Region "Can"
        ''' <summary>
        ''' Clears the shared error first, so a stale error from an earlier call is not shown.
        ''' Editing is allowed only if the row still exists. Exceptions from Select_By_RowID
        ''' propagate out of this method.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Can As Boolean = False
            PublicVariables.Err_.ClearErr()
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Can = True
            End If
            ' The message is shown only on failure and only when the caller asks for it. The
            ' reason stays in Err_ either way.
            If Can = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Can
        End Function
        ''' <summary>
        ''' Mirrors CanEdit, differing only in the not-found message set in Err_. Existence is the
        ''' only condition checked before a delete.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Can As Boolean = False
            PublicVariables.Err_.ClearErr()
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Can = True
            End If
            If Can = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Can
        End Function
#End Region

    End Class
End Namespace
