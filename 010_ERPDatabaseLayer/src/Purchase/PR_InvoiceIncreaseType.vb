Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary


Namespace Purchase
    ''' <summary>
    ''' Reads and writes rows of the PR_InvoiceIncreaseType table, scoped to the current company and
    ''' stamped with the current user, date and time from ERP_Common.PublicVariables. Insert_,
    ''' Update_ and Delete_ run on the Connection and Transaction supplied by the caller and never
    ''' open, commit or close them. Select_By_RowID, Select_All and IsUnique_RowName each open and
    ''' close their own connection from the shared connection string. Each method catches its
    ''' exceptions, records them in the shared Err_ object, and returns False or an empty table
    ''' instead of throwing. Callers therefore have to read Err_ to tell a failure from a negative
    ''' answer.
    ''' </summary>
    Public Class PR_InvoiceIncreaseType
        ''' <summary>
        ''' Prefix for ErrRutine, so a failure in Insert_ is recorded as
        ''' "ERP_DatabaseLayer.Purchase.PR_InvoiceIncreaseType.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceIncreaseType."
        ''' <summary>
        ''' Passed to the SQL builder and used to name the empty table returned on failure;
        ''' Select_All and IsUnique_RowName spell the table name directly in their SQL, so a rename
        ''' has to touch both places.
        ''' </summary>
        Public Const TableName_ As String = "PR_InvoiceIncreaseType"
        ''' <summary>
        ''' Column-name constants handed to the SQL builder; each must match the database column
        ''' exactly, because the builder receives them as plain names.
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
        ''' Assigned to every write command; when the connection has a pending local transaction,
        ''' ADO.NET refuses to run a command whose Transaction is not that transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Must already be open when a write method runs; a closed connection makes ExecuteNonQuery
        ''' throw, which the general Catch turns into a False result.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Used for writes, so Insert_, Update_ and Delete_ join the caller's connection and
        ''' transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Enough for the read methods, which ignore Connection and Transaction; write methods
        ''' called after this constructor have no connection and return False.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Supplies the company, the inserting user and the Farsi date and time itself; columns
        ''' left out of the list, such as IsActive, RowID and RowUpdateVersion, get whatever the
        ''' table gives omitted columns.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, _
           ByVal RowDesc_ As String, _
           ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim flag As Boolean = False
            Dim cmd_ As New SqlCommand
            Try
                ' CInt throws if the shared RowID cannot be converted; that lands in the general
                ' Catch, and no command runs.
                Dim CurrentCompanyID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                Dim CurrentUserID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim CurrentStrFarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrentStrTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Names and values are matched by position, so adding a column means inserting it
                ' at the same index in both arrays.
                Dim ColumnsName_() As Object = {GN_Company_ID, _
                RowName, _
                RowDesc, _
                UniqueIdentifierValue, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert}

                Dim ColumnsValue_() As Object = {CurrentCompanyID_, _
                 RowName_, _
                 RowDesc_, _
                 UniqueIdentifierValue_, _
                 CurrentUserID_, _
                 CurrentStrFarsiDate_, _
                 CurrentStrTime_}

                ' The builder returns a new command, which replaces the one created above; only
                ' the returned command is configured and executed.
                cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsName_, ColumnsValue_)

                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                ' 300 seconds for writes, compared with the 2000 seconds used by the read methods.
                cmd_.CommandTimeout = 300
                cmd_.ExecuteNonQuery()
                ' Set whenever execution does not throw; the affected-row count is not checked.
                flag = True

            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                cmd_.Dispose()
            End Try

            Return flag

        End Function


        ''' <summary>
        ''' Changes the name, description and active flag, and stamps the updating user, date, time
        ''' and server time; the company and UniqueIdentifierValue are never touched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
            ByVal RowName_ As String, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean) As Boolean

            Dim flag As Boolean = False
            Dim cmd_ As New SqlCommand
            Try
                Dim CurrentUserID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim CurrentStrFarsiDate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrentStrTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Sent as the value of UpdateServerDateTime; the "<<Sql_Keyword>>" prefix marks
                ' SQL text rather than a literal value, and SQL_Builder decides how that text is
                ' rendered.
                Dim GETDATE_ As String = "<<Sql_Keyword>> GETDATE() "
                ' After concatenation this reads "<<Sql_Keyword>> (RowUpdateVersion + 1) ", which
                ' asks for the stored version to be incremented in place.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

                Dim ColumnsName_() As Object = {RowName, _
                IsActive, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}

                Dim ColumnsValue_() As Object = {RowName_, _
                 IsActive_, _
                 RowDesc_, _
                 CurrentUserID_, _
                 CurrentStrFarsiDate_, _
                 CurrentStrTime_, _
                 GETDATE_, _
                 RowUpdateVersion_}

                ' The WHERE text names @RowID, and the parameter of that name is added only after
                ' the builder returns, so the two spellings must stay identical.
                cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, ColumnsValue_, "(RowID = @RowID)")
                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.CommandTimeout = 300

                cmd_.Parameters.AddWithValue("@RowID", RowID_)
                cmd_.ExecuteNonQuery()
                ' True even when no row has RowID_, because a zero-row update raises no error.
                flag = True

            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                cmd_.Dispose()
            End Try

            Return flag

        End Function


        ''' <summary>
        ''' Deletes by RowID alone, with no company filter; like Update_, it returns True even when
        ''' no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim flag As Boolean = False
            Dim cmd_ As New SqlCommand
            Try
                Dim Columns_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}
                cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.CommandTimeout = 300

                cmd_.ExecuteNonQuery()
                flag = True

            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmd_.Dispose()
            End Try

            Return flag

        End Function

        ''' <summary>
        ''' Runs on its own connection, apart from the Connection and Transaction properties, and
        ''' returns every column of the matching row, if any.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable

            Dim ds_ As New DataSet
            Dim da_ As New SqlDataAdapter
            Dim cnSTR As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd_ As New SqlCommand
            Try
                ' Opened inside the Try, so a failed open is recorded in Err_ like any other
                ' error.
                cnSTR.Open()
                cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd_.Connection = cnSTR
                cmd_.CommandTimeout = 2000
                cmd_.Parameters.AddWithValue("@RowID", RowID_)
                da_.SelectCommand = cmd_
                ' Fill runs on the connection the command already holds.
                da_.Fill(ds_)
            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                cmd_.Dispose()
                da_.Dispose()
                ' The state check matters because an exception in Open leaves the connection
                ' closed.
                If cnSTR.State = ConnectionState.Open Then
                    cnSTR.Close()
                End If
            End Try

            ' Gives callers a non-null table when Fill never produced one, as happens after an
            ' exception.
            If ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return DirectCast(ds_.Tables(0), DataTable)

        End Function

        ''' <summary>
        ''' Where_ is appended verbatim after "WHERE (1=1)", so it must start with AND or be empty,
        ''' and it can filter on the joined name columns InsertedBy_N and UpdatedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim ds_ As New DataSet
            Dim da_ As New SqlDataAdapter
            Dim cnSTR As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd_ As New SqlCommand

            Try
                Dim str_Where_ As String = ""
                ' A value outside the three listed cases leaves str_Where_ empty, which gives the
                ' same result as All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        str_Where_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        str_Where_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActive
                        str_Where_ = "and (A.IsActive=0)"
                End Select

                Dim Sql1_ As String = ""
                Sql1_ &= "SELECT A.*" & vbCrLf
                ' Left joins keep a row whose InsertedBy or UpdatedBy matches no user; the name
                ' column is then NULL.
                Sql1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql1_ &= "FROM PR_InvoiceIncreaseType A " & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql1_ &= str_Where_ & vbCrLf

                Dim Sql_ As String = ""
                ' Applies to this connection's session, so the read does not wait on locks held by
                ' other transactions and can return uncommitted rows.
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ filter on the aliased name columns,
                ' which an outer WHERE could not do on the base tables.
                Sql_ &= "(" & Sql1_ & ")Q" & vbCrLf
                ' The always-true condition lets Where_ be either empty or start with AND.
                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf
                Sql_ &= "" & vbCrLf

                cnSTR.Open()
                cmd_.Connection = cnSTR
                cmd_.CommandTimeout = 2000
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = Sql_
                ' The only bound parameter; Where_ is text, so any values inside it are part of
                ' the SQL string.
                cmd_.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                da_.SelectCommand = cmd_
                da_.Fill(ds_)

            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                cmd_.Dispose()
                da_.Dispose()
                If cnSTR.State = ConnectionState.Open Then
                    cnSTR.Close()
                End If
            End Try

            If ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return DirectCast(ds_.Tables(0), DataTable)

        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company has this name; pass the edited
        ''' row's RowID on update, so the row does not clash with itself, and an ID that no row has
        ''' on insert.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim flag As Boolean = False
            Dim cnSTR As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT COUNT(*) " & vbCrLf
                Sql_ &= "FROM PR_InvoiceIncreaseType A" & vbCrLf
                Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                ' Compares three forms of the name: as given, and as returned by GetFarsi and
                ' GetArabic.
                Sql_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                Sql_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                Sql_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                Sql_ &= "" & vbCrLf

                cnSTR.Open()

                cmd_.Connection = cnSTR
                cmd_.CommandTimeout = 2000
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = Sql_
                With cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' The scalar COUNT goes through GetNumericValue with a fallback of 0, then to
                    ' Long; for example, two clashing rows give Num_ = 2, and the method returns
                    ' False.
                    Dim Num_ As Long = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar(), 0D))

                    If Num_ = 0 Then
                        flag = True
                    Else
                        flag = False
                    End If

                End With
            Catch sql_exp As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = sql_exp.Message
                    .ErrNumber = Err.Number.ToString & "/" & sql_exp.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch exp As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                ' Only the reference is released; the connection is closed below if Open
                ' succeeded.
                cmd_ = Nothing
                If cnSTR.State = ConnectionState.Open Then
                    cnSTR.Close()
                End If
            End Try

            ' Still False after an exception, so a failed check reads the same as a duplicate
            ' name.
            Return flag
        End Function

    End Class
End Namespace
