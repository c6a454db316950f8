Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common

Namespace General

    ''' <summary>
    ''' Reads and writes rows of the GN_SocialNetworkType table, each row scoped to the current
    ''' company from PublicVariables.CurrentCompanyInfo_. The write methods (Insert_, Update_,
    ''' Update_SortIndex, Delete_) run on the caller-supplied Connection and Transaction, so the
    ''' caller must open the connection, and commit or roll back, around them. The read methods open
    ''' and close their own connection from PublicVariables.CnString, and most set READ UNCOMMITTED,
    ''' so they can see rows the caller's transaction has written but not yet committed. Every
    ''' method records failures in the shared PublicVariables.Err_. The write methods,
    ''' Get_New_SortIndex and IsUnique_RowName then return a default value, while the Select methods
    ''' rethrow, and CanEdit and CanDelete pass those exceptions on to their caller.
    ''' </summary>
    Public Class GN_SocialNetworkType
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_SocialNetworkType."

        ''' <summary>
        ''' Table and column names, used to build the field lists below and available to callers
        ''' that read the returned DataTables by column name.
        ''' </summary>
        Public Const TableName_ = "GN_SocialNetworkType"
        Public Const RowID = "RowID"
        Public Const GN_Company_ID = "GN_Company_ID"
        Public Const RowName = "RowName"
        Public Const RowNameEn = "RowNameEn"
        Public Const SortIndex = "SortIndex"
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


        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Used only by the write methods as the command's transaction; the read methods never
        ''' enlist in it.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property


        Private Connection_ As SqlConnection
        ''' <summary>
        ''' Must be open before any write method runs, because the write methods attach it to their
        ''' command and never open or close it themselves.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Connection__ As SqlConnection)
                Connection_ = Connection__
            End Set
        End Property


        Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. Write methods then fail at
        ''' ExecuteNonQuery, record the error and return False until both properties are set.
        ''' </summary>
        Sub New()

        End Sub


        ''' <summary>
        ''' Returns True as soon as ExecuteNonQuery finishes without an exception, without checking
        ''' the affected-row count. GN_Company_ID, InsertedBy and the Farsi date/time come from the
        ''' session rather than from the parameters. IsActive, the server timestamps and
        ''' RowUpdateVersion are not among the inserted fields.
        ''' </summary>
        Public Function Insert_( _
            ByVal RowName_ As String, _
            ByVal RowNameEn_ As String, _
            ByVal SortIndex_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

            Dim v_Bol As Boolean = False
            ' This placeholder command is replaced by the builder's result, and Finally disposes
            ' whichever object CMD_ holds at that point, including the placeholder if the builder
            ' throws.
            Dim CMD_ As New SqlCommand

            Try

                Dim CompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Fields and FieldValues are paired by position, so both arrays must keep the same
                ' length and order: index 0 pairs GN_Company_ID with CompanyID_, and index 8 pairs
                ' UniqueIdentifierValue with UniqueIdentifierValue_.
                Dim Fields = New Object() {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim FieldValues = New Object() {CompanyID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                CMD_ = SQL_Builder.Build_Insert_Command(TableName_, Fields, FieldValues)
                CMD_.Connection = Connection_
                CMD_.Transaction = Transaction_
                CMD_.ExecuteNonQuery()

                v_Bol = True

            Catch SqlExp As SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                CMD_.Dispose()
            End Try

            Return v_Bol
        End Function
        ''' <summary>
        ''' Rewrites the editable columns and audit fields of one row matched only by RowID, so
        ''' GN_Company_ID is neither checked nor changed. Returns True only if at least one row was
        ''' affected, which means a RowID with no row yields False with no error recorded in Err_.
        ''' </summary>
        Public Function Update_( _
            ByVal RowID_ As Long, _
            ByVal RowName_ As String, _
            ByVal RowNameEn_ As String, _
            ByVal SortIndex_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean _
            ) As Boolean

            Dim v_Bol As Boolean = False
            Dim CMD_ As New SqlCommand

            Try

                Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are passed as text tagged with the "<<Sql_Keyword>>" marker
                ' rather than as plain values, so the builder receives SQL expressions: GETDATE()
                ' for the server time and the current RowUpdateVersion plus one.
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fields = New Object() {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldValues = New Object() {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UserID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                CMD_ = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldValues, "(RowID = @RowID)")
                CMD_.Connection = Connection_
                CMD_.Transaction = Transaction_


                ' The builder's WHERE text names @RowID, but only the SET values are supplied to
                ' it, so the key parameter must be added here before execution.
                CMD_.Parameters.AddWithValue("@RowID", RowID_)
                If CMD_.ExecuteNonQuery() > 0 Then v_Bol = True

            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                CMD_.Dispose()
            End Try

            Return v_Bol
        End Function
        ''' <summary>
        ''' Changes only SortIndex. Unlike Update_, it writes no UpdatedBy, update date or time, and
        ''' does not increment RowUpdateVersion. Returns False when no row has the given RowID.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            Dim v_Bol As Boolean = False
            Dim CMD_ As New SqlCommand

            Try

                Dim Fields = New Object() {SortIndex}
                Dim FieldValues = New Object() {SortIndex_}

                CMD_ = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldValues, "(RowID = @RowID)")
                CMD_.Connection = Connection_
                CMD_.Transaction = Transaction_

                CMD_.Parameters.AddWithValue("@RowID", RowID_)
                If CMD_.ExecuteNonQuery() > 0 Then v_Bol = True

            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                CMD_.Dispose()
            End Try

            Return v_Bol
        End Function
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim v_Bol As Boolean = False
            Dim CMD_ As New SqlCommand

            Try

                Dim Fields = New Object() {RowID}
                Dim FieldValues = New Object() {RowID_}

                CMD_ = SQL_Builder.Build_Delete_Command(TableName_, Fields, FieldValues)
                CMD_.Connection = Connection_
                CMD_.Transaction = Transaction_

                If CMD_.ExecuteNonQuery() > 0 Then v_Bol = True

            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                CMD_.Dispose()
            End Try

            Return v_Bol
        End Function


        ''' <summary>
        ''' Opens a private connection, so it does not take part in the caller's Transaction. It
        ''' returns the first table of the filled DataSet, which is empty rather than absent when no
        ''' row matches. CanEdit and CanDelete rely on that empty table to detect a missing row.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim SqlDA_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                Cn_.Open()
                CMD_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                CMD_.Connection = Cn_
                CMD_.Parameters.AddWithValue("@RowID", RowID_)
                SqlDA_.SelectCommand = CMD_
                SqlDA_.Fill(Ds_)

            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                CMD_.Dispose()
                SqlDA_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Builds the list query in two layers. The inner SELECT adds the inserting and updating
        ''' users' names as InsertedBy_N and UpdatedBy_N and filters by company and IsActive. The
        ''' outer SELECT over alias Q applies Where_ and the ordering, so both may refer to those
        ''' alias columns.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim SqlDA_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                Dim CondActive_ As String = ""
                ' Enums.IsActive.All adds no condition. Yes and No append an AND on the IsActive
                ' column, and SQL keywords are case-insensitive, so the lowercase "and" is valid.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        CondActive_ = ""
                    Case Enums.IsActive.Yes
                        CondActive_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        CondActive_ = "and (A.IsActive=0)"
                End Select

                Dim SqlText_1__Select_ As String

                SqlText_1__Select_ = ""
                SqlText_1__Select_ &= "SELECT A.*" & vbCrLf
                SqlText_1__Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlText_1__Select_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SqlText_1__Select_ &= "FROM GN_SocialNetworkType A " & vbCrLf
                ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no matching user. In that
                ' case the _N column is NULL instead of the row being dropped.
                SqlText_1__Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlText_1__Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlText_1__Select_ &= "WHERE (1=1)" & vbCrLf
                SqlText_1__Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText_1__Select_ &= CondActive_ & vbCrLf
                Dim SqlText_1_ As String
                SqlText_1_ = ""
                SqlText_1_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText_1_ &= "SELECT * FROM " & vbCrLf
                SqlText_1_ &= "(" & SqlText_1__Select_ & ")Q" & vbCrLf
                SqlText_1_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended directly after "WHERE (1=1)", so it must be empty or begin
                ' with AND, for example "AND (Q.RowName LIKE N'A%')". An empty string adds no
                ' filter.
                SqlText_1_ &= Where_ & vbCrLf
                ' A blank or whitespace-only SortFileds_ falls back to SortIndex ascending. A
                ' Nothing value fails at Trim, and that exception is recorded and rethrown by the
                ' Catch below.
                If SortFileds_.Trim.Length > 0 Then
                    SqlText_1_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SqlText_1_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SqlText_1_ &= vbCrLf

                Cn_.Open()

                CMD_.Connection = Cn_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SqlText_1_
                ' The company filter is always bound from the current session, so callers cannot
                ' list another company's rows through this method.
                CMD_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                SqlDA_.SelectCommand = CMD_

                SqlDA_.Fill(Ds_)

            Catch SqlExp As SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                CMD_.Dispose()
                SqlDA_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Ds_.Tables(0)

        End Function
        ''' <summary>
        ''' Same two-layer query as Select_All, but the inner SELECT returns only RowID and
        ''' SortIndex. Where_ and SortFileds_ may therefore refer only to those two columns, because
        ''' alias Q exposes nothing else.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim SqlDA_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                Dim CondActive_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        CondActive_ = ""
                    Case Enums.IsActive.Yes
                        CondActive_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        CondActive_ = "and (A.IsActive=0)"
                End Select

                Dim SqlText_1__Select_ As String


                SqlText_1__Select_ = ""

                SqlText_1__Select_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                SqlText_1__Select_ &= "FROM GN_SocialNetworkType A " & vbCrLf
                ' These joins add no columns here. The inner WHERE and the IsActive filter match
                ' Select_All, so the same arguments select the same rows.
                SqlText_1__Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlText_1__Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlText_1__Select_ &= "WHERE (1=1)" & vbCrLf
                SqlText_1__Select_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText_1__Select_ &= CondActive_ & vbCrLf

                Dim SqlText_1_ As String
                SqlText_1_ = ""
                SqlText_1_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText_1_ &= "SELECT * FROM " & vbCrLf
                SqlText_1_ &= "(" & SqlText_1__Select_ & ")Q" & vbCrLf
                SqlText_1_ &= "WHERE (1=1) " & vbCrLf
                SqlText_1_ &= Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    SqlText_1_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SqlText_1_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SqlText_1_ &= vbCrLf

                Cn_.Open()

                CMD_.Connection = Cn_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SqlText_1_
                CMD_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                SqlDA_.SelectCommand = CMD_

                SqlDA_.Fill(Ds_)

            Catch SqlExp As SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Finally
                CMD_.Dispose()
                SqlDA_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Ds_.Tables(0)

        End Function

        ''' <summary>
        ''' Returns one more than the highest SortIndex of the current company, counting inactive
        ''' rows as well. For example, existing values 1, 2 and 5 give 6. ISNULL turns the NULL MAX
        ''' of a company with no rows into 0, so the first row gets 1.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal
            ' Starts at 1 and is only overwritten on success, so any error makes the method return
            ' 1 after recording the error in Err_.
            Dim v_Long As Long = 1

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                Dim SqlText_ As String = ""
                SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                SqlText_ &= "FROM GN_SocialNetworkType A" & vbCrLf
                SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText_ &= vbCrLf
                Cn_.Open()

                CMD_.Connection = Cn_
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SqlText_
                CMD_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                ' ExecuteScalar returns the single computed value. The fallback passed is 1,
                ' matching the initial v_Long. The Long result is widened to the function's
                ' Decimal return type.
                v_Long = WelmeviaValidation.Validating.GetNumericValue(CMD_.ExecuteScalar, 1)

            Catch SqlExp As SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                ' This only drops the reference to the command and does not dispose it. The
                ' connection is closed on the next line whether or not the query succeeded.
                CMD_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return v_Long

        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company has this name in any of three
        ''' spellings: as given, as converted by GetFarsi, or as converted by GetArabic. Excluding
        ''' RowID_ lets an edited row keep its own name. For example, when row 7 is saved unchanged,
        ''' row 7 itself does not count, and the result is True unless another row holds the name.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim v_Bol As Boolean = False

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlClient.SqlCommand

            Try
                Dim SqlText_ As String = ""
                SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText_ &= "SELECT COUNT(*) " & vbCrLf
                SqlText_ &= "FROM GN_SocialNetworkType A" & vbCrLf
                SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                SqlText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SqlText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                SqlText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                SqlText_ &= vbCrLf


                Cn_.Open()
                CMD_.Connection = Cn_
                ' CommandTimeout is in seconds, so this query may run far longer than the
                ' provider's default before it is abandoned.
                CMD_.CommandTimeout = 2000
                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = SqlText_
                With CMD_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' A count of 0 means unique. v_Bol starts False, so a failed query also returns
                ' False, and callers see it the same as a duplicate name; Err_ then holds the
                ' reason.
                If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(CMD_.ExecuteScalar, 0)) = 0 Then v_Bol = True Else v_Bol = False


            Catch SqlExp As SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                CMD_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return v_Bol

        End Function


        ''' <summary>
        ''' Clears Err_ first so that only this check's message remains. Returns False with a
        ''' message in Err_ when the row is not found, and shows that message only if IsShowErrMsg_
        ''' is True. Exceptions rethrown by Select_By_RowID are not caught here and pass to the
        ''' caller.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim v_Bol As Boolean = False
            Dim Dt_ As DataTable

            ERP_Common.PublicVariables.Err_.ClearErr()

            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                v_Bol = True
            End If

            ' And evaluates both sides, which is harmless here because both are plain Boolean
            ' values. The message box is shown only for the not-found case, never when the row
            ' exists.
            If v_Bol = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

            Return v_Bol
        End Function


        ''' <summary>
        ''' Works the same way as CanEdit, but stores the delete-specific message. It checks only
        ''' that the row exists and runs no other test before a delete.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim v_Bol As Boolean = False
            Dim Dt_ As DataTable

            ERP_Common.PublicVariables.Err_.ClearErr()

            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                v_Bol = True
            End If

            If v_Bol = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

            Return v_Bol
        End Function


    End Class

End Namespace
