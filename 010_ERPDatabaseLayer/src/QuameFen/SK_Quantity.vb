Imports System.Data.SqlClient
Imports ERP_Common

Namespace QuameFen
''' <summary>
''' Reads and writes rows of the SK_Quantity table and keeps them scoped to the current company.
''' Insert_, Update_ and Delete_ run on the Connection and Transaction passed to the constructor or
''' set through the properties, so the caller must open both first and commit or roll back
''' afterwards. The read methods each open and close their own connection from
''' PublicVariables.CnString and are not part of that transaction. Every method writes failures into
''' the shared PublicVariables.Err_ under a routine name made from ClassFullName_. The two Select
''' methods rethrow after recording. The other methods swallow the error and return False or an
''' empty string. CanEdit and CanDelete build on Select_By_RowID.
''' </summary>
Public Class SK_Quantity

    ''' <summary>
    ''' Joined with the method name to fill ErrRutine, giving for example
    ''' "ERP_DatabaseLayer.QuameFen.SK_Quantity.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Quantity."

    ''' <summary>
    ''' Only the SQL_Builder calls use this constant. Select_All, IsUnique_RowName and Get_RowName
    ''' spell the table name literally, so renaming the table means editing those queries too.
    ''' </summary>
    Public Const TableName_ As String = "SK_Quantity"
    ''' <summary>
    ''' These column-name constants are placed in the Fields_ arrays handed to SQL_Builder, one
    ''' entry per column being written.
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

    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_; the read methods ignore both fields and use a
    ''' fresh connection instead.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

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
    ''' Use this constructor for writes; the caller keeps ownership of the connection and
    ''' transaction and is responsible for closing or committing them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods. A
    ''' write made this way fails at ExecuteNonQuery, is recorded in Err_, and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' Adds a row stamped with the current company and user IDs from PublicVariables and the date
    ''' and time strings from WelmeviaLibrary; columns not listed (RowID, IsActive, RowUpdateVersion
    ''' and the server times) are left to the database. It returns True only when at least one row
    ''' was affected. Any exception is recorded and yields False rather than being thrown.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Fields_ and Values_ are parallel arrays: the column at position i receives the value
            ' at position i, so a new column must go in at the same index in both.
            Dim Fields_() As Object = {GN_Company_ID _
                                       , RowName _
                                       , RowDesc _
                                       , UniqueIdentifierValue _
                                       , InsertedBy _
                                       , FDateInsert _
                                       , FTimeInsert}
            Dim Values_() As Object = {GN_Company_ID_ _
                                       , RowName_ _
                                       , RowDesc_ _
                                       , UniqueIdentifierValue_ _
                                       , InsertedBy_ _
                                       , FDateInsert_ _
                                       , FTimeInsert_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch ex As SqlException

            ' For SQL errors the number combines the VB Err.Number and the SqlException ErrorCode,
            ' separated by "/".
            With PublicVariables.Err_
                .ErrDesc = ex.Message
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
            ' Cmd is reassigned from the builder's result; if the builder throws, the placeholder
            ' command created at declaration is the one disposed here.
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Rewrites name, description and active flag of the row matching RowID_, stamping the current
    ''' user and local date and time. The WHERE clause holds only RowID, so the company is not
    ''' checked and GN_Company_ID and InsertedBy stay unchanged. Returns False both when no row
    ''' matched and when an exception was recorded.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                                   , ByVal RowName_ As String _
                                   , ByVal RowDesc_ As String _
                                   , ByVal IsActive_ As Boolean) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' These two values are not computed here. They hold SQL expression text (server time,
            ' and the current RowUpdateVersion plus one) behind the <<Sql_Keyword>> marker, so the
            ' stored server time and version depend on how SQL_Builder treats that marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "

            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fields_() As Object = {RowName _
                                       , IsActive _
                                       , RowDesc _
                                       , UpdatedBy _
                                       , FDateUpdate _
                                       , FTimeUpdate _
                                       , UpdateServerDateTime _
                                       , RowUpdateVersion}
            Dim Values_() As Object = {RowName_ _
                                       , IsActive_ _
                                       , RowDesc_ _
                                       , UpdatedBy_ _
                                       , FDateUpdate_ _
                                       , FTimeUpdate_ _
                                       , UpdateServerDateTime_ _
                                       , RowUpdateVersion_}

            ' The filter text refers to @RowID, which is only added below; the parameter must be
            ' added before ExecuteNonQuery or the command fails.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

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
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ through SQL_Builder, with no company filter.
    ''' CanDelete only confirms the row exists, so a database-side rejection shows up here as False
    ''' with the error in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            Dim Fields_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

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
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns all columns of the row with the given RowID, with no company filter, as the first
    ''' table of a filled DataSet; a missing row gives an empty table. Errors are recorded and then
    ''' rethrown, so callers such as CanEdit receive the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dt_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            cn.Open()

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cmd
            Da_.Fill(Dt_)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            Da_.Dispose()
            ' Closing in Finally returns the connection even when Fill throws.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Dt_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows with the names of the inserting and updating users. Where_
    ''' is pasted verbatim after the outer "WHERE (1=1)", so it must be empty or start with AND,
    ''' e.g. "AND (InsertedBy_N = N'x')", and it may use any column of A or the two _N aliases.
    ''' Errors are recorded and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                               , ByVal Where_ As String) As DataTable

        Dim Dt_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            ' Any IsActive_ value outside the three cases keeps the empty filter, the same result
            ' as All.
            Dim SelectIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    SelectIsActive_ = ""
                Case Enums.IsActive.OnlyActives
                    SelectIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyInActives
                    SelectIsActive_ = "and (A.IsActive=0)"
            End Select

            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match; the
            ' name columns are then NULL.
            Dim Qry_1_ As String = ""
            Qry_1_ &= "SELECT A.*" & vbCrLf
            Qry_1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Qry_1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Qry_1_ &= "FROM SK_Quantity A " & vbCrLf
            Qry_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Qry_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Qry_1_ &= "WHERE (1=1)" & vbCrLf
            Qry_1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qry_1_ &= SelectIsActive_ & vbCrLf
            Dim Qry_ As String = ""
            ' Dirty reads let the query run without waiting on other sessions' locks, at the cost
            ' of possibly returning uncommitted rows.
            Qry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qry_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q is what lets the caller's Where_ filter on the
            ' computed InsertedBy_N and UpdatedBy_N columns.
            Qry_ &= "(" & Qry_1_ & ")Q" & vbCrLf
            Qry_ &= "WHERE (1=1) " & vbCrLf
            Qry_ &= Where_ & vbCrLf
            Qry_ &= vbCrLf

            cn.Open()

            Cmd.Connection = cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Qry_
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Da_.SelectCommand = Cmd
            Da_.Fill(Dt_)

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
            Cmd.Dispose()
            Da_.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Dt_.Tables(0)
    End Function

    ''' <summary>
    ''' Counts the current company's rows, excluding RowID_, whose RowName equals the given text or
    ''' its GetFarsi or GetArabic form. True means the count is zero. When editing, pass the row's
    ''' own RowID so it does not clash with itself. Errors are swallowed and leave Result_ False, so
    ''' a failed check reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String _
                    , ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            Dim Qry_ As String = ""
            Qry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qry_ &= "SELECT COUNT(*) " & vbCrLf
            Qry_ &= "FROM SK_Quantity A" & vbCrLf
            Qry_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qry_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Qry_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Qry_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Qry_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Qry_ &= vbCrLf

            cn.Open()

            With Cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Qry_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' A NULL or non-numeric scalar becomes 0 through GetNumericValue's default, which
                ' would count as unique.
                If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0), Int64) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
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
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Result_
    End Function
    ''' <summary>
    ''' Returns the RowName of the row with RowID_, or the empty string when no row matches, the
    ''' value is NULL, or an error was recorded; no company filter is applied.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String

        Dim Result_ As String = ""
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            Dim Qry_ As String = ""
            Qry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qry_ &= "SELECT A.RowName " & vbCrLf
            Qry_ &= "FROM SK_Quantity A" & vbCrLf
            Qry_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Qry_ &= vbCrLf

            cn.Open()

            With Cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Qry_
                .Parameters.AddWithValue("@RowID", RowID_)

                Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With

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
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Result_
    End Function

#End Region

#Region "Check Parent Table Condition"

    ''' <summary>
    ''' Clears Err_ first so a stale error is not shown, then allows editing only if Select_By_RowID
    ''' finds the row. A database failure there is rethrown out of this method rather than returned
    ''' as False. When editing is refused and IsShowErrMsg_ is True, the not-found message written
    ''' to Err_ is displayed through MsgErr.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Can As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Can = True
        End If
        If Can = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Can
    End Function
    ''' <summary>
    ''' Same flow as CanEdit with a delete-specific not-found message. It checks existence only;
    ''' other rows that may refer to this one are not checked before Delete_ is called.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long _
                              , ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Can As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Can = True
        End If
        If Can = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Can
    End Function

#End Region

End Class
End Namespace
