Imports ERP_Common

Namespace General
    Public Class GN_PersonCategory
        ''' <summary>
        ''' Prefix joined with each method's name into Err_.ErrRutine, so a recorded error names
        ''' both this class and the method that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PersonCategory."

        ''' <summary>
        ''' Table name handed to the SQL builder calls and to Get_RowID_By_UniqueIdentifier. The
        ''' hand-written queries below spell GN_PersonCategory out literally, so renaming the table
        ''' means changing those strings as well.
        ''' </summary>
        Public Const TableName_ As String = "GN_PersonCategory"

        ''' <summary>
        ''' Column-name constants serve twice: as Fields_ entries for the builder, and, with "@" in
        ''' front, as parameter names. GN_PersonCategory_ID holds the parent row's RowID, or NULL
        ''' for a top-level row, and every tree walk in this class follows it.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_PersonCategory_ID As String = "GN_PersonCategory_ID"
        Public Const GN_PersonCategoryType_ID As String = "GN_PersonCategoryType_ID"
        Public Const RowCode As String = "RowCode"
        Public Const RowCodeSort As String = "RowCodeSort"
        Public Const RowName As String = "RowName"
        ''' <summary>
        ''' FullRowCode, FullRowName and RowLevel are never supplied by callers; Update_FullRowCode
        ''' derives them from the chain of parents.
        ''' </summary>
        Public Const FullRowCode As String = "FullRowCode"
        Public Const FullRowName As String = "FullRowName"
        Public Const RowLevel As String = "RowLevel"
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
        ''' Update_ raises RowUpdateVersion by one on each update through a server-side expression;
        ''' Insert_ does not set it.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Every write (Insert_, Update_, Update_FullRowCode, Delete_) runs on this transaction and
        ''' connection, and Insert_Path passes both to GN_PersonCategoryPath. The read methods
        ''' ignore them and open their own connection from PublicVariables.CnString.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Constructor for writes: commands run on the given connection inside the given
        ''' transaction, and committing or rolling back stays with the caller.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction_ and Connection_ as Nothing, which suits only the read methods, since
        ''' they build their own connections.
        ''' </summary>
        Sub New()

        End Sub

#Region "Database Interaction"

        ''' <summary>
        ''' Inserts one row, recomputes full code, name and level across its tree, and writes its
        ''' ancestor path rows; it returns True only if all three steps succeed.
        ''' GN_PersonCategory_ID_ is the parent RowID, or -1 for a top-level row.
        ''' UniqueIdentifierValue_ is how the new RowID is found again, so it must not match any
        ''' existing row. On failure the details go to Err_ and False is returned. Earlier writes
        ''' remain in the transaction for the caller to roll back.
        ''' </summary>
        Public Function Insert_(ByVal GN_PersonCategory_ID_ As Object, _
                                ByVal GN_PersonCategoryType_ID_ As Long, _
                                ByVal RowCode_ As String, _
                                ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False

            Dim Command_ As New SqlClient.SqlCommand
            Try

                ' -1 means "no parent" and is stored as NULL, which is what Select_All_ and the
                ' uniqueness checks match with IS NULL when they are given -1.
                If (GN_PersonCategory_ID_ = -1) Then
                    GN_PersonCategory_ID_ = System.DBNull.Value
                End If

                ' Company and inserting user come from the session's current company and user, not
                ' from parameters, so rows always belong to the current company.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                ' Sort key derived from RowCode_ by GetRowCodeSort with argument 10 and stored
                ' next to RowCode.
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                '''' INSERT COMMAND
                Dim Fields_() As Object = {GN_Company_ID, _
                                           GN_PersonCategory_ID, GN_PersonCategoryType_ID, _
                                           RowCode, RowCodeSort, RowName, UniqueIdentifierValue, RowDesc, _
                                           InsertedBy, FDateInsert, FTimeInsert}
                ' Values_ must stay in the same order and length as Fields_, because the builder
                ' pairs them by position. A new column needs an entry at the same index in both
                ' arrays. IsActive is not listed, so the insert leaves it to the database.
                Dim Values_() As Object = {GN_Company_ID_, _
                                           GN_PersonCategory_ID_, GN_PersonCategoryType_ID_, _
                                           RowCode_, RowCodeSort_, RowName_, UniqueIdentifierValue_, RowDesc_, _
                                           InsertedBy_, FDateInsert_, FTimeInsert_}

                ' The builder returns a new command, replacing the empty one created above.
                ' Connection and transaction are then attached so the insert joins the caller's
                ' transaction.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                ' Writes wait up to 300 seconds; the read methods allow 2000.
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()

                ' The insert hands back no key, so the new RowID is looked up by the
                ' caller-supplied unique identifier written in the same row.
                Dim RowID_ As Long = Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                ' Must run before Insert_Path: Insert_Path reads RowLevel from the stored row, and
                ' only Update_FullRowCode fills RowLevel in. Exit Try skips the assignment of
                ' True, so the method returns False.
                If Not Update_FullRowCode(RowID_) Then
                    Exit Try
                End If

                If Not Insert_Path(RowID_) Then
                    Exit Try
                End If

                Result_ = True

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposes whatever command Command_ holds at this point, normally the one
                ' returned by the builder.
                Command_.Dispose()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Rewrites the editable columns of one row, then recomputes full code, name and level for
        ''' its whole tree. It then rebuilds the path rows of the row and each of its descendants,
        ''' because a change of parent or code alters what they inherit. GN_PersonCategoryType_ID is
        ''' not in the update list, so a row keeps its type. Failure records details in Err_ and
        ''' returns False, leaving rollback to the caller.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                ByVal GN_PersonCategory_ID_ As Object, _
                                ByVal RowCode_ As String, _
                                ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean) As Boolean

            Dim Result_ As Boolean = False

            Dim Command_ As New SqlClient.SqlCommand
            Try

                ' Same -1 rule as Insert_: -1 makes the row top-level by storing NULL as its
                ' parent.
                If (GN_PersonCategory_ID_ = -1) Then
                    GN_PersonCategory_ID_ = System.DBNull.Value
                End If

                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Despite their names, these two values are written to FDateUpdate and FTimeUpdate
                ' below.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' These two values reach the builder as text carrying a "<<Sql_Keyword>>" prefix.
                ' What they contain are server-side expressions, GETDATE() and RowUpdateVersion +
                ' 1, not client-side data.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                '''' UPDATE COMMAND
                Dim Fields_() As Object = {GN_PersonCategory_ID, _
                                           RowCode, _
                                           RowCodeSort, _
                                           RowName, _
                                           IsActive, _
                                           RowDesc, _
                                           UpdatedBy, _
                                           FDateUpdate, _
                                           FTimeUpdate, _
                                           UpdateServerDateTime, _
                                           RowUpdateVersion}

                ' Paired with Fields_ by position, as in Insert_; both arrays must change
                ' together.
                Dim Values_() As Object = {GN_PersonCategory_ID_, _
                                           RowCode_, _
                                           RowCodeSort_, _
                                           RowName_, _
                                           IsActive_, _
                                           RowDesc_, _
                                           UpdatedBy_, _
                                           FDateInsert_, _
                                           FTimeInsert_, _
                                           UpdateServerDateTime_, _
                                           RowUpdateVersion_}

                ' The WHERE clause is passed as text holding an @RowID placeholder, and its value
                ' is bound four lines below, so only the row with RowID_ is changed.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(" & RowID & " = @" & RowID & ")")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                Command_.Parameters.AddWithValue("@" & RowID, RowID_)
                Command_.ExecuteNonQuery()

                ' Recomputes FullRowCode, FullRowName and RowLevel starting from the topmost
                ' ancestor, so a changed code or parent reaches every descendant's stored path.
                If Not Update_FullRowCode(RowID_) Then
                    Exit Try
                End If
                ' The CTE query returns the edited row and all its descendants. For each one, its
                ' GN_PersonCategoryPath rows are deleted and rebuilt from the new ancestor chain.
                ' Example: moving row 8, which has child 12, under a new parent rebuilds the paths
                ' of both 8 and 12.
                For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                    ' Each pass disposes the previous command before building a new delete
                    ' command; Finally disposes the last one.
                    Command_.Dispose()
                    ' Deletes every path row whose GN_PersonCategory_ID is this row, clearing the
                    ' old chain before Insert_Path writes the new one.
                    Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(GN_PersonCategoryPath.TableName_, {GN_PersonCategoryPath.GN_PersonCategory_ID}, {Row_(RowID)})
                    Command_.Connection = Connection_
                    Command_.Transaction = Transaction_
                    Command_.ExecuteNonQuery()
                    ' A failed rebuild leaves the loop with Result_ still False; rows already
                    ' deleted or rebuilt remain in the transaction.
                    If Not Insert_Path(Row_(RowID)) Then Exit Try
                Next

                Result_ = True

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Climbs to the topmost ancestor of RowID_, reads that ancestor's whole tree through the
        ''' recursive CTE, and writes each row's computed FullRowCode, FullRowName and RowLevel back
        ''' with one UPDATE per row. It returns False if an UPDATE changes no row or if an exception
        ''' is recorded in Err_.
        ''' </summary>
        Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim HasError_ As Boolean = False

            Dim Command_ As New SqlClient.SqlCommand
            Try
                ' Starting at the root matters because the CTE builds paths from its anchor row.
                ' Anchored at a non-root row, that row would get RowLevel 1 and a path missing its
                ' ancestors' codes.
                Dim RowID_MostUpper_ As Long = Get_MostUpperRowID(RowID_)

                ' Example: root 5 (code "01"), child 8 ("02") and grandchild 12 ("03") come back
                ' with FullRowCode "01", "01-02" and "01-02-03", and RowLevel 1, 2 and 3.
                Dim DT As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_MostUpper_)

                For indx As Integer = 0 To DT.Rows.Count - 1
                    ' Unreadable values fall back to -1 or an empty string. A RowID of -1 matches
                    ' no row, so that UPDATE reports 0 and the loop stops with an error.
                    Dim RowID_T As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(indx)(ERP_DatabaseLayer.General.GN_PersonCategory.RowID), -1)
                    Dim FullRowCode_T As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(indx)(ERP_DatabaseLayer.General.GN_PersonCategory.FullRowCode), "")
                    Dim FullRowName_T As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(indx)(ERP_DatabaseLayer.General.GN_PersonCategory.FullRowName), "")
                    Dim RowLevel_T As Integer = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(indx)(ERP_DatabaseLayer.General.GN_PersonCategory.RowLevel), -1)

                    '''' UPDATE COMMAND
                    Dim Fields_() As Object = {FullRowCode, _
                                               FullRowName, _
                                               RowLevel}

                    Dim Values_() As Object = {FullRowCode_T, _
                                               FullRowName_T, _
                                               RowLevel_T}

                    ' The first pass disposes the empty initial command; each later pass disposes
                    ' the previous row's update.
                    Command_.Dispose()
                    Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(" & RowID & " = @" & RowID & ")")
                    Command_.Connection = Connection_
                    Command_.Transaction = Transaction_
                    Command_.CommandTimeout = 300
                    Command_.Parameters.AddWithValue("@" & RowID, RowID_T)
                    Dim UpdateResult_ As Integer = Command_.ExecuteNonQuery()
                    ' Zero affected rows counts as failure. Rows updated earlier in the loop are
                    ' not undone here; they remain in the caller's transaction.
                    If UpdateResult_ <= 0 Then
                        HasError_ = True
                        Exit For
                    End If
                Next

                If Not HasError_ Then
                    Result_ = True
                End If
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Issues one delete on GN_PersonCategory for the row with RowID_; it issues nothing for
        ''' child rows or GN_PersonCategoryPath rows. It returns True whenever no exception occurs,
        ''' including when no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False

            Dim Command_ As New SqlClient.SqlCommand
            Try

                '''' DELETE COMMAND
                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()
                Result_ = True
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Reads every column of one row on a fresh connection, outside the caller's transaction.
        ''' Errors are recorded in Err_ and then rethrown, so callers get the exception rather than
        ''' a value. No match gives an empty table, which Get_GN_PersonCategory_ID and Insert_Path
        ''' check for.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim DataSet_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            ' This local Connection_ shadows the class field, so the read never uses the
            ' connection or transaction set on this object.
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Connection_.Open()
                ' The filter is qualified with the table name and bound as @RowID below.
                Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, TableName_ & "." & RowID & " = @" & RowID)
                Command_.Connection = Connection_
                Command_.CommandTimeout = 2000
                Command_.Parameters.AddWithValue("@" & RowID, RowID_)
                DataAdapter_.SelectCommand = Command_
                DataAdapter_.Fill(DataSet_)
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Command_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            ' Fill creates the first table even when no row matches, so Tables(0) exists after a
            ' successful fill.
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the direct children of one parent, or the top-level rows when
        ''' GN_PersonCategory_ID_ is -1, of one type in the current company. Each row also carries a
        ''' child count, the parent's code and name, and the names of the users who inserted and
        ''' last updated it. Where_ adds further filtering on the combined result.
        ''' </summary>
        Public Function Select_All_(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                    ByVal GN_PersonCategory_ID_ As Long, _
                                    ByVal GN_PersonCategoryType_ID_ As Long, _
                               Optional ByVal Where_ As String = "") As DataTable
            Dim DataSet_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try

                Dim IsActive_T As String = ""
                ' NotSet adds no condition, so active and inactive rows both come back. FALSE_ and
                ' TRUE_ compare IsActive with 0 and 1.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.NotSet
                        IsActive_T = ""
                    Case ERP_Common.Enums.IsActive.FALSE_
                        IsActive_T = "and (A." & IsActive & "=0)"
                    Case ERP_Common.Enums.IsActive.TRUE_
                        IsActive_T = "and (A." & IsActive & "=1)"
                End Select

                Dim Query_ As String = ""
                Query_ = ""
                Query_ &= "SELECT A.*" & vbNewLine
                ' Count_SubItems counts rows whose parent is this row, so 0 marks a leaf and
                ' anything higher a branch.
                Query_ &= ",(SELECT COUNT(*) FROM GN_PersonCategory AS CountSubItems WHERE (CountSubItems.GN_PersonCategory_ID = A.RowID)) AS Count_SubItems" & vbNewLine
                ' Parent code and name are exposed under names built from GN_PersonCategory_ID
                ' with "_C" and "_N" appended. The user names get InsertedBy and UpdatedBy with
                ' "_N".
                Query_ &= ",PC." & RowCode & " AS " & GN_PersonCategory_ID & "_C" & vbNewLine
                Query_ &= ",PC." & RowName & " AS " & GN_PersonCategory_ID & "_N" & vbNewLine
                Query_ &= ",U1." & RowName & " AS " & InsertedBy & "_N" & vbNewLine
                Query_ &= ",U2." & RowName & " AS " & UpdatedBy & "_N" & vbNewLine

                Query_ &= "FROM GN_PersonCategory A" & vbNewLine
                ' LEFT JOINs keep rows that have no parent or no matching user; those extra
                ' columns are then NULL.
                Query_ &= "LEFT JOIN GN_PersonCategory PC ON A." & GN_PersonCategory_ID & " = PC." & RowID & vbNewLine
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1." & RowID & vbNewLine
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2." & RowID & vbNewLine
                Query_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                Query_ &= "AND (A." & GN_PersonCategoryType_ID & " = @" & GN_PersonCategoryType_ID & ")" & vbNewLine
                ' -1 selects top-level rows with IS NULL, matching how Insert_ and Update_ store
                ' -1.
                If GN_PersonCategory_ID_ = -1 Then
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " IS NULL)" & vbNewLine
                Else
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " = @" & GN_PersonCategory_ID & ")" & vbNewLine
                End If
                Query_ &= IsActive_T & vbNewLine

                Dim Query2_ As String = ""
                ' READ UNCOMMITTED lets this separate connection read rows that an open
                ' transaction has not committed yet, without waiting on that transaction's locks.
                Query2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Query2_ &= "SELECT * FROM " & vbNewLine
                ' The inner query is wrapped as Q so Where_ can filter on computed columns such as
                ' Count_SubItems. Because WHERE (1=1) comes first, Where_ is appended as is and
                ' must be empty or start with AND or OR.
                Query2_ &= "(" & Query_ & ")Q" & vbNewLine
                Query2_ &= "WHERE (1=1) " & vbNewLine
                Query2_ &= Where_ & vbNewLine
                Query2_ &= vbNewLine

                '''' SELECT COMMAND
                With Command_
                    Connection_.Open()
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Query2_

                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

                    ' Bound in both branches. When the parent is -1, the query text has no
                    ' @GN_PersonCategory_ID, and the extra parameter does not affect the result.
                    .Parameters.AddWithValue("@" & GN_PersonCategory_ID, GN_PersonCategory_ID_)
                    .Parameters.AddWithValue("@" & GN_PersonCategoryType_ID, GN_PersonCategoryType_ID_)

                End With
                DataAdapter_.SelectCommand = Command_
                DataAdapter_.Fill(DataSet_)
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Finally
                Command_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no other row of the same company, type and parent (or top level, when
        ''' GN_PersonCategory_ID_ is -1) has a RowCode equal to RowCode_ or to its GetFarsi or
        ''' GetArabic form. RowID_ is excluded so an edited row does not clash with itself; an ID
        ''' that matches no row checks against all siblings.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, _
                                         ByVal RowID_ As Long, _
                                         ByVal GN_PersonCategory_ID_ As Long, _
                                         ByVal GN_PersonCategoryType_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False

            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try

                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Query_ &= "SELECT COUNT(*) " & vbNewLine
                Query_ &= "FROM GN_PersonCategory" & " A" & vbNewLine
                Query_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                Query_ &= "AND (A." & GN_PersonCategoryType_ID & " = @" & GN_PersonCategoryType_ID & ")" & vbNewLine
                If GN_PersonCategory_ID_ = -1 Then
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " IS NULL)" & vbNewLine
                Else
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " = @" & GN_PersonCategory_ID & ")" & vbNewLine
                End If
                ' The three alternatives are OR-ed inside one outer pair of brackets, so the
                ' company, type, parent and RowID conditions still apply to each of them.
                Query_ &= "AND ((A." & RowCode & " = @" & RowCode & ")" & vbNewLine
                Query_ &= "OR (A." & RowCode & " = @" & RowCode & "_Farsi" & ")" & vbNewLine
                Query_ &= "OR (A." & RowCode & " = @" & RowCode & "_Arabic" & "))" & vbNewLine
                Query_ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
                Query_ &= vbNewLine

                '''' SELECT COMMAND
                With Command_
                    Connection_.Open()
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Query_
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowCode, RowCode_)
                    ' The two extra parameters carry RowCode_ passed through GetFarsi and
                    ' GetArabic, so a stored code equal to either form also counts as a clash.
                    .Parameters.AddWithValue("@" & RowCode & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                    .Parameters.AddWithValue("@" & RowCode & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    .Parameters.AddWithValue("@" & GN_PersonCategory_ID, GN_PersonCategory_ID_)
                    .Parameters.AddWithValue("@" & GN_PersonCategoryType_ID, GN_PersonCategoryType_ID_)

                    ' COUNT(*) arrives through ExecuteScalar; a result that cannot be read falls
                    ' back to 0.
                    Dim Count As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0)
                    If Count = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Finally
                Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Same check as IsUnique_RowCode, applied to RowName and its GetFarsi and GetArabic forms:
        ''' same company, type and parent, with RowID_ excluded. It returns False when a clash is
        ''' found or an error is recorded.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                         ByVal RowID_ As Long, _
                                         ByVal GN_PersonCategory_ID_ As Long, _
                                         ByVal GN_PersonCategoryType_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try

                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Query_ &= "SELECT COUNT(*) " & vbNewLine
                Query_ &= "FROM GN_PersonCategory" & " A" & vbNewLine
                Query_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                Query_ &= "AND (A." & GN_PersonCategoryType_ID & " = @" & GN_PersonCategoryType_ID & ")" & vbNewLine
                If GN_PersonCategory_ID_ = -1 Then
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " IS NULL)" & vbNewLine
                Else
                    Query_ &= "AND (A." & GN_PersonCategory_ID & " = @" & GN_PersonCategory_ID & ")" & vbNewLine
                End If
                Query_ &= "AND ((A." & RowName & " = @" & RowName & ")" & vbNewLine
                Query_ &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbNewLine
                Query_ &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & vbNewLine
                Query_ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
                Query_ &= vbNewLine

                '''' SELECT COMMAND
                With Command_
                    Connection_.Open()
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Query_
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowName, RowName_)
                    .Parameters.AddWithValue("@" & RowName & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@" & RowName & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    .Parameters.AddWithValue("@" & GN_PersonCategory_ID, GN_PersonCategory_ID_)
                    .Parameters.AddWithValue("@" & GN_PersonCategoryType_ID, GN_PersonCategoryType_ID_)

                    Dim Count As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0)
                    If Count = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the row with RowID_ and all of its descendants through a recursive CTE. The
        ''' anchor row gets level 1 and its own code and name. Each recursive step joins the rows
        ''' whose parent was already found, appends "-" and the child's code and name, and adds 1 to
        ''' the level. Update_FullRowCode writes these values back, and Update_ uses the RowIDs to
        ''' rebuild path rows.
        ''' </summary>
        Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
            Dim DataSet_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The CTE's column list fixes the names that Update_FullRowCode reads back: RowID,
                ' FullRowCode, FullRowName and RowLevel.
                Query_ &= "WITH CTE (RowID , FullRowCode , FullRowName ," & GN_PersonCategory_ID & "," & IsActive & ", RowLevel)" & vbNewLine
                Query_ &= "AS" & vbNewLine
                Query_ &= "(" & vbNewLine
                Query_ &= "SELECT A." & RowID & " " & vbNewLine
                ' The CAST is needed because a recursive CTE requires anchor and recursive columns
                ' of the same type, and the concatenated paths below are NVARCHAR(4000).
                Query_ &= ",CAST(A." & RowCode & " AS NVARCHAR(4000)) " & vbNewLine
                Query_ &= ",CAST(A." & RowName & " AS NVARCHAR(4000)) " & vbNewLine
                Query_ &= ", A." & GN_PersonCategory_ID & " " & vbNewLine
                Query_ &= ", A." & IsActive & vbNewLine
                Query_ &= ", 1 AS RowLevel" & vbNewLine
                Query_ &= "FROM GN_PersonCategory " & " A" & vbNewLine
                Query_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
                Query_ &= "UNION ALL" & vbNewLine
                Query_ &= "SELECT A." & RowID & " " & vbNewLine
                ' With default concatenation, a NULL RowCode or RowName turns the path of that
                ' row, and of all rows below it, into NULL.
                Query_ &= ", CTE." & FullRowCode & " + '-' + A." & RowCode & " " & vbNewLine
                Query_ &= ", CTE." & FullRowName & " + '-' +  A." & RowName & " " & vbNewLine
                Query_ &= ",A." & GN_PersonCategory_ID & vbNewLine
                Query_ &= ",A." & IsActive & vbNewLine
                Query_ &= ", CTE." & RowLevel & " + 1" & vbNewLine
                Query_ &= "FROM CTE " & vbNewLine
                ' Each step follows one parent link downward. Under SQL Server's default recursion
                ' limit of 100, a deeper tree makes this query fail.
                Query_ &= "INNER JOIN dbo.GN_PersonCategory " & " A ON " & " CTE.RowID = A." & GN_PersonCategory_ID & vbNewLine
                Query_ &= ")" & vbNewLine
                Query_ &= "SELECT CTE.* " & vbNewLine
                Query_ &= "FROM CTE" & vbNewLine
                Query_ &= vbNewLine

                '''' SELECT COMMAND
                With Command_
                    ' The connection is not opened here: DataAdapter.Fill opens a closed
                    ' connection itself and closes it again afterwards.
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Query_
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                End With
                DataAdapter_.SelectCommand = Command_
                DataAdapter_.Fill(DataSet_)
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Finally
                Command_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return DataSet_.Tables(0)
        End Function

#End Region


#Region "Other Methods"

        ''' <summary>
        ''' Follows parent links upward, one Select_By_RowID per step, and returns the last RowID
        ''' reached before a parent of -1. A top-level row, or a RowID with no row, returns RowID_
        ''' itself. Example: 12 has parent 8, 8 has parent 5, and 5 has none, so the result is 5.
        ''' </summary>
        Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
            Dim Result_ As Long = RowID_
            Dim GN_PersonCategory_ID_ As Long = Get_GN_PersonCategory_ID(RowID_)
            If (GN_PersonCategory_ID_ = -1) Then
                Return Result_
            Else
                Result_ = GN_PersonCategory_ID_
            End If
            ' Result_ is updated only when another parent is found, so once the walk reads -1 it
            ' holds the topmost ancestor reached.
            Do While GN_PersonCategory_ID_ <> -1
                GN_PersonCategory_ID_ = Get_GN_PersonCategory_ID(GN_PersonCategory_ID_)
                If GN_PersonCategory_ID_ <> -1 Then
                    Result_ = GN_PersonCategory_ID_
                End If
            Loop
            Return Result_
        End Function


        ''' <summary>
        ''' Returns the parent RowID of one row, or -1 when the row does not exist or its parent
        ''' reads as the -1 default, for example a top-level row. Exceptions from Select_By_RowID
        ''' are not caught here.
        ''' </summary>
        Public Function Get_GN_PersonCategory_ID(ByVal RowID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim DT As DataTable = Select_By_RowID(RowID_)
            If DT.Rows.Count > 0 Then
                Dim GN_PersonCategory_ID_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(GN_PersonCategory_ID), -1)
                If GN_PersonCategory_ID_ <> -1 Then
                    Result_ = GN_PersonCategory_ID_
                End If
            End If
            Return Result_
        End Function

        ''' <summary>
        ''' Writes one GN_PersonCategoryPath row for the category itself, then one for each
        ''' ancestor, each carrying that row's RowLevel, all through the shared transaction.
        ''' Example: row 12 at level 3, with parent 8 at level 2, whose parent 5 is at level 1, gets
        ''' (12, 3, 12), (12, 2, 8) and (12, 1, 5). Old path rows are not removed here; Update_
        ''' deletes them before calling this method.
        ''' </summary>
        Private Function Insert_Path(ByVal GN_PersonCategory_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Try
                Dim GN_PersonCategoryPath_ As New GN_PersonCategoryPath(Transaction_, Connection_)

                Dim GN_PersonCategory_ID_ForNavigation_ As Long = -1
                Dim RowLevel_ForNavigation_ As Integer = -1

                ' The row's own parent and RowLevel seed the walk, so RowLevel must already have
                ' been written by Update_FullRowCode.
                Dim DT As DataTable = Select_By_RowID(GN_PersonCategory_ID_)
                If DT.Rows.Count > 0 Then
                    GN_PersonCategory_ID_ForNavigation_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(GN_PersonCategory_ID), -1)
                    RowLevel_ForNavigation_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(RowLevel), -1)
                End If

                ' Each path row gets a fresh unique identifier from
                ' Functions.Get_UniqueIdentifier.
                Dim UniqueIdentifierValue_ As String = Functions.Get_UniqueIdentifier.ToString

                If Not GN_PersonCategoryPath_.Insert_(GN_PersonCategory_ID_, RowLevel_ForNavigation_, GN_PersonCategory_ID_, UniqueIdentifierValue_) Then
                    ' Exit Function returns False without recording anything further here; the
                    ' failing insert reports its own error.
                    Exit Function
                Else
                    ' Each pass reads the current ancestor, records its RowID and level, and steps
                    ' to that ancestor's parent. The walk ends when that parent reads as -1,
                    ' meaning the top level has been written.
                    Do While GN_PersonCategory_ID_ForNavigation_ > -1
                        DT = Nothing
                        DT = Select_By_RowID(GN_PersonCategory_ID_ForNavigation_)
                        Dim ParentRowID_ As Long = -1
                        If DT.Rows.Count > 0 Then
                            ParentRowID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(RowID), -1)
                            GN_PersonCategory_ID_ForNavigation_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(GN_PersonCategory_ID), -1)
                            RowLevel_ForNavigation_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0)(RowLevel), -1)
                        End If
                        UniqueIdentifierValue_ = Functions.Get_UniqueIdentifier.ToString
                        If Not GN_PersonCategoryPath_.Insert_(GN_PersonCategory_ID_, RowLevel_ForNavigation_, ParentRowID_, UniqueIdentifierValue_) Then
                            Exit Function
                        End If
                    Loop
                End If

                Result_ = True
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Returns the GN_PersonCategoryType_ID of one row, read on a fresh connection. It returns
        ''' -1 when no row matches or an error occurs; errors are recorded in Err_ and not rethrown.
        ''' </summary>
        Public Function Get_GN_PersonCategoryType_ID(ByVal RowID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Query_ &= "SELECT " & GN_PersonCategoryType_ID & " " & vbNewLine
                Query_ &= "FROM " & TableName_ & " A" & vbNewLine
                Query_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
                Query_ &= vbNewLine

                With Command_
                    Connection_.Open()
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Query_
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    ' A missing row makes ExecuteScalar return Nothing, which falls back to -1.
                    Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
                End With
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategoryType_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_GN_PersonCategoryType_ID"
            Finally
                Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Result_
        End Function

#End Region

    End Class
End Namespace
