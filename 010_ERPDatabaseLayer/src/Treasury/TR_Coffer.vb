Imports ERP_Common

Namespace Treasury
Public Class TR_Coffer
    ''' <summary>
    ''' Prefix for the routine name recorded in PublicVariables.Err_.ErrRutine; each catch block
    ''' appends its method name, giving for example "ERP_DatabaseLayer.Treasury.TR_Coffer.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Coffer."
    ''' <summary>
    ''' Column-name constants follow; they serve both as field lists for the SQL builder and as text
    ''' inside WHERE clauses, so renaming one changes the SQL produced.
    ''' </summary>
    Public Const TableName_ As String = "TR_Coffer"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_Fix_RemainedType_ID As String = "AC_Fix_RemainedType_ID"
    Public Const RowName As String = "RowName"
    Public Const RemainedTot As String = "RemainedTot"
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
    ''' Only Insert_, Update_ and Delete_ use this transaction and the connection below; the select
    ''' and uniqueness methods open their own connection from PublicVariables.CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Me.Connection_ = value
        End Set
    End Property
    ''' <summary>
    ''' Lets the writes run inside a caller's open transaction, so several table changes can commit
    ''' or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; set them before any write, or ExecuteNonQuery
    ''' throws, the error is recorded and the write returns False.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Adds a row for the current company and user and returns True when at least one row is
    ''' affected. Errors are not rethrown: they are stored in PublicVariables.Err_ and the method
    ''' returns False.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String _
                            , ByVal AC_Fix_RemainedType_ID_ As Integer _
                            , ByVal RemainedTot_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        Dim Result_ As Boolean = False
        ' Created up front so that if the builder throws, Finally still has a non-Nothing command
        ' to dispose.
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            ' Company and user come from global session state, not from parameters.
            Dim CurrentCompanyID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' RowFields_ and RowValues_ are matched by position; adding a column means inserting
            ' its name and its value at the same index in both arrays. IsActive, RowUpdateVersion
            ' and the server date-time columns are left out of this list.
            Dim RowFields_() As Object = New Object() {GN_Company_ID _
                                                     , RowName _
                                                     , RowDesc _
                                                     , UniqueIdentifierValue _
                                                     , RemainedTot _
                                                     , AC_Fix_RemainedType_ID _
                                                     , InsertedBy _
                                                     , FDateInsert _
                                                     , FTimeInsert _
                                                     }
            Dim RowValues_() As Object = New Object() {CurrentCompanyID_ _
                                                     , RowName_ _
                                                     , RowDesc_ _
                                                     , UniqueIdentifierValue_ _
                                                     , RemainedTot_ _
                                                     , AC_Fix_RemainedType_ID_ _
                                                     , CurrentUserID_ _
                                                     , FDateInsert_ _
                                                     , FTimeInsert_ _
                                                     }

            ' The builder's command replaces the placeholder created above.
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, RowFields_, RowValues_)
            cmd_.Connection = Me.Connection_
            cmd_.Transaction = Me.Transaction_
            If cmd_.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            ' Joins the VB Err.Number and the SqlException ErrorCode with a slash, so both codes
            ' survive in one string.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Changes the editable columns of one row, found by RowID, and stamps the updater, Farsi date
    ''' and time. Returns False when no row has that RowID or on any error, which is recorded in
    ''' PublicVariables.Err_ rather than rethrown. Company, UniqueIdentifierValue and the insert
    ''' stamps are left unchanged.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal RowName_ As String _
                            , ByVal AC_Fix_RemainedType_ID_ As Integer _
                            , ByVal RemainedTot_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean

        Dim Result_ As Boolean = False
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two are strings holding SQL expressions behind a
            ' marker prefix; their effect depends on how Build_Update_Command treats that marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim RowFields_() As Object = New Object() {RowName _
                                                     , IsActive _
                                                     , RowDesc _
                                                     , RemainedTot _
                                                     , AC_Fix_RemainedType_ID _
                                                     , UpdatedBy _
                                                     , FDateUpdate _
                                                     , FTimeUpdate _
                                                     , UpdateServerDateTime _
                                                     , RowUpdateVersion _
                                                     }
            Dim RowValues_() As Object = New Object() {RowName_ _
                                                     , IsActive_ _
                                                     , RowDesc_ _
                                                     , RemainedTot_ _
                                                     , AC_Fix_RemainedType_ID_ _
                                                     , CurrentUserID_ _
                                                     , FDateUpdate_ _
                                                     , FTimeUpdate_ _
                                                     , UpdateServerDateTime_ _
                                                     , RowUpdateVersion_ _
                                                     }
            ' Produces "(RowID = @RowID)"; the parameter added after the build must use the same
            ' name, or the command fails for lack of a value.
            Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, RowFields_, RowValues_, Where_)
            cmd_.Connection = Me.Connection_
            cmd_.Transaction = Me.Transaction_
            cmd_.Parameters.AddWithValue("@" & RowID, RowID_)
            If cmd_.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Passes only the RowID column and value to the delete builder. Returns True when the command
    ''' affects at least one row, and False otherwise or on error, recording the error without
    ''' rethrowing.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Dim RowFields_() As Object = New Object() {RowID}
            Dim RowValues_() As Object = New Object() {RowID_}

            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, RowFields_, RowValues_)
            cmd_.Connection = Me.Connection_
            cmd_.Transaction = Me.Transaction_
            If cmd_.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Reads one row by RowID over a fresh connection, outside this instance's Transaction, with no
    ''' company filter. Unlike the write methods, errors are recorded in PublicVariables.Err_ and
    ''' then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try
            Connection_.Open()
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd_.Connection = Connection_
            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = cmd_
            DA_.Fill(DS_)

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd_.Dispose()
            DA_.Dispose()
            ' Checking State avoids closing a connection that never opened because Open itself
            ' threw.
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' Fill creates the result table even when no row matches, so an unknown RowID should give
        ' a table with zero rows rather than an error.
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows, each with the names of its remained type and of the
    ''' inserting and updating users. Where_ is appended to the outer query after "WHERE (1=1)", so
    ''' it must start with AND (for example "AND (RowName LIKE N'A%')"), or be empty to add no
    ''' filter.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                , ByVal Where_ As String _
                                ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try

            Dim IsActiveCondition_ As String = ""
            ' An IsActive value matching none of these cases leaves the condition empty, so it
            ' behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveCondition_ = ""
                Case Enums.IsActive.Active
                    IsActiveCondition_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    IsActiveCondition_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr1 As String = ""
            SqlStr1 &= "SELECT A.*" & vbCrLf
            ' LEFT JOINs keep rows whose type or user ID has no match; the _N name columns are
            ' then NULL.
            SqlStr1 &= ",RT.RowName AS AC_Fix_RemainedType_ID_N" & vbCrLf
            SqlStr1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr1 &= "FROM TR_Coffer A " & vbCrLf
            SqlStr1 &= "LEFT JOIN AC_Fix_RemainedType RT ON A.AC_Fix_RemainedType_ID = RT.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr1 &= "WHERE (1=1)" & vbCrLf
            SqlStr1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr1 &= IsActiveCondition_ & vbCrLf

            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED lets this read see uncommitted changes and not wait on locks held
            ' by writers.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the joined query as Q lets Where_ filter on the joined columns such as
            ' InsertedBy_N, which are not visible by those names in the inner WHERE.
            SqlStr_ &= "(" & SqlStr1 & ")Q" & vbCrLf
            SqlStr_ &= "WHERE (1=1) " & vbCrLf
            SqlStr_ &= Where_ & vbCrLf
            SqlStr_ &= "" & vbCrLf
            Connection_.Open()
            cmd_.Connection = Connection_
            cmd_.CommandType = CommandType.Text
            cmd_.CommandText = SqlStr_
            ' Only the company ID is passed as a parameter; the IsActive condition and Where_ are
            ' written straight into the SQL text.
            cmd_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DA_.SelectCommand = cmd_
            DA_.Fill(DS_)

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd_.Dispose()
            DA_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True only when no other row of the current company carries the name as given or in
    ''' its GetFarsi or GetArabic form, so spellings differing only in those letter forms count as
    ''' duplicates. RowID_ excludes the row being edited; for a new row pass an ID no row carries.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlClient.SqlCommand
        Try

            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT COUNT(*) " & vbCrLf
            SqlStr_ &= "FROM TR_Coffer A" & vbCrLf
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlStr_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlStr_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' Without this exclusion, editing a row while keeping its name would always report a
            ' duplicate.
            SqlStr_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr_ &= "" & vbCrLf

            Connection_.Open()
            cmd_.Connection = Connection_
            cmd_.CommandType = CommandType.Text
            cmd_.CommandText = SqlStr_
            With cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The COUNT(*) result is turned into a number through GetNumericValue with 0 as
                ' its fallback.
                Dim Rslt_ As Long = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar, 0D), Long)
                If Rslt_ = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            End With

        Catch sq_exp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = sq_exp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & sq_exp.ErrorCode
            ' Errors are recorded but not rethrown, and Result_ stays False, so a failed check
            ' reads the same as a duplicate name.
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' This command is released by dropping the reference, unlike the other methods, which
            ' call Dispose; the connection is still closed when it is open.
            cmd_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Result_
    End Function


End Class
End Namespace
