Option Explicit On
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Secretariat
''' <summary>
''' Data access for the SE_IndicatorBook table. Insert_, Update_ and Delete_ run on the caller's
''' Connection and Transaction, report failure by returning False, and fill PublicVariables.Err_
''' instead of throwing. The read methods open their own connection from PublicVariables.CnString
''' and take the current company from the session.
''' </summary>
Public Class SE_IndicatorBook
    ''' <summary>
    ''' Prefix for ErrRutine, so every error recorded in PublicVariables.Err_ names this class
    ''' followed by the method, e.g. "...SE_IndicatorBook.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Secretariat.SE_IndicatorBook."
    ''' <summary>
    ''' Passed to the SQL builder by the write methods and by Select_By_RowID; Select_All,
    ''' IsUnique_RowName and Get_RowName spell the table name directly in their SQL text instead.
    ''' </summary>
    Public Const TableName_ As String = "SE_IndicatorBook"
    ''' <summary>
    ''' Column-name constants, used both as field names for the SQL builder and as column keys when
    ''' reading DataTable rows.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SE_SecretariatUnit_ID As String = "SE_SecretariatUnit_ID"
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

#Region " Constructor "
    ''' <summary>
    ''' Takes the connection and transaction that Insert_, Update_ and Delete_ will attach to their
    ''' commands; the class never opens, commits or closes them.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' With this constructor, Connection (and Transaction, if one is wanted) must be set through
    ''' the properties before any write method is called.
    ''' </summary>
    Sub New()
    End Sub
#End Region

#Region " Propertices "
    ''' <summary>
    ''' Shared by the three write methods only; the Select methods open separate connections and do
    ''' not use it.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Owned by the caller, who must have it open before a write method runs, since ExecuteNonQuery
    ''' is called on it directly.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region


#Region " Insert & Update & Delete "
    ''' <summary>
    ''' Adds one row for the current company and user, stamping the Farsi date and formatted time.
    ''' It returns True only when ExecuteNonQuery completes without an exception; any failure is
    ''' recorded in Err_ and returns False.
    ''' </summary>
    Public Function Insert_(ByVal SE_SecretariatUnit_ID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' CInt on the session RowIDs raises an overflow above Integer.MaxValue; the general
            ' Catch records it and the insert returns False.
            Dim CompanyInfo_GN_Company_ID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim UserInfo_SC_UserInfo_ID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim DateInsert_FarsiDate As String = FarsiDate.strFarsiDate
            Dim TimeInsert_FormatTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Fields_ and Values_ are parallel arrays and must stay in the same order, e.g. index
            ' 0 pairs GN_Company_ID with CompanyInfo_GN_Company_ID and index 5 pairs InsertedBy
            ' with the user id.
            Dim Fields_() As Object = _
                        {GN_Company_ID, _
                         SE_SecretariatUnit_ID, _
                         RowName, _
                         RowDesc, _
                         UniqueIdentifierValue, _
                         InsertedBy, _
                         FDateInsert, _
                         FTimeInsert}
            Dim Values_() As Object = _
                        {CompanyInfo_GN_Company_ID, _
                         SE_SecretariatUnit_ID_, _
                         RowName_, _
                         RowDesc_, _
                         UniqueIdentifierValue_, _
                         UserInfo_SC_UserInfo_ID, _
                         DateInsert_FarsiDate, _
                         TimeInsert_FormatTime}
            ' The builder returns a new command, replacing the empty one created above; connection
            ' and transaction are attached afterwards, so the builder needs neither.
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' The affected-row count is not inspected; reaching the next line is what counts as
            ' success.
            cmd.ExecuteNonQuery()
            RetVal = True
        Catch ex As SqlClient.SqlException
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
            ' Disposes whichever command cmd holds at that point, the builder's command if it was
            ' created, otherwise the initial empty one.
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Rewrites name, active flag and description of the row with RowID_ and refreshes the update
    ''' audit columns. It returns True even when no row has that RowID, because the affected count
    ''' is not checked.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim UserInfo_SC_UserInfo_ID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim DateUpdate_FarsiDate As String = FarsiDate.strFarsiDate
            Dim TimeUpdate_FormatTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values carry SQL text rather than data, tagged with the <<Sql_Keyword>>
            ' prefix. GETDATE() takes the server clock; RowUpdateVersion + 1 raises the stored
            ' version, e.g. 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' RowUpdateVersion is the column-name constant, so this yields "<<Sql_Keyword>>
            ' (RowUpdateVersion + 1) ".
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim Fields_() As Object = _
                         {RowName, _
                          IsActive, _
                          RowDesc, _
                          UpdatedBy, _
                          FDateUpdate, _
                          FTimeUpdate, _
                          UpdateServerDateTime, _
                          RowUpdateVersion}
            Dim Values_() As Object = _
                        {RowName_, _
                         IsActive_, _
                         RowDesc_, _
                         UserInfo_SC_UserInfo_ID, _
                         DateUpdate_FarsiDate, _
                         TimeUpdate_FormatTime, _
                         UpdateServerDateTime_, _
                         RowUpdateVersion_}
            ' The WHERE text refers to @RowID, which is supplied two lines below; the name must
            ' match exactly.
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            RetVal = True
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
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ through the builder's delete command. Existence is
    ''' not checked here; CanDelete performs that check separately.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Fields_() As Object = _
                        {RowID}
            Dim Values_() As Object = _
                        {RowID_}
            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()
            RetVal = True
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
            cmd.Dispose()
        End Try
        Return RetVal
    End Function

#End Region


#Region " Select "

    ''' <summary>
    ''' Reads the full row on a fresh connection, outside any Transaction_ held by this object. On
    ''' any error it records Err_ and rethrows, unlike the write methods. When nothing matches it
    ''' returns an empty table, not Nothing.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim _Dataset As New DataSet
        Dim _DataAdapter As New SqlClient.SqlDataAdapter
        Dim _Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlClient.SqlCommand
        Try
            _Connection.Open()
            _Command = _
               WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            _Command.Connection = _Connection
            _Command.Parameters.AddWithValue("@RowID", RowID_)
            _DataAdapter.SelectCommand = _Command
            _DataAdapter.Fill(_Dataset)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows the original exception so callers such as CanEdit see the failure, after
            ' Err_ has been filled.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            _Command.Dispose()
            _DataAdapter.Dispose()
            ' If Open itself failed the state is still Closed, so Close is only attempted on a
            ' connection that actually opened.
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try
        ' Only reached when Fill succeeded; Fill always adds a table for a SELECT, even one with
        ' zero rows.
        Return _Dataset.Tables(0)
    End Function


    ''' <summary>
    ''' Lists rows of one secretariat unit in the current company, with the inserting and updating
    ''' users' names added as InsertedBy_N and UpdatedBy_N. The active filter is chosen by
    ''' IsActive_, and the caller's Where_ is applied to the combined result.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal SE_SecretariatUnit_ID_ As Long, _
                               ByVal Where_ As String) As DataTable
        Dim _Dataset As New DataSet
        Dim _DataAdapter As New SqlClient.SqlDataAdapter
        Dim _Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlClient.SqlCommand
        Try
            Dim ISActive_Where As String = ""
            ' Any value other than the three named ones falls back to active rows only, the same
            ' as IsTrue.
            Select Case IsActive_
                Case Enums.IsActive.All
                    ISActive_Where = ""
                Case Enums.IsActive.IsTrue
                    ISActive_Where = " and (A.IsActive=1)"
                Case Enums.IsActive.IsFalse
                    ISActive_Where = " and (A.IsActive=0)"
                Case Else
                    ISActive_Where = " and (A.IsActive=1)"
            End Select

            Dim SqlText As String = ""
            SqlText &= "SELECT A.*" & vbCrLf
            SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlText &= "FROM SE_IndicatorBook A " & vbCrLf
            SqlText &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlText &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The always-true condition lets every following condition, including ISActive_Where
            ' and Where_, begin with AND.
            SqlText &= "WHERE (1=1)" & vbCrLf
            SqlText &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText &= "AND (A.SE_SecretariatUnit_ID = @SE_SecretariatUnit_ID)" & vbCrLf
            SqlText &= ISActive_Where & vbCrLf

            Dim SqlText2 As String = ""
            ' READ UNCOMMITTED applies to this connection's session, so the read can return rows
            ' from other transactions that are not yet committed.
            SqlText2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText2 &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ filter on the joined aliases
            ' InsertedBy_N and UpdatedBy_N. Where_ must be empty or start with AND, e.g. "AND
            ' (Q.RowName LIKE N'%a%')".
            SqlText2 &= "(" & SqlText & ")Q" & vbCrLf
            SqlText2 &= "WHERE (1=1) " & vbCrLf
            SqlText2 &= Where_ & vbCrLf
            SqlText2 &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandType = CommandType.Text
            _Command.CommandText = SqlText2
            With _Command
                ' The company always comes from the session, so a caller cannot list another
                ' company's rows through this method.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SE_SecretariatUnit_ID", SE_SecretariatUnit_ID_)
            End With
            _DataAdapter.SelectCommand = _Command
            _DataAdapter.Fill(_Dataset)
        Catch ex As SqlClient.SqlException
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
            _Command.Dispose()
            _DataAdapter.Dispose()
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try
        Return _Dataset.Tables(0)
    End Function

    ''' <summary>
    ''' Counts rows in the same company and unit whose RowName equals the given name or its Farsi or
    ''' Arabic form, ignoring the row RowID_. It is True when the count is 0; to check a new name,
    ''' pass a RowID no row has. On any error it returns False, so failure reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal SE_SecretariatUnit_ID_ As Long, _
                                     ByVal RowName_ As String, _
                                     ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim _Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SqlText As String = ""
            SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText &= "SELECT COUNT(*) " & vbCrLf
            SqlText &= "FROM SE_IndicatorBook A" & vbCrLf
            SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText &= "AND (A.SE_SecretariatUnit_ID = @SE_SecretariatUnit_ID)" & vbCrLf
            SqlText &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlText &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlText &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlText &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlText &= "" & vbCrLf

            _Connection.Open()
            cmd.Connection = _Connection
            ' CommandTimeout is in seconds, so this allows about 33 minutes.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlText
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SE_SecretariatUnit_ID", SE_SecretariatUnit_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The name is also compared against the values GetFarsi and GetArabic return for
                ' it, so any of the three forms already stored counts as a clash.
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))

                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' GetNumericValue turns the scalar into a number with 0 as its default; a count of 3
            ' gives False, a count of 0 gives True.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) = 0 Then
                RetVal = True
            Else
                RetVal = False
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
            cmd = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the stored name for RowID_, or "" when no row matches, when the name is NULL (via
    ''' GetStringValue's default) or when an error was recorded in Err_.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""
        Dim _Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SqlText As String = ""
            SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText &= "SELECT A.RowName " & vbCrLf
            SqlText &= "FROM SE_IndicatorBook A" & vbCrLf
            SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlText &= "" & vbCrLf

            _Connection.Open()
            cmd.Connection = _Connection
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlText
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
        Catch ex As SqlClient.SqlException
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
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the row's SE_SecretariatUnit_ID, or -1 when there is no row or when GetNumericValue
    ''' falls back to its -1 default. Errors from Select_By_RowID propagate, since there is no Try
    ''' here.
    ''' </summary>
    Public Function Get_SE_SecretariatUnit_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1
        Dim _DataTable As DataTable = Me.Select_By_RowID(RowID_)
        If _DataTable.Rows.Count > 0 Then
            Dim _F1 As Long = CLng(WelmeviaValidation.Validating.GetNumericValue(_DataTable.Rows(0).Item(SE_SecretariatUnit_ID), -1D))
            ' A stored value of -1 cannot be told apart from the not-found result, because both
            ' yield -1.
            If _F1 <> -1 Then
                RetVal = _F1
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Clears Err_, then allows editing only when Select_By_RowID finds the row; otherwise it sets
    ''' a fixed Persian not-found message and shows it through MsgErr when IsShowErrMsg_ is True.
    ''' Exceptions from Select_By_RowID reach the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            RetVal = True
        End If
        ' Both operands are plain Booleans, so the non-short-circuit And gives the same result as
        ' AndAlso here.
        If Not RetVal And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Same pattern as CanEdit with a delete-specific Persian message. It checks only that the row
    ''' exists; nothing else about the row is examined before deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            RetVal = True
        End If
        If Not RetVal And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return RetVal
    End Function

#End Region


End Class
End Namespace
