Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Accounting
''' <summary>
''' Reads and writes rows of the AC_ExpenseCenter table, which is a tree: each row's
''' AC_ExpenseCenter_ID holds its parent's RowID, or NULL for a top-level row. Write methods run on
''' the Connection and Transaction held by the instance, and they keep FullRowCode, FullRowName,
''' RowLevel and the AC_ExpenseCenterPath rows in step with the tree. Select methods open their own
''' connection from PublicVariables.CnString instead, so they run outside that transaction.
''' </summary>
Public Class AC_ExpenseCenter

#Region "Table Definitions"

    ''' <summary>
    ''' Table and column names shared by the SQL builders, the hand-written SQL and the DataRow
    ''' lookups below. Changing a value here changes every statement that uses it.
    ''' </summary>
    Public Const TableName_ As String = "AC_ExpenseCenter"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_ExpenseCenter_ID As String = "AC_ExpenseCenter_ID"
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

#Region "Class Constructor And Variables"

    ''' <summary>
    ''' Write methods attach this transaction to every command they run. Insert_Path also passes it
    ''' on to AC_ExpenseCenterPath, so path rows commit or roll back together with the expense
    ''' center rows. Commit and rollback are left to whoever owns the transaction.
    ''' </summary>
    Dim Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Dim Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor before calling Insert_, Update_, Update_FullRowCode or Delete_, because
    ''' those methods set Cmd.Connection and Cmd.Transaction from these fields.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor Connection_ stays Nothing, so only the Select, Get and IsUnique
    ''' methods can be used; they open their own connection.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Inserts one row, then makes the tree data agree with it. Update_FullRowCode rewrites the
    ''' full codes, names and levels of the whole tree the row belongs to, and Insert_Path writes
    ''' its path rows. Returns False if any step fails or an SqlException occurs; that exception is
    ''' shown through Msg and not rethrown. Writes that already ran stay in the transaction, so the
    ''' caller must roll back on False.
    ''' </summary>
    Public Function Insert_(ByVal AC_ExpenseCenter_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' A parent ID of -1 means no parent, so the row is stored with a NULL parent and
            ' becomes a top-level row.
            If AC_ExpenseCenter_ID_ = -1 Then AC_ExpenseCenter_ID_ = DBNull.Value

            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields and values are paired by position, so both arrays must keep the same order
            ' and length.
            Dim ArrFields() As Object = {GN_Company_ID, _
                                         AC_ExpenseCenter_ID, _
                                         RowCode, _
                                         RowCodeSort, _
                                         RowName, _
                                         UniqueIdentifierValue, _
                                         RowDesc, _
                                         InsertedBy, _
                                         FDateInsert, _
                                         FTimeInsert}

            Dim ArrValues() As Object = {GN_Company_ID_, _
                                         AC_ExpenseCenter_ID_, _
                                         RowCode_, _
                                         RowCodeSort_, _
                                         RowName_, _
                                         UniqueIdentifierValue_, _
                                         RowDesc_, _
                                         InsertedBy_, _
                                         FDateInsert_, _
                                         FTimeInsert_}

            Cmd = SQL_Builder.Build_Insert_Command(TableName_, ArrFields, ArrValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            ' The affected-row count converts to Boolean: 1 inserted row gives True, 0 gives
            ' False.
            If Cmd.ExecuteNonQuery Then
                ' The new RowID is looked up by UniqueIdentifierValue, so the caller must pass a
                ' value no other row in the table has.
                Dim RowID_ As Long = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)
                ' Full codes must be written before Insert_Path runs, because Insert_Path copies
                ' each ancestor's stored RowLevel into the path rows. Exit Try leaves Result
                ' False, and Finally still disposes Cmd.
                If Update_FullRowCode(RowID_) = False Then Exit Try
                If Insert_Path(RowID_) = False Then Exit Try

                Result = True
            End If

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Updates one row. Because its code or its parent may have changed, it then recomputes full
    ''' codes for the whole tree and rebuilds the path rows of this row and of every row below it.
    ''' Returns False on an SqlException or on any failed step. Earlier writes stay in the
    ''' transaction.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal AC_ExpenseCenter_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            ' As in Insert_, -1 clears the parent and makes the row top-level.
            If AC_ExpenseCenter_ID_ = -1 Then AC_ExpenseCenter_ID_ = DBNull.Value

            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Both values are SQL expressions behind a <<Sql_Keyword>> marker: the server time,
            ' and the stored RowUpdateVersion plus one. The marker text must be kept exactly as
            ' written.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ArrFields() As Object = {AC_ExpenseCenter_ID, _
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

            Dim ArrValues() As Object = {AC_ExpenseCenter_ID_, _
                                         RowCode_, _
                                         RowCodeSort_, _
                                         RowName_, _
                                         IsActive_, _
                                         RowDesc_, _
                                         UpdatedBy_, _
                                         FDateUpdate_, _
                                         FTimeUpdate_, _
                                         UpdateServerDateTime_, _
                                        RowUpdateVersion_}

            ' The WHERE text names @RowID, so that parameter is added to the command after it is
            ' built.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, ArrFields, ArrValues, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            If Cmd.ExecuteNonQuery() Then
                If Update_FullRowCode(RowID_) = False Then Exit Try
                ' The rows returned are this row and all rows below it. A moved row changes the
                ' ancestor chain of its whole subtree, so each of those rows gets its old path
                ' rows deleted and new ones inserted.
                For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                    ' The previous command is disposed before Cmd is replaced inside the loop. The
                    ' last command is disposed in Finally.
                    Cmd.Dispose()
                    ' Removes every AC_ExpenseCenterPath row of that node, so Insert_Path can
                    ' rebuild its chain without duplicates.
                    Cmd = SQL_Builder.Build_Delete_Command(AC_ExpenseCenterPath.TableName_, {AC_ExpenseCenterPath.AC_ExpenseCenter_ID}, {Row_(RowID)})
                    Cmd.Connection = Connection_
                    Cmd.Transaction = Transaction_
                    Cmd.ExecuteNonQuery()
                    If Insert_Path(Row_(RowID)) = False Then Exit Try
                Next

                Result = True
            End If
        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Finds the topmost ancestor of the row and rewrites FullRowCode, FullRowName and RowLevel for
    ''' every row in that ancestor's tree. Starting from the root makes RowLevel an absolute depth.
    ''' Example: root code "1", child "02", grandchild "3" get "1-02", "1-02-3" and levels 1, 2, 3.
    ''' Returns True only if every update touched a row.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim IsError As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Each step up the tree is a separate query that runs outside the transaction.
            Dim RowID_MostUpper As Long = Get_MostUpperRowID(RowID_)

            Dim DT As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_MostUpper)
            For i As Integer = 0 To DT.Rows.Count - 1

                ' Values are taken from the CTE result, not from the stored row, so the stored
                ' columns are replaced by the computed ones.
                Dim RowID_Current As Long = Validating.GetNumericValue(DT.Rows(i).Item(RowID), -1)
                Dim FullRowCode_ As String = Validating.GetStringValue(DT.Rows(i).Item(FullRowCode), "")
                Dim FullRowName_ As String = Validating.GetStringValue(DT.Rows(i).Item(FullRowName), "")
                Dim RowLevel_ As Integer = Validating.GetNumericValue(DT.Rows(i).Item(RowLevel), -1)

                Dim ArrFields() As Object = {FullRowCode, FullRowName, RowLevel}
                Dim ArrValues() As Object = {FullRowCode_, FullRowName_, RowLevel_}
                Cmd.Dispose()
                Cmd = SQL_Builder.Build_Update_Command(TableName_, ArrFields, ArrValues, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_Current)

                ' If a row is not found, updating stops and False is returned. Rows updated
                ' earlier in this loop are not undone here.
                If Cmd.ExecuteNonQuery() <= 0 Then
                    IsError = True
                    Exit For
                End If

            Next

            If IsError = False Then
                Result = True
            End If
        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes only the row with this RowID. Child rows and AC_ExpenseCenterPath rows are left as
    ''' they are. Returns True when at least one row was deleted, and False when none matched or an
    ''' SqlException was shown.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim ArrFields() As Object = {RowID}
            Dim ArrValues() As Object = {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, ArrFields, ArrValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            If Cmd.ExecuteNonQuery() > 0 Then
                Result = True
            End If
        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns every column of one row, or an empty table when no row matches. Unlike the other
    ''' selects, it shows the SqlException and then rethrows it, so callers such as Insert_Path see
    ''' the failure as an exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cn.Open()
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = Cmd
            DA.Fill(DS)

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
            Throw
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Reached only after a successful Fill, which always adds a table, so Tables(0) exists
        ' here.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the direct children of one parent for the current company, or the top-level rows when
    ''' the parent is -1. Each row also carries its child count, the parent's code and name, and the
    ''' names of the users who inserted and updated it. Where_ and SortFileds_ are added to the
    ''' outer query as raw SQL text over the derived table Q.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AC_ExpenseCenter_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim str_IsActive As String = ""
            ' Enum values not listed leave the filter empty, so they behave like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    str_IsActive = ""
                Case Enums.IsActive.Active
                    str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    str_IsActive = "and (A.IsActive=0)"
            End Select

            Dim SqlTxtA As String = ""
            SqlTxtA &= "SELECT A.*" & vbCrLf
            ' Count_SubItems counts direct children only, not all descendants.
            SqlTxtA &= ",(SELECT COUNT(*) FROM AC_ExpenseCenter ExC WHERE (ExC.AC_ExpenseCenter_ID = A.RowID)) AS Count_SubItems" & vbCrLf
            SqlTxtA &= ",EC.RowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            SqlTxtA &= ",EC.RowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            SqlTxtA &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlTxtA &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlTxtA &= "FROM AC_ExpenseCenter A" & vbCrLf
            SqlTxtA &= "LEFT JOIN AC_ExpenseCenter EC ON A.AC_ExpenseCenter_ID = EC.RowID" & vbCrLf
            SqlTxtA &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlTxtA &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlTxtA &= "WHERE (1=1)" & vbCrLf
            SqlTxtA &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf


            ' -1 selects top-level rows, which have a NULL parent. In that case the
            ' @AC_ExpenseCenter_ID parameter added below is simply not used.
            If AC_ExpenseCenter_ID_ = -1 Then
                SqlTxtA &= "AND (A.AC_ExpenseCenter_ID IS NULL)" & vbCrLf
            Else
                SqlTxtA &= "AND (A.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID)" & vbCrLf
            End If

            SqlTxtA &= str_IsActive & vbCrLf

            Dim SqlTxt As String = ""
            ' The isolation level applies to this connection only, which is closed in Finally.
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= "SELECT * FROM " & vbCrLf
            SqlTxt &= "(" & SqlTxtA & ")Q" & vbCrLf
            SqlTxt &= "WHERE (1=1) " & vbCrLf
            ' Where_ follows "WHERE (1=1)", so it must be empty or start with AND. It can refer to
            ' any column of Q, such as Count_SubItems or InsertedBy_N.
            SqlTxt &= Where_ & vbCrLf

            ' An empty or blank SortFileds_ leaves the rows unsorted.
            If SortFileds_.Trim.Length > 0 Then
                SqlTxt &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            SqlTxt &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt
            With Cmd

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID", AC_ExpenseCenter_ID_)


                DA.SelectCommand = Cmd
                DA.Fill(DS)
            End With


        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' After a caught SqlException, Fill has added no table, so an empty DataTable is returned
        ' instead of throwing.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns a flat list of rows for the current company that match a code prefix or a name
    ''' fragment. It can be limited to leaf rows, and to rows used in AC_DocD lines of the current
    ''' financial year. The last three ID arguments narrow that AC_DocD check, and -1 means no
    ''' filter for that ID.
    ''' </summary>
    Public Function Select_All_LastNode(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal FullRowCode_ As String, ByVal FullRowName_ As String, _
                                        ByVal OnlyShowLastNodes_ As Boolean, _
                                        ByVal OnlyShowHasDocD_ As Boolean, ByVal AC_AccountTree_ID_IN_DocD_ As Long, ByVal AC_AccountFloat_ID_IN_DocD_ As Long, ByVal AC_Project_ID_IN_DocD_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim str_IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    str_IsActive = ""
                Case Enums.IsActive.Active
                    str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    str_IsActive = "and (A.IsActive=0)"
            End Select


            Dim SqlTxtA As String = ""
            SqlTxtA &= "SELECT A.RowID" & vbCrLf
            SqlTxtA &= ",A.FullRowCode" & vbCrLf
            SqlTxtA &= ",A.FullRowName" & vbCrLf
            SqlTxtA &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SqlTxtA &= ",A.IsActive" & vbCrLf
            SqlTxtA &= ",A.RowLevel" & vbCrLf

            SqlTxtA &= "FROM AC_ExpenseCenter A" & vbCrLf

            SqlTxtA &= "WHERE (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf

            If OnlyShowLastNodes_ Then _
        SqlTxtA &= "AND (A.RowID NOT IN (SELECT ISNULL(EC.AC_ExpenseCenter_ID,-1) FROM AC_ExpenseCenter EC))" & vbCrLf

            ' The financial-year filter applies only inside this AC_DocD subquery. Without
            ' OnlyShowHasDocD_, rows are not filtered by year.
            If OnlyShowHasDocD_ Then
                SqlTxtA &= "AND (A.RowID IN ( " & vbCrLf
                SqlTxtA &= "SELECT DD.AC_ExpenseCenter_ID" & vbCrLf
                SqlTxtA &= "FROM AC_DocD DD" & vbCrLf
                SqlTxtA &= "WHERE (DD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlTxtA &= "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' Each condition is added only when its ID is not -1. All three parameters are
                ' still always added, so unused ones are harmless.
                If AC_AccountTree_ID_IN_DocD_ <> -1 Then _
                 SqlTxtA &= "AND (DD.AC_AccountTree_ID = @AC_AccountTree_ID_IN_DocD)" & vbCrLf
                If AC_AccountFloat_ID_IN_DocD_ <> -1 Then _
                SqlTxtA &= "AND (DD.AC_AccountFloat_ID = @AC_AccountFloat_ID_IN_DocD)" & vbCrLf
                If AC_Project_ID_IN_DocD_ <> -1 Then _
                SqlTxtA &= "AND (DD.AC_Project_ID = @AC_Project_ID_IN_DocD)" & vbCrLf
                SqlTxtA &= "GROUP BY DD.AC_ExpenseCenter_ID" & vbCrLf
                SqlTxtA &= "))" & vbCrLf
            End If

            ' A row is kept if its FullRowCode starts with the given code, or its FullRowName
            ' contains the given name in any of the three spellings. Example: code "1-02" matches
            ' "1-02" and "1-02-3". With both arguments empty, every row with non-NULL values
            ' passes.
            SqlTxtA &= "and  ((A.FullRowCode LIKE N'' + @FullRowCode + '%')" & vbCrLf
            SqlTxtA &= "or ((A.FullRowName LIKE N'%' + @FullRowName + '%')" & vbCrLf
            SqlTxtA &= "or   (A.FullRowName LIKE N'%' + @FullRowName_Farsi + '%')" & vbCrLf
            SqlTxtA &= "or   (A.FullRowName LIKE N'%' + @FullRowName_Arabic + '%')))" & vbCrLf

            SqlTxtA &= str_IsActive & vbCrLf
            SqlTxtA &= vbCrLf

            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= SqlTxtA & vbCrLf
            SqlTxt &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt
            With Cmd

                ' Added even when the AC_DocD subquery is not in the text.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@FullRowCode", FullRowCode_)
                .Parameters.AddWithValue("@FullRowName", FullRowName_)
                .Parameters.AddWithValue("@FullRowName_Farsi", Validating.GetFarsi(FullRowName_))
                .Parameters.AddWithValue("@FullRowName_Arabic", Validating.GetArabic(FullRowName_))
                .Parameters.AddWithValue("@AC_AccountTree_ID_IN_DocD", AC_AccountTree_ID_IN_DocD_)
                .Parameters.AddWithValue("@AC_AccountFloat_ID_IN_DocD", AC_AccountFloat_ID_IN_DocD_)
                .Parameters.AddWithValue("@AC_Project_ID_IN_DocD", AC_Project_ID_IN_DocD_)

                DA.SelectCommand = Cmd
                DA.Fill(DS)
            End With


        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Walks from one row up to its root and returns a single row with that row's full code and
    ''' name, built parent-first. Example: row "3" under "02" under "1" gives "3" at level 1, "02-3"
    ''' at level 2 and "1-02-3" at level 3. The TOP(1) by highest level picks "1-02-3". If RowID is
    ''' unknown, the table is empty.
    ''' </summary>
    Public Function Get_FullPathInfo(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxtA As String = ""

            SqlTxtA &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_ExpenseCenter_ID, RowLevel)" & vbCrLf
            SqlTxtA &= "AS " & vbCrLf
            SqlTxtA &= "(" & vbCrLf
            SqlTxtA &= "SELECT A.RowID" & vbCrLf
            ' The anchor columns are cast to NVARCHAR(4000) because a recursive CTE needs the
            ' anchor and recursive parts to have matching types. The concatenated strings would
            ' otherwise differ from the plain column type.
            SqlTxtA &= ",CAST(A.RowCode AS NVARCHAR(4000)) " & vbCrLf
            SqlTxtA &= ",CAST(A.RowName AS NVARCHAR(4000)) " & vbCrLf
            SqlTxtA &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SqlTxtA &= ", 1 as RowLevel" & vbCrLf
            SqlTxtA &= "FROM dbo.AC_ExpenseCenter A" & vbCrLf
            SqlTxtA &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlTxtA &= "UNION ALL" & vbCrLf
            SqlTxtA &= "SELECT A.RowID" & vbCrLf
            SqlTxtA &= ",A.RowCode + '-' + CTE.FullRowCode" & vbCrLf
            SqlTxtA &= ",A.RowName + '-' + CTE.FullRowName " & vbCrLf
            SqlTxtA &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SqlTxtA &= ",CTE.RowLevel + 1" & vbCrLf
            ' The recursion follows the parent link upward, one row per level, until a row with a
            ' NULL parent ends the chain.
            SqlTxtA &= "FROM CTE " & vbCrLf
            SqlTxtA &= "INNER JOIN AC_ExpenseCenter A ON CTE.AC_ExpenseCenter_ID = A.RowID" & vbCrLf
            SqlTxtA &= ")" & vbCrLf
            SqlTxtA &= "" & vbCrLf

            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' A statement starting with WITH must follow a terminated statement, hence the leading
            ' semicolon. The extra empty statement it creates is harmless.
            SqlTxt &= ";" & SqlTxtA & vbCrLf
            SqlTxt &= "SELECT TOP(1) " & vbCrLf
            SqlTxt &= "CTE.FullRowCode,CTE.FullRowName" & vbCrLf
            SqlTxt &= "FROM CTE ORDER BY CTE.RowLevel DESC " & vbCrLf
            SqlTxt &= vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt

            With Cmd
                .Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = Cmd
                DA.Fill(DS)
            End With

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns each distinct RowLevel present for the current company, in ascending order. The view
    ''' is joined back to the base table only to filter by company.
    ''' </summary>
    Public Function Get_RowLevel() As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxtA As String = ""

            SqlTxtA &= "SELECT A.RowLevel" & vbCrLf
            SqlTxtA &= "FROM AC_ExpenseCenter_View A" & vbCrLf
            SqlTxtA &= "INNER JOIN AC_ExpenseCenter AT ON A.RowID = AT.RowID" & vbCrLf
            SqlTxtA &= "WHERE (AT.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTxtA &= "GROUP BY A.RowLevel" & vbCrLf
            SqlTxtA &= "ORDER BY A.RowLevel ASC" & vbCrLf
            SqlTxtA &= "" & vbCrLf

            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= SqlTxtA & vbCrLf
            SqlTxt &= vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                DA.SelectCommand = Cmd
                DA.Fill(DS)
            End With

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company under the same parent has this code,
    ''' compared as given and in its GetFarsi and GetArabic forms. RowID_ excludes the row being
    ''' edited; for a new row, pass an ID no row has, such as -1. A parent of -1 compares among
    ''' top-level rows. After an SqlException, it returns False, the same as "not unique".
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal AC_ExpenseCenter_ID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= "SELECT COUNT(*) " & vbCrLf
            SqlTxt &= "FROM AC_ExpenseCenter A" & vbCrLf
            SqlTxt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If AC_ExpenseCenter_ID_ = -1 Then
                SqlTxt &= "AND (A.AC_ExpenseCenter_ID IS NULL)" & vbCrLf
            Else
                SqlTxt &= "AND (A.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID)" & vbCrLf
            End If
            SqlTxt &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            SqlTxt &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            SqlTxt &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            SqlTxt &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlTxt &= vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID", AC_ExpenseCenter_ID_)
                ' A NULL or non-numeric scalar counts as 0, which reads as unique.
                Dim Count As Long = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)
                If Count = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode, applied to RowName: True only when no other row with the
    ''' same parent and company has this name in any of its three forms. False also covers SQL
    ''' errors.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal AC_ExpenseCenter_ID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String = ""
            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= "SELECT COUNT(*) " & vbCrLf
            SqlTxt &= "FROM AC_ExpenseCenter A" & vbCrLf
            SqlTxt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If AC_ExpenseCenter_ID_ = -1 Then
                SqlTxt &= "AND (A.AC_ExpenseCenter_ID IS NULL)" & vbCrLf
            Else
                SqlTxt &= "AND (A.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID)" & vbCrLf
            End If
            SqlTxt &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlTxt &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlTxt &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlTxt &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlTxt &= vbCrLf


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlTxt
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID", AC_ExpenseCenter_ID_)
                Dim Count As Long = Validating.GetNumericValue(Cmd.ExecuteScalar, 0)
                If Count = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the given row plus all rows below it, with FullRowCode and FullRowName joined
    ''' parent-first with "-". RowLevel is counted from the given row, which starts at 1. That is
    ''' why Update_FullRowCode passes the topmost ancestor: so levels are absolute. SQL Server's
    ''' default recursion limit of 100 applies to the tree depth.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlTxt As String
            SqlTxt = ""

            SqlTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlTxt &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_ExpenseCenter_ID,IsActive, RowLevel)" & vbCrLf
            SqlTxt &= "AS" & vbCrLf
            SqlTxt &= "(" & vbCrLf
            SqlTxt &= "SELECT A.RowID " & vbCrLf
            SqlTxt &= ",CAST(A.RowCode AS NVARCHAR(4000)) " & vbCrLf
            SqlTxt &= ",CAST(A.RowName AS NVARCHAR(4000)) " & vbCrLf
            SqlTxt &= ", A.AC_ExpenseCenter_ID " & vbCrLf
            SqlTxt &= ", A.IsActive" & vbCrLf
            SqlTxt &= ", 1 AS RowLevel" & vbCrLf
            SqlTxt &= "FROM dbo.AC_ExpenseCenter A" & vbCrLf
            SqlTxt &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlTxt &= "UNION ALL" & vbCrLf
            SqlTxt &= "SELECT A.RowID " & vbCrLf
            SqlTxt &= ", CTE.FullRowCode + '-' + A.RowCode " & vbCrLf
            SqlTxt &= ", CTE.FullRowName + '-' +  A.RowName " & vbCrLf
            SqlTxt &= ",A.AC_ExpenseCenter_ID" & vbCrLf
            SqlTxt &= ",A.IsActive" & vbCrLf
            SqlTxt &= ", CTE.RowLevel + 1" & vbCrLf
            SqlTxt &= "FROM CTE " & vbCrLf
            ' The recursion follows children downward: each step joins the rows whose parent is a
            ' row already in CTE.
            SqlTxt &= "INNER JOIN dbo.AC_ExpenseCenter A ON  CTE.RowID = A.AC_ExpenseCenter_ID" & vbCrLf
            SqlTxt &= ")" & vbCrLf
            SqlTxt &= "SELECT CTE.* " & vbCrLf
            SqlTxt &= "FROM CTE" & vbCrLf
            SqlTxt &= "" & vbCrLf
            ' The connection is never opened here; DataAdapter.Fill opens a closed connection and
            ' closes it again after filling.
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = SqlTxt
                .Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = Cmd
                DA.Fill(DS)
            End With
        Catch e As SqlClient.SqlException
            ' Rethrown without a message. The callers shown here run this call inside their own
            ' Try, and there the exception is shown and turned into False.
            Throw
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Climbs parent links one query at a time and returns the top-level ancestor, or the row
    ''' itself when it has no parent. Example: 3 → 02 → 1 sets Result to 02, then to 1. The parent
    ''' of 1 is -1, which ends the loop, so 1 is returned.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
        Dim Result As Long = RowID_
        Dim AC_ExpenseCenter_ID_ As Long = Get_AC_ExpenseCenter_ID(RowID_)
        If AC_ExpenseCenter_ID_ <> -1 Then Result = AC_ExpenseCenter_ID_

        Do Until AC_ExpenseCenter_ID_ = -1
            AC_ExpenseCenter_ID_ = Get_AC_ExpenseCenter_ID(AC_ExpenseCenter_ID_)
            If AC_ExpenseCenter_ID_ <> -1 Then _
            Result = AC_ExpenseCenter_ID_
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' Returns the row's parent RowID, or -1 when the row is missing or its parent is NULL.
    ''' </summary>
    Public Function Get_AC_ExpenseCenter_ID(ByVal RowID_ As Long) As Long
        Dim Result As Long = -1
        Dim Dt As DataTable
        Dt = Select_By_RowID(RowID_)
        If Dt.Rows.Count > 0 Then
            Dim AC_ExpenseCenter_ID_ As Long = Validating.GetNumericValue(Dt.Rows(0).Item(AC_ExpenseCenter_ID), -1)
            If AC_ExpenseCenter_ID_ <> -1 Then
                Result = AC_ExpenseCenter_ID_
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes the AC_ExpenseCenterPath rows for one node: one for the node itself and one for each
    ''' ancestor. Each row holds the node, the level of the ancestor at that step, the ancestor, and
    ''' a fresh unique identifier. Example: node 3 at level 3 under 02 under 1 inserts (3,3,3),
    ''' (3,2,02) and (3,1,1). Levels are read from the stored rows, so Update_FullRowCode must run
    ''' first.
    ''' </summary>
    Private Function Insert_Path(ByVal AC_ExpenseCenter_ID_ As Long) As Boolean
        Dim Result As Boolean = False
        Try
            Dim ClsAC_ExpenseCenterPath As New AC_ExpenseCenterPath(Transaction_, Connection_)
            Dim FromValue As Long = -1
            Dim FromRowLevel As Integer = -1

            Dim DT As DataTable
            DT = Select_By_RowID(AC_ExpenseCenter_ID_)
            ' If the node is not found, FromValue stays -1. Only the self row is written, with
            ' level -1.
            If DT.Rows.Count > 0 Then
                FromValue = Validating.GetNumericValue(DT.Rows(0).Item(AC_ExpenseCenter_ID), -1)
                FromRowLevel = Validating.GetNumericValue(DT.Rows(0).Item(RowLevel), -1)
            End If
            Dim PathRowUniqueIdentifier As String = General.Functions.Get_UniqueIdentifier().ToString
            ' Exit Function returns the default False, because this method's return variable is
            ' never set before Return Result.
            If ClsAC_ExpenseCenterPath.Insert_(AC_ExpenseCenter_ID_, FromRowLevel, AC_ExpenseCenter_ID_, PathRowUniqueIdentifier) = False Then
                Exit Function
            End If

            ' Each pass moves FromValue one step up. The top-level row's NULL parent becomes -1,
            ' which ends the loop.
            Do Until FromValue <= -1
                DT = Nothing
                DT = Select_By_RowID(FromValue)
                Dim ParentID As Long = -1
                If DT.Rows.Count > 0 Then
                    ' The ancestor ID and its level come from the same row, so each path row pairs
                    ' an ancestor with its own level.
                    ParentID = Validating.GetNumericValue(DT.Rows(0).Item(RowID), -1)
                    FromValue = Validating.GetNumericValue(DT.Rows(0).Item(AC_ExpenseCenter_ID), -1)
                    FromRowLevel = Validating.GetNumericValue(DT.Rows(0).Item(RowLevel), -1)
                End If
                PathRowUniqueIdentifier = General.Functions.Get_UniqueIdentifier().ToString
                If ClsAC_ExpenseCenterPath.Insert_(AC_ExpenseCenter_ID_, FromRowLevel, ParentID, PathRowUniqueIdentifier) = False Then
                    Exit Function
                End If
            Loop

            Result = True
        Catch e As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(e))
        End Try


        Return Result
    End Function

#End Region

End Class
End Namespace
