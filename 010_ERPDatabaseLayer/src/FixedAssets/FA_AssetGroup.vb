Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports ERP_Common.Common.Common
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General.Functions

Namespace FixedAssets
''' <summary>
''' Data access for asset groups, which form a tree: each FA_AssetGroup row's FA_AssetGroup_ID holds
''' its parent's RowID, or NULL for a top-level group. Write methods run on the caller's Connection_
''' and Transaction_, and after changing a row they recompute FullRowCode, FullRowName and RowLevel
''' for the tree and rebuild the FA_AssetGroupPath rows. Read methods open their own connection from
''' CnString. Most methods record failures in Err_ and return a failure value, while the Select
''' methods record and then rethrow.
''' </summary>
Public Class FA_AssetGroup

    ''' <summary>
    ''' Prefixed to the method name in Err_.ErrRutine so a recorded error names this class and the
    ''' routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetGroup."
    Public Const TableName_ As String = "FA_AssetGroup"

    ''' <summary>
    ''' Column names of FA_AssetGroup, used both to build SQL text and to read DataRow items, so
    ''' commands and row lookups share one spelling.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const FA_AssetGroup_ID As String = "FA_AssetGroup_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    Public Const FullRowCode As String = "FullRowCode"
    Public Const FullRowName As String = "FullRowName"
    Public Const RowLevel As String = "RowLevel"
    Public Const FA_Fix_MethodsOfDepreciation_ID As String = "FA_Fix_MethodsOfDepreciation_ID"
    Public Const DefaultDepreciationRate As String = "DefaultDepreciationRate"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Insert_ fills InsertedBy, FDateInsert and FTimeInsert, and Update_ fills every
    ''' Updated/Update column plus RowUpdateVersion; InsertServerDateTime is not written by this
    ''' class.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    ''' <summary>
    ''' Insert_ writes the caller's value into this column and then uses it to find the RowID of the
    ''' row it just inserted.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


    '-------------- Transaction
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Every write method uses these two fields, and Insert_Path passes them to FA_AssetGroupPath
    ''' so path rows join the same transaction; read methods ignore them.
    ''' </summary>
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor before calling Insert_, Update_, Update_FullRowCode or Delete_, which
    ''' run their commands on this connection and transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the read methods; set
    ''' both properties before calling any write method.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Insert - Update - Delete"

    ''' <summary>
    ''' Inserts a group under the parent FA_AssetGroup_ID_ and then fills in its derived columns and
    ''' path rows. The order is insert, look up the new RowID, Update_FullRowCode, then Insert_Path.
    ''' It returns True only when all four steps succeed; otherwise it returns False with details in
    ''' Err_. The caller owns the transaction and decides whether to commit or roll back on False.
    ''' </summary>
    Public Function Insert_(ByVal FA_Fix_MethodsOfDepreciation_ID_ As Object, ByVal FA_AssetGroup_ID_ As Object, ByVal RowCode_ As String _
                            , ByVal RowName_ As String, ByVal DefaultDepreciationRate_ As Object _
                            , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        Dim Res_Insert As Boolean = False
        Dim Com_INSERT As New SqlCommand

        Try
            ' -1 is the caller's marker for "none": a -1 parent makes a top-level group stored as
            ' NULL, and a -1 method or rate is also stored as NULL. Select_All_ and the IsUnique
            ' checks use the same -1 convention for roots.
            If FA_AssetGroup_ID_ = -1 Then FA_AssetGroup_ID_ = DBNull.Value
            If FA_Fix_MethodsOfDepreciation_ID_ = -1 Then FA_Fix_MethodsOfDepreciation_ID_ = DBNull.Value
            If DefaultDepreciationRate_ = -1 Then DefaultDepreciationRate_ = DBNull.Value

            ' Company and user come from the shared CurrentCompanyInfo_ and CurrentUserInfo_, so
            ' the new row always belongs to the current company.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            ' RowCodeSort is derived from RowCode through GetRowCodeSort with 10 as its second
            ' argument; Update_ recomputes it the same way so the two columns stay in step.
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)

            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            '-------------------------------
            Dim Cols_Name_Array() As Object = {GN_Company_ID, FA_Fix_MethodsOfDepreciation_ID, FA_AssetGroup_ID, RowCode, RowCodeSort, RowName, DefaultDepreciationRate, UniqueIdentifierValue, RowDesc, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_Array() As Object = {GN_Company_ID_, FA_Fix_MethodsOfDepreciation_ID_, FA_AssetGroup_ID_, RowCode_, RowCodeSort_, RowName_, DefaultDepreciationRate_, UniqueIdentifierValue_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' Cols_Name_Array and Values_Array pair up by position, so a column added to one array
            ' must go at the same index in the other.
            Com_INSERT = Build_Insert_Command(TableName_, Cols_Name_Array, Values_Array)
            Com_INSERT.Connection = Connection_
            Com_INSERT.Transaction = Transaction_
            Com_INSERT.CommandTimeout = 300
            Com_INSERT.ExecuteNonQuery()
            '------------------------------- FullRowCode
            Dim RowID_ As Long = CLng(Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_))
            ' This must run before Insert_Path, because Insert_Path reads RowLevel from each row
            ' in the chain and RowLevel is set here.
            If Not Update_FullRowCode(RowID_) Then Exit Try

            '-------------------------------
            If Not Insert_Path(RowID_) Then Exit Try

            ' Reached only when no step left through Exit Try, so any failure returns False.
            Res_Insert = True

        Catch db_ex As SqlException
            ' Errors are stored in the shared Err_ instead of being thrown, so callers see only
            ' False and must read Err_ for the cause. The number combines the VB Err.Number with
            ' the SqlException ErrorCode, separated by '/'.
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whichever command Com_INSERT holds at this point, on success and on failure
            ' alike.
            Com_INSERT.Dispose()
        End Try

        Return Res_Insert

    End Function

    ''' <summary>
    ''' Updates one group's editable columns and audit columns, and then repairs everything that
    ''' depends on its code, name or parent. It recomputes the full codes and levels across the tree
    ''' and rebuilds the path rows for the group and every descendant. That repair is needed because
    ''' a change of parent or code changes the ancestor chain and the FullRowCode of each row below.
    ''' It returns True only when every step succeeds.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal FA_AssetGroup_ID_ As Object, ByVal RowCode_ As String _
                                , ByVal RowName_ As String, ByVal RowDesc_ As String _
                                , ByVal FA_Fix_MethodsOfDepreciation_ID_ As Object, ByVal DefaultDepreciationRate_ As Object _
                                , ByVal IsActive_ As Boolean) As Boolean

        Dim Res_Update As Boolean = False
        Dim Com_UPDATE As New SqlCommand

        Try
            ' Same -1 to NULL mapping as Insert_; a -1 parent moves the group to the top level.
            If FA_AssetGroup_ID_ = -1 Then FA_AssetGroup_ID_ = DBNull.Value
            If FA_Fix_MethodsOfDepreciation_ID_ = -1 Then FA_Fix_MethodsOfDepreciation_ID_ = DBNull.Value
            If DefaultDepreciationRate_ = -1 Then DefaultDepreciationRate_ = DBNull.Value

            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)

            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are SQL expressions, the server's GETDATE() and the stored version
            ' plus one, and carry a <<Sql_Keyword>> marker, unlike the plain data values passed
            ' alongside them to Build_Update_Command.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '-----------------------------
            Dim ColumnName_Array() As Object = {FA_AssetGroup_ID, RowCode, RowCodeSort, RowName, FA_Fix_MethodsOfDepreciation_ID, DefaultDepreciationRate, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Value_Array() As Object = {FA_AssetGroup_ID_, RowCode_, RowCodeSort_, RowName_, FA_Fix_MethodsOfDepreciation_ID_, DefaultDepreciationRate_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text names @RowID, which is supplied as a parameter below; without it the
            ' command would have no value for the target row.
            Com_UPDATE = Build_Update_Command(TableName_, ColumnName_Array, Value_Array, "(" & RowID & " = @RowID)")
            Com_UPDATE.Connection = Connection_
            Com_UPDATE.Transaction = Transaction_
            Com_UPDATE.CommandTimeout = 300

            Com_UPDATE.Parameters.AddWithValue("@" & RowID, RowID_)


            Com_UPDATE.ExecuteNonQuery()

            '------------------------------- FullRowCode
            If Not Update_FullRowCode(RowID_) Then Exit Try
            ' The CTE started at RowID_ returns this group and all of its descendants. Each
            ' returned row has its FA_AssetGroupPath rows deleted and rebuilt. For example, if
            ' group 5 has a child 8, and 8 has a child 12, the loop rebuilds paths for 5, 8 and
            ' 12.
            For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                ' The previous command (the UPDATE, or the last DELETE) is disposed before
                ' Com_UPDATE is reassigned, since the Finally only disposes the last one.
                Com_UPDATE.Dispose()
                ' Removes every path row whose FA_AssetGroup_ID is this group, so that Insert_Path
                ' can write the full chain again without leaving stale ancestors behind.
                Com_UPDATE = Build_Delete_Command(FA_AssetGroupPath.TableName_, {FA_AssetGroupPath.FA_AssetGroup_ID}, {Row_(RowID)})
                Com_UPDATE.Connection = Connection_
                Com_UPDATE.Transaction = Transaction_
                Com_UPDATE.ExecuteNonQuery()
                ' Any failed rebuild stops the loop and leaves Res_Update False; rows handled
                ' earlier stay changed inside the caller's transaction.
                If Not Insert_Path(Row_(RowID)) Then Exit Try
            Next

            Res_Update = True

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Com_UPDATE.Dispose()
        End Try

        Return Res_Update

    End Function

    ''' <summary>
    ''' Recomputes FullRowCode, FullRowName and RowLevel for every row in the tree that contains
    ''' RowID_, starting from its top-level ancestor. For example, codes 1 &gt; 02 &gt; 3 give the
    ''' grandchild FullRowCode "1-02-3" and RowLevel 3. It returns False when an update touches no
    ''' row or an exception occurs.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Error_ As Boolean = False
        Dim Command As New SqlCommand
        Dim RowID_Master As Long

        Try
            ' Starting from the root rather than from RowID_ makes RowLevel absolute, because the
            ' CTE counts levels from the row it starts at.
            RowID_Master = Get_MostUpperRowID(RowID_)

            Dim Dt_AccountsAndSubAccounts As DataTable
            ' This read uses its own connection, separate from the caller's transaction.
            Dt_AccountsAndSubAccounts = Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_Master)

            For i = 0 To Dt_AccountsAndSubAccounts.Rows.Count - 1

                ' -1 is the fallback given to GetNumericValue and "" to GetStringValue, used when
                ' a column comes back without a value.
                Dim RowID__ As Long = Convert.ToInt64(GetNumericValue(Dt_AccountsAndSubAccounts.Rows(i).Item(RowID), -1))
                Dim FullRowCode_ As String = GetStringValue(Dt_AccountsAndSubAccounts.Rows(i).Item(FullRowCode), "")
                Dim FullRowName_ As String = GetStringValue(Dt_AccountsAndSubAccounts.Rows(i).Item(FullRowName), "")
                Dim RowLevel_ As Integer = Convert.ToInt32(GetNumericValue(Dt_AccountsAndSubAccounts.Rows(i).Item(RowLevel), -1))


                Dim ColumnName_Array() As Object = {FullRowCode, FullRowName, RowLevel}
                Dim Value_Array() As Object = {FullRowCode_, FullRowName_, RowLevel_}

                ' Disposes the command left from the previous iteration before a new one is built;
                ' the Finally disposes only the last.
                Command.Dispose()
                Command = Build_Update_Command(TableName_, ColumnName_Array, _
                                                   Value_Array, "(" & RowID & " = @RowID)")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.CommandTimeout = 300

                Command.Parameters.AddWithValue("@" & RowID, RowID__)

                Dim RecordAffected As Integer = Command.ExecuteNonQuery()
                ' An update that affects no rows means the RowID was not found; the loop stops and
                ' Result stays False.
                If RecordAffected <= 0 Then
                    Error_ = True
                    Exit For
                End If

            Next

            ' An empty tree never enters the loop and leaves Error_ False, so that case returns
            ' True.
            If Not Error_ Then Result = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
        Finally
            Command.Dispose()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Deletes only the FA_AssetGroup row with this RowID. This method does not touch its
    ''' FA_AssetGroupPath rows or its child groups. Returns True when the command runs without an
    ''' exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Res_DELETE As Boolean = False
        Dim Com_DELETE As New SqlCommand

        Try
            Dim Cols_Name_Array() As Object = {RowID}
            Dim Values_Array() As Object = {RowID_}

            Com_DELETE = Build_Delete_Command(TableName_, Cols_Name_Array, Values_Array)
            Com_DELETE.Connection = Connection_
            Com_DELETE.Transaction = Transaction_
            Com_DELETE.CommandTimeout = 300
            Com_DELETE.ExecuteNonQuery()

            Res_DELETE = True

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Com_DELETE.Dispose()

        End Try

        Return Res_DELETE

    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns every column of the row with this RowID, read on a fresh connection outside
    ''' Transaction_. Errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dt_Search As New DataTable
        Dim DataSet1 As New DataSet
        Dim Da_Search As New SqlDataAdapter
        Dim Conn_Search As New SqlConnection(CnString)
        Dim Com_Search As New SqlCommand

        Try
            Conn_Search.Open()

            Com_Search = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Com_Search.Connection = Conn_Search
            Com_Search.CommandTimeout = 2000

            Com_Search.Parameters.AddWithValue("@RowID", RowID_)


            Da_Search.SelectCommand = Com_Search
            Da_Search.Fill(DataSet1)
        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, a failure here is rethrown. Callers such as
            ' Get_FA_AssetGroup_ID and Insert_Path therefore end up in their own Catch blocks.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Com_Search.Dispose()
            Da_Search.Dispose()
            If Conn_Search.State = ConnectionState.Open Then Conn_Search.Close()
        End Try

        ' When no row matches, the table is empty rather than Nothing, so callers check
        ' Rows.Count.
        Return DataSet1.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the direct children of FA_AssetGroup_ID_ in the current company, or the top-level
    ''' groups when FA_AssetGroup_ID_ is -1. The result adds display columns for each group: its
    ''' child count, its parent's code and name, the method caption, a rate text and the names of
    ''' the inserting and updating users. Where_ is appended to the outer query, so it must be empty
    ''' or begin with AND and refer to columns of that result.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As Enums.IsActive, ByVal FA_AssetGroup_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim Dt_Search As New DataTable
        Dim DataSet1 As New DataSet
        Dim Da_Search As New SqlDataAdapter
        Dim Conn_Search As New SqlConnection(CnString)
        Dim Com_Search As New SqlCommand

        Try
            Dim str_IsActive As String = ""
            ' Enums.IsActive.All adds no condition; the other two cases filter A.IsActive to 1 or
            ' 0.
            Select Case IsActive_
                Case Enums.IsActive.All
                    str_IsActive = ""
                Case Enums.IsActive.Active
                    str_IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    str_IsActive = "and (A.IsActive=0)"
            End Select


            Dim SqlStr_1 As String = ""
            SqlStr_1 &= "SELECT A.*" & vbCrLf
            ' A correlated count of rows whose parent is this group, which is 0 for a leaf.
            SqlStr_1 &= ",(SELECT COUNT(*) FROM FA_AssetGroup AS CountSubItems WHERE (CountSubItems.FA_AssetGroup_ID = A.RowID)) AS Count_SubItems" & vbCrLf
            SqlStr_1 &= ",AG.RowCode AS FA_AssetGroup_ID_C" & vbCrLf
            SqlStr_1 &= ",AG.RowName AS FA_AssetGroup_ID_N" & vbCrLf
            SqlStr_1 &= ",FMOD.Caption AS FA_Fix_MethodsOfDepreciation_ID_N" & vbCrLf
            ' Builds the rate text by appending a word suffix when the method ID is 1 and a
            ' percent sign when it is 2; any other method, including NULL, gives an empty string.
            SqlStr_1 &= ",CASE  " & vbCrLf
            SqlStr_1 &= "	WHEN A.FA_Fix_MethodsOfDepreciation_ID = 1 THEN CAST(A.DefaultDepreciationRate AS NVARCHAR(50)) + N' سال '" & vbCrLf
            SqlStr_1 &= "	WHEN A.FA_Fix_MethodsOfDepreciation_ID = 2 THEN CAST(A.DefaultDepreciationRate AS NVARCHAR(50)) + N' % '" & vbCrLf
            SqlStr_1 &= "	ELSE  N''" & vbCrLf
            SqlStr_1 &= "	END AS DepreciationRate" & vbCrLf

            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= "FROM FA_AssetGroup A" & vbCrLf
            SqlStr_1 &= "LEFT JOIN FA_AssetGroup AG ON A.FA_AssetGroup_ID = AG.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN FA_Fix_MethodsOfDepreciation FMOD ON A.FA_Fix_MethodsOfDepreciation_ID = FMOD.RowID" & vbCrLf

            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A -1 parent selects rows with a NULL parent, matching how Insert_ and Update_ store
            ' top-level groups.
            If FA_AssetGroup_ID_ = -1 Then
                SqlStr_1 &= "AND (A.FA_AssetGroup_ID IS NULL)" & vbCrLf
            Else
                SqlStr_1 &= "AND (A.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
            End If

            SqlStr_1 &= str_IsActive & vbCrLf


            Dim SqlStr As String = ""
            ' Dirty reads on a separate connection let this query see rows that an open
            ' Transaction_ has written but not yet committed.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so that Where_ can filter on the computed columns,
            ' such as Count_SubItems or DepreciationRate, by their aliases.
            SqlStr &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            Conn_Search.Open()

            With Com_Search
                .Connection = Conn_Search
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The parameter is always added, even when the -1 branch leaves it unused in
                    ' the SQL text.
                    .AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)
                End With

            End With

            Da_Search.SelectCommand = Com_Search
            Da_Search.Fill(DataSet1)
        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
        Finally
            Com_Search.Dispose()
            Da_Search.Dispose()
            If Conn_Search.State = ConnectionState.Open Then Conn_Search.Close()
        End Try

        Return DataSet1.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row in the same company with the same parent has this code. The
    ''' code matches as typed or in its GetFarsi or GetArabic form. A FA_AssetGroup_ID_ of -1
    ''' compares against the top-level groups. On an exception it returns False, the same answer as
    ''' for a duplicate.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal FA_AssetGroup_ID_ As Long) As Boolean

        Dim Res_Check As Boolean = False
        Dim Conn As New SqlConnection(CnString)
        Dim Com_Check As New SqlCommand


        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM FA_AssetGroup A" & vbCrLf

            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If FA_AssetGroup_ID_ = -1 Then
                SqlStr &= "AND (A.FA_AssetGroup_ID IS NULL)" & vbCrLf
            Else
                SqlStr &= "AND (A.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
            End If

            ' Matching the code as typed and in its GetFarsi and GetArabic forms makes variants of
            ' the same code count as duplicates.
            SqlStr &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            SqlStr &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            SqlStr &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            ' Excludes the row being edited. For a new row, a RowID that matches no row, such as
            ' -1, checks against every sibling.
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf


            Conn.Open()

            With Com_Check
                .Connection = Conn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowCode", RowCode_)
                    .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                    .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))
                    .AddWithValue("@RowID", RowID_)
                    .AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)
                End With

                Dim DR As Object = .ExecuteScalar()
                Dim Count_ As Long = Convert.ToInt64(GetNumericValue(DR, 0))
                ' A count of 0 is the only unique case; any positive count means a sibling already
                ' uses the code.
                If Count_ = 0 Then
                    Res_Check = True
                Else
                    Res_Check = False
                End If

            End With

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            ' The connection opened above is closed here whether or not the check succeeded.
            Com_Check = Nothing
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return Res_Check

    End Function

    ''' <summary>
    ''' Same rules as IsUnique_RowCode, applied to RowName: the scope is the same parent within the
    ''' company, the name matches as typed or in its GetFarsi and GetArabic forms, the current RowID
    ''' is excluded, and the method returns False on an error.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal FA_AssetGroup_ID_ As Long) As Boolean

        Dim Res_Check As Boolean = False
        Dim Conn As New SqlConnection(CnString)
        Dim Com_Check As New SqlCommand


        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM FA_AssetGroup A" & vbCrLf

            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If FA_AssetGroup_ID_ = -1 Then
                SqlStr &= "AND (A.FA_AssetGroup_ID IS NULL)" & vbCrLf
            Else
                SqlStr &= "AND (A.FA_AssetGroup_ID = @FA_AssetGroup_ID)" & vbCrLf
            End If

            SqlStr &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlStr &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlStr &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf


            Conn.Open()

            With Com_Check
                .Connection = Conn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@RowName", RowName_)
                    .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .AddWithValue("@RowID", RowID_)
                    .AddWithValue("@FA_AssetGroup_ID", FA_AssetGroup_ID_)
                End With

                Dim DR As Object = .ExecuteScalar()
                Dim Count_ As Long = Convert.ToInt64(GetNumericValue(DR, 0))
                If Count_ = 0 Then
                    Res_Check = True
                Else
                    Res_Check = False
                End If

            End With

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Com_Check = Nothing
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return Res_Check

    End Function

#End Region

#Region "CTE Select for Update FullRowCode"

    ''' <summary>
    ''' Returns RowID_ and all of its descendants through a recursive CTE. Each row carries a
    ''' FullRowCode and FullRowName built by joining codes and names with '-' from RowID_ downward,
    ''' its parent ID, IsActive and RowLevel. RowLevel counts from RowID_, which is level 1.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable

        Dim Dt_Search As New DataTable
        Dim DataSet1 As New DataSet
        Dim Da_Search As New SqlDataAdapter
        Dim Conn_Search As New SqlConnection(CnString)
        Dim Com_Search As New SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The CTE column list must line up in order with both SELECT lists below.
            SqlStr &= "WITH CTE (" & RowID & " , " & FullRowCode & " , " & FullRowName & " ," & FA_AssetGroup_ID & "," & IsActive & ", " & RowLevel & ")" & vbCrLf
            SqlStr &= "AS" & vbCrLf
            SqlStr &= "(" & vbCrLf

            SqlStr &= "SELECT A." & RowID & " " & vbCrLf
            ' The anchor's columns are cast to NVARCHAR(4000) because SQL Server requires the
            ' anchor and the recursive member of a CTE to have matching column types, and the
            ' recursive member produces concatenated strings.
            SqlStr &= ",CAST(A." & RowCode & " AS NVARCHAR(4000)) " & vbCrLf
            SqlStr &= ",CAST(A." & RowName & " AS NVARCHAR(4000)) " & vbCrLf

            SqlStr &= ", A." & FA_AssetGroup_ID & " " & vbCrLf
            SqlStr &= ", A." & IsActive & vbCrLf
            ' Level 1 is given to the start row, not necessarily a root, so only a call that
            ' starts at the root, as Update_FullRowCode does, yields absolute levels.
            SqlStr &= ", 1 AS " & RowLevel & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf

            SqlStr &= "WHERE (A." & RowID & " = @RowID)" & vbCrLf

            SqlStr &= "UNION ALL" & vbCrLf

            SqlStr &= "SELECT A." & RowID & " " & vbCrLf
            ' A child's full code is its parent's full code, a '-', then its own RowCode; with
            ' parent "1-02" and code "3" the result is "1-02-3".
            SqlStr &= ", CTE." & FullRowCode & " + '-' + A." & RowCode & " " & vbCrLf
            SqlStr &= ", CTE." & FullRowName & " + '-' +  A." & RowName & " " & vbCrLf

            SqlStr &= ",A." & FA_AssetGroup_ID & "" & vbCrLf
            SqlStr &= ",A." & IsActive & "" & vbCrLf

            SqlStr &= ", CTE." & RowLevel & " + 1" & vbCrLf

            SqlStr &= "FROM CTE " & vbCrLf
            ' Each recursion step adds the rows whose parent is a row already in the CTE, so it
            ' walks down the tree level by level.
            SqlStr &= "INNER JOIN dbo." & TableName_ & " A ON  CTE." & RowID & " = A." & FA_AssetGroup_ID & "" & vbCrLf

            SqlStr &= ")" & vbCrLf
            SqlStr &= "SELECT CTE.* " & vbCrLf
            SqlStr &= "FROM CTE" & vbCrLf
            SqlStr &= "" & vbCrLf


            ' The connection is never opened explicitly; SqlDataAdapter.Fill opens a closed
            ' connection for the fill and closes it again afterwards.
            With Com_Search
                .Connection = Conn_Search
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@" & RowID, RowID_)

            End With

            Da_Search.SelectCommand = Com_Search
            Da_Search.Fill(DataSet1)
        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            Throw
        Finally
            Com_Search.Dispose()
            Da_Search.Dispose()
            If Conn_Search.State = ConnectionState.Open Then Conn_Search.Close()
        End Try

        Return DataSet1.Tables(0)

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Walks parent links up from RowID_ and returns the top-level ancestor, or RowID_ itself when
    ''' it has no parent. Example: 7 has parent 4, 4 has parent 1, and 1 has none. Res_ becomes 4,
    ''' then 1; the next lookup gives -1, so the method returns 1. Select errors are not caught here
    ''' and reach the caller's Try.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long

        Dim Res_ As Long = RowID_

        Dim FA_AssetGroup_ID_ As Long = Get_FA_AssetGroup_ID(RowID_)
        ' A row without a parent, or a missing row, returns -1 here, which skips the loop and
        ' returns RowID_ unchanged.
        If FA_AssetGroup_ID_ = -1 Then GoTo Err_20170730

        Res_ = FA_AssetGroup_ID_

Get_FA_AssetGroup_ID:
        FA_AssetGroup_ID_ = Get_FA_AssetGroup_ID(FA_AssetGroup_ID_)
        If FA_AssetGroup_ID_ = -1 Then GoTo Err_20170730
        Res_ = FA_AssetGroup_ID_

Err_20170730:
        ' The loop repeats while the last lookup found a parent; Res_ always holds the highest ID
        ' found so far.
        If FA_AssetGroup_ID_ <> -1 Then GoTo Get_FA_AssetGroup_ID

        Return Res_

    End Function

    ''' <summary>
    ''' Returns the row's method ID, or -1 when the row is missing, the value is NULL or an error
    ''' occurs.
    ''' </summary>
    Public Function Get_FA_Fix_MethodsOfDepreciation_ID(ByVal RowID_ As Long) As Integer

        Dim Result As Integer = -1
        Dim Conn As New SqlConnection(CnString)
        Dim Com_Check As New SqlCommand

        Try
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.FA_Fix_MethodsOfDepreciation_ID " & vbCrLf
            SqlStr &= "FROM FA_AssetGroup A" & vbCrLf

            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Conn.Open()

            With Com_Check
                .Connection = Conn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing when no row matches; the -1 fallback passed to
                ' GetNumericValue is what the method then returns.
                Result = Convert.ToInt32(GetNumericValue(.ExecuteScalar(), -1))

            End With

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_MethodsOfDepreciation_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_FA_Fix_MethodsOfDepreciation_ID"
        Finally
            Com_Check = Nothing
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the row's default rate, or -1 when the row is missing, the value is NULL or an error
    ''' occurs.
    ''' </summary>
    Public Function Get_DefaultDepreciationRate(ByVal RowID_ As Long) As Decimal

        Dim Result As Decimal = -1
        Dim Conn As New SqlConnection(CnString)
        Dim Com_Check As New SqlCommand

        Try
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.DefaultDepreciationRate " & vbCrLf
            SqlStr &= "FROM FA_AssetGroup A" & vbCrLf

            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Conn.Open()

            With Com_Check
                .Connection = Conn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@RowID", RowID_)

                ' The result is assigned to a Decimal, so a fractional rate comes back unrounded.
                Result = GetNumericValue(.ExecuteScalar(), -1)

            End With

        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_DefaultDepreciationRate"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_DefaultDepreciationRate"
        Finally
            Com_Check = Nothing
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the row's parent ID, or -1 when the row is missing or has no parent.
    ''' Get_MostUpperRowID and the -1 conventions elsewhere rely on this -1.
    ''' </summary>
    Public Function Get_FA_AssetGroup_ID(ByVal RowID_ As Long) As Long

        Dim Res_Check As Long = -1
        Dim Dt_Check As DataTable

        Dt_Check = Select_By_RowID(RowID_)
        If Dt_Check.Rows.Count > 0 Then
            ' The -1 fallback covers a NULL parent, so top-level groups report -1.
            Dim FA_AssetGroup_ID_ As Long = Convert.ToInt64(GetNumericValue(Dt_Check.Rows(0).Item(FA_AssetGroup_ID), -1))
            If FA_AssetGroup_ID_ <> -1 Then Res_Check = FA_AssetGroup_ID_
        End If

        Return Res_Check

    End Function

#End Region

#Region "Insert_Path"

    ''' <summary>
    ''' Writes one FA_AssetGroupPath row for the group itself and one for each ancestor, each with
    ''' that row's RowLevel. Example: group 9 is at level 3, its parent 5 is at level 2, and 5's
    ''' parent 2 is at level 1. The calls are Insert_(9,3,9), Insert_(9,2,5) and Insert_(9,1,2). It
    ''' returns True only when every insert succeeds.
    ''' </summary>
    Private Function Insert_Path(ByVal FA_AssetGroup_ID_ As Long) As Boolean

        Dim Res_ As Boolean = False

        Try
            ' The path object shares this instance's transaction, so its rows commit or roll back
            ' together with the group rows.
            Dim OBJ_Path As New FA_AssetGroupPath(Transaction_, Connection_)

            Dim FA_AssetGroup_ID_Check As Long = -1
            Dim RowLevel_Check As Integer = -1
            Dim Dt_Check As DataTable

            ' RowLevel must already be set, which is why Insert_ and Update_ call
            ' Update_FullRowCode first.
            Dt_Check = Select_By_RowID(FA_AssetGroup_ID_)
            If Dt_Check.Rows.Count > 0 Then
                FA_AssetGroup_ID_Check = Convert.ToInt64(GetNumericValue(Dt_Check.Rows(0).Item(FA_AssetGroup_ID), -1))
                RowLevel_Check = Convert.ToInt32(GetNumericValue(Dt_Check.Rows(0).Item(RowLevel), -1))
            End If

            Dim UniqueIdentifierValue_ As String = Get_UniqueIdentifier().ToString()
            ' The group's own path row passes its own ID as the third argument, together with its
            ' own level.
            If Not OBJ_Path.Insert_(FA_AssetGroup_ID_, RowLevel_Check, FA_AssetGroup_ID_, UniqueIdentifierValue_) Then Exit Try

            ' Jumps to the loop test, which decides whether there is a parent to visit.
            GoTo Err_20170812

Insert_FA_AssetGroup_ID_Check:

            Dt_Check = Nothing
            ' Reads the current ancestor to get its ID and level, and its parent ID for the next
            ' round.
            Dt_Check = Select_By_RowID(FA_AssetGroup_ID_Check)

            Dim RowID_Check As Long = -1

            If Dt_Check.Rows.Count > 0 Then
                RowID_Check = Convert.ToInt64(GetNumericValue(Dt_Check.Rows(0).Item(RowID), -1))

                FA_AssetGroup_ID_Check = Convert.ToInt64(GetNumericValue(Dt_Check.Rows(0).Item(FA_AssetGroup_ID), -1))
                RowLevel_Check = Convert.ToInt32(GetNumericValue(Dt_Check.Rows(0).Item(RowLevel), -1))
            End If

            UniqueIdentifierValue_ = Get_UniqueIdentifier().ToString()
            ' Each ancestor row keeps the original group ID as the first argument and adds the
            ' ancestor's level and RowID.
            If Not OBJ_Path.Insert_(FA_AssetGroup_ID_, RowLevel_Check, RowID_Check, UniqueIdentifierValue_) Then Exit Try

Err_20170812:
            ' The loop continues while the row just read has a parent; a top-level row yields -1
            ' and ends it.
            If FA_AssetGroup_ID_Check > -1 Then GoTo Insert_FA_AssetGroup_ID_Check

            ' Reached only when every insert succeeded; an Exit Try above leaves Res_ False.
            Res_ = True


        Catch db_ex As SqlException
            Err_.ErrDesc = db_ex.Message
            Err_.ErrNumber = Err.Number & "/" & db_ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_Path"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_Path"
        End Try

        Return Res_

    End Function

#End Region


End Class
End Namespace
