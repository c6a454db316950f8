Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Math
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Banking

''' <summary>
''' Data-access class for the BN_LegalAccountType table: the write methods run on a caller-supplied
''' connection and transaction, while every read opens and closes its own connection from
''' PublicVariables.CnString. No method rethrows; each catches the error, fills PublicVariables.Err_
''' and returns a default (False, an empty DataTable or "").
''' </summary>
Public Class BN_LegalAccountType
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so each recorded error names the method that caught it, e.g.
    ''' "ERP_DatabaseLayer.Banking.BN_LegalAccountType.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LegalAccountType."

    Public Const TableName_ As String = "BN_LegalAccountType"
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

    ''' <summary>
    ''' Shared by Insert_, Update_ and Delete_ only; the select and check methods ignore both fields
    ''' and use their own connections.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor, or set both properties, before calling Insert_, Update_ or Delete_,
    ''' since those commands take Connection_ and Transaction_ as they stand.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which suits only the read methods, since
    ''' they open their own connections.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds one row for the current company and user. It returns True only when ExecuteNonQuery
    ''' reports at least one affected row, and it leaves commit or rollback to whoever owns
    ''' Transaction_.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim IsSuccess As Boolean = False
        ' Created before the Try so that the Finally can always dispose it, even if building the
        ' command fails.
        Dim myCommand As New SqlClient.SqlCommand

        Try
            ' Company and user ids come from PublicVariables rather than parameters, so the row is
            ' stamped with whoever is logged in at call time.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Columns and values are parallel arrays matched by position; reordering one without
            ' the other would store values in the wrong columns.
            Dim ColumnsArr_ As Object() = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim ValuesArr_ As Object() = {GN_Company_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            myCommand = SQL_Builder.Build_Insert_Command(TableName_, ColumnsArr_, ValuesArr_)

            myCommand.Connection = Connection_
            myCommand.Transaction = Transaction_
            If myCommand.ExecuteNonQuery() > 0 Then IsSuccess = True
        Catch ex As System.Data.SqlClient.SqlException
            ' A SqlException records both the VB Err.Number and the provider ErrorCode as
            ' "number/code"; other exceptions take Err.Description and Err.Number.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure alike, so the command is released whatever
            ' ExecuteNonQuery did.
            myCommand.Dispose()
        End Try
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Overwrites name, description and active flag of the row with RowID_, stamps the current user
    ''' and time, and bumps RowUpdateVersion. It returns False when no row matched as well as on
    ''' error.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim IsSuccess As Boolean = False
        Dim myCommand As New SqlClient.SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two are SQL text behind a <<Sql_Keyword>> marker
            ' rather than data; for example RowUpdateVersion_ becomes "<<Sql_Keyword>>
            ' (RowUpdateVersion + 1) ", and what is stored depends on how Build_Update_Command
            ' treats that marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim ColumnsArr_ As Object() = {RowName, IsActive, RowDesc, _
                                           UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesArr_ As Object() = {RowName_, IsActive_, RowDesc_, _
                                          UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text refers to @RowID, so the parameter added below is required; without
            ' it the command fails and the method returns False.
            myCommand = _
            SQL_Builder.Build_Update_Command(TableName_, ColumnsArr_, ValuesArr_, "(" & RowID & " = @RowID)")

            myCommand.Connection = Connection_
            myCommand.Transaction = Transaction_
            myCommand.Parameters.AddWithValue("@" & RowID, RowID_)
            If myCommand.ExecuteNonQuery() > 0 Then IsSuccess = True
        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            myCommand.Dispose()
        End Try
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Deletes by key only; it does not check company or call CanDelete, so callers are expected to
    ''' check first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim IsSuccess As Boolean = False
        Dim myCommand As New SqlClient.SqlCommand

        Try
            ' The key column and its value go to Build_Delete_Command as parallel one-element
            ' arrays, in the same style as Insert_.
            Dim ColumnsArr_ As Object() = {RowID}
            Dim ValuesArr_ As Object() = {RowID_}

            myCommand = SQL_Builder.Build_Delete_Command(TableName_, ColumnsArr_, ValuesArr_)

            myCommand.Connection = Connection_
            myCommand.Transaction = Transaction_
            If myCommand.ExecuteNonQuery() > 0 Then IsSuccess = True
        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            myCommand.Dispose()
        End Try
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Reads the full row by key through a new connection, outside Transaction_, and with no
    ''' company filter.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim myDataset As New DataSet
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        ' Opened and closed within this call; the Finally closes it only if Open succeeded.
        Dim myConnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try
            myConnection.Open()

            myCommand = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            myCommand.Connection = myConnection
            myCommand.Parameters.AddWithValue("@RowID", RowID_)

            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.Fill(myDataset)
        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            myCommand.Dispose()
            myDataAdapter.Dispose()

            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
        ' When Fill never ran, for example because the connection failed, the DataSet has no
        ' tables, so a new empty DataTable is returned. Callers such as CanEdit then see zero rows
        ' rather than an exception.
        If myDataset.Tables.Count = 0 Then Return New DataTable
        Return myDataset.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's rows with the creating and updating user names added.
    ''' IsActive_ narrows by the active flag, and Where_ is appended as extra filter text on the
    ''' outer query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal Where_ As String) As DataTable

        Dim myDataset As New DataSet
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim myConnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try
            ' All leaves the condition empty; for example OnlyActives appends "and (A.IsActive=1)"
            ' after the company filter.
            Dim IsActive_Condition_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_Condition_ = ""
                Case Enums.IsActive.OnlyActives
                    IsActive_Condition_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyInactives
                    IsActive_Condition_ = "and (A.IsActive=0)"
            End Select

            ' The inner query Sql1 holds every column of A plus InsertedBy_N and UpdatedBy_N. LEFT
            ' JOIN keeps rows whose InsertedBy or UpdatedBy has no match in SC_UserInfo, with
            ' those name columns left null.
            Dim Sql1 As String = ""
            Sql1 &= "SELECT A.*" & vbCrLf
            Sql1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql1 &= "FROM " & TableName_ & " A " & vbCrLf
            Sql1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' "(1=1)" lets each further condition start with AND without needing to know whether
            ' one came before.
            Sql1 &= "WHERE (1=1)" & vbCrLf
            Sql1 &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Sql1 &= IsActive_Condition_ & vbCrLf

            ' Wrapping Sql1 as the derived table Q lets Where_ refer to the computed columns by
            ' bare name. For example, Where_ = "AND (InsertedBy_N = 'x')" works, and Where_ must
            ' begin with AND or be empty.
            Dim Sql_ As String = ""

            ' READ UNCOMMITTED applies to this connection's session, so the query can see rows
            ' from transactions that are still open.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT * FROM " & vbCrLf
            Sql_ &= "(" & Sql1 & ")Q" & vbCrLf
            Sql_ &= "WHERE (1=1) " & vbCrLf
            Sql_ &= Where_ & vbCrLf
            Sql_ &= vbCrLf

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Sql_

            ' The company id is sent as a parameter here, but Where_ goes into the SQL text
            ' unchanged.
            myCommand.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.Fill(myDataset)
        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            myCommand.Dispose()
            myDataAdapter.Dispose()

            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
        If myDataset.Tables.Count = 0 Then Return New DataTable
        Return myDataset.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other row of the current company has this name. The name is compared in three
    ''' forms: as given, and as returned by Validating.GetFarsi and Validating.GetArabic.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                     ByVal RowID_ As Long) As Boolean

        ' Stays False if the query throws, so a failed check reads as not unique.
        Dim IsUnique As Boolean = False

        Dim myConnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT COUNT(*) " & vbCrLf
            Sql_ &= "FROM " & TableName_ & " A" & vbCrLf
            Sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            ' The three name comparisons are ORed inside one pair of brackets, so the company and
            ' RowID conditions apply to all of them.
            Sql_ &= "AND ((A." & RowName & " = @" & RowName & ")" & vbCrLf
            Sql_ &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbCrLf
            Sql_ &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & vbCrLf
            ' Excludes the row being edited. For example, renaming row 7 passes RowID_ = 7, and a
            ' match only on row 7 itself gives a count of 0, which counts as unique.
            Sql_ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            Sql_ &= "" & vbCrLf

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Sql_
            With myCommand
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowID, RowID_)

                ' ExecuteScalar returns the COUNT(*); it goes through GetNumericValue with 0D as
                ' the fallback, and only a count of 0 sets True.
                If CLng(Validating.GetNumericValue(myCommand.ExecuteScalar(), 0D)) = 0 Then
                    IsUnique = True
                Else
                    IsUnique = False
                End If

            End With

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' The command is only set to Nothing here; the connection is still closed if it was
            ' opened.
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
        Return IsUnique
    End Function

    ''' <summary>
    ''' Checks only that the row still exists. Err_ is cleared first so a stale error from an
    ''' earlier call is not shown; then ErrDesc is set to a fixed message when the row is missing.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim R As Boolean = False

        PublicVariables.Err_.ClearErr()

        ' Any failure inside Select_By_RowID also yields zero rows, so a database error is
        ' reported with the not-found message, which overwrites the ErrDesc it set.
        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            R = True
        End If

        ' The message is shown only when the check failed and the caller asked for it; otherwise
        ' the caller reads Err_ itself.
        If ((R = False) And (IsShowErrMsg_ = True)) Then PublicVariables.Err_.MsgErr()

        Return R
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with its own delete-specific message; it looks at nothing
    ''' else before allowing a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim R As Boolean = False

        PublicVariables.Err_.ClearErr()

        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            R = True
        End If

        If ((R = False) And (IsShowErrMsg_ = True)) Then PublicVariables.Err_.MsgErr()

        Return R
    End Function

    ''' <summary>
    ''' Looks up the row's name by key with no company filter; a missing row or an error gives "".
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String

        Dim R As String = ""

        Dim myConnection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlClient.SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT A." & RowName & " " & vbCrLf
            Sql_ &= "FROM " & TableName_ & " A" & vbCrLf
            Sql_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Sql_ &= "" & vbCrLf

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Sql_
            myCommand.Parameters.AddWithValue("@" & RowID, RowID_)

            ' ExecuteScalar returns Nothing when no row matches; GetStringValue takes "" as the
            ' fallback for that case.
            R = Validating.GetStringValue(myCommand.ExecuteScalar(), "")

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
        Return R
    End Function

End Class

End Namespace
