Imports ERP_Common
Imports ERP_Common.Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General

Namespace Archive
''' <summary>
''' Reads and writes rows of the AR_PlacesChart table, a tree of places in which each row points to
''' its parent through AR_PlacesChart_ID (NULL at the top level) within one company and archive
''' unit. Insert_ and Update_ write the row on the caller's Connection and Transaction.
''' Update_FullRowCode then recomputes FullRowCode, FullRowName and RowLevel for the whole tree
''' under the topmost ancestor, and Insert_Path rebuilds the row's entries in AR_PlacesChartPath,
''' one per level of its ancestor chain. Update_FullRowCode must run before Insert_Path, because the
''' path rows take their levels from the RowLevel values it has just written. The select and lookup
''' methods open their own connection from PublicVariables.CnString, several of them under READ
''' UNCOMMITTED. Failures are recorded in PublicVariables.Err_ with the routine name; write methods
''' and uniqueness checks then return False, while the select methods rethrow.
''' </summary>
Public Class AR_PlacesChart

#Region "AR_PlacesChart"

    ''' <summary>
    ''' Prefix joined to the method name in each catch block, so ErrRutine names the exact routine
    ''' that failed, e.g. "ERP_DatabaseLayer.Archive.AR_PlacesChart.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_PlacesChart."
    ''' <summary>
    ''' Table name passed to every SQL_Builder call here and spliced into the recursive query. The
    ''' hand-written queries in Select_All_ and the IsUnique checks spell AR_PlacesChart literally
    ''' instead, so a rename must touch both.
    ''' </summary>
    Public Const TableName_ As String = "AR_PlacesChart"

#Region "Columns"

    ''' <summary>
    ''' Column names serve twice: as column lists for the SQL_Builder commands and as keys when
    ''' reading DataRow items. AR_PlacesChart_ID is the self-reference to the parent row's RowID, as
    ''' the join in Select_All_ shows.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AR_ArchiveUnit_ID As String = "AR_ArchiveUnit_ID"
    Public Const AR_PlacesChart_ID As String = "AR_PlacesChart_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    ''' <summary>
    ''' FullRowCode, FullRowName and RowLevel are never taken from callers; within this class only
    ''' Update_FullRowCode writes them, using the values produced by the recursive query.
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
    ''' Update_ raises this on the server side by one on every update; Insert_ does not set it.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Used by Insert_, Update_, Delete_ and Update_FullRowCode, and handed to AR_PlacesChartPath
    ''' in Insert_Path, so all writes of one operation share the caller's transaction. The select
    ''' methods ignore these fields and open their own connection.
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

#Region "Constructor"

    ''' <summary>
    ''' Constructor for write work: the connection and transaction given here are attached to every
    ''' write command, and committing or rolling back stays with the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the select and lookup
    ''' methods because they build their own connection.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts one place under a parent, then refreshes full codes and path rows. Returns False on
    ''' the first failing step, with earlier statements already run inside Transaction_.
    ''' UniqueIdentifierValue_ is the only way the new row is found again afterwards, so it must
    ''' match no other row.
    ''' </summary>
    Public Function Insert_(ByVal AR_ArchiveUnit_ID_ As Long, ByVal AR_PlacesChart_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Com_ As New SqlClient.SqlCommand
        Try

            ' -1 stands for "no parent" and is stored as NULL. This is what the IS NULL branches
            ' in Select_All_ and the IsUnique checks look for, and it is where the upward walks in
            ' Get_MostUpperRowID and Insert_Path stop.
            If AR_PlacesChart_ID_ = -1 Then
                AR_PlacesChart_ID_ = DBNull.Value
            End If

            ' Company, inserting user, date and time come from the session and the clock, not from
            ' the caller, so a row always lands in the current company.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.MyFormatTime()


            ' The column array and the value array are paired by position; adding or reordering a
            ' column means changing both arrays in the same place.
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
                                                                        New Object() _
                                                                        {GN_Company_ID, _
                                                                         AR_ArchiveUnit_ID, _
                                                                         AR_PlacesChart_ID, _
                                                                         Me.RowCode, _
                                                                         Me.RowCodeSort, _
                                                                         Me.RowName, _
                                                                         Me.UniqueIdentifierValue, _
                                                                         Me.RowDesc, _
                                                                         Me.InsertedBy, _
                                                                         Me.FDateInsert, _
                                                                         Me.FTimeInsert}, _
                                                                        New Object() _
                                                                            {GN_Company_ID_, _
                                                                             AR_ArchiveUnit_ID_, _
                                                                             AR_PlacesChart_ID_, _
                                                                             RowCode_, _
                                                                             RowCodeSort_, _
                                                                             RowName_, _
                                                                             UniqueIdentifierValue_, _
                                                                             RowDesc_, _
                                                                             InsertedBy_, _
                                                                             FDateInsert_, _
                                                                             FTimeInsert_})
            With Com_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .ExecuteNonQuery()
            End With

            ' The new RowID is looked up by the caller's unique identifier rather than returned by
            ' the insert command, and feeds both follow-up steps.
            Dim RowID_ As Long = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            ' Must precede Insert_Path: the new row's RowLevel is filled only here, and
            ' Insert_Path reads it back to label the path rows.
            If Update_FullRowCode(RowID_) = False Then
                Exit Function
            End If

            If Insert_Path(RowID_) = False Then
                Exit Function
            End If

            Insert_ = True
        Catch ex As SqlClient.SqlException
            ' SQL errors record both the VB Err.Number and the SqlException ErrorCode joined by
            ' "/". Other exceptions record only Err.Number. In both cases the function keeps its
            ' initial False.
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
            Com_.Dispose()
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Updates the editable fields of one row, then recomputes full codes for the whole tree and
    ''' rebuilds the path rows of the row and all its descendants. Company, archive unit and
    ''' UniqueIdentifierValue are not changed. Returns False on the first failing step, leaving
    ''' earlier statements in Transaction_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal AR_PlacesChart_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Update_ = False
        Dim Com_ As New SqlClient.SqlCommand
        Try

            If AR_PlacesChart_ID_ = -1 Then
                AR_PlacesChart_ID_ = DBNull.Value
            End If

            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.MyFormatTime()
            ' Unlike the other values, these two carry the <<Sql_Keyword>> prefix ahead of SQL
            ' text. GETDATE() and RowUpdateVersion + 1 are expressions the server evaluates, not
            ' literals supplied by the client.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            ' The builder only receives the WHERE text; @RowID has to be added to the command's
            ' parameters afterwards.
            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                        New Object() _
                                                                        {Me.AR_PlacesChart_ID, _
                                                                         Me.RowCode, _
                                                                         Me.RowCodeSort, _
                                                                         Me.RowName, _
                                                                         Me.IsActive, _
                                                                         Me.RowDesc, _
                                                                         Me.UpdatedBy, _
                                                                         Me.FDateUpdate, _
                                                                         Me.FTimeUpdate, _
                                                                         Me.UpdateServerDateTime, _
                                                                         Me.RowUpdateVersion}, _
                                                                        New Object() _
                                                                            {AR_PlacesChart_ID_, _
                                                                             RowCode_, _
                                                                             RowCodeSort_, _
                                                                             RowName_, _
                                                                             IsActive_, _
                                                                             RowDesc_, _
                                                                             UpdatedBy_, _
                                                                             FDateUpdate_, _
                                                                             FTimeUpdate_, _
                                                                             UpdateServerDateTime_, _
                                                                             RowUpdateVersion_}, _
                                                                         "(RowID = @RowID)")
            With Com_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .Parameters.AddWithValue("@RowID", RowID_)
                .ExecuteNonQuery()
            End With

            ' A changed code, name or parent alters the full codes and levels of the row and
            ' everything under it. Update_FullRowCode therefore recomputes the entire tree from
            ' the topmost ancestor.
            If Update_FullRowCode(RowID_) = False Then
                Exit Function
            End If
            ' Path rows depend on the ancestor chain, so they are rebuilt for the updated row and
            ' every descendant returned by the recursive query started at RowID_. Example: moving
            ' row 4, which has child 9, deletes and reinserts the path rows of both 4 and 9.
            For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                ' The command from the previous step is disposed before the variable is reused;
                ' the last one is disposed in Finally.
                Com_.Dispose()
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(AR_PlacesChartPath.TableName_, New Object() {AR_PlacesChartPath.AR_PlacesChart_ID}, New Object() {Row_(RowID)})
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    .ExecuteNonQuery()
                End With
                ' Levels read here are already current, because Update_FullRowCode ran before this
                ' loop.
                If Insert_Path(Row_(RowID)) = False Then
                    Exit Function
                End If
            Next

            Update_ = True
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
            Com_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the topmost ancestor of RowID_ and walks its whole subtree through the recursive
    ''' query, writing each row's computed FullRowCode, FullRowName and RowLevel back to the table.
    ''' Returns True only when every row was updated.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
        Update_FullRowCode = False
        Dim Error_In_Update_FullRowCode As Boolean = False
        Dim Com_ As New SqlClient.SqlCommand
        Try
            ' Starting from the root rather than from RowID_ rebuilds every branch, so sibling
            ' subtrees are rewritten too, not only the row that changed.
            Dim MostUpperRowID_ As Long = Get_MostUpperRowID(RowID_)
            Dim dt As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)
            ' Each row gets its own update command. An empty result from the query means no
            ' iterations, and the method returns True.
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim RowID__ As Long = Validating.GetNumericValue(dt.Rows(i).Item(RowID), -1)
                Dim FullRowCode_ As String = Validating.GetStringValue(dt.Rows(i).Item(FullRowCode), "")
                Dim FullRowName_ As String = Validating.GetStringValue(dt.Rows(i).Item(FullRowName), "")
                Dim RowLevel_ As Integer = Validating.GetNumericValue(dt.Rows(i).Item(RowLevel), -1)
                Com_.Dispose()
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                            New Object() _
                                                                            {Me.FullRowCode, _
                                                                             Me.FullRowName, _
                                                                             Me.RowLevel}, _
                                                                                New Object() _
                                                                                {FullRowCode_, _
                                                                                 FullRowName_, _
                                                                                 RowLevel_}, _
                                                                            "(RowID = @RowID)")
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    .CommandTimeout = 300
                    .Parameters.AddWithValue("@RowID", RowID__)
                    ' A row that the update does not find, reported as zero affected rows, stops
                    ' the loop and makes the method return False. Rows already written stay
                    ' written inside Transaction_.
                    If .ExecuteNonQuery() <= 0 Then
                        Error_In_Update_FullRowCode = True
                        Exit For
                    End If
                End With
            Next i
            If Error_In_Update_FullRowCode = False Then
                Update_FullRowCode = True
            End If
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_FullRowCode"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_FullRowCode"
            End With
        Finally
            Com_.Dispose()
        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes only the AR_PlacesChart row with this RowID. This method issues no statement for its
    ''' path rows or its child rows.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Com_ As New SqlClient.SqlCommand
        Try

            Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                                                                        New Object() _
                                                                        {Me.RowID}, _
                                                                        New Object() _
                                                                        {RowID_})
            With Com_
                .Connection = Connection_
                .Transaction = Transaction_
                .CommandTimeout = 300
                .ExecuteNonQuery()
            End With

            Delete_ = True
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
            Com_.Dispose()
        End Try
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns all columns of the row with this RowID, or an empty table when there is none, using
    ''' a separate connection opened and closed here.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand
        Try
            cn.Open()
            com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            com.Connection = cn
            com.CommandTimeout = 2000
            com.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = com
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' After recording the error, the exception is rethrown, so callers never receive a
            ' partial table from a failed read.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the direct children of one parent (AR_PlacesChart_ID_ = -1 lists the top level) in one
    ''' archive unit of the current company. Each row also carries its number of direct children,
    ''' its parent's code and name, and the names of the inserting and updating users.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AR_ArchiveUnit_ID_ As Long, ByVal AR_PlacesChart_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand
        Try
            Dim Sql_IsActive As String = ""
            ' An IsActive_ value other than Actives or NotActives leaves Sql_IsActive empty, so no
            ' filter on IsActive is applied.
            Select Case IsActive_
                Case Enums.IsActive.All
                    Sql_IsActive = ""
                Case Enums.IsActive.Actives
                    Sql_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.NotActives
                    Sql_IsActive = "and (A.IsActive=0)"
            End Select
            Dim Query_1_ As String = ""
            Query_1_ &= "SELECT A.*" & vbCrLf
            ' Counts only rows whose parent is this row, i.e. direct children, not all
            ' descendants.
            Query_1_ &= ",(SELECT COUNT(*) FROM AR_PlacesChart AS CountSubItems WHERE (CountSubItems.AR_PlacesChart_ID = A.RowID)) AS Count_SubItems" & vbCrLf
            Query_1_ &= ",PC.RowCode AS AR_PlacesChart_ID_C" & vbCrLf
            Query_1_ &= ",PC.RowName AS AR_PlacesChart_ID_N" & vbCrLf
            Query_1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Query_1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Query_1_ &= "FROM AR_PlacesChart A" & vbCrLf
            Query_1_ &= "LEFT JOIN AR_PlacesChart PC ON A.AR_PlacesChart_ID = PC.RowID" & vbCrLf
            Query_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Query_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Query_1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_1_ &= "AND (A.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbCrLf
            ' -1 switches to IS NULL, because comparing with = to a NULL parent would match
            ' nothing.
            If AR_PlacesChart_ID_ = -1 Then
                Query_1_ &= "AND (A.AR_PlacesChart_ID IS NULL)" & vbCrLf
            Else
                Query_1_ &= "AND (A.AR_PlacesChart_ID = @AR_PlacesChart_ID)" & vbCrLf
            End If
            Query_1_ &= Sql_IsActive & vbCrLf
            Dim Query_2_ As String = ""
            ' The filtered query is wrapped as subquery Q so that Where_ can also filter on
            ' computed columns such as Count_SubItems. Where_ is appended after WHERE (1=1), so it
            ' must be empty or begin with AND or OR.
            Query_2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_2_ &= "SELECT * FROM " & vbCrLf
            Query_2_ &= "(" & Query_1_ & ")Q" & vbCrLf
            Query_2_ &= "WHERE (1=1) " & vbCrLf
            Query_2_ &= Where_ & vbCrLf
            Query_2_ &= vbCrLf
            cn.Open()
            With com
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query_2_
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                    ' Always added, even when the IS NULL branch leaves the parameter unused in
                    ' the query text.
                    .AddWithValue("@AR_PlacesChart_ID", AR_PlacesChart_ID_)
                End With
            End With
            da.SelectCommand = com
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other row under the same parent, archive unit and company has this code,
    ''' compared in its given form and in the forms returned by Validating.GetFarsi and
    ''' Validating.GetArabic.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal AR_ArchiveUnit_ID_ As Long, ByVal AR_PlacesChart_ID_ As Long) As Boolean
        ' The initial False is also what an error returns, so a failed check reads as "not
        ' unique".
        IsUnique_RowCode = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand
        Try
            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM AR_PlacesChart A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbCrLf
            If AR_PlacesChart_ID_ = -1 Then
                Query_ &= "AND (A.AR_PlacesChart_ID IS NULL)" & vbCrLf
            Else
                Query_ &= "AND (A.AR_PlacesChart_ID = @AR_PlacesChart_ID)" & vbCrLf
            End If
            Query_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            ' The row being edited is excluded so it does not collide with itself. For a new row,
            ' pass a RowID that no row has.
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= vbCrLf
            cn.Open()
            With com
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query_
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                    .AddWithValue("@RowCode", RowCode_)
                    .AddWithValue("@RowCode_Farsi", Validating.GetFarsi(RowCode_))
                    .AddWithValue("@RowCode_Arabic", Validating.GetArabic(RowCode_))
                    .AddWithValue("@RowID", RowID_)
                    .AddWithValue("@AR_PlacesChart_ID", AR_PlacesChart_ID_)
                End With
                ' A NULL from ExecuteScalar is read as 0, which counts as unique.
                Dim Count_ As Long = Validating.GetNumericValue(.ExecuteScalar(), 0)
                If Count_ = 0 Then
                    IsUnique_RowCode = True
                Else
                    IsUnique_RowCode = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            com = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode, applied to RowName: true when no other row under the same
    ''' parent, archive unit and company has this name in its given, Farsi or Arabic form.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal AR_ArchiveUnit_ID_ As Long, ByVal AR_PlacesChart_ID_ As Long) As Boolean
        IsUnique_RowName = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand
        Try
            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM AR_PlacesChart A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbCrLf
            If AR_PlacesChart_ID_ = -1 Then
                Query_ &= "AND (A.AR_PlacesChart_ID IS NULL)" & vbCrLf
            Else
                Query_ &= "AND (A.AR_PlacesChart_ID = @AR_PlacesChart_ID)" & vbCrLf
            End If
            Query_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= vbCrLf
            cn.Open()
            With com
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query_
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                    .AddWithValue("@RowName", RowName_)
                    .AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .AddWithValue("@RowID", RowID_)
                    .AddWithValue("@AR_PlacesChart_ID", AR_PlacesChart_ID_)
                End With
                Dim Count_ As Long = Validating.GetNumericValue(.ExecuteScalar(), 0)
                If Count_ = 0 Then
                    IsUnique_RowName = True
                Else
                    IsUnique_RowName = False
                End If
            End With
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
            com = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the row RowID_ and every descendant, each with its computed full code, full name and
    ''' level. Update_FullRowCode uses it to write those columns, and Update_ uses it to pick the
    ''' rows whose path entries are rebuilt.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            ' READ UNCOMMITTED lets this separate connection see rows that the caller's open
            ' transaction has just inserted or updated, which Insert_ and Update_ depend on when
            ' they call here mid-transaction.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "WITH CTE (" & RowID & " , " & FullRowCode & " , " & FullRowName & " ," & AR_PlacesChart_ID & "," & IsActive & ", " & RowLevel & ")" & vbCrLf
            SQL &= "AS" & vbCrLf
            SQL &= "(" & vbCrLf
            SQL &= "SELECT A." & RowID & " " & vbCrLf
            ' In a recursive CTE, the anchor and recursive parts must return the same types.
            ' Casting code and name to NVARCHAR(4000) gives the growing concatenations room and
            ' keeps the types aligned.
            SQL &= ",CAST(A." & RowCode & " AS NVARCHAR(4000)) " & vbCrLf
            SQL &= ",CAST(A." & RowName & " AS NVARCHAR(4000)) " & vbCrLf
            SQL &= ", A." & AR_PlacesChart_ID & " " & vbCrLf
            SQL &= ", A." & IsActive & vbCrLf
            ' The starting row is given level 1 regardless of its depth in the stored tree.
            ' Update_FullRowCode always starts from the root, where this is the true level.
            SQL &= ", 1 AS " & RowLevel & vbCrLf
            SQL &= "FROM " & TableName_ & " A" & vbCrLf
            SQL &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SQL &= "UNION ALL" & vbCrLf
            SQL &= "SELECT A." & RowID & " " & vbCrLf
            ' Each child's full code is its parent's full code, a hyphen, then its own code.
            ' Example: root "01", child "03", grandchild "2" gives "01-03-2" at level 3; names are
            ' built the same way.
            SQL &= ", CTE." & FullRowCode & " + '-' + A." & RowCode & " " & vbCrLf
            SQL &= ", CTE." & FullRowName & " + '-' +  A." & RowName & " " & vbCrLf
            SQL &= ",A." & AR_PlacesChart_ID & vbCrLf
            SQL &= ",A." & IsActive & vbCrLf
            SQL &= ", CTE." & RowLevel & " + 1" & vbCrLf
            SQL &= "FROM CTE " & vbCrLf
            ' Joins each row already in CTE to the rows that name it as parent, descending one
            ' level per recursion step until no children remain.
            SQL &= "INNER JOIN dbo." & TableName_ & " A ON  CTE." & RowID & " = A." & AR_PlacesChart_ID & vbCrLf
            SQL &= ")" & vbCrLf
            SQL &= "SELECT CTE.* " & vbCrLf
            SQL &= "FROM CTE" & vbCrLf
            SQL &= vbCrLf
            With com
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            da.SelectCommand = com
            ' The connection is never opened explicitly; SqlDataAdapter.Fill opens a closed
            ' connection and closes it again afterwards.
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Follows parent links up to the row that has none. Example: 7 has parent 4, 4 has parent 1,
    ''' and 1 has NULL, so the result is 1. A top-level row, or a RowID with no row, returns RowID_
    ''' itself.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
        Dim MostUpperRowID_ As Long = RowID_
        Dim AR_PlacesChart_ID_ As Long = Get_AR_PlacesChart_ID(RowID_)
        If AR_PlacesChart_ID_ = -1 Then
            Return MostUpperRowID_
        Else
            MostUpperRowID_ = AR_PlacesChart_ID_
        End If
        ' Each pass costs one Select_By_RowID round trip, so deep trees mean one query per level.
        Do While AR_PlacesChart_ID_ <> -1
            AR_PlacesChart_ID_ = Get_AR_PlacesChart_ID(AR_PlacesChart_ID_)
            If AR_PlacesChart_ID_ <> -1 Then
                MostUpperRowID_ = AR_PlacesChart_ID_
            End If
        Loop
        Return MostUpperRowID_
    End Function

    ''' <summary>
    ''' Returns the parent RowID, or -1 when the row does not exist or its AR_PlacesChart_ID gives
    ''' -1 under the fallback passed to GetNumericValue.
    ''' </summary>
    Public Function Get_AR_PlacesChart_ID(ByVal RowID_ As Long) As Long
        Dim AR_PlacesChart_ID_ As Long = -1
        Dim dt As DataTable = Select_By_RowID(RowID_)
        If dt.Rows.Count > 0 Then
            Dim AR_PlacesChart_ID__ As Long = Validating.GetNumericValue(dt.Rows(0).Item(AR_PlacesChart_ID), -1)
            If AR_PlacesChart_ID__ <> -1 Then
                AR_PlacesChart_ID_ = AR_PlacesChart_ID__
            End If
        End If
        Return AR_PlacesChart_ID_
    End Function

    ''' <summary>
    ''' Returns the row's archive unit, or -1 when the row does not exist or the value gives -1
    ''' under the fallback passed to GetNumericValue.
    ''' </summary>
    Public Function Get_AR_ArchiveUnit_ID(ByVal RowID_ As Long) As Long
        Dim AR_ArchiveUnit_ID_ As Long = -1
        Dim dt As DataTable = Select_By_RowID(RowID_)
        If dt.Rows.Count > 0 Then
            Dim AR_ArchiveUnit_ID__ As Long = Validating.GetNumericValue(dt.Rows(0).Item(AR_ArchiveUnit_ID), -1)
            If AR_ArchiveUnit_ID__ <> -1 Then
                AR_ArchiveUnit_ID_ = AR_ArchiveUnit_ID__
            End If
        End If
        Return AR_ArchiveUnit_ID_
    End Function

#End Region

#Region "Other Funcs"

    ''' <summary>
    ''' Writes one AR_PlacesChartPath row for the row itself and one for each ancestor, all within
    ''' Transaction_. Example: row 7 at level 3 with parent 4 (level 2), whose parent is 1 (level
    ''' 1), gets (7,3,7), (7,2,4) and (7,1,1) as (row, level, RowID passed).
    ''' </summary>
    Private Function Insert_Path(ByVal AR_PlacesChart_ID_ As Long) As Boolean
        Insert_Path = False
        Try
            Dim OBJ As New AR_PlacesChartPath(Transaction_, Connection_)
            Dim AR_PlacesChart_ID__ As Long = -1
            Dim RowLevel_ As Integer = -1
            ' Reads the row's current parent and RowLevel. RowLevel is only correct once
            ' Update_FullRowCode has run, which both callers do first.
            Dim dt As DataTable = Select_By_RowID(AR_PlacesChart_ID_)
            If dt.Rows.Count > 0 Then
                AR_PlacesChart_ID__ = Validating.GetNumericValue(dt.Rows(0).Item(AR_PlacesChart_ID), -1)
                RowLevel_ = Validating.GetNumericValue(dt.Rows(0).Item(RowLevel), -1)
            End If
            Dim UniqueIdentifier As String = Get_UniqueIdentifier().ToString()
            ' The first entry pairs the row with itself at its own level; each entry gets a fresh
            ' identifier from Get_UniqueIdentifier.
            If OBJ.Insert_(AR_PlacesChart_ID_, RowLevel_, AR_PlacesChart_ID_, UniqueIdentifier) = False Then
                Exit Function
            End If
            ' Climbs one parent per pass, recording each ancestor's RowID and level, and stops
            ' once a row's parent reads as -1, i.e. after the top-level ancestor has been written.
            Do While AR_PlacesChart_ID__ > -1
                dt = Nothing
                dt = Select_By_RowID(AR_PlacesChart_ID__)
                Dim RowID_ As Long = -1
                If dt.Rows.Count > 0 Then
                    RowID_ = Validating.GetNumericValue(dt.Rows(0).Item(RowID), -1)
                    AR_PlacesChart_ID__ = Validating.GetNumericValue(dt.Rows(0).Item(AR_PlacesChart_ID), -1)
                    RowLevel_ = Validating.GetNumericValue(dt.Rows(0).Item(RowLevel), -1)
                End If
                UniqueIdentifier = Get_UniqueIdentifier().ToString()
                If OBJ.Insert_(AR_PlacesChart_ID_, RowLevel_, RowID_, UniqueIdentifier) = False Then
                    Exit Function
                End If
            Loop
            Insert_Path = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_Path"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_Path"
            End With
        End Try
    End Function

#End Region

#End Region

End Class
End Namespace
