Imports ERP_Common.Enums
Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_DatabaseLayer.General

Namespace Accounting
''' <summary>
''' Stores a per-company tree of project rows in AC_Project, where AC_Project_ID points to a row's
''' parent and a null parent marks a root, and keeps two derived forms of that tree in step with it:
''' the stored FullRowCode, FullRowName and RowLevel columns, and the ancestor records in
''' AC_ProjectPath. Writes go through the caller's Connection_ and Transaction_. After each insert
''' or update the code recomputes the derived columns for the whole tree from its root and then
''' rebuilds path records, in that order because path records copy the stored RowLevel. Reads open
''' their own connection from PublicVariables.CnString, and most run under READ UNCOMMITTED. The
''' class never commits or rolls back, so a False result from a write leaves that choice to the
''' caller.
''' </summary>
Public Class AC_Project
    Public Const TableName_ As String = "AC_Project"
    Public Const [RowID] As String = "RowID"
    Public Const [GN_Company_ID] As String = "GN_Company_ID"
    Public Const [AC_Project_ID] As String = "AC_Project_ID"
    Public Const [RowCode] As String = "RowCode"
    Public Const [RowCodeSort] As String = "RowCodeSort"
    Public Const [RowName] As String = "RowName"
    Public Const [FullRowCode] As String = "FullRowCode"
    Public Const [FullRowName] As String = "FullRowName"
    Public Const [RowLevel] As String = "RowLevel"
    Public Const [IsActive] As String = "IsActive"
    Public Const [RowDesc] As String = "RowDesc"
    Public Const [InsertedBy] As String = "InsertedBy"
    Public Const [UpdatedBy] As String = "UpdatedBy"
    Public Const [FDateInsert] As String = "FDateInsert"
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"


    ''' <summary>
    ''' Insert_, Update_, Update_FullRowCode, Delete_ and Insert_Path attach this transaction and
    ''' Connection_ to every write command. The read methods ignore both and open a connection of
    ''' their own.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Insert_Path builds its AC_ProjectPath object from these same two objects, so path records
    ''' are written inside the same transaction as the project rows.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which suits callers that only read, because
    ''' every read method opens its own connection.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one row, then recomputes the derived columns of the tree it joined and writes its
    ''' path records. It returns True only when all three steps succeed. A False result can leave
    ''' the insert, or part of the derived data, already done inside Transaction_, so the caller
    ''' must decide whether to roll back.
    ''' </summary>
    Public Function Insert_(ByVal AC_Project_ID_ As Object,
                            ByVal RowCode_ As String,
                            ByVal RowName_ As String,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim _Return As Boolean = False
        Dim Command As New SqlCommand

        Try
            ' -1 is the caller's marker for "no parent". It becomes DBNull so the row is stored as
            ' a root, which is what the IS NULL tests in the queries look for.
            If (AC_Project_ID_ = -1) Then
                AC_Project_ID_ = DBNull.Value
            End If

            ' The company and user come from PublicVariables, so a new row always belongs to the
            ' company currently chosen in the session.
            Dim _GN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            ' RowCodeSort is derived from RowCode_ through GetRowCodeSort with the argument 10.
            ' Update_ recomputes it the same way, so it follows every change to RowCode.
            Dim _RowCodeSort As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim _InsertedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateInsert As String = FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim _UniqueIdentifierValue As String = UniqueIdentifierValue_

            ' The two arrays are matched by index, so ColumnNames(i) receives ColumnValues(i).
            ' They must be resized and reordered together.
            Dim ColumnNames(9) As Object
            ColumnNames(0) = GN_Company_ID
            ColumnNames(1) = AC_Project_ID
            ColumnNames(2) = RowCode
            ColumnNames(3) = RowCodeSort
            ColumnNames(4) = RowName
            ColumnNames(5) = RowDesc
            ColumnNames(6) = InsertedBy
            ColumnNames(7) = FDateInsert
            ColumnNames(8) = FTimeInsert
            ColumnNames(9) = UniqueIdentifierValue

            Dim ColumnValues(9) As Object
            ColumnValues(0) = _GN_Company_ID
            ColumnValues(1) = AC_Project_ID_
            ColumnValues(2) = RowCode_
            ColumnValues(3) = _RowCodeSort
            ColumnValues(4) = RowName_
            ColumnValues(5) = RowDesc_
            ColumnValues(6) = _InsertedBy
            ColumnValues(7) = _FDateInsert
            ColumnValues(8) = _FTimeInsert
            ColumnValues(9) = _UniqueIdentifierValue

            Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, ColumnValues)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            ' If no row was affected, nothing was inserted. Exit Try skips the follow-up steps and
            ' leaves _Return False.
            If Command.ExecuteNonQuery() = 0 Then
                Exit Try
            End If
            ' The new RowID is looked up again by the caller's UniqueIdentifierValue_, so that
            ' value must be unique to this insert.
            Dim RowID_ As Long = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            ' The order matters. Update_FullRowCode first stores RowLevel for the new row, and
            ' Insert_Path then copies that stored level into the path records.
            If Not Update_FullRowCode(RowID_) Then Exit Try

            If Not Insert_Path(RowID_) Then Exit Try

            _Return = True
        Catch SQLException_ As SqlClient.SqlException
            ' Only SqlException is caught here. It is reported through Msg and the method returns
            ' False, while any other exception reaches the caller.
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Rewrites one row by RowID_, which may include moving it to another parent. It then refreshes
    ''' the derived columns and rebuilds the path records of the row and all its descendants,
    ''' because a move changes every ancestor chain below it.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long,
                            ByVal AC_Project_ID_ As Object,
                            ByVal RowCode_ As String,
                            ByVal RowName_ As String,
                            ByVal RowDesc_ As String,
                            ByVal IsActive_ As Boolean) As Boolean

        Dim _Return As Boolean = False
        Dim Command As New SqlCommand

        Try
            ' As in Insert_, -1 turns the row into a root by storing DBNull as its parent.
            If (AC_Project_ID_ = -1) Then
                AC_Project_ID_ = DBNull.Value
            End If


            Dim _RowCodeSort As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim _UpdatedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values are SQL expressions behind the <<Sql_Keyword>> marker rather than
            ' literal data. They are written so that the server sets the timestamp and raises
            ' RowUpdateVersion by one from its current value.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnNames(10) As Object
            ColumnNames(0) = AC_Project_ID
            ColumnNames(1) = RowCode
            ColumnNames(2) = RowCodeSort
            ColumnNames(3) = RowName
            ColumnNames(4) = IsActive
            ColumnNames(5) = RowDesc
            ColumnNames(6) = UpdatedBy
            ColumnNames(7) = FDateUpdate
            ColumnNames(8) = FTimeUpdate
            ColumnNames(9) = UpdateServerDateTime
            ColumnNames(10) = RowUpdateVersion

            Dim ColumnValues(10) As Object
            ColumnValues(0) = AC_Project_ID_
            ColumnValues(1) = RowCode_
            ColumnValues(2) = _RowCodeSort
            ColumnValues(3) = RowName_
            ColumnValues(4) = IsActive_
            ColumnValues(5) = RowDesc_
            ColumnValues(6) = _UpdatedBy
            ColumnValues(7) = _FDateUpdate
            ColumnValues(8) = _FTimeUpdate
            ColumnValues(9) = _UpdateServerDateTime
            ColumnValues(10) = _RowUpdateVersion

            ' The WHERE text refers to @RowID, so that parameter must be added to the built
            ' command before it runs.
            Command = SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ColumnValues, "(" + RowID + " = @" + RowID + ")")
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            Command.Parameters.AddWithValue("@" + RowID, RowID_)

            If Command.ExecuteNonQuery() = 0 Then
                Exit Try
            End If

            ' Update_FullRowCode climbs from RowID_ to the root of the row's current tree. After a
            ' move, the row and its descendants therefore get codes built from the new parent.
            If Not Update_FullRowCode(RowID_) Then Exit Try
            ' The subtree is read from RowID_ downward, so the row itself and each of its
            ' descendants get fresh paths. For each one, its old AC_ProjectPath records are
            ' deleted by AC_Project_ID and then rebuilt. A delete that matches nothing is not
            ' treated as an error.
            For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                ' The previous command is disposed before the variable is reused. The Finally
                ' block disposes the last one.
                Command.Dispose()
                Command = SQL_Builder.Build_Delete_Command(AC_ProjectPath.TableName_, {AC_ProjectPath.AC_Project_ID}, {Row_(RowID)})
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.ExecuteNonQuery()
                If Not Insert_Path(Row_(RowID)) Then Exit Try
            Next

            _Return = True
        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Recomputes FullRowCode, FullRowName and RowLevel for every row in the tree that holds
    ''' RowID_. For example, root 01, child 02 and grandchild 03 get FullRowCode 01, 01-02 and
    ''' 01-02-03, with RowLevel 1, 2 and 3. Names are joined with '-' in the same way.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
        Dim _Return As Boolean = False
        Dim ErrorInLoop As Boolean = False
        Dim Command As New SqlCommand

        Try

            ' Starting at the root is required, because the CTE starts its paths and its level
            ' count at whatever row it is given. Starting lower would store partial codes and
            ' levels that do not begin at 1 for the root.
            Dim MostUpperAccountRowID As Long = Get_MostUpperRowID(RowID_)
            ' If this read returns no rows, for example for an unknown RowID, the loop writes
            ' nothing and the method returns True.
            Dim AccountDT As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperAccountRowID)

            For I As Integer = 0 To AccountDT.Rows.Count - 1
                Dim AccountTreeID As Long = WelmeviaValidation.Validating.GetNumericValue(AccountDT.Rows(I).Item(RowID), -1)
                Dim AccountTreeFullRowCode As String = WelmeviaValidation.Validating.GetStringValue(AccountDT.Rows(I).Item(FullRowCode), "")
                Dim AccountTreeFullRowName As String = WelmeviaValidation.Validating.GetStringValue(AccountDT.Rows(I).Item(FullRowName), "")
                Dim AccountTreeRowLevel As Integer = WelmeviaValidation.Validating.GetNumericValue(AccountDT.Rows(I).Item(RowLevel), -1)


                Dim ColumnNames(2) As Object
                ColumnNames(0) = FullRowCode
                ColumnNames(1) = FullRowName
                ColumnNames(2) = RowLevel

                Dim ColumnValues(2) As Object
                ColumnValues(0) = AccountTreeFullRowCode
                ColumnValues(1) = AccountTreeFullRowName
                ColumnValues(2) = AccountTreeRowLevel


                ' A fresh command is built for each row because the @RowID value changes. The old
                ' command is disposed first.
                Command.Dispose()
                Command = SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ColumnValues, "(" + RowID + " = @" + RowID + ")")
                Command.Connection = Connection_
                Command.Transaction = Transaction_

                Command.Parameters.AddWithValue("@" + RowID, AccountTreeID)


                ' If a row no longer matches, the loop stops and the method returns False. Rows
                ' updated before it stay written in the transaction.
                If Command.ExecuteNonQuery() <= 0 Then
                    ErrorInLoop = True
                    Exit For
                End If

            Next

            If Not ErrorInLoop Then
                _Return = True
            End If


        Catch SQLException_ As SqlClient.SqlException
            ' A SqlException rethrown by Select_AccountAndSubAccountsForUpdateFullRowCode is
            ' reported here as well.
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
        End Try

        Return _Return

    End Function

    ''' <summary>
    ''' Deletes only the row whose RowID is RowID_ and returns True when a row was removed. It does
    ''' not touch child rows, AC_ProjectPath records or the derived columns of the rest of the tree.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim _Return As Boolean = False
        Dim Command As New SqlCommand

        Try
            Dim ColumnNames(0) As Object
            ColumnNames(0) = RowID

            Dim ColumnValues(0) As Object
            ColumnValues(0) = RowID_

            Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ColumnValues)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            If Command.ExecuteNonQuery > 0 Then
                _Return = True
            End If

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Reads one full row on its own connection, outside Transaction_. When RowID_ is unknown it
    ''' returns a table with no rows, and after a SqlException it returns a new table with no
    ''' columns. Callers therefore check Rows.Count before reading cells.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            ServerConnection_.Open()

            Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command.Connection = ServerConnection_

            Command.Parameters.AddWithValue("@" + RowID, RowID_)

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists one level of the tree for the current company: the direct children of AC_Project_ID_,
    ''' or the roots when it is -1. Each row comes with its direct child count, its parent's code
    ''' and name, and the names of the users who inserted it and last updated it.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As Enums.IsActive,
                                ByVal AC_Project_ID_ As Long,
                                ByVal Where_ As String,
                                ByVal SortFileds_ As String) As DataTable

        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim _IsActiveFilter As String = ""
            ' IsActive.All adds no condition. Yes and No test the column for 1 and 0.
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActiveFilter = ""
                Case Enums.IsActive.Yes
                    _IsActiveFilter = "and (A." + IsActive + "=1)"
                Case Enums.IsActive.No
                    _IsActiveFilter = "and (A." + IsActive + "=0)"
            End Select

            Dim SQL_Select1_ As String = ""
            SQL_Select1_ = ""
            SQL_Select1_ += "SELECT A.*" + vbCrLf
            ' Count_SubItems counts only rows whose parent is this row, one level down, so a leaf
            ' shows 0.
            SQL_Select1_ += ",(SELECT COUNT(*) FROM " + TableName_ + " Pr WHERE (Pr." + AC_Project_ID + " = A." + RowID + ")) AS Count_SubItems" + vbCrLf
            SQL_Select1_ += ",P.RowCode AS AC_Project_ID_C" + vbCrLf
            SQL_Select1_ += ",P.RowName AS AC_Project_ID_N" + vbCrLf
            SQL_Select1_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            SQL_Select1_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SQL_Select1_ += "FROM AC_Project A" + vbCrLf
            SQL_Select1_ += "LEFT JOIN AC_Project P ON A." + AC_Project_ID + " = P." + RowID + vbCrLf
            SQL_Select1_ += "LEFT JOIN SC_UserInfo U1 ON A." + InsertedBy + " = U1." + RowID + vbCrLf
            SQL_Select1_ += "LEFT JOIN SC_UserInfo U2 ON A." + UpdatedBy + " = U2." + RowID + vbCrLf
            SQL_Select1_ += "WHERE (1=1)" + vbCrLf
            SQL_Select1_ += "AND (A." + GN_Company_ID + " = @" + GN_Company_ID + ")" + vbCrLf
            ' -1 switches to IS NULL because an equality test never matches a NULL parent. The
            ' @AC_Project_ID parameter is still added below but goes unused in that case.
            If AC_Project_ID_ = -1 Then
                SQL_Select1_ += "AND (A." + AC_Project_ID + " IS NULL)" + vbCrLf
            Else
                SQL_Select1_ += "AND (A." + AC_Project_ID + " = @" + AC_Project_ID + ")" + vbCrLf
            End If
            SQL_Select1_ += _IsActiveFilter + vbCrLf

            Dim SQL_Select_ As String = ""
            SQL_Select_ = ""
            SQL_Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SQL_Select_ += "SELECT * FROM " + vbCrLf
            ' The inner query is wrapped as Q so that Where_ and SortFileds_ can name its computed
            ' columns, such as Count_SubItems or AC_Project_ID_N.
            SQL_Select_ += "(" + SQL_Select1_ + ")Q" + vbCrLf
            SQL_Select_ += "WHERE (1=1) " + vbCrLf
            ' Where_ is appended as SQL text after WHERE (1=1), so it must be empty or begin with
            ' AND or OR. SortFileds_ adds an ORDER BY clause only when it holds non-blank text.
            SQL_Select_ += Where_ + vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SQL_Select_ += "ORDER BY " + SortFileds_ + vbCrLf
            End If
            SQL_Select_ += vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select_

            With Command
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" + AC_Project_ID, AC_Project_ID_)
            End With

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Searches the tree by computing each row's full code, full name and level live, with a
    ''' recursive CTE that runs from the roots down. Select_All_LastNode instead reads the stored
    ''' columns for the same purpose.
    ''' </summary>
    Public Function ___Select_All_LastNode(ByVal IsActive_ As Enums.IsActive, ByVal FullRowCode_ As String, ByVal FullRowName_ As String, ByVal OnlyShowLastNodes_ As Boolean) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim _IsActiveFilter As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActiveFilter = ""
                Case Enums.IsActive.Yes
                    _IsActiveFilter = "and (CTE." + IsActive + "=1)"
                Case Enums.IsActive.No
                    _IsActiveFilter = "and (CTE." + IsActive + "=0)"
            End Select

            Dim SQL_Cte_ As String = ""
            SQL_Cte_ = ""
            ' The anchor takes the current company's roots at level 1. Each recursive step adds a
            ' child, joining the parent's path, '-' and the child's own code or name. The CAST to
            ' NVARCHAR(4000) gives the anchor and recursive parts the same column types, which a
            ' recursive CTE requires.
            SQL_Cte_ += "WITH CTE (RowID , FullRowCode , FullRowName ,AC_Project_ID," + IsActive + ", RowLevel)" + vbCrLf
            SQL_Cte_ += "AS " + vbCrLf
            SQL_Cte_ += "(" + vbCrLf
            SQL_Cte_ += "SELECT P." + RowID + " " + vbCrLf
            SQL_Cte_ += ",CAST(P." + RowCode + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Cte_ += ",CAST(P." + RowName + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Cte_ += ", P." + AC_Project_ID + " " + vbCrLf
            SQL_Cte_ += ", P." + IsActive + vbCrLf
            SQL_Cte_ += ", 1 AS RowLevel" + vbCrLf
            SQL_Cte_ += "FROM dbo." + TableName_ + " P" + vbCrLf
            SQL_Cte_ += "WHERE (P.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SQL_Cte_ += "AND (P." + AC_Project_ID + " IS NULL)" + vbCrLf
            SQL_Cte_ += "UNION ALL" + vbCrLf
            SQL_Cte_ += "SELECT P." + RowID + " " + vbCrLf
            SQL_Cte_ += ", CTE." + FullRowCode + " + '-' + P." + RowCode + " " + vbCrLf
            SQL_Cte_ += ", CTE." + FullRowName + " + '-' + " + " P." + RowName + " " + vbCrLf
            SQL_Cte_ += ",P." + AC_Project_ID + vbCrLf
            SQL_Cte_ += ", P." + IsActive + vbCrLf
            SQL_Cte_ += ", CTE.RowLevel + 1" + vbCrLf
            SQL_Cte_ += "FROM CTE " + vbCrLf
            SQL_Cte_ += "INNER JOIN dbo." + TableName_ + " P ON  CTE.RowID = P." + AC_Project_ID + vbCrLf
            SQL_Cte_ += ")" + vbCrLf
            SQL_Cte_ += "" + vbCrLf

            Dim SQL_Select_ As String = ""
            SQL_Select_ = ""
            SQL_Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' The ";" ensures the statement before WITH is ended, which SQL Server requires ahead
            ' of a CTE.
            SQL_Select_ += ";" + SQL_Cte_ + vbCrLf
            SQL_Select_ += "SELECT CTE.* " + vbCrLf
            SQL_Select_ += "FROM CTE" + vbCrLf
            SQL_Select_ += "WHERE (1=1) " + vbCrLf
            If OnlyShowLastNodes_ Then
                ' Leaf filter: a row is dropped if any row names it as its parent. ISNULL turns
                ' the NULL parent of a root into -1, because a NULL in a NOT IN list makes the
                ' test unknown for every row and would return nothing.
                SQL_Select_ += "AND (CTE.RowID NOT IN (SELECT ISNULL(A." + AC_Project_ID + ",-1) FROM CTE A))" + vbCrLf
            End If
            ' FullRowCode is matched as a prefix, so 01-02 finds both 01-02 and 01-02-03.
            ' FullRowName is matched anywhere, against the input and against the two variants that
            ' GetFarsi and GetArabic make from it. The code test and the name tests are joined
            ' with OR, so an empty FullRowCode_ alone admits every row with a non-null code.
            SQL_Select_ += "and  ((CTE." + FullRowCode + " LIKE N'' + @" + FullRowCode + " + '%')" + vbCrLf
            SQL_Select_ += "or ((CTE." + FullRowName + " LIKE N'%' + @" + FullRowName + " + '%')" + vbCrLf
            SQL_Select_ += "or   (CTE." + FullRowName + " LIKE N'%' + @FullRowName_Farsi + '%')" + vbCrLf
            SQL_Select_ += "or   (CTE." + FullRowName + " LIKE N'%' + @FullRowName_Arabic + '%')))" + vbCrLf
            SQL_Select_ += _IsActiveFilter + vbCrLf
            SQL_Select_ += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select_

            With Command
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" + FullRowCode, FullRowCode_)
                .Parameters.AddWithValue("@" + FullRowName, FullRowName_)
                .Parameters.AddWithValue("@FullRowName_Farsi", WelmeviaValidation.Validating.GetFarsi(FullRowName_))
                .Parameters.AddWithValue("@FullRowName_Arabic", WelmeviaValidation.Validating.GetArabic(FullRowName_))
            End With

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Runs the same search as ___Select_All_LastNode, but over the stored FullRowCode, FullRowName
    ''' and RowLevel columns. Its results are only as current as the last Update_FullRowCode. It can
    ''' also keep only projects that are used in AC_DocD lines.
    ''' </summary>
    Public Function Select_All_LastNode(ByVal IsActive_ As Enums.IsActive,
                                        ByVal FullRowCode_ As String,
                                        ByVal FullRowName_ As String,
                                        ByVal OnlyShowLastNodes_ As Boolean,
                                        ByVal OnlyShowHasDocD_ As Boolean,
                                        ByVal AC_AccountTree_ID_IN_DocD_ As Long,
                                        ByVal AC_AccountFloat_ID_IN_DocD_ As Long,
                                        ByVal AC_ExpenseCenter_ID_IN_DocD_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim _IsActiveFilter As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActiveFilter = ""
                Case Enums.IsActive.Yes
                    _IsActiveFilter = "and (A." + IsActive + "=1)"
                Case Enums.IsActive.No
                    _IsActiveFilter = "and (A." + IsActive + "=0)"
            End Select

            Dim SQL_Select_1_ As String = ""
            SQL_Select_1_ = ""
            SQL_Select_1_ += "SELECT A." + RowID + vbCrLf
            SQL_Select_1_ += ",A." + FullRowCode + vbCrLf
            SQL_Select_1_ += ",A." + FullRowName + vbCrLf
            SQL_Select_1_ += ",A." + AC_Project_ID + vbCrLf
            SQL_Select_1_ += ",A." + IsActive + vbCrLf
            SQL_Select_1_ += ",A." + RowLevel + vbCrLf
            SQL_Select_1_ += "FROM " + TableName_ + " A" + vbCrLf
            SQL_Select_1_ += "WHERE (A." + GN_Company_ID + " = @" + GN_Company_ID + ") " + vbCrLf
            If OnlyShowLastNodes_ Then
                ' This is the same leaf test as in the CTE version, checked against the whole
                ' table. ISNULL again keeps root NULLs out of the NOT IN list.
                SQL_Select_1_ += "AND (A." + RowID + " NOT IN (SELECT ISNULL(P." + AC_Project_ID + ",-1) FROM " + TableName_ + " P))" + vbCrLf
            End If
            ' Keeps only rows referenced by AC_DocD lines of the current company and financial
            ' year. Each of the three IDs narrows that list further unless it is -1. GROUP BY only
            ' removes repeated IDs from the list.
            If OnlyShowHasDocD_ Then
                SQL_Select_1_ += "AND (A." + RowID + " IN ( " + vbCrLf
                SQL_Select_1_ += "SELECT DD." + AC_Project_ID + vbCrLf
                SQL_Select_1_ += "FROM AC_DocD DD" + vbCrLf
                SQL_Select_1_ += "WHERE (DD." + GN_Company_ID + " = @" + GN_Company_ID + ")" + vbCrLf
                SQL_Select_1_ += "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
                If AC_AccountTree_ID_IN_DocD_ <> -1 Then
                    SQL_Select_1_ += "AND (DD.AC_AccountTree_ID = @AC_AccountTree_ID_IN_DocD)" + vbCrLf
                End If
                If AC_AccountFloat_ID_IN_DocD_ <> -1 Then
                    SQL_Select_1_ += "AND (DD.AC_AccountFloat_ID = @AC_AccountFloat_ID_IN_DocD)" + vbCrLf
                End If
                If AC_ExpenseCenter_ID_IN_DocD_ <> -1 Then
                    SQL_Select_1_ += "AND (DD.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID_IN_DocD)" + vbCrLf
                End If
                SQL_Select_1_ += "GROUP BY DD." + AC_Project_ID + vbCrLf
                SQL_Select_1_ += "))" + vbCrLf
            End If
            SQL_Select_1_ += "and  ((A." + FullRowCode + " LIKE N'' + @" + FullRowCode + " + '%')" + vbCrLf
            SQL_Select_1_ += "or ((A." + FullRowName + " LIKE N'%' + @" + FullRowName + " + '%')" + vbCrLf
            SQL_Select_1_ += "or   (A." + FullRowName + " LIKE N'%' + @FullRowName_Farsi + '%')" + vbCrLf
            SQL_Select_1_ += "or   (A." + FullRowName + " LIKE N'%' + @FullRowName_Arabic + '%')))" + vbCrLf
            SQL_Select_1_ += _IsActiveFilter + vbCrLf
            SQL_Select_1_ += "" + vbCrLf

            Dim SQL_Select_ As String = ""
            SQL_Select_ = ""
            SQL_Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SQL_Select_ += SQL_Select_1_ + vbCrLf
            SQL_Select_ += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select_

            With Command
                ' Every parameter is added on every call, including those whose conditions were
                ' left out above. Parameters the SQL text never names have no effect on the
                ' result.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" + FullRowCode, FullRowCode_)
                .Parameters.AddWithValue("@" + FullRowName, FullRowName_)
                .Parameters.AddWithValue("@FullRowName_Farsi", WelmeviaValidation.Validating.GetFarsi(FullRowName_))
                .Parameters.AddWithValue("@FullRowName_Arabic", WelmeviaValidation.Validating.GetArabic(FullRowName_))
                .Parameters.AddWithValue("@AC_AccountTree_ID_IN_DocD", AC_AccountTree_ID_IN_DocD_)
                .Parameters.AddWithValue("@AC_AccountFloat_ID_IN_DocD", AC_AccountFloat_ID_IN_DocD_)
                .Parameters.AddWithValue("@AC_ExpenseCenter_ID_IN_DocD", AC_ExpenseCenter_ID_IN_DocD_)
            End With

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)

    End Function

    ''' <summary>
    ''' Builds the full code and name of one row by walking up from it to its root. It returns a
    ''' single row with FullRowCode and FullRowName, in the same form that Update_FullRowCode
    ''' stores.
    ''' </summary>
    Public Function Get_FullPathInfo(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try

            Dim SQL_Cte_ As String = ""
            SQL_Cte_ = ""
            SQL_Cte_ += "WITH CTE (RowID , FullRowCode , FullRowName ,AC_Project_ID, RowLevel)" + vbCrLf
            SQL_Cte_ += "AS " + vbCrLf
            SQL_Cte_ += "(" + vbCrLf
            SQL_Cte_ += "SELECT A." + RowID + vbCrLf
            SQL_Cte_ += ",CAST(A." + RowCode + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Cte_ += ",CAST(A." + RowName + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Cte_ += ",A." + AC_Project_ID + vbCrLf
            SQL_Cte_ += ", 1 as RowLevel" + vbCrLf
            SQL_Cte_ += "FROM dbo." + TableName_ + " A" + vbCrLf
            SQL_Cte_ += "WHERE (A." + RowID + " = @" + RowID + ")" + vbCrLf
            SQL_Cte_ += "UNION ALL" + vbCrLf
            SQL_Cte_ += "SELECT A." + RowID + vbCrLf
            ' Each step puts the parent's code and name in front, so the deepest level holds the
            ' whole path. For example, row 03 under 02 under root 01 yields 03 at level 1, 02-03
            ' at level 2 and 01-02-03 at level 3.
            SQL_Cte_ += ",A." + RowCode + " + '-' + CTE." + FullRowCode + vbCrLf
            SQL_Cte_ += ",A." + RowName + " + '-' + CTE." + FullRowName + " " + vbCrLf
            SQL_Cte_ += ",A." + AC_Project_ID + vbCrLf
            SQL_Cte_ += ",CTE.RowLevel + 1" + vbCrLf
            SQL_Cte_ += "FROM CTE " + vbCrLf
            SQL_Cte_ += "INNER JOIN " + TableName_ + " A ON CTE." + AC_Project_ID + " = A." + RowID + vbCrLf
            SQL_Cte_ += ")" + vbCrLf
            SQL_Cte_ += "" + vbCrLf

            Dim SQL_Select_ As String = ""
            SQL_Select_ = ""
            SQL_Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SQL_Select_ += ";" + SQL_Cte_ + vbCrLf
            ' TOP(1) with RowLevel DESC picks the last, complete step of the walk. An unknown
            ' RowID gives no rows.
            SQL_Select_ += "SELECT TOP(1) " + vbCrLf
            SQL_Select_ += "CTE." + FullRowCode + "," + "CTE." + FullRowName + vbCrLf
            SQL_Select_ += "FROM CTE ORDER BY CTE.RowLevel DESC " + vbCrLf
            SQL_Select_ += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select_

            Command.Parameters.AddWithValue("@" + RowID, RowID_)

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns each distinct RowLevel used by the current company's rows, one per row in ascending
    ''' order, for example 1, 2 and 3 for a tree three levels deep. The level is read from
    ''' AC_Project_View, and the join back to AC_Project supplies the company filter.
    ''' </summary>
    Public Function Get_RowLevel() As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim SQL_Select_ As String = ""
            SQL_Select_ = ""
            SQL_Select_ += "SELECT A." + RowLevel + vbCrLf
            SQL_Select_ += "FROM AC_Project_View A" + vbCrLf
            SQL_Select_ += "INNER JOIN AC_Project AT ON A." + RowID + " = AT." + RowID + vbCrLf
            SQL_Select_ += "WHERE (AT." + GN_Company_ID + " = @" + GN_Company_ID + ")" + vbCrLf
            SQL_Select_ += "GROUP BY A." + RowLevel + vbCrLf
            SQL_Select_ += "ORDER BY A." + RowLevel + " ASC" + vbCrLf
            SQL_Select_ += "" + vbCrLf

            Dim SQL_Select__ As String = ""
            SQL_Select__ = ""
            SQL_Select__ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SQL_Select__ += SQL_Select_ + vbCrLf
            SQL_Select__ += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select__

            With Command
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Checks that no sibling in the current company already uses this code; siblings are rows with
    ''' the same parent, or the other roots when AC_Project_ID_ is -1. The code is also compared
    ''' against its GetFarsi and GetArabic variants. RowID_ is left out of the count so an edited
    ''' row does not clash with itself, so a new row passes a RowID that no row has.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal AC_Project_ID_ As Long) As Boolean

        Dim Return_ As Boolean = False
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim sql_select As String = ""
            sql_select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            sql_select += "SELECT COUNT(*) " + vbCrLf
            sql_select += "FROM AC_Project A" + vbCrLf
            sql_select += "WHERE (A." + GN_Company_ID + " = @" + GN_Company_ID + ")" + vbCrLf
            If AC_Project_ID_ = -1 Then
                sql_select += "AND (A." + AC_Project_ID + " IS NULL)" + vbCrLf
            Else
                sql_select += "AND (A." + AC_Project_ID + " = @" + AC_Project_ID + ")" + vbCrLf
            End If
            sql_select += "AND ((A." + RowCode + " = @" + RowCode + ")" + vbCrLf
            sql_select += "OR (A." + RowCode + " = @RowCode_Farsi)" + vbCrLf
            sql_select += "OR (A." + RowCode + " = @RowCode_Arabic))" + vbCrLf
            sql_select += "AND (A." + RowID + " <> @" + RowID + ")" + vbCrLf
            sql_select += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = sql_select

            With Command
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" + RowCode, RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@" + RowID, RowID_)
                .Parameters.AddWithValue("@" + AC_Project_ID, AC_Project_ID_)
            End With

            ' A count of 0 means the code is unique.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, 0)) = 0 Then
                Return_ = True
            Else
                Return_ = False
            End If


        Catch SQLException_ As SqlClient.SqlException
            ' Return_ keeps its initial value of False here, so a failed check reads as "not
            ' unique".
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command = Nothing
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        Return Return_

    End Function

    ''' <summary>
    ''' Applies the same sibling check as IsUnique_RowCode to RowName: same company, same parent or
    ''' both roots, the Farsi and Arabic variants compared too, and RowID_ itself excluded.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal AC_Project_ID_ As Long) As Boolean

        Dim Return_ As Boolean = False
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim sql_select As String = ""
            sql_select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            sql_select += "SELECT COUNT(*) " + vbCrLf
            sql_select += "FROM AC_Project A" + vbCrLf
            sql_select += "WHERE (A." + GN_Company_ID + " = @" + GN_Company_ID + ")" + vbCrLf
            If AC_Project_ID_ = -1 Then
                sql_select += "AND (A." + AC_Project_ID + " IS NULL)" + vbCrLf
            Else
                sql_select += "AND (A." + AC_Project_ID + " = @" + AC_Project_ID + ")" + vbCrLf
            End If
            sql_select += "AND ((A." + RowName + " = @" + RowName + ")" + vbCrLf
            sql_select += "OR (A." + RowName + " = @RowName_Farsi)" + vbCrLf
            sql_select += "OR (A." + RowName + " = @RowName_Arabic))" + vbCrLf
            sql_select += "AND (A." + RowID + " <> @" + RowID + ")" + vbCrLf
            sql_select += "" + vbCrLf

            ServerConnection_.Open()

            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = sql_select

            With Command
                .Parameters.AddWithValue("@" + GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" + RowName, RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@" + RowID, RowID_)
                .Parameters.AddWithValue("@" + AC_Project_ID, AC_Project_ID_)
            End With

            If CLng(WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, 0)) = 0 Then
                Return_ = True
            Else
                Return_ = False
            End If

        Catch SQLException_ As SqlClient.SqlException
            ' As in IsUnique_RowCode, a SqlException leaves Return_ False, so the name counts as
            ' not unique.
            Msg.ErrSql(Msg.GetFarsiException(SQLException_))
        Finally
            Command = Nothing
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        Return Return_

    End Function

    ''' <summary>
    ''' Returns RowID_ and every row below it, with FullRowCode, FullRowName and RowLevel counted
    ''' from RowID_ as level 1. Update_FullRowCode calls it with the root to get absolute values.
    ''' Update_ calls it with the edited row to find which rows need new path records.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ServerConnection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try

            Dim SQL_Select_ As String = ""
            ' READ UNCOMMITTED lets this separate connection see rows that Transaction_ has
            ' written but not yet committed, such as the row Insert_ has just added.
            SQL_Select_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SQL_Select_ += "WITH CTE (RowID , FullRowCode , FullRowName ,AC_Project_ID," + IsActive + ", RowLevel)" + vbCrLf
            SQL_Select_ += "AS" + vbCrLf
            SQL_Select_ += "(" + vbCrLf
            SQL_Select_ += "SELECT A." + RowID + " " + vbCrLf
            SQL_Select_ += ",CAST(A." + RowCode + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Select_ += ",CAST(A." + RowName + " AS NVARCHAR(4000)) " + vbCrLf
            SQL_Select_ += ", A." + AC_Project_ID + " " + vbCrLf
            SQL_Select_ += ", A." + IsActive + vbCrLf
            SQL_Select_ += ", 1 AS RowLevel" + vbCrLf
            SQL_Select_ += "FROM dbo." + TableName_ + " A" + vbCrLf
            SQL_Select_ += "WHERE (A." + RowID + " = @" + RowID + ")" + vbCrLf
            SQL_Select_ += "UNION ALL" + vbCrLf
            SQL_Select_ += "SELECT A." + RowID + " " + vbCrLf
            SQL_Select_ += ", CTE." + FullRowCode + " + '-' + A." + RowCode + " " + vbCrLf
            SQL_Select_ += ", CTE." + FullRowName + " + '-' + " + " A." + RowName + " " + vbCrLf
            SQL_Select_ += ",A." + AC_Project_ID + vbCrLf
            SQL_Select_ += ",A." + IsActive + vbCrLf
            SQL_Select_ += ", CTE.RowLevel + 1" + vbCrLf
            SQL_Select_ += "FROM CTE " + vbCrLf
            SQL_Select_ += "INNER JOIN dbo." + TableName_ + " A ON  CTE.RowID = A." + AC_Project_ID + vbCrLf
            SQL_Select_ += ")" + vbCrLf
            SQL_Select_ += "SELECT CTE.* " + vbCrLf
            SQL_Select_ += "FROM CTE" + vbCrLf
            SQL_Select_ += "" + vbCrLf

            ' The connection is never opened here. DataAdapter.Fill opens a closed connection
            ' itself and closes it again afterwards.
            Command.Connection = ServerConnection_

            Command.CommandType = CommandType.Text
            Command.CommandText = SQL_Select_

            Command.Parameters.AddWithValue("@" + RowID, RowID_)

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch SQLException_ As SqlClient.SqlException
            ' Unlike the other reads, this method rethrows the SqlException to its caller.
            ' Tables(0) below is read without a check, so it could not be returned had the error
            ' been swallowed.
            Throw
        Finally
            Command.Dispose()
            DA.Dispose()
            If ServerConnection_.State = ConnectionState.Open Then ServerConnection_.Close()
        End Try

        Return DS.Tables(0)

    End Function

    ''' <summary>
    ''' Follows parent links one read at a time until a row has no parent, and returns the last ID
    ''' reached. A root, or an unknown RowID, returns RowID_ itself. For example, 7 with parent 4,
    ''' whose parent is the root 2, returns 2 after three reads.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
        Dim Return_ As Long = RowID_
        Dim AC_Project_ID_ As Long = Get_AC_Project_ID(RowID_)

        If AC_Project_ID_ <> -1 Then
            Return_ = AC_Project_ID_
        End If

        While AC_Project_ID_ <> -1
            AC_Project_ID_ = Get_AC_Project_ID(AC_Project_ID_)
            If AC_Project_ID_ <> -1 Then
                Return_ = AC_Project_ID_
            End If
        End While

        Return Return_

    End Function
    ''' <summary>
    ''' Returns the parent ID of RowID_. It returns -1 when the row is missing or its parent reads
    ''' as -1, which is the fallback given to GetNumericValue.
    ''' </summary>
    Public Function Get_AC_Project_ID(ByVal RowID_ As Long) As Long
        Dim Return_ As Long = -1
        Dim DT As DataTable = Select_By_RowID(RowID_)

        If DT.Rows.Count > 0 Then
            Dim AC_Project_ID_ As Long = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(AC_Project_ID), -1)
            If AC_Project_ID_ <> -1 Then
                Return_ = AC_Project_ID_
            End If
        End If
        Return Return_
    End Function

    ''' <summary>
    ''' Writes the ancestor chain of one row into AC_ProjectPath. The first record pairs the row
    ''' with itself at its own level, and then one record follows per ancestor up to the root, each
    ''' carrying that ancestor's stored RowLevel. For example, row 9 at level 3 under 5 at level 2
    ''' under root 1 gives (9, 3, 9), (9, 2, 5) and (9, 1, 1).
    ''' </summary>
    Private Function Insert_Path(ByVal AC_Project_ID_ As Long) As Boolean
        Dim Return_ As Boolean = False
        Try
            ' The path object shares Transaction_ and Connection_, so path records commit or roll
            ' back together with the project rows.
            Dim ObjPath As New AC_ProjectPath(Transaction_, Connection_)

            Dim NextRowID_ As Long = -1
            Dim NextRowLevel_ As Integer = -1
            Dim DT As DataTable = Select_By_RowID(AC_Project_ID_)
            If DT.Rows.Count > 0 Then
                ' The stored RowLevel is copied as it stands, which is why both callers run
                ' Update_FullRowCode before this method.
                NextRowID_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(AC_Project_ID), -1)
                NextRowLevel_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(RowLevel), -1)
            End If

            ' Each path record gets a fresh identifier from Get_UniqueIdentifier.
            Dim UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
            If Not ObjPath.Insert_(AC_Project_ID_, NextRowLevel_, AC_Project_ID_, UniqueIdentifierValue_) Then Exit Try

            ' The loop continues while an ancestor ID remains. It ends once the root has been
            ' written, because the root's parent reads as -1.
            While NextRowID_ > -1

                DT = Nothing
                DT = Select_By_RowID(NextRowID_)

                Dim CurrentRowID_ As Long = -1
                If DT.Rows.Count > 0 Then
                    CurrentRowID_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(RowID), -1)
                    NextRowID_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(AC_Project_ID), -1)
                    NextRowLevel_ = WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(RowLevel), -1)
                End If

                UniqueIdentifierValue_ = Get_UniqueIdentifier.ToString
                ' If any path insert fails, the method returns False. Records written before it
                ' stay in the transaction for the caller to keep or roll back.
                If Not ObjPath.Insert_(AC_Project_ID_, NextRowLevel_, CurrentRowID_, UniqueIdentifierValue_) Then Exit Try
            End While

            Return_ = True
        Catch exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(exp))
        End Try

        Return Return_
    End Function

End Class
End Namespace
