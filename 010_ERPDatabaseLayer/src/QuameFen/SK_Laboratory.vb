Namespace QuameFen

    ''' <summary>
    ''' Data access for the SK_Laboratory table. Insert_, Update_ and Delete_ run on the Connection
    ''' and Transaction the caller supplies. The read methods open their own connection from
    ''' ERP_Common.PublicVariables.CnString. Every method records failures in the shared
    ''' ERP_Common.PublicVariables.Err_ object. The write methods, IsUnique_RowName and Get_RowName
    ''' then swallow the exception and return False or "", so callers must check Err_.
    ''' Select_By_RowID and Select_All rethrow.
    ''' </summary>
    Public Class SK_Laboratory
        ''' <summary>
        ''' Prefix joined with the method name, e.g.
        ''' "ERP_DatabaseLayer.QuameFen.SK_Laboratory.Insert_", to fill Err_.ErrRutine so a logged
        ''' error names the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Laboratory."
        ''' <summary>
        ''' Table name handed to every SQL_Builder call. The public constants below are the column
        ''' names used as keys in the name/value arrays of the write methods.
        ''' </summary>
        Public Const TableName_ As String = "SK_Laboratory"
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

        ' Transaction_ objects needed for a transaction
        Private Transaction_ As SqlClient.SqlTransaction

        ' Connection_ object
        Private Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' Attached to each write command. When Connection has an open local transaction, ADO.NET
        ''' requires this to be that transaction, or ExecuteNonQuery throws; the catch blocks then
        ''' turn that into a False result.
        ''' </summary>
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Connection used only by Insert_, Update_ and Delete_. The caller owns it: it must
        ''' already be open, and this class never opens or closes it.
        ''' </summary>
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor before calling the write methods, so they run inside the caller's
        ''' transaction and can be committed or rolled back together with other work.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, which
        ''' open their own connections. A write call then fails inside its Try and returns False
        ''' with Err_ filled.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Inserts one row and returns True only when the server reports at least one affected row.
        ''' The company and inserting user come from session globals rather than parameters. The
        ''' insert date and time come from WelmeviaLibrary, not from the server.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String _
           , ByVal RowDesc_ As String _
           , ByVal UniqueIdentifierValue_ As String) As Boolean
            ' Set first so that any exception caught below leaves the function returning False.
            Insert_ = False
            ' Created before Try so the Finally block always has a command to dispose, even if an
            ' exception comes before the builder returns.
            Dim Record_Command_ As New SqlClient.SqlCommand
            Try

                ' Session state must be populated before the call. Here it is read from
                ' CurrentCompanyInfo_ and CurrentUserInfo_; if either is Nothing, the exception is
                ' caught and the insert returns False.
                Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' In VB, ColumnName(6) declares seven slots, indices 0 to 6. The names here pair
                ' with ColumnRowValue by index, so a new column needs the same index in both
                ' arrays and a larger bound on each.
                Dim ColumnName(6) As Object
                ColumnName(0) = GN_Company_ID
                ColumnName(1) = RowName
                ColumnName(2) = RowDesc
                ColumnName(3) = UniqueIdentifierValue
                ColumnName(4) = InsertedBy
                ColumnName(5) = FDateInsert
                ColumnName(6) = FTimeInsert

                Dim ColumnRowValue(6) As Object
                ColumnRowValue(0) = GN_Company_ID_
                ColumnRowValue(1) = RowName_
                ColumnRowValue(2) = RowDesc_
                ColumnRowValue(3) = UniqueIdentifierValue_
                ColumnRowValue(4) = InsertedBy_
                ColumnRowValue(5) = FDateInsert_
                ColumnRowValue(6) = FTimeInsert_

                ' The command returned by the builder replaces the one created above; it has no
                ' connection or transaction until the next two lines set them.
                Record_Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnName, ColumnRowValue)

                Record_Command_.Connection = Connection_
                Record_Command_.Transaction = Transaction_

                ' ExecuteNonQuery returns the affected row count, so zero rows leaves the result
                ' False without any error being recorded.
                If Record_Command_.ExecuteNonQuery() > 0 Then
                    Insert_ = True
                End If

            Catch SqlExp As SqlClient.SqlException
                ' For SQL errors, ErrNumber joins VB's Err.Number and the SqlException ErrorCode
                ' with a slash, e.g. "5/-2146232060".
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode

                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch Exp As Exception
                ' Other exceptions are described through the VB Err object, which the Catch
                ' populates from the caught exception.
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number

                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                ' Runs on success and failure alike, releasing the command but leaving the
                ' caller's connection open.
                Record_Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites name, description and active flag of the row with RowID_, stamping the updating
        ''' user, local date and time, server time and an incremented version. It returns True only
        ''' if a row matched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
           , ByVal RowName_ As String _
           , ByVal RowDesc_ As String _
           , ByVal IsActive_ As Boolean) As Boolean
            Update_ = False
            Dim Record_Command_ As New SqlClient.SqlCommand
            Try
                Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' The text after the <<Sql_Keyword>> marker is a SQL expression rather than a
                ' literal value, so the server clock supplies UpdateServerDateTime. The next line
                ' likewise bases RowUpdateVersion on the stored value plus one.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Eight slots, indices 0 to 7, paired by index with ColumnRowValue below.
                Dim ColumnName(7) As Object
                ColumnName(0) = RowName
                ColumnName(1) = IsActive
                ColumnName(2) = RowDesc
                ColumnName(3) = UpdatedBy
                ColumnName(4) = FDateUpdate
                ColumnName(5) = FTimeUpdate
                ColumnName(6) = UpdateServerDateTime
                ColumnName(7) = RowUpdateVersion

                Dim ColumnRowValue(7) As Object
                ColumnRowValue(0) = RowName_
                ColumnRowValue(1) = IsActive_
                ColumnRowValue(2) = RowDesc_
                ColumnRowValue(3) = UpdatedBy_
                ColumnRowValue(4) = FDateUpdate_
                ColumnRowValue(5) = FTimeUpdate_
                ColumnRowValue(6) = UpdateServerDateTime_
                ColumnRowValue(7) = RowUpdateVersion_

                ' The WHERE text references @RowID, so the matching parameter must be added under
                ' exactly that name before execution.
                Record_Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnName, ColumnRowValue, "(RowID = @RowID)")

                Record_Command_.Connection = Connection_
                Record_Command_.Transaction = Transaction_

                ' With no row of that RowID, ExecuteNonQuery returns 0 and Update_ returns False
                ' without recording an error.
                Record_Command_.Parameters.AddWithValue("@RowID", RowID_)

                If Record_Command_.ExecuteNonQuery() > 0 Then
                    Update_ = True
                End If


            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode

                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number

                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Record_Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes the row with RowID_ using a single name/value pair for the builder's match
        ''' condition. It returns False when nothing matched or the server refused the delete, e.g.
        ''' a constraint error captured in Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False
            Dim Record_Command_ As New SqlClient.SqlCommand
            Try
                Dim ColumnName(0) As Object
                ColumnName(0) = RowID
                Dim ColumnRowValue(0) As Object
                ColumnRowValue(0) = RowID_
                Record_Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnName, ColumnRowValue)
                Record_Command_.Connection = Connection_
                Record_Command_.Transaction = Transaction_
                If Record_Command_.ExecuteNonQuery() > 0 Then
                    Delete_ = True
                End If
            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Record_Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads the full row on a fresh connection of its own, outside any transaction held in
        ''' Connection/Transaction. It returns an empty table when no row matches. Exceptions are
        ''' recorded in Err_ and rethrown, so callers such as CanEdit see them.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm_ As New SqlClient.SqlCommand
            Try
                cn_.Open()
                cm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cm_.Connection = cn_
                cm_.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cm_
                ' The connection was opened beforehand, so Fill leaves it open; the Finally block
                ' closes it.
                da.Fill(ds)
            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                cm_.Dispose()
                da.Dispose()
                ' The state check covers the case where Open itself failed and there is nothing to
                ' close.
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
            ' Reached only after Fill succeeded, because both catch blocks rethrow, so Tables(0)
            ' exists here.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's rows with the names of the inserting and updating users,
        ''' filtered by active state and by the caller's extra condition. IsActive_ = Yes with
        ''' Where_ = "" returns every active row of the company.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm_ As New SqlClient.SqlCommand
            Try
                Dim ExtendedWhere_ As String = ""
                ' An enum value other than the three handled leaves ExtendedWhere_ empty, which
                ' behaves like All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        ExtendedWhere_ = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        ExtendedWhere_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        ExtendedWhere_ = "and (A.IsActive=0)"
                End Select
                ' The inner query joins the user table twice, once for the inserter and once for
                ' the updater. LEFT JOIN keeps rows whose user IDs have no match; InsertedBy_N or
                ' UpdatedBy_N is then Null. UpdatedBy_N is always Null for rows never updated.
                Dim sql_A_ As String = ""
                sql_A_ &= "SELECT A.*" & Chr(13) & Chr(10)
                sql_A_ &= ",U1.RowName AS InsertedBy_N" & Chr(13) & Chr(10)
                sql_A_ &= ",U2.RowName AS UpdatedBy_N" & Chr(13) & Chr(10)
                sql_A_ &= "FROM SK_Laboratory A " & Chr(13) & Chr(10)
                sql_A_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                sql_A_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)
                ' The always-true condition lets every following condition start with AND, whether
                ' or not ExtendedWhere_ is empty.
                sql_A_ &= "WHERE (1=1)" & Chr(13) & Chr(10)
                sql_A_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                sql_A_ &= ExtendedWhere_ & Chr(13) & Chr(10)

                Dim sql_ As String = ""
                ' Dirty reads: rows from other sessions' uncommitted transactions can appear, and
                ' the query does not wait on their locks.
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                sql_ &= "SELECT * FROM " & Chr(13) & Chr(10)
                ' Wrapping the inner query as derived table Q lets Where_ filter on computed
                ' columns such as InsertedBy_N as well as on table columns.
                sql_ &= "(" & sql_A_ & ")Q" & Chr(13) & Chr(10)
                sql_ &= "WHERE (1=1) " & Chr(13) & Chr(10)
                ' Where_ is inserted verbatim after "WHERE (1=1)", so it must be "" or start with
                ' AND, e.g. "AND (Q.UpdatedBy_N IS NULL)".
                sql_ &= Where_ & Chr(13) & Chr(10)
                sql_ &= Chr(13) & Chr(10)

                cn_.Open()
                cm_.Connection = cn_
                cm_.CommandType = CommandType.Text
                cm_.CommandText = sql_
                ' The company filter is always applied from session state, whatever Where_
                ' contains.
                cm_.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

                da.SelectCommand = cm_
                da.Fill(ds)
            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                cm_.Dispose()
                da.Dispose()
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company has this name in any of three
        ''' forms: as given, or as converted by GetFarsi or GetArabic. The row RowID_ is excluded,
        ''' so pass the edited row's ID when updating. Errors also yield False, so check Err_ to
        ''' tell a failure from a duplicate.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            IsUnique_RowName = False
            Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm_ As New SqlClient.SqlCommand
            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                sql_ &= "SELECT COUNT(*) " & Chr(13) & Chr(10)
                sql_ &= "FROM SK_Laboratory A" & Chr(13) & Chr(10)
                sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                sql_ &= "AND ((A.RowName = @RowName)" & Chr(13) & Chr(10)
                ' Matching the converted forms as well makes two names that differ only in the
                ' characters those conversions change count as duplicates.
                sql_ &= "OR (A.RowName = @RowName_Farsi)" & Chr(13) & Chr(10)
                sql_ &= "OR (A.RowName = @RowName_Arabic))" & Chr(13) & Chr(10)
                sql_ &= "AND (A.RowID <> @RowID)" & Chr(13) & Chr(10)
                sql_ &= Chr(13) & Chr(10)

                cn_.Open()
                cm_.Connection = cn_
                ' CommandTimeout is in seconds, so this allows over half an hour before the query
                ' is abandoned.
                cm_.CommandTimeout = 2000
                cm_.CommandType = CommandType.Text
                cm_.CommandText = sql_
                With cm_
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' COUNT(*) always returns one row. GetNumericValue with default 0 guards the
                    ' conversion, and only a count of exactly zero means unique.
                    If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cm_.ExecuteScalar(), 0), Long) = 0 Then
                        IsUnique_RowName = True
                    Else
                        IsUnique_RowName = False
                    End If
                End With
            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                cm_ = Nothing
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the name stored for RowID_. The lookup does not filter by company. ExecuteScalar
        ''' yields Nothing when no row matches, which GetStringValue maps to "", and errors also
        ''' return "".
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            Get_RowName = ""
            Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim cm_ As New SqlClient.SqlCommand
            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                sql_ &= "SELECT A.RowName " & Chr(13) & Chr(10)
                sql_ &= "FROM SK_Laboratory A" & Chr(13) & Chr(10)
                sql_ &= "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                sql_ &= Chr(13) & Chr(10)

                cn_.Open()
                cm_.Connection = cn_
                cm_.CommandTimeout = 2000
                cm_.CommandType = CommandType.Text
                cm_.CommandText = sql_
                With cm_
                    .Parameters.AddWithValue("@RowID", RowID_)
                    Get_RowName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cm_.ExecuteScalar(), "")
                End With
            Catch SqlExp As SqlClient.SqlException
                ERP_Common.PublicVariables.Err_.ErrDesc = SqlExp.Message
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Catch Exp As Exception
                ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
                ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
                ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Finally
                cm_ = Nothing
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reports whether the row still exists before editing. Err_ is cleared first, so a stale
        ''' error from an earlier call is not shown. Select_By_RowID rethrows database errors, so
        ''' those propagate out of CanEdit instead of producing False.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            ERP_Common.PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' The Persian message says the selected record was not found in the database and
                ' editing is not possible.
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If
            ' The message is displayed only when the check failed and the caller asked for it;
            ' otherwise the caller can read Err_.ErrDesc itself.
            If CanEdit = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a Persian message saying deletion is not possible.
        ''' Only existence is tested, so a True result does not guarantee that Delete_ will succeed.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            ERP_Common.PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If
            ' As in CanEdit, MsgErr is called only for a failed check when IsShowErrMsg_ is True.
            If CanDelete = False And IsShowErrMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If
        End Function

    End Class

End Namespace
