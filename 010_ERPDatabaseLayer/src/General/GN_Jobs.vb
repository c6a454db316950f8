Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common.Common
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaThread
Namespace General
''' <summary>
''' Reads and writes rows of the GN_Jobs table for the company and user held in PublicVariables.
''' Insert_, Update_ and Delete_ run on the caller-supplied Connection and Transaction, so several
''' writes can share one transaction. Every read opens and closes its own connection from
''' PublicVariables.CnString. The write and scalar-lookup methods catch errors, record them in
''' PublicVariables.Err_ and return a default of False, an empty string or -1, while Select_By_RowID
''' and Select_All record the error and rethrow. CanEdit and CanDelete build on Select_By_RowID, and
''' IsUnique_RowName checks a name against the company's other rows; Insert_ and Update_ do not
''' enforce that check themselves.
''' </summary>
Public Class GN_Jobs
#Region "Class Members"
    ''' <summary>
    ''' Prefix for ErrRutine, so a logged error reads as this class's full name plus the method
    ''' name, e.g. ending in GN_Jobs.Insert_.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Jobs."
    ''' <summary>
    ''' Table name passed to SQL_Builder; the column-name constants below are used as field names in
    ''' the builder arrays, so each must match the table's column exactly.
    ''' </summary>
    Public Const TableName_ As String = "GN_Jobs"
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
    ''' Used only by Insert_, Update_ and Delete_. It may be Nothing for writes outside a
    ''' transaction, but when set it must belong to Connection_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Connection for the write methods, which never open it, so it must already be open when they
    ''' run. The read methods ignore it.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Me.Connection_ = value
        End Set
    End Property
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods; set
    ''' Connection before calling any write.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Standard Functions"
    Public Function Insert_( _
                        ByVal RowName_ As String, _
                        ByVal RowDesc_ As String, _
                        UniqueIdentifierValue_ As String _
                               ) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlCommand
        Try

            ' Company and inserting user come from the session state, not the parameters, so a new
            ' row is always filed under the current company.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            ' Insert date and time are client-side formatted strings. InsertServerDateTime,
            ' IsActive and RowUpdateVersion are not supplied, so they get whatever the table gives
            ' omitted columns.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Names and values are matched by position; a new column must be added at the same
            ' index in both arrays.
            Dim FieldsName() As Object = {GN_Company_ID, _
                                          RowName, _
                                          RowDesc, _
                      UniqueIdentifierValue, _
                                          InsertedBy, _
                                          FDateInsert, _
                                          FTimeInsert}
            Dim FieldsValue() As Object = {GN_Company_ID_, _
                                          RowName_, _
                                          RowDesc_, _
                      UniqueIdentifierValue_, _
                                           InsertedBy_, _
                                           FDateInsert_, _
                                           FTimeInsert_}
            cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName, FieldsValue)
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            Dim ExecRes As Integer = cmd.ExecuteNonQuery()
            ' True when at least one row was written; any exception leaves RetVal False.
            If ExecRes > 0 Then
                RetVal = True
            End If
        Catch ex As SqlException
            ' The error is recorded in the shared Err_ object and swallowed, so callers must test
            ' the False result and read Err_ for the reason.
            PublicVariables.Err_.ErrDesc = ex.Message
            ' ErrNumber joins the VB Err number and the SQL error code with a slash.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean _
                            ) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlCommand
        Try

            ' Only UpdatedBy is taken from the session; company and InsertedBy are not touched, so
            ' a row keeps its original company and creator.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' These two are marker-prefixed SQL expressions, GETDATE() and RowUpdateVersion + 1,
            ' handed to SQL_Builder in place of client values, unlike the Farsi date and time
            ' above; e.g. a row at version 3 becomes 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsName() As Object = {RowName, _
                                          IsActive, _
                                          RowDesc, _
                                          UpdatedBy, _
                                          FDateUpdate, _
                                          FTimeUpdate, _
                                          UpdateServerDateTime, _
                                          RowUpdateVersion}
            Dim FieldsValue() As Object = {RowName_, _
                                           IsActive_, _
                                           RowDesc_, _
                                           UpdatedBy_, _
                                           FDateUpdate_, _
                                           FTimeUpdate_, _
                                           UpdateServerDateTime_, _
                                           RowUpdateVersion_}
            ' The where text names @RowID, but its value is added only after the builder returns,
            ' so the parameter has to be added before execution.
            cmd = SQL_Builder.Build_Update_Command(TableName_, _
                                                   FieldsName, _
                                                   FieldsValue, _
                                                   "(RowID = @RowID)")
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            Dim ExecRes As Integer = cmd.ExecuteNonQuery()
            ' False both when no row had the given RowID and on any error.
            If ExecRes > 0 Then
                RetVal = True
            End If
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    Public Function Delete_(RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlCommand
        Try

            ' The single name/value pair identifies the row by RowID, and the builder forms the
            ' delete filter from it.
            Dim FieldsName() As Object = {RowID}
            Dim FieldsValue() As Object = {RowID_}
            cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_

            Dim ExecRes As Integer = cmd.ExecuteNonQuery()
            ' Zero rows affected, e.g. for an ID that is already deleted, returns False just like
            ' a failure.
            If ExecRes > 0 Then
                RetVal = True
            End If
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    Public Function Select_By_RowID( _
                        ByVal RowID_ As Int64 _
                        ) As DataTable
        Dim Ds As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        ' Uses a fresh connection from the connection string rather than Connection_, so the read
        ' runs outside the instance's transaction.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            cn.Open()
            ' The filter has no company condition, so a matching ID returns the row whatever its
            ' company.
            Dim Where_ As String = "RowID = @RowID"
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DataAdapter_.SelectCommand = cmd
            DataAdapter_.Fill(Ds)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, read failures are logged to Err_ and then rethrown to the
            ' caller.
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' An unknown ID gives an empty table rather than Nothing, and callers test Rows.Count.
        Return Ds.Tables(0)
    End Function

    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            ' Turns the enum into an extra predicate on A; All, or any other value, adds nothing.
            Dim strIsActiveStatus As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActiveStatus = ""
                Case Enums.IsActive.Active
                    strIsActiveStatus = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    strIsActiveStatus = "and (A.IsActive=0)"
            End Select

            ' Inner query returns the company's rows plus the names of the inserting and updating
            ' users. LEFT JOIN keeps rows whose user ID has no SC_UserInfo match, giving a NULL
            ' name.
            Dim SQL As String = ""
            SQL &= "SELECT A.*" & vbNewLine
            SQL &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQL &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQL &= "FROM GN_Jobs A " & vbNewLine
            SQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SQL &= "WHERE (1=1)" & vbNewLine
            SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL &= strIsActiveStatus & vbNewLine

            ' The inner query is wrapped as Q so the caller's Where_ can also filter on
            ' InsertedBy_N and UpdatedBy_N. Where_ is appended as raw SQL after WHERE (1=1), so it
            ' must be empty or start with AND or OR, e.g. "AND (IsActive = 1)". The batch first
            ' switches the session to READ UNCOMMITTED, so rows that other transactions have not
            ' committed can appear.
            Dim Where_Str As String = ""
            Where_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Where_Str &= "SELECT * FROM " & vbNewLine
            Where_Str &= "(" & SQL & ")Q" & vbNewLine
            Where_Str &= "WHERE (1=1) " & vbNewLine
            Where_Str &= Where_ & vbNewLine
            Where_Str &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Where_Str
            ' @GN_Company_ID is the only parameter; any value in Where_ has to be written into its
            ' text.
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DataAdapter_.SelectCommand = cmd
            DataAdapter_.Fill(Ds)
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other row of the current company has this name. RowID_ is excluded so that an
    ''' edited row does not clash with itself: for row 7 named X, checking X with RowID_ 7 counts 0
    ''' and gives True, while checking with RowID_ 9 counts 1 and gives False.
    ''' </summary>
    Public Function IsUnique_RowName( _
                                ByVal RowName_ As String, _
                                ByVal RowID_ As Int64 _
                                ) As Boolean
        Dim RetVal As Boolean = False
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM GN_Jobs A" & vbNewLine
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The name is compared as given and as returned by Validating.GetFarsi and GetArabic,
            ' so these spelling variants of one name count as duplicates.
            SQL &= "AND ((A.RowName = @RowName)" & vbNewLine
            SQL &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SQL &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SQL &= "AND (A.RowID <> @RowID)" & vbNewLine
            SQL &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQL
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' A NULL scalar falls back to 0 through GetNumericValue. An error skips this test
                ' and leaves RetVal False, so a failed check reads as not unique.
                If Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If
            End With
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the name of the row with RowID_, with no company filter. The result is an empty
    ''' string both when the row is missing and on error.
    ''' </summary>
    Public Function Get_RowName( _
                        ByVal RowID_ As Int64) As String
        Dim RetVal As String = ""
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT A.RowName " & vbNewLine
            SQL &= "FROM GN_Jobs A" & vbNewLine
            SQL &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SQL &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQL
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
                ' GetStringValue turns a NULL scalar, or no row at all, into the empty default.
                RetVal = Validating.GetStringValue(cmd.ExecuteScalar, "")
            End With
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Passes only if the row still exists. Select_By_RowID rethrows, so a database error escapes
    ''' this method instead of returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        ' Err_ is cleared first so that any message shown below comes from this check alone.
        PublicVariables.Err_.ClearErr()

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count <= 0 Then
            ' Stores a not-found message as the reason the edit is refused.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            RetVal = True
        End If

        ' The message is shown only when the check fails and the caller asked for it; otherwise
        ' the reason stays in Err_.
        If Not RetVal And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return RetVal
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with its own message; nothing beyond the row's existence is
    ''' checked before a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        PublicVariables.Err_.ClearErr()

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            RetVal = True
        End If

        If Not RetVal And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return RetVal
    End Function
    ''' <summary>
    ''' Looks up the ID for an exact name within the current company; unlike IsUnique_RowName, the
    ''' Farsi and Arabic variants are not tried. If several rows match, ExecuteScalar yields the
    ''' first one returned.
    ''' </summary>
    Public Function Get_RowID_By_RowName( _
                        ByVal RowName_ As String) As Int64
        Dim RetVal As Int64 = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT A.RowID " & vbNewLine
            SQL &= "FROM GN_Jobs A" & vbNewLine
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A.RowName = @RowName)" & vbNewLine
            SQL &= vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQL
            With cmd
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' No match or a NULL gives -1 through the default. An error also leaves -1, so the
                ' value alone does not tell the two apart.
                RetVal = Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, -1D))
            End With
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_RowName"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_RowName"

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return RetVal
    End Function
#End Region
End Class
End Namespace
