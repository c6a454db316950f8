Imports ERP_Common
Imports ERP_Common.PublicVariables
Namespace QuameFen
Public Class SK_CertificateTables

  ''' <summary>
  ''' Prefix for Err_.ErrRutine; each method appends its own name so a recorded error names the
  ''' routine that failed.
  ''' </summary>
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateTables."

  ''' <summary>
  ''' Used by the SQL builder calls below; the hand-written queries in Select_All,
  ''' IsUnique_TableOrder and Get_New_TableOrder spell the table name out themselves.
  ''' </summary>
  Public Const TableName_ As String = "SK_CertificateTables"

  ''' <summary>
  ''' Column names of the table, passed to the SQL builder as field names so the command text and
  ''' this class agree on spelling.
  ''' </summary>
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const SK_CertificateH_ID As String = "SK_CertificateH_ID"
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
  ''' Only Insert_, Update_ and Delete_ run on this transaction and connection; the Select and check
  ''' methods open their own connection from CnString and do not join this transaction.
  ''' </summary>
  Public Property Transaction() As System.Data.SqlClient.SqlTransaction
    Get
      Return Transaction_
    End Get
    Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
      Transaction_ = Value
    End Set
  End Property
  Private Transaction_ As System.Data.SqlClient.SqlTransaction

  Public Property Connection() As System.Data.SqlClient.SqlConnection
    Get
      Return Connection_
    End Get
    Set(ByVal Value As System.Data.SqlClient.SqlConnection)
      Connection_ = Value
    End Set
  End Property
  Private Connection_ As System.Data.SqlClient.SqlConnection

  ''' <summary>
  ''' Use this constructor before writing, so the three write methods have a connection and
  ''' transaction to attach to their commands.
  ''' </summary>
  Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub

  ''' <summary>
  ''' Leaves Transaction and Connection as Nothing, which suits the read methods; a write made
  ''' without a connection raises InvalidOperationException, which is caught, recorded in Err_, and
  ''' returns False.
  ''' </summary>
  Public Sub New()

  End Sub


  ''' <summary>
  ''' Adds one row under the given certificate header, stamping it with the current company, the
  ''' current user and the current date and time. Returns True once ExecuteNonQuery completes,
  ''' without checking the affected-row count. On failure it records the error in Err_ and returns
  ''' False instead of throwing, so callers must check the result.
  ''' </summary>
  Public Function Insert_(ByVal SK_CertificateH_ID_ As Int64, ByVal TableOrder_ As Int64, ByVal LevelCount_ As Int32, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

    Insert_ = False
    Dim Cmd As New SqlClient.SqlCommand
    Try

      ' Company and user come from shared current-session info rather than parameters, so rows are
      ' always written for the logged-in company and user.
      Dim CurrentCompanyRowID As Int32 = CurrentCompanyInfo_.RowID
      Dim CurrentUserRowID As Int32 = CurrentUserInfo_.RowID
      Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

      ' FieldsArray and ParametersArray are matched by position; adding a column means adding its
      ' value at the same index in both arrays.
      Dim FieldsArray() As Object = {GN_Company_ID, SK_CertificateH_ID, TableOrder, LevelCount, RowDesc, _
        InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

      Dim ParametersArray() As Object = {CurrentCompanyRowID, SK_CertificateH_ID_, TableOrder_, LevelCount_, RowDesc_, _
        CurrentUserRowID, CurrentFDate, CurrentFTime, UniqueIdentifierValue_}

      Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsArray, ParametersArray)
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      Cmd.ExecuteNonQuery()
      Insert_ = True
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Insert_"
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Insert_"
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Changes LevelCount, RowDesc and IsActive on one row and stamps the updater, date and time.
  ''' TableOrder and the header link are not changed here. Returns True only when at least one row
  ''' was affected, so an unknown RowID_ yields False without any error being recorded.
  ''' </summary>
  Public Function Update_(ByVal RowID_ As Int64, ByVal LevelCount_ As Int32, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

    Update_ = False
    Dim Cmd As New SqlClient.SqlCommand
    Try

      Dim CurrentUserRowID As Int32 = CurrentUserInfo_.RowID
      Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()
      ' These two values carry the marker prefix and SQL expressions instead of plain data, so the
      ' server time and the incremented version are taken from the database row at update time.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

      Dim FieldsArray() As Object = {LevelCount, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
      Dim ParametersArray() As Object = {LevelCount_, IsActive_, RowDesc_, CurrentUserRowID, CurrentFDate, CurrentFTime, UpdateServerDateTime_, RowUpdateVersion_}

      Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArray, ParametersArray, "(RowID = @RowID)")
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' @RowID appears in the WHERE text passed to the builder but is not in the field arrays, so
      ' it is added to the command by hand after the command is built.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      If Cmd.ExecuteNonQuery() > 0 Then
        Update_ = True
      End If
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Update_"
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Update_"
    Finally
      Cmd.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Deletes by RowID alone, with no company or header condition. Returns True only if a row was
  ''' removed. Failures are recorded in Err_ and return False.
  ''' </summary>
  Public Function Delete_(ByVal RowID_ As Int64) As Boolean
    Delete_ = False
    Dim Cmd As New SqlClient.SqlCommand
    Try

      Dim FieldsArray() As Object = {RowID}
      Dim ParametersArray() As Object = {RowID_}

      Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsArray, ParametersArray)
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      If Cmd.ExecuteNonQuery() > 0 Then
        Delete_ = True
      End If
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Delete_"
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Delete_"
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Reads one row by RowID on a fresh connection. Unlike the write methods, it records an error in
  ''' Err_ and then rethrows it. Returns an empty table when no row matches; CanEdit and CanDelete
  ''' rely on that empty result.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

    Dim Ds As New DataSet
    Dim Da As New SqlClient.SqlDataAdapter
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try
      Cn.Open()
      Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
      Cmd.Connection = Cn
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Da.SelectCommand = Cmd
      Da.Fill(Ds)
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
      Throw
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
      Throw
    Finally
      Cmd.Dispose()
      Da.Dispose()
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try

    ' Fill has produced a table even when no rows match, so Tables(0) exists on the success path.
    Return Ds.Tables(0)

  End Function

  ''' <summary>
  ''' Lists the rows of one certificate header for the current company, with the names of the
  ''' inserting and updating users added as InsertedBy_N and UpdatedBy_N. An IsActive value outside
  ''' the three cases adds no filter.
  ''' </summary>
  Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal SK_CertificateH_ID_ As Int64, ByVal Where_ As String) As DataTable

    Dim Ds As New DataSet
    Dim Da As New SqlClient.SqlDataAdapter
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try

      Dim FieldsExtentionCondition As String = ""
      Select Case IsActive_
        Case Enums.IsActive.HasNotValue
          FieldsExtentionCondition = ""
        Case Enums.IsActive.Yes
          FieldsExtentionCondition = "and (A.IsActive=1)"
        Case Enums.IsActive.No
          FieldsExtentionCondition = "and (A.IsActive=0)"
      End Select

      ' Inner query: the LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user,
      ' giving null names rather than dropping the row.
      Dim QQ As String = ""
      QQ &= "SELECT A.*" & vbCrLf
      QQ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
      QQ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
      QQ &= "FROM SK_CertificateTables A " & vbCrLf
      QQ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      QQ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      QQ &= "WHERE (1=1)" & vbCrLf
      QQ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      QQ &= "AND (A.SK_CertificateH_ID = @SK_CertificateH_ID)" & vbCrLf
      QQ &= FieldsExtentionCondition & vbCrLf
      QQ &= "" & vbCrLf

      ' Wrapping the inner query as Q lets Where_ filter on the joined name columns as well as on
      ' A's columns.
      Dim Q As String = ""
      ' Reads run at READ UNCOMMITTED, so they do not wait on writers but can see changes that are
      ' not yet committed.
      Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Q &= "SELECT * FROM " & vbCrLf
      Q &= "(" & QQ & ")Q" & vbCrLf
      Q &= "WHERE (1=1) " & vbCrLf
      ' Where_ is appended as-is after WHERE (1=1), so a non-empty value must begin with a
      ' connector such as AND.
      Q &= Where_ & vbCrLf
      Q &= "" & vbCrLf

      Cn.Open()
      Cmd.Connection = Cn
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = Q
      With Cmd
        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SK_CertificateH_ID", SK_CertificateH_ID_)
      End With
      Da.SelectCommand = Cmd
      Da.Fill(Ds)
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Select_All"
      Throw
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Select_All"
      Throw
    Finally
      Cmd.Dispose()
      Da.Dispose()
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try

    Return Ds.Tables(0)

  End Function

  ''' <summary>
  ''' Returns True when no other row of the same company and header already uses TableOrder_. The
  ''' row RowID_ is excluded so that an edited row does not clash with itself; for a row not yet
  ''' saved, pass a RowID_ that matches no existing row. On any error it returns False and records
  ''' Err_ instead of throwing.
  ''' </summary>
  Public Function IsUnique_TableOrder(ByVal SK_CertificateH_ID_ As Int64, ByVal TableOrder_ As Int64, ByVal RowID_ As Int64) As Boolean
    IsUnique_TableOrder = False
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try

      Dim Q As String = ""
      Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      Q &= "SELECT COUNT(*) " & vbCrLf
      Q &= "FROM SK_CertificateTables A" & vbCrLf
      Q &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Q &= "AND (A.SK_CertificateH_ID = @SK_CertificateH_ID)" & vbCrLf
      Q &= "AND (A.TableOrder = @TableOrder)" & vbCrLf
      Q &= "AND (A.RowID <> @RowID)" & vbCrLf
      Q &= "" & vbCrLf

      Cn.Open()
      Cmd.Connection = Cn
      Cmd.CommandTimeout = 2000
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = Q
      With Cmd
        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SK_CertificateH_ID", SK_CertificateH_ID_)
        .Parameters.AddWithValue("@TableOrder", TableOrder_)
        .Parameters.AddWithValue("@RowID", RowID_)
      End With

      ' COUNT(*) is passed through GetNumericValue with 0D as its fallback, then compared to zero.
      ' For example, a count of 1 means another row already holds that order, so the result is
      ' False.
      If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0D)) = 0 Then
        IsUnique_TableOrder = True
      Else
        IsUnique_TableOrder = False
      End If
    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "IsUnique_TableOrder"
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "IsUnique_TableOrder"
    Finally
      Cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try

  End Function

  ''' <summary>
  ''' Proposes the next TableOrder for a header as the largest existing order plus one. For example,
  ''' existing orders 1, 2 and 5 give 6. The value is only read and not reserved, so it is just a
  ''' proposal until Insert_ runs. On error, the starting value of 1 is returned.
  ''' </summary>
  Public Function Get_New_TableOrder(ByVal SK_CertificateH_ID_ As Int64) As Int64

    Get_New_TableOrder = 1
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try

      Dim Q As String = ""
      Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      ' ISNULL covers a header with no rows yet: MAX returns NULL, so the result becomes 0 + 1 =
      ' 1.
      Q &= "SELECT ISNULL(MAX(A.TableOrder),0) + 1" & vbCrLf
      Q &= "FROM SK_CertificateTables A" & vbCrLf
      Q &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Q &= "AND (A.SK_CertificateH_ID = @SK_CertificateH_ID)" & vbCrLf
      Q &= "" & vbCrLf

      Cn.Open()
      Cmd.Connection = Cn
      Cmd.CommandTimeout = 2000
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = Q
      With Cmd
        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SK_CertificateH_ID", SK_CertificateH_ID_)
      End With

      Get_New_TableOrder = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 1D)

    Catch SqlExp As SqlClient.SqlException
      Err_.ErrDesc = SqlExp.Message
      Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Get_New_TableOrder"
    Catch exp As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Get_New_TableOrder"
    Finally
      Cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Clears any earlier error first, so a stale message is not shown. Allows editing only if the
  ''' row still exists. A database error inside Select_By_RowID propagates to the caller instead of
  ''' returning False.
  ''' </summary>
  Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

    CanEdit = False
    Err_.ClearErr()

    If Select_By_RowID(RowID_).Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
      ' Jumps past the success assignment so CanEdit stays False, and still reaches the optional
      ' message display.
      GoTo CloseLbl
    End If

    CanEdit = True

CloseLbl:
    ' The message is shown only when the check failed and the caller asked for it; otherwise the
    ' reason stays in Err_.ErrDesc.
    If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
  End Function

  ''' <summary>
  ''' Same existence check as CanEdit, used before Delete_, with its own message text in
  ''' Err_.ErrDesc. Database errors from Select_By_RowID propagate to the caller.
  ''' </summary>
  Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

    CanDelete = False
    Err_.ClearErr()

    If Select_By_RowID(RowID_).Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
      GoTo CloseLbl
    End If

    CanDelete = True

CloseLbl:
    ' As in CanEdit, the message is shown only on failure when IsShowErrMsg_ is True.
    If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
  End Function

End Class
End Namespace
