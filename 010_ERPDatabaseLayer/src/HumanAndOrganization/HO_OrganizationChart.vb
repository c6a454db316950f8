Imports ERP_Common
Imports WelmeviaLibrary

Namespace HumanAndOrganization

    ''' <summary>
    ''' Data access for the HO_OrganizationChart table, a per-company tree in which each row points
    ''' to its parent through HO_OrganizationChart_ID and a NULL parent marks a top-level node.
    ''' Write methods run on the connection and transaction the caller supplies and never commit or
    ''' roll back; read methods open their own connection from PublicVariables.CnString. Insert_ and
    ''' Update_ write the row, then call Update_FullRowCode and then Insert_Path. Update_FullRowCode
    ''' rebuilds the dash-joined FullRowCode, FullRowName and RowLevel for the whole tree under the
    ''' topmost ancestor. Insert_Path rebuilds the node's ancestor rows in HO_OrganizationChartPath,
    ''' and it must come second because it reads the freshly written RowLevel. Failures are recorded
    ''' in PublicVariables.Err_; write and uniqueness methods then return False, while select
    ''' methods rethrow.
    ''' </summary>
    Public Class HO_OrganizationChart

#Region "Constructor"

        ''' <summary>
        ''' Prefix for ErrRutine; each catch block appends its own method name to it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.HumanAndOrganization.HO_OrganizationChart."

        ''' <summary>
        ''' Binds the shared transaction and connection used by Insert_, Update_,
        ''' Update_FullRowCode, Delete_ and the path rebuild. Supply both before calling any of
        ''' these.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Set the Connection and Transaction
        ''' properties before any write method runs; the select and uniqueness methods do not need
        ''' them.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "MyND"

        ''' <summary>
        ''' Table and column names used both to build commands through SQL_Builder and to index
        ''' DataRow items read back from queries.
        ''' </summary>
        Public Const TableName_ As String = "HO_OrganizationChart"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"
        Public Const RowCode As String = "RowCode"
        Public Const RowCodeSort As String = "RowCodeSort"
        Public Const RowName As String = "RowName"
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
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Transactions And Connections"

        ''' <summary>
        ''' Owned by the caller. Commands are only attached to them, so commit, rollback and closing
        ''' happen outside this class.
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

#End Region

#Region "Insert"

        ''' <summary>
        ''' Pass -1 as HO_OrganizationChart_ID_ for a top-level node. UniqueIdentifierValue_ must be
        ''' unique, because it is the only key used to find the new row again after the insert. The
        ''' result is False on any failure, but rows already written stay inside the caller's
        ''' transaction.
        ''' </summary>
        Public Function Insert_(ByVal HO_OrganizationChart_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Res_ As Boolean = False
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                ' -1 is the in-code sentinel for no parent. It is stored as DBNull so that the IS
                ' NULL filters in Select_All_ and the IsUnique methods match top-level rows.
                If HO_OrganizationChart_ID_ = -1 Then
                    HO_OrganizationChart_ID_ = DBNull.Value
                End If
                ' Company and user come from global session state, not from parameters, so inserts
                ' always belong to the currently selected company.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                ' RowCodeSort is derived from RowCode_ with the argument 10 and is recomputed the
                ' same way in Update_.
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Date and time are stored as formatted strings; the server-side
                ' UpdateServerDateTime is set only by Update_.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim ColumnNames_ As Object() = {GN_Company_ID, HO_OrganizationChart_ID, RowCode, RowCodeSort, RowName, UniqueIdentifierValue, RowDesc, _
                                                InsertedBy, FDateInsert, FTimeInsert}
                Dim Values_ As Object() = {GN_Company_ID_, HO_OrganizationChart_ID_, RowCode_, RowCodeSort_, RowName_, UniqueIdentifierValue_, RowDesc_, _
                                           InsertedBy_, FDateInsert_, FTimeInsert_}
                ' The column and value arrays are matched by position, so adding a column means
                ' inserting it at the same index in both arrays.
                Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnNames_, Values_)
                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                ' CommandTimeout is in seconds. Write commands use 300, and the read queries use
                ' 2000.
                Comm_.CommandTimeout = 300
                Comm_.ExecuteNonQuery()
                ' The new RowID is recovered through the unique identifier just written rather
                ' than from the insert command itself.
                Dim OrganizationChartRowID As Long = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)
                ' Recomputes FullRowCode, FullRowName and RowLevel for the new row and its whole
                ' tree. This must run before Insert_Path, which reads RowLevel from the table.
                If Not Update_FullRowCode(OrganizationChartRowID) Then Exit Try
                ' Builds the path rows for the new node only. A new node has no descendants, so
                ' nothing else needs rebuilding.
                If Not Insert_Path(OrganizationChartRowID) Then Exit Try
                Res_ = True
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Comm_.Dispose()
            End Try
            Return Res_
        End Function
#End Region

#Region "Update"

        ''' <summary>
        ''' Rewrites the editable columns of one row, then refreshes the derived tree columns and
        ''' path rows. This handles a change of parent: every descendant gets a new ancestor chain,
        ''' so each of their path sets is rebuilt too.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal HO_OrganizationChart_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String _
                                , ByVal IsActive_ As Boolean) As Boolean
            Dim Res_ As Boolean = False
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                ' Same -1 to DBNull mapping as in Insert_, so a row can be moved to the top level
                ' by passing -1.
                If HO_OrganizationChart_ID_ = -1 Then
                    HO_OrganizationChart_ID_ = DBNull.Value
                End If
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are strings that hold a marker followed by SQL expressions,
                ' GETDATE() and RowUpdateVersion + 1, rather than plain data. The version counter
                ' therefore increases by 1 on every Update_.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim ColumnNames_ As Object() = {HO_OrganizationChart_ID, RowCode, RowCodeSort, RowName, _
                                                IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                                UpdateServerDateTime, _
                                                RowUpdateVersion}
                Dim Values_ As Object() = {HO_OrganizationChart_ID_, RowCode_, RowCodeSort_, RowName_, _
                                           IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, _
                                           UpdateServerDateTime_, _
                                           RowUpdateVersion_}

                ' The WHERE text uses the @RowID parameter, which is added to the command after it
                ' is built.
                Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, Values_, "(RowID = @RowID)")

                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                Comm_.CommandTimeout = 300
                Comm_.Parameters.AddWithValue("@RowID", RowID_)

                Comm_.ExecuteNonQuery()

                ' Runs before the path loop so that every row in the tree already carries its new
                ' RowLevel when Insert_Path reads it.
                If Not Update_FullRowCode(RowID_) Then Exit Try
                ' The CTE rooted at RowID_ returns RowID_ itself plus all its descendants. For
                ' each one, old path rows are deleted by HO_OrganizationChart_ID and then
                ' regenerated, so no stale ancestors survive a move.
                For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                    ' Deletes every HO_OrganizationChartPath row belonging to this node, matching
                    ' the node's RowID against that table's HO_OrganizationChart_ID column.
                    Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(HO_OrganizationChartPath.TableName_, {HO_OrganizationChartPath.HO_OrganizationChart_ID}, {Row_(RowID)})
                    Comm_.Connection = Connection_
                    Comm_.Transaction = Transaction_
                    Comm_.ExecuteNonQuery()
                    ' The first failed rebuild stops the loop with Res_ still False; deletes and
                    ' inserts already done stay in the caller's transaction.
                    If Not Insert_Path(Row_(RowID)) Then Exit Try
                Next

                Res_ = True
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Comm_.Dispose()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Starts from the topmost ancestor of RowID_, so every row in that whole tree is
        ''' rewritten, not just RowID_'s branch. Example: root A "01", child B "02", grandchild C
        ''' "03" gives C a FullRowCode of "01-02-03" and a RowLevel of 3. An empty result leaves
        ''' IsError_ False, so the method returns True.
        ''' </summary>
        Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim IsError_ As Boolean = False
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                ' Walking up first makes the CTE levels absolute: the root is level 1 and each
                ' generation adds 1.
                Dim MostUpperRowID_ As Long = Get_MostUpperRowID(RowID_)
                ' The full codes, full names and levels are computed in SQL by the recursive
                ' query; this loop only copies them back into each row.
                Dim dt As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)
                For RowIndex___ As Integer = 0 To dt.Rows.Count - 1 Step 1
                    ' A NULL or unreadable value becomes -1 through the GetNumericValue fallback,
                    ' and updating RowID -1 then affects no rows.
                    Dim RowID___ As Long = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(RowIndex___).Item(RowID), -1)
                    Dim FullRowCode_ As String = WelmeviaValidation.Validating.GetStringValue(dt.Rows(RowIndex___).Item(FullRowCode), "")
                    Dim FullRowName_ As String = WelmeviaValidation.Validating.GetStringValue(dt.Rows(RowIndex___).Item(FullRowName), "")
                    Dim HO_OrganizationChart_RowLevel As Integer = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(RowIndex___).Item(RowLevel), -1)
                    Dim ColumnNames_ As Object() = {FullRowCode, FullRowName, RowLevel}
                    Dim Values_ As Object() = {FullRowCode_, FullRowName_, HO_OrganizationChart_RowLevel}

                    Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, Values_, "(RowID = @RowID)")

                    Comm_.Connection = Connection_
                    Comm_.Transaction = Transaction_
                    Comm_.CommandTimeout = 300
                    Comm_.Parameters.AddWithValue("@RowID", RowID___)

                    ' Zero affected rows counts as failure and stops the loop. Rows updated
                    ' earlier remain changed within the transaction, and the method returns False.
                    If Comm_.ExecuteNonQuery <= 0 Then
                        IsError_ = True
                        Exit For
                    End If
                Next RowIndex___
                If Not IsError_ Then
                    Res_ = True
                End If
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Finally
                Comm_.Dispose()
            End Try
            Return Res_
        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Only the single row matching RowID_ is targeted. Its path rows and child rows are not
        ''' touched here. Res_ becomes True whenever the command runs without an exception, even if
        ''' no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                Dim ColumnNames_ As Object() = {RowID}
                Dim Values_ As Object() = {RowID_}


                Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnNames_, Values_)

                Comm_.Connection = Connection_
                Comm_.Transaction = Transaction_
                Comm_.CommandTimeout = 300
                Comm_.ExecuteNonQuery()
                Res_ = True
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Comm_.Dispose()
            End Try
            Return Res_
        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' Runs a SELECT * for one RowID on a fresh connection and returns the first result table,
        ''' which is empty when the id does not exist. Errors are recorded and then rethrown, so the
        ''' return line is reached only after a successful fill.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds_ As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            ' Uses a separate connection, so this read runs outside the caller's transaction.
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                Cn_.Open()
                Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Comm_.Connection = Cn_
                Comm_.CommandTimeout = 2000
                Comm_.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = Comm_
                da.Fill(ds_)
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Comm_.Dispose()
                da.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Lists the direct children of one parent within the current company, or the top-level
        ''' rows when HO_OrganizationChart_ID_ is -1, optionally filtered by IsActive. Where_ is
        ''' appended as raw SQL after "WHERE (1=1)", so it must begin with AND/OR and refer to
        ''' column names of the derived table Q.
        ''' </summary>
        Public Function Select_All_(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal HO_OrganizationChart_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds_ As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                Dim WhereActive_ As String = ""
                ' Any other enum value leaves WhereActive_ empty, which behaves like All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : WhereActive_ = ""
                    Case ERP_Common.Enums.IsActive.ActiveItems : WhereActive_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.NotActiveItems : WhereActive_ = "and (A.IsActive=0)"
                End Select
                Dim Qry_1 As String = ""

                Qry_1 &= "SELECT A.*" & vbCrLf
                ' Count_SubItems counts only direct children of each returned row, not deeper
                ' descendants.
                Qry_1 &= ",(SELECT COUNT(*) FROM HO_OrganizationChart AS CountSubItems WHERE (CountSubItems.HO_OrganizationChart_ID = A.RowID)) AS Count_SubItems" & vbCrLf
                ' The parent and user lookups are LEFT JOINs, so top-level rows or unknown users
                ' still appear, with NULL in the _C/_N columns.
                Qry_1 &= ",OC.RowCode AS HO_OrganizationChart_ID_C" & vbCrLf
                Qry_1 &= ",OC.RowName AS HO_OrganizationChart_ID_N" & vbCrLf
                Qry_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf


                Qry_1 &= "FROM HO_OrganizationChart A" & vbCrLf
                Qry_1 &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbCrLf
                Qry_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Qry_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' A parent equal to NULL cannot be matched with "=", so the top-level case needs
                ' its own IS NULL branch.
                If HO_OrganizationChart_ID_ = -1 Then
                    Qry_1 &= "AND (A.HO_OrganizationChart_ID IS NULL)" & vbCrLf
                Else
                    Qry_1 &= "AND (A.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
                End If

                Qry_1 &= WhereActive_ & vbCrLf

                Dim Query_ As String = ""
                ' READ UNCOMMITTED lets this separate connection read rows that other open
                ' transactions have not yet committed, without waiting on their locks.
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ filter on computed aliases such as
                ' Count_SubItems or InsertedBy_N.
                Query_ &= "(" & Qry_1 & ")Q" & vbCrLf
                Query_ &= "WHERE (1=1) " & vbCrLf
                Query_ &= Where_ & vbCrLf
                Query_ &= vbCrLf
                Cn_.Open()

                Comm_.Connection = Cn_
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = Query_

                With Comm_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' This parameter is added even in the -1 case, where the query text does not
                    ' reference it.
                    .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                End With

                da.SelectCommand = Comm_
                da.Fill(ds_)

            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Finally
                Comm_.Dispose()
                da.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return ds_.Tables(0)
        End Function

#End Region

#Region "IsUnique"

        ''' <summary>
        ''' Returns True when no other sibling in the current company, under the same parent or
        ''' among top-level rows when the parent is -1, has a RowCode equal to RowCode_ or to the
        ''' values produced by GetFarsi or GetArabic. Uniqueness is only per parent, so two
        ''' different parents may hold the same code. On any exception the result stays False and
        ''' Err_ is filled; nothing is rethrown.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal HO_OrganizationChart_ID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlClient.SqlCommand
            Try

                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT COUNT(*) " & vbCrLf
                Query_ &= "FROM HO_OrganizationChart A" & vbCrLf
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                If HO_OrganizationChart_ID_ = -1 Then
                    Query_ &= "AND (A.HO_OrganizationChart_ID IS NULL)" & vbCrLf
                Else
                    Query_ &= "AND (A.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
                End If
                Query_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                Query_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                Query_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                ' Excluding RowID_ lets an edit that keeps its own code pass. For a new row, pass
                ' an id that matches no existing row.
                Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                Query_ &= vbCrLf
                Cn_.Open()

                Comm_.Connection = Cn_
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = Query_

                With Comm_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowCode", RowCode_)
                    .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                    .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                End With
                Dim Count_ As Long = WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar, 0)
                ' ExecuteScalar returns the COUNT; a NULL or unreadable value falls back to 0 and
                ' is treated as unique.
                If Count_ = 0 Then Res_ = True Else Res_ = False

            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Finally
                Comm_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Same rule as IsUnique_RowCode, but applied to RowName. Names must differ only among
        ''' siblings of the same parent in the current company, and False is returned both for a
        ''' duplicate and for an error.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal HO_OrganizationChart_ID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlClient.SqlCommand
            Try

                Dim Query_ As String = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT COUNT(*) " & vbCrLf
                Query_ &= "FROM HO_OrganizationChart A" & vbCrLf
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                If HO_OrganizationChart_ID_ = -1 Then
                    Query_ &= "AND (A.HO_OrganizationChart_ID IS NULL)" & vbCrLf
                Else
                    Query_ &= "AND (A.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
                End If
                ' The three alternatives are the raw input and the forms returned by GetFarsi and
                ' GetArabic, so a match on any one of them counts as a duplicate.
                Query_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                Query_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                Query_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                Query_ &= vbCrLf
                Cn_.Open()

                Comm_.Connection = Cn_
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = Query_

                With Comm_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                End With
                Dim Count_ As Long = WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar, 0)
                If Count_ = 0 Then Res_ = True Else Res_ = False

            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Comm_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Res_
        End Function


#End Region

#Region "GetParentChilrenTable"

        ''' <summary>
        ''' Returns the row RowID_ and every descendant below it, with computed FullRowCode,
        ''' FullRowName and RowLevel, where RowID_ is level 1. Update_FullRowCode calls it on the
        ''' topmost ancestor, and Update_ calls it on the edited row to list the nodes whose paths
        ''' must be rebuilt.
        ''' </summary>
        Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
            Dim ds_ As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Comm_ As New SqlClient.SqlCommand
            Try
                Dim Query_ As String = ""
                ' The connection is never opened explicitly; SqlDataAdapter.Fill opens a closed
                ' connection and closes it again. READ UNCOMMITTED lets this read see rows that
                ' other open transactions have not yet committed.
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                Query_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,HO_OrganizationChart_ID,IsActive, RowLevel)" & vbCrLf
                Query_ &= "AS" & vbCrLf
                Query_ &= "(" & vbCrLf
                ' Anchor member: the start row alone, with its own code and name cast to
                ' NVARCHAR(4000). The cast gives both CTE members the same type for the
                ' concatenations below.
                Query_ &= "SELECT A.RowID " & vbCrLf
                Query_ &= ",CAST(A.RowCode AS NVARCHAR(4000)) " & vbCrLf
                Query_ &= ",CAST(A.RowName AS NVARCHAR(4000)) " & vbCrLf
                Query_ &= ", A.HO_OrganizationChart_ID " & vbCrLf
                Query_ &= ", A.IsActive" & vbCrLf
                ' Levels are relative to the start row, so they are only the stored RowLevel when
                ' the start row is a root.
                Query_ &= ", 1 AS RowLevel" & vbCrLf
                Query_ &= "FROM HO_OrganizationChart A" & vbCrLf
                Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Query_ &= "UNION ALL" & vbCrLf

                Query_ &= "SELECT A.RowID " & vbCrLf
                ' Each child appends "-" plus its own code to its parent's accumulated code, for
                ' example "01" then "01-02" then "01-02-03". Names are built the same way.
                Query_ &= ", CTE.FullRowCode + '-' + A.RowCode " & vbCrLf
                Query_ &= ", CTE.FullRowName + '-' +  A.RowName " & vbCrLf
                Query_ &= ",A.HO_OrganizationChart_ID" & vbCrLf

                Query_ &= ",A.IsActive" & vbCrLf
                Query_ &= ", CTE.RowLevel + 1" & vbCrLf
                Query_ &= "FROM CTE " & vbCrLf
                ' Recursion follows child links downward and has no company filter; the tree is
                ' reached only through HO_OrganizationChart_ID links from the start row.
                Query_ &= "INNER JOIN dbo.HO_OrganizationChart A ON  CTE.RowID = A.HO_OrganizationChart_ID" & vbCrLf
                Query_ &= ")" & vbCrLf
                Query_ &= "SELECT CTE.* " & vbCrLf
                Query_ &= "FROM CTE" & vbCrLf
                Query_ &= vbCrLf

                Comm_.Connection = Cn_
                Comm_.CommandTimeout = 2000
                Comm_.CommandType = CommandType.Text
                Comm_.CommandText = Query_
                Comm_.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = Comm_
                da.Fill(ds_)
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Finally
                Comm_.Dispose()
                da.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return ds_.Tables(0)
        End Function




        ''' <summary>
        ''' Follows parent links upward until a row reports no parent (-1) and returns the last id
        ''' found. Example: 30 has parent 20, 20 has parent 10, and 10 has none, so the result is
        ''' 10. A top-level or missing row returns RowID_ itself. Each step issues one
        ''' Select_By_RowID query.
        ''' </summary>
        Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
            Dim Res_ As Long = RowID_
            Dim Temp_ As Long = Get_HO_OrganizationChart_ID(RowID_)
            If Temp_ <> -1 Then
                Res_ = Temp_
            End If
            ' Temp_ holds the most recent parent; reaching -1 means the previous value was the
            ' root, which is already stored in Res_.
            While Temp_ <> -1
                Temp_ = Get_HO_OrganizationChart_ID(Temp_)
                If Temp_ <> -1 Then
                    Res_ = Temp_
                End If
            End While
            Return Res_
        End Function

        ''' <summary>
        ''' Returns the parent id of RowID_, or -1 when the row is missing or its parent column
        ''' cannot be read as a number, through the -1 fallback passed to GetNumericValue.
        ''' </summary>
        Public Function Get_HO_OrganizationChart_ID(ByVal RowID_ As Long) As Long
            Dim Res_ As Long = -1
            Dim dt As DataTable = Select_By_RowID(RowID_)
            If dt.Rows.Count > 0 Then
                Res_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(HO_OrganizationChart_ID), -1)
                If Res_ = -1 Then Return Res_
            End If
            Return Res_
        End Function

#End Region

#Region "Insert_Path"

        ''' <summary>
        ''' Writes one HO_OrganizationChartPath row for the node itself and one for each ancestor,
        ''' each passed with that row's RowLevel. Example: C (id 30, level 3) under B (20, level 2)
        ''' under A (10, level 1) gives Insert_(30,3,30), Insert_(30,2,20) and Insert_(30,1,10). The
        ''' caller must delete old path rows first, as Update_ does.
        ''' </summary>
        Private Function Insert_Path(ByVal HO_OrganizationChart_ID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Try
                Dim Ctrl_ As New HO_OrganizationChartPath(Transaction_, Connection_)
                Dim ParentRowID_ As Long = -1
                Dim ParentRowLevel_ As Integer = -1
                ' RowLevel must already be current, which is why Insert_ and Update_ call
                ' Update_FullRowCode before this method.
                Dim dt As DataTable = Select_By_RowID(HO_OrganizationChart_ID_)
                If dt.Rows.Count > 0 Then
                    ParentRowID_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(HO_OrganizationChart_ID), -1)
                    ' Despite its name, ParentRowLevel_ holds the node's own level at this point.
                    ' It is used for the self row inserted next, and ParentRowID_ holds the first
                    ' ancestor to visit.
                    ParentRowLevel_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(RowLevel), -1)
                End If

                'Insert_NewRow
                Dim Res___ As Boolean = Ctrl_.Insert_(HO_OrganizationChart_ID_, ParentRowLevel_, HO_OrganizationChart_ID_, General.Functions.Get_UniqueIdentifier.ToString)
                If Not Res___ Then Exit Try

                'Insert_Others
                While ParentRowID_ > -1

                    ' Each pass loads the current ancestor, records its id and level for the path
                    ' row, and moves ParentRowID_ one step up. The loop ends once a row has no
                    ' parent, so the root is the last row inserted.
                    dt = Nothing
                    dt = Select_By_RowID(ParentRowID_)
                    Dim NewChildRowID_ As Long = -1

                    If dt.Rows.Count > 0 Then
                        NewChildRowID_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(RowID), -1)
                        ParentRowID_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(HO_OrganizationChart_ID), -1)
                        ParentRowLevel_ = WelmeviaValidation.Validating.GetNumericValue(dt.Rows(0).Item(RowLevel), -1)
                    End If
                    ' The first argument is always the node whose path is being built; only the
                    ' ancestor id and its level change between iterations.
                    Dim Res__ As Boolean = Ctrl_.Insert_(HO_OrganizationChart_ID_, ParentRowLevel_, NewChildRowID_, General.Functions.Get_UniqueIdentifier.ToString)

                    If Not Res__ Then Exit Try
                End While
                ' Reached only when every path insert succeeded. Unlike the other write methods,
                ' there is no Finally here because no command is created directly.
                Res_ = True
            Catch SQLExc As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SQLExc.Message : PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description : PublicVariables.Err_.ErrNumber = Err.Number : PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            End Try
            Return Res_
        End Function

#End Region

    End Class

End Namespace
