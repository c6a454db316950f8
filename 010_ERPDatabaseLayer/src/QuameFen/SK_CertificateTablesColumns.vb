Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Namespace QuameFen
''' <summary>
''' Data access for the SK_CertificateTablesColumns table. Its rows form a tree:
''' SK_CertificateTablesColumns_ID points at a parent row's RowID and is NULL at the top level.
''' Insert_, Update_ColumnCaption, Update_ColumnWidth and Delete_ run on the caller's Connection_
''' and Transaction_. Each reading method opens and closes its own connection from
''' PublicVariables.CnString. Failures are recorded in PublicVariables.Err_. The write and scalar
''' methods then return their default value, while the DataTable readers rethrow.
''' </summary>
Public Class SK_CertificateTablesColumns
    ''' <summary>
    ''' Prefix joined to a method name to fill Err_.ErrRutine, so a recorded error shows which
    ''' routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateTablesColumns."

    ''' <summary>
    ''' Table name passed to the SQL_Builder commands. The hand-written queries below spell the
    ''' table name out, so a rename must change both.
    ''' </summary>
    Public Const TableName_ As String = "SK_CertificateTablesColumns"
    ''' <summary>
    ''' Column-name constants. They are passed to SQL_Builder as field names and also serve as
    ''' DataRow keys, as Get_Count_Childs_Leaf does with RowID.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' ID of the owning certificate table. ColumnOrder uniqueness, Get_New_ColumnOrder and
    ''' Select_LeafNodes are all scoped to it.
    ''' </summary>
    Public Const SK_CertificateTables_ID As String = "SK_CertificateTables_ID"
    ''' <summary>
    ''' Reference to the parent row's RowID; NULL marks a top-level row. The -1 argument in Insert_,
    ''' Select_All and Select_All_2 maps to that NULL.
    ''' </summary>
    Public Const SK_CertificateTablesColumns_ID As String = "SK_CertificateTablesColumns_ID"
    Public Const ColumnOrder As String = "ColumnOrder"
    Public Const ColumnCaption As String = "ColumnCaption"
    Public Const ColumnWidth As String = "ColumnWidth"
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
    ''' <summary>
    ''' The update methods raise this by one on every update, through a SQL expression rather than a
    ''' value.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    ''' <summary>
    ''' Written only by Insert_; no method here reads or filters by it.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Used only by Insert_, the two Update methods and Delete_. Set both through the first
    ''' constructor or the properties before calling those methods.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Lets a caller run this class's writes inside an existing transaction, together with other
    ''' work on the same connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. The read methods still work, but a write
    ''' then fails because its command has no connection; the error is recorded and False is
    ''' returned.
    ''' </summary>
    Public Sub New()
    End Sub
#Region "Progect Specified"
    ''' <summary>
    ''' Inserts one row for the current company and user, and returns True when the statement runs
    ''' without an exception. On any exception the details go to PublicVariables.Err_ and False is
    ''' returned, so callers must check the result rather than catch an exception.
    ''' </summary>
    Public Function Insert_(ByVal SK_CertificateTables_ID_ As Int64 _
                            , ByVal SK_CertificateTablesColumns_ID_ As Object _
                            , ByVal ColumnOrder_ As Int64 _
                            , ByVal ColumnCaption_ As String _
                            , ByVal ColumnWidth_ As Int32 _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim MethodName As String = ClassFullName_ & "Insert_"

        Dim Result As Boolean = False
        Dim SQLC As New SqlCommand

        Try
            ' A parent ID of -1 means no parent. It is replaced by DBNull so the column is stored
            ' as NULL and the row becomes top-level, matching the IS NULL branch of Select_All.
            ' The parameter is Object, so this comparison is evaluated at run time on the boxed
            ' value.
            If SK_CertificateTablesColumns_ID_ = -1 Then
                SK_CertificateTablesColumns_ID_ = DBNull.Value
            End If

            ' LoginUserID takes the current company's RowID and is written to GN_Company_ID.
            ' LoginVersion takes the current user's RowID and is written to InsertedBy.
            Dim LoginUserID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim LoginVersion As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' The insert date and time come from FarsiDate.strFarsiDate and MyFormatTime on the
            ' client, not from the server clock.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Field names and values are paired by position. The two arrays must keep the same
            ' length and order, or a value lands in the wrong column.
            Dim SQLF_Feilds() As Object = {GN_Company_ID _
                                           , SK_CertificateTables_ID _
                                           , SK_CertificateTablesColumns_ID _
                                           , ColumnOrder _
                                           , ColumnCaption _
                                           , ColumnWidth _
                                           , RowDesc _
                                           , InsertedBy _
                                           , FDateInsert _
                                           , FTimeInsert _
                                           , UniqueIdentifierValue _
                                           }
            Dim SQLF_Values() As Object = {LoginUserID _
                                           , SK_CertificateTables_ID_ _
                                           , SK_CertificateTablesColumns_ID_ _
                                           , ColumnOrder_ _
                                           , ColumnCaption_ _
                                           , ColumnWidth_ _
                                           , RowDesc_ _
                                           , LoginVersion _
                                           , FDateInsert_ _
                                           , FTimeInsert_ _
                                           , UniqueIdentifierValue_ _
                                           }

            ' The builder produces the INSERT from the table name and the paired arrays. When
            ' Transaction_ is set, the new row is committed or rolled back together with it.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, SQLF_Feilds, SQLF_Values)
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            ' The affected-row count is not checked; reaching the next line means the insert ran.
            SQLC.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Changes ColumnCaption and the audit columns of the row with this RowID. It returns True
    ''' whenever the statement runs without an exception, even when no row has that RowID, because
    ''' the affected-row count is not checked.
    ''' </summary>
    Public Function Update_ColumnCaption(ByVal RowID_ As Int64 _
                            , ByVal ColumnCaption_ As String _
                            ) As Boolean
        Dim MethodName As String = ClassFullName_ & "Update_ColumnCaption"

        Dim Result As Boolean = False
        Dim SQLC As New SqlCommand

        Try

            ' LoginVersion holds the current user's RowID and is written to UpdatedBy.
            Dim LoginVersion As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL expressions marked with a prefix for the builder, not data.
            ' GETDATE() stamps UpdateServerDateTime with the server time, and RowUpdateVersion + 1
            ' raises the version on each update, for example from 3 to 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim SQLF_Feilds() As Object = {ColumnCaption _
                                           , UpdatedBy _
                                           , FDateUpdate _
                                           , FTimeUpdate _
                                           , UpdateServerDateTime _
                                           , RowUpdateVersion _
                                           }
            Dim SQLF_Values() As Object = {ColumnCaption_ _
                                           , LoginVersion _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            ' The WHERE text names @RowID, so the parameter must be added to the returned command
            ' before ExecuteNonQuery. Without it the server rejects the undeclared variable.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, SQLF_Feilds, SQLF_Values, "(RowID = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            SQLC.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same steps as Update_ColumnCaption but sets ColumnWidth. The same rule applies: True even
    ''' when no row matches.
    ''' </summary>
    Public Function Update_ColumnWidth(ByVal RowID_ As Int64 _
                            , ByVal ColumnWidth_ As Int32 _
                            ) As Boolean
        Dim MethodName As String = ClassFullName_ & "Update_ColumnWidth"

        Dim Result As Boolean = False
        Dim SQLC As New SqlCommand

        Try

            Dim LoginVersion As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            ' ColumnWidth_ pairs with the first field name; the other five pairs are the shared
            ' audit and version columns.
            Dim SQLF_Feilds() As Object = {ColumnWidth _
                                           , UpdatedBy _
                                           , FDateUpdate _
                                           , FTimeUpdate _
                                           , UpdateServerDateTime _
                                           , RowUpdateVersion _
                                           }
            Dim SQLF_Values() As Object = {ColumnWidth_ _
                                           , LoginVersion _
                                           , FDateUpdate_ _
                                           , FTimeUpdate_ _
                                           , UpdateServerDateTime_ _
                                           , RowUpdateVersion_ _
                                           }

            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, SQLF_Feilds, SQLF_Values, "(RowID = @RowID)")
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            SQLC.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC.Dispose()
        End Try

        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Deletes the row with this RowID and returns True only when at least one row was removed. A
    ''' missing RowID therefore yields False with no error recorded. Child rows pointing at this row
    ''' are not touched here; Get_Count_Childs can be checked first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64 _
                            ) As Boolean
        Dim MethodName As String = ClassFullName_ & "Delete_"

        Dim Result As Boolean = False
        Dim SQLC As New SqlCommand

        Try
            ' The delete condition is built from paired field and value arrays, here the single
            ' pair RowID = RowID_.
            Dim SQLW_Feilds() As Object = {RowID _
                                           }
            Dim SQLW_Values() As Object = {RowID_ _
                                           }

            SQLC = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, SQLW_Feilds, SQLW_Values)
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            If SQLC.ExecuteNonQuery > 0 Then
                Result = True
            End If

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC.Dispose()
        End Try

        Return Result
    End Function

#Region "Get Data"
    ''' <summary>
    ''' Returns all columns of the row with this RowID, or an empty table when none matches. No
    ''' company filter is applied. It uses its own connection, so it runs outside Transaction_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim MethodName As String = ClassFullName_ & "Select_By_RowID"

        Dim DS As New DataSet
        Dim SQLDA As New SqlDataAdapter
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand

        Try
            ' Open is inside the Try, so a connection failure is recorded and rethrown like any
            ' other error.
            SQLCN.Open()
            ' The builder receives only the condition text naming @RowID, so the value is bound
            ' afterwards.
            SQLC = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            SQLC.Connection = SQLCN
            SQLC.Parameters.AddWithValue("@RowID", RowID_)

            SQLDA.SelectCommand = SQLC
            ' Fill places the result in DS.Tables(0), the table returned after the connection is
            ' closed.
            SQLDA.Fill(DS)
        Catch ex As SqlException
            ' Unlike the write methods, errors here are recorded and then rethrown, so callers
            ' such as CanEdit and CanDelete see the exception.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SQLC.Dispose()
            SQLDA.Dispose()
            ' Only an opened connection is closed; when Open itself failed there is nothing to
            ' close.
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Returns one certificate table's rows that have the given parent, for the current company,
    ''' adding the inserting and updating users' names as InsertedBy_N and UpdatedBy_N. Pass -1 for
    ''' top-level rows. Where_ is SQL text appended after the outer WHERE (1=1), so it must be empty
    ''' or begin with AND.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                                , ByVal SK_CertificateTables_ID_ As Int64 _
                                , ByVal SK_CertificateTablesColumns_ID_ As Int64 _
                                , ByVal Where_ As String _
                                ) As DataTable
        Dim MethodName As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim SQLDA As New SqlDataAdapter
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim ActiveCommand As String = ""
            ' Maps the filter choice to a SQL fragment for the inner query. All, or any value not
            ' listed, adds nothing.
            Select Case IsActive_
                Case Enums.IsActive.All
                    ActiveCommand = ""
                Case Enums.IsActive.OnlyActive
                    ActiveCommand = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNonActive
                    ActiveCommand = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= "SELECT A.*" & ControlChars.CrLf
            QueryStr &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            QueryStr &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A " & ControlChars.CrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy matches no user; the name column
            ' is then NULL.
            QueryStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            QueryStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            ' WHERE (1=1) lets every later condition begin with AND, whichever ones are added.
            QueryStr &= "WHERE (1=1)" & ControlChars.CrLf
            QueryStr &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & ControlChars.CrLf
            ' -1 switches to IS NULL because = NULL is never true in SQL. The
            ' @SK_CertificateTablesColumns_ID parameter is still added below but then goes unused.
            If SK_CertificateTablesColumns_ID_ = -1 Then
                QueryStr &= "AND (A.SK_CertificateTablesColumns_ID IS NULL)" & ControlChars.CrLf
            Else
                QueryStr &= "AND (A.SK_CertificateTablesColumns_ID = @SK_CertificateTablesColumns_ID)" & ControlChars.CrLf
            End If
            QueryStr &= ActiveCommand & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '---------------------------------------------------------------------------
            Dim QueryStr_Count As String = ""
            ' The inner query becomes derived table Q, so Where_ can filter on computed columns
            ' such as InsertedBy_N that the inner WHERE cannot see. READ UNCOMMITTED lets the read
            ' skip waiting on other transactions' locks, at the cost of possibly returning
            ' uncommitted rows.
            QueryStr_Count &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr_Count &= "SELECT * FROM " & ControlChars.CrLf
            QueryStr_Count &= "(" & QueryStr & ")Q" & ControlChars.CrLf
            QueryStr_Count &= "WHERE (1=1) " & ControlChars.CrLf
            ' Where_ is inserted verbatim. For example, "AND (ColumnWidth > 100)" yields ")Q WHERE
            ' (1=1) AND (ColumnWidth > 100)". There is no ORDER BY, so row order is not fixed.
            QueryStr_Count &= Where_ & ControlChars.CrLf
            QueryStr_Count &= ControlChars.CrLf

            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr_Count

            With SQLC
                ' The company comes from PublicVariables.CurrentCompanyInfo_, so results always
                ' belong to the logged-in company.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
                .Parameters.AddWithValue("@SK_CertificateTablesColumns_ID", SK_CertificateTablesColumns_ID_)
            End With
            SQLDA.SelectCommand = SQLC
            SQLDA.Fill(DS)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SQLC.Dispose()
            SQLDA.Dispose()
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Same as Select_All without the certificate-table condition, so it returns a parent's direct
    ''' children across all certificate tables of the current company. Get_Count_Childs_Leaf calls
    ''' it with IsActive.All and an empty Where_ to walk the tree.
    ''' </summary>
    Public Function Select_All_2(ByVal IsActive_ As Enums.IsActive _
                            , ByVal SK_CertificateTablesColumns_ID_ As Int64 _
                            , ByVal Where_ As String _
                            ) As DataTable
        Dim MethodName As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim SQLDA As New SqlDataAdapter
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim ActiveCommand As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    ActiveCommand = ""
                Case Enums.IsActive.OnlyActive
                    ActiveCommand = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNonActive
                    ActiveCommand = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= "SELECT A.*" & ControlChars.CrLf
            QueryStr &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            QueryStr &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A " & ControlChars.CrLf
            QueryStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            QueryStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            QueryStr &= "WHERE (1=1)" & ControlChars.CrLf
            QueryStr &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            ' -1 again selects top-level rows through IS NULL.
            If SK_CertificateTablesColumns_ID_ = -1 Then
                QueryStr &= "AND (A.SK_CertificateTablesColumns_ID IS NULL)" & ControlChars.CrLf
            Else
                QueryStr &= "AND (A.SK_CertificateTablesColumns_ID = @SK_CertificateTablesColumns_ID)" & ControlChars.CrLf
            End If
            QueryStr &= ActiveCommand & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '---------------------------------------------------------------------------
            Dim QueryStr_Count As String = ""
            ' Same derived-table wrapping as Select_All, so Where_ may use InsertedBy_N and
            ' UpdatedBy_N.
            QueryStr_Count &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr_Count &= "SELECT * FROM " & ControlChars.CrLf
            QueryStr_Count &= "(" & QueryStr & ")Q" & ControlChars.CrLf
            QueryStr_Count &= "WHERE (1=1) " & ControlChars.CrLf
            QueryStr_Count &= Where_ & ControlChars.CrLf
            QueryStr_Count &= ControlChars.CrLf

            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr_Count

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTablesColumns_ID", SK_CertificateTablesColumns_ID_)
            End With
            SQLDA.SelectCommand = SQLC
            SQLDA.Fill(DS)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SQLC.Dispose()
            SQLDA.Dispose()
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the leaf rows of one certificate table for the current company. These are rows that
    ''' no other row of that table names as its parent, at any depth. They are ordered by parent ID,
    ''' then RowID.
    ''' </summary>
    Public Function Select_LeafNodes(ByVal IsActive_ As Enums.IsActive _
                            , ByVal SK_CertificateTables_ID_ As Int64 _
                            , ByVal Where_ As String _
                            ) As DataTable
        Dim MethodName As String = ClassFullName_ & "Select_LeafNodes"
        Dim DS As New DataSet
        Dim SQLDA As New SqlDataAdapter
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim ActiveCommand As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    ActiveCommand = ""
                Case Enums.IsActive.OnlyActive
                    ActiveCommand = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyNonActive
                    ActiveCommand = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= "SELECT A.*" & ControlChars.CrLf
            QueryStr &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            QueryStr &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A " & ControlChars.CrLf
            QueryStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            QueryStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & ControlChars.CrLf
            ' The subquery lists every RowID used as a parent in this table. IS NOT NULL is
            ' required because NOT IN against a list holding NULL is never true, which would
            ' return no rows at all. Example: row 1 with no parent and rows 2 and 3 under it give
            ' the list {1}, so rows 2 and 3 are returned.
            QueryStr &= "AND (A.RowID NOT IN(SELECT DISTINCT CTC.SK_CertificateTablesColumns_ID FROM SK_CertificateTablesColumns CTC WHERE CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID AND CTC.SK_CertificateTablesColumns_ID IS NOT NULL))" & ControlChars.CrLf
            QueryStr &= ActiveCommand & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '---------------------------------------------------------------------------
            Dim QueryStr_Count As String = ""
            QueryStr_Count &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr_Count &= "SELECT * FROM " & ControlChars.CrLf
            QueryStr_Count &= "(" & QueryStr & ")Q" & ControlChars.CrLf
            QueryStr_Count &= "WHERE (1=1) " & ControlChars.CrLf
            ' Where_ comes before the ORDER BY, so it must not contain its own ORDER BY.
            QueryStr_Count &= Where_ & ControlChars.CrLf
            ' Ascending order puts NULL first in SQL Server, so top-level leaves come first, then
            ' siblings grouped by parent in RowID order.
            QueryStr_Count &= "ORDER BY SK_CertificateTablesColumns_ID ASC, RowID ASC" & ControlChars.CrLf
            QueryStr_Count &= ControlChars.CrLf

            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr_Count

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
            End With
            SQLDA.SelectCommand = SQLC
            SQLDA.Fill(DS)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SQLC.Dispose()
            SQLDA.Dispose()
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns every leaf descendant of the given row, at any depth, with RowLevel giving its depth
    ''' below that row (1 for direct children).
    ''' </summary>
    Public Function Select_LeafNodes_2(ByVal SK_CertificateTablesColumns_ID_ As Int64 _
                            ) As DataTable
        Dim MethodName As String = ClassFullName_ & "Select_LeafNodes_2"
        Dim DS As New DataSet
        Dim SQLDA As New SqlDataAdapter
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim CTE_Str As String = ""
            ' The anchor part selects direct children of @SK_CertificateTablesColumns_ID within
            ' the current company. The recursive part joins rows whose parent is already in the
            ' CTE, going one level deeper per pass, without a company check.
            CTE_Str &= "WITH CTE(RowID, SK_CertificateTables_ID, SK_CertificateTablesColumns_ID, ColumnOrder, ColumnCaption, RowLevel)" & ControlChars.CrLf
            CTE_Str &= "AS" & ControlChars.CrLf
            CTE_Str &= "(" & ControlChars.CrLf
            CTE_Str &= "SELECT A.RowID" & ControlChars.CrLf
            CTE_Str &= ",A.SK_CertificateTables_ID" & ControlChars.CrLf
            CTE_Str &= ",A.SK_CertificateTablesColumns_ID" & ControlChars.CrLf
            CTE_Str &= ",A.ColumnOrder" & ControlChars.CrLf
            CTE_Str &= ",A.ColumnCaption" & ControlChars.CrLf
            CTE_Str &= ",1 AS RowLevel" & ControlChars.CrLf
            CTE_Str &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            CTE_Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            CTE_Str &= "AND (A.SK_CertificateTablesColumns_ID = @SK_CertificateTablesColumns_ID)" & ControlChars.CrLf
            CTE_Str &= "UNION ALL" & ControlChars.CrLf
            CTE_Str &= "SELECT A.RowID" & ControlChars.CrLf
            CTE_Str &= ",A.SK_CertificateTables_ID" & ControlChars.CrLf
            CTE_Str &= ",A.SK_CertificateTablesColumns_ID" & ControlChars.CrLf
            CTE_Str &= ",A.ColumnOrder" & ControlChars.CrLf
            CTE_Str &= ",A.ColumnCaption" & ControlChars.CrLf
            ' Depth grows by one per level: children are 1, grandchildren 2, and so on.
            CTE_Str &= ",CTE.RowLevel + 1 " & ControlChars.CrLf
            CTE_Str &= "FROM CTE" & ControlChars.CrLf
            CTE_Str &= "INNER JOIN SK_CertificateTablesColumns A ON CTE.RowID = A.SK_CertificateTablesColumns_ID" & ControlChars.CrLf
            CTE_Str &= ")" & ControlChars.CrLf
            CTE_Str &= ControlChars.CrLf

            Dim QueryStr As String = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            ' The semicolon ends the preceding statement before WITH, which SQL Server requires
            ' when a CTE is not the first statement of a batch.
            QueryStr &= ";" & CTE_Str & ControlChars.CrLf
            QueryStr &= "SELECT CTE.* " & ControlChars.CrLf
            QueryStr &= "FROM CTE" & ControlChars.CrLf
            QueryStr &= "WHERE (1=1) " & ControlChars.CrLf
            ' A row is kept when no CTE row names it as parent; ISNULL turns a NULL parent into -1
            ' so NOT IN cannot be voided by NULL. Example: row 10 with children 11 and 12, and 13
            ' under 12. The CTE holds 11(1), 12(1) and 13(2), the parent list is {10, 10, 12}, so
            ' 11 and 13 are returned. A row with no children gives an empty table.
            QueryStr &= "AND(CTE.RowID NOT IN (SELECT ISNULL(A.SK_CertificateTablesColumns_ID,-1) FROM CTE A))" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf

            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTablesColumns_ID", SK_CertificateTablesColumns_ID_)
            End With
            SQLDA.SelectCommand = SQLC
            SQLDA.Fill(DS)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
            Throw
        Finally
            SQLC.Dispose()
            SQLDA.Dispose()
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the same certificate table in this company has this
    ''' ColumnOrder. RowID_ excludes the row being edited. Example: rows 7, 8 and 9 hold orders 1, 2
    ''' and 3. Order 2 checked for row 8 counts 0, giving True; checked for row 9 it counts 1,
    ''' giving False. An error leaves False.
    ''' </summary>
    Public Function IsUnique_ColumnOrder(ByVal SK_CertificateTables_ID_ As Int64 _
                                  , ByVal ColumnOrder_ As Int64 _
                                  , ByVal RowID_ As Int64 _
                                  ) As Boolean
        Dim MethodName As String = ClassFullName_ & "IsUnique_ColumnOrder"
        Dim Result As Boolean = False
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            '--------------------------------------------------------
            Dim QueryStr As String = ""
            ' With READ UNCOMMITTED this separate connection also sees rows written but not yet
            ' committed in Transaction_. A check made after Insert_ in the same open transaction
            ' therefore counts that row.
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr &= "SELECT COUNT(*) " & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.ColumnOrder = @ColumnOrder)" & ControlChars.CrLf
            QueryStr &= "AND (A.RowID <> @RowID)" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '--------------------------------------------------------
            SQLCN.Open()
            SQLC.Connection = SQLCN
            ' CommandTimeout is in seconds, so this query may wait up to 2000 seconds.
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
                .Parameters.AddWithValue("@ColumnOrder", ColumnOrder_)
                .Parameters.AddWithValue("@RowID", RowID_)


                ' COUNT(*) always returns one number; zero means the order is free.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, 0)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC = Nothing
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Proposes the next ColumnOrder for a certificate table as the current maximum plus one.
    ''' Example: orders 1, 2 and 5 give 6; a table with no rows gives ISNULL(NULL,0)+1 = 1. The
    ''' number is not reserved, so two callers reading before either inserts get the same value. An
    ''' error returns the initial 1.
    ''' </summary>
    Public Function Get_New_ColumnOrder(ByVal SK_CertificateTables_ID_ As Int64 _
                                        ) As Int64
        Dim MethodName As String = ClassFullName_ & "Get_New_ColumnOrder"
        Dim Result As Int64 = 1
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            '--------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr &= "SELECT ISNULL(MAX(A.ColumnOrder),0) + 1" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '--------------------------------------------------------
            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)

                Result = CLng(WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, 1))
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC = Nothing
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Counts only the direct children of a row in the current company; grandchildren are not
    ''' included. An error returns 0.
    ''' </summary>
    Public Function Get_Count_Childs(ByVal SK_CertificateTablesColumns_ID_ As Int64 _
                                        ) As Int32
        Dim MethodName As String = ClassFullName_ & "Get_Count_Childs"
        Dim Result As Int32 = 0
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            '--------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr &= "SELECT COUNT(*)" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTablesColumns_ID = @SK_CertificateTablesColumns_ID)" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '--------------------------------------------------------
            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTablesColumns_ID", SK_CertificateTablesColumns_ID_)

                Result = CInt(WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, 1))
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC = Nothing
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Counts leaf descendants by walking the tree in .NET. Each direct child with no children
    ''' counts 1, and each child that has children adds its own leaf count. Example: row 10 with
    ''' childless child 11, and child 12 holding 13 and 14, gives 1 + 2 = 3. A row without children
    ''' gives 0.
    ''' </summary>
    Public Function Get_Count_Childs_Leaf(ByVal SK_CertificateTablesColumns_ID_ As Int64 _
                                        ) As Int32
        Dim Result As Int32 = 0
        Try
            Dim Count As Int32 = 0
            Dim DT_Child As DataTable = Select_All_2(Enums.IsActive.All, SK_CertificateTablesColumns_ID_, "")
            For I As Integer = 0 To DT_Child.Rows.Count - 1
                Dim RowID_ As Int64 = CLng(WelmeviaValidation.Validating.GetNumericValue(DT_Child.Rows(I).Item(RowID), -1))
                ' Each visited node costs one Select_All_2 and one Get_Count_Childs query, each on
                ' a new connection.
                If Get_Count_Childs(RowID_) = 0 Then
                    Count = Count + 1
                Else
                    Count = Count + Get_Count_Childs_Leaf(RowID_)
                End If
            Next
            Result = Count
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_Childs_Leaf"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Get_Count_Childs_Leaf"
            End With
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Finds the RowID that holds a given ColumnOrder in a certificate table for this company, or
    ''' -1 when none matches or on error. If several rows share the order, ExecuteScalar takes the
    ''' first row returned, which without ORDER BY is not a fixed one.
    ''' </summary>
    Public Function Get_RowID(ByVal SK_CertificateTables_ID_ As Int64 _
                              , ByVal ColumnOrder_ As Int64 _
                              ) As Int64
        Dim MethodName As String = ClassFullName_ & "Get_RowID"
        Dim Result As Int64 = -1
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            '--------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr &= "SELECT A.RowID" & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            QueryStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & ControlChars.CrLf
            QueryStr &= "AND (A.ColumnOrder = @ColumnOrder)" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '--------------------------------------------------------
            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr

            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
                .Parameters.AddWithValue("@ColumnOrder", ColumnOrder_)
                Result = CLng(WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, -1))
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC = Nothing
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the caption of the row with this RowID, or the "" default passed to GetStringValue
    ''' when no value comes back. Like Select_By_RowID, it has no company filter.
    ''' </summary>
    Public Function Get_ColumnCaption(ByVal RowID_ As Int64 _
                                        ) As String
        Dim MethodName As String = ClassFullName_ & "Get_ColumnCaption"

        Dim Result As String = ""
        Dim SQLCN As New SqlConnection(PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            '--------------------------------------------------------
            Dim QueryStr As String = ""
            QueryStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            QueryStr &= "SELECT A.ColumnCaption " & ControlChars.CrLf
            QueryStr &= "FROM SK_CertificateTablesColumns A" & ControlChars.CrLf
            QueryStr &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            QueryStr &= ControlChars.CrLf
            '--------------------------------------------------------
            SQLCN.Open()
            SQLC.Connection = SQLCN
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = QueryStr
            SQLC.Parameters.AddWithValue("@RowID", RowID_)

            Result = WelmeviaValidation.Validating.GetStringValue(SQLC.ExecuteScalar, "")
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err().Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = MethodName
            End With
        Finally
            SQLC = Nothing
            If SQLCN.State = ConnectionState.Open Then
                SQLCN.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Clears Err_, then returns False only when Select_By_RowID finds no row. In that case it
    ''' stores a message in Err_.ErrDesc and shows it through MsgErr when IsShowErrMsg_ is True.
    ''' Database errors from Select_By_RowID are rethrown there and escape this method. The function
    ''' name serves as the result variable.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64 _
                                        , ByVal IsShowErrMsg_ As Boolean _
                                        ) As Boolean
        CanEdit = False
        PublicVariables.Err_.ClearErr()
        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count = 0 Then
            With PublicVariables.Err_
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            End With

        Else
            CanEdit = True

        End If
        ' And evaluates both sides; both are plain values, so nothing extra runs.
        If CanEdit = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Same check as CanEdit with a delete message. It does not look for child rows;
    ''' Get_Count_Childs answers that separately.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64 _
                                        , ByVal IsShowErrMsg_ As Boolean _
                                        ) As Boolean
        CanDelete = False
        PublicVariables.Err_.ClearErr()
        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count = 0 Then
            With PublicVariables.Err_
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            End With

        Else
            CanDelete = True

        End If
        If CanDelete = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

#End Region

End Class
End Namespace
