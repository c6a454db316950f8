Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Text
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace CommodityManagement
Public Class CM_GoodCategory
    ''' <summary>
    ''' Prefixed to a method name to fill Err_.ErrRutine, so each recorded error names the class and
    ''' the routine that caught it.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodCategory."

#Region " CM_GoodCategory Table "
    ''' <summary>
    ''' Name of the category table. Each constant below is one of its column names, used when
    ''' building commands and when reading DataRows.
    ''' </summary>
    Public Const TableName_ As String = "CM_GoodCategory"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Column holding the parent category's RowID. Top-level categories store NULL here, and the
    ''' methods below take and return that case as -1.
    ''' </summary>
    Public Const CM_GoodCategory_ID As String = "CM_GoodCategory_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"
    ''' <summary>
    ''' FullRowCode, FullRowName and RowLevel are never passed in by callers. Update_FullRowCode
    ''' recomputes them from the parent chain after each insert or update.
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
    Public Const RowUpdateVersion As String = "RowUpdateVersion"


    ''' <summary>
    ''' Written on insert and then used to find the new row again, because the insert command
    ''' returns no RowID to this class.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

    ''' <summary>
    ''' The write methods run their commands on this transaction and on Connection. The select and
    ''' uniqueness methods ignore both and open their own connection from PublicVariables.CnString.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Takes the open transaction and its connection, which Insert_, Update_, Update_FullRowCode,
    ''' Delete_ and Insert_Path all use.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing, which the select and uniqueness methods can
    ''' work with. Set both properties before calling any write method.
    ''' </summary>
    Public Sub New()

    End Sub

#Region " Insert - Update - Delete "
    ''' <summary>
    ''' Inserts one category, recomputes the full codes of its whole tree, then writes its ancestor
    ''' chain into CM_GoodCategoryPath. Returns True only if all three steps succeed; on failure it
    ''' records the error in Err_ instead of throwing. A False result can come after the INSERT has
    ''' already run, so the caller's transaction then holds a partly written row.
    ''' </summary>
    Public Function Insert_(ByVal CM_GoodCategory_ID_ As Object, ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim blnResult As Boolean = False

        Dim SqlCmd As SqlCommand = New SqlCommand()

        Try
            ' A parent of -1 marks a top-level category and is stored as NULL.
            If CM_GoodCategory_ID_ = -1 Then
                CM_GoodCategory_ID_ = DBNull.Value
            End If


            Dim InsertedBy_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID

            ' The sort key is rebuilt from RowCode, with a width argument of 10, on every insert
            ' and update, so it always follows the current code.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            ' Insert date and time come from the client's clock as formatted strings, stored in
            ' FDateInsert and FTimeInsert.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Values are matched to these names by position. The company RowID goes into
            ' GN_Company_ID and the current user's RowID goes into InsertedBy.
            Dim ColumnNames_() As Object = {GN_Company_ID, CM_GoodCategory_ID, RowCode, RowCodeSort, RowName, _
                                            UniqueIdentifierValue, _
                                            RowDesc, InsertedBy, FDateInsert, FTimeInsert}

            Dim ColumnValues_() As Object = {InsertedBy_, CM_GoodCategory_ID_, RowCode_, RowCodeSort_, RowName_, _
                                             UniqueIdentifierValue_, _
                                             RowDesc_, UpdatedBy_, FDateInsert_, FTimeInsert_}

            SqlCmd = Build_Insert_Command(TableName_, ColumnNames_, ColumnValues_)

            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300
            SqlCmd.ExecuteNonQuery()


            ' The new RowID is found through the unique identifier written above, so
            ' UniqueIdentifierValue_ must not already exist in the table.
            Dim RowID_ As Long = CLng(General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_))
            ' Must run before Insert_Path, which reads the RowLevel this step writes for the new
            ' row and its ancestors.
            If Update_FullRowCode(RowID_) = False Then
                Exit Try
            End If

            If Insert_Path(RowID_) = False Then
                Exit Try
            End If

            blnResult = True
        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            SqlCmd.Dispose()
        End Try


        Return blnResult
    End Function

    ''' <summary>
    ''' Updates the row, rewrites the full codes of its whole tree, then rebuilds the path rows of
    ''' the row and of every descendant, because a changed parent or code alters the ancestor chain
    ''' of the whole subtree. Returns False, with details in Err_, on any failure.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal CM_GoodCategory_ID_ As Object, ByVal RowCode_ As String, _
                            ByVal RowName_ As String, ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim blnResult As Boolean = False
        Dim SqlCmd As SqlCommand = New SqlCommand()

        Try
            If CM_GoodCategory_ID_ = -1 Then
                CM_GoodCategory_ID_ = DBNull.Value
            End If

            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Each of these two values is the <<Sql_Keyword>> prefix followed by a SQL expression
            ' (server time, and the stored version plus one) rather than a literal value.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnNames_() As Object = {CM_GoodCategory_ID, RowCode, RowCodeSort, RowName, IsActive, _
                                            RowDesc, UpdatedBy, _
                                            FDateUpdate, FTimeUpdate, _
                                            UpdateServerDateTime, RowUpdateVersion}

            Dim ColumnValues_() As Object = {CM_GoodCategory_ID_, RowCode_, RowCodeSort_, RowName_, IsActive_, _
                                             RowDesc_, UpdatedBy_, _
                                             FDateUpdate_, FTimeUpdate_, _
                                             UpdateServerDateTime_, RowUpdateVersion_}

            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, ColumnValues_, "(RowID = @RowID)")

            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300
            ' The row is matched through @RowID, added here because Build_Update_Command receives
            ' only the condition text.
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            SqlCmd.ExecuteNonQuery()


            If Update_FullRowCode(RowID_) = False Then
                Exit Try
            End If
            ' The tree query starts at RowID_ itself, so this loop covers the edited row and all
            ' its descendants. Each one's old path rows are deleted before Insert_Path writes the
            ' new chain. Example: moving row 3 under another parent rebuilds the paths of row 3
            ' and of its children, whose ancestors changed too.
            For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                ' The previous command is disposed before the variable is reused for the next
                ' delete.
                SqlCmd.Dispose()
                SqlCmd = SQL_Builder.Build_Delete_Command(CM_GoodCategoryPath.TableName_, {CM_GoodCategoryPath.CM_GoodCategory_ID}, {Row_(RowID)})
                SqlCmd.Connection = Connection_
                SqlCmd.Transaction = Transaction_
                SqlCmd.ExecuteNonQuery()
                If Insert_Path(Row_(RowID)) = False Then
                    Exit Try
                End If
            Next

            blnResult = True
        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SqlCmd.Dispose()
        End Try


        Return blnResult
    End Function

    ''' <summary>
    ''' Recomputes FullRowCode, FullRowName and RowLevel for every row in the tree that contains
    ''' RowID_, starting from its topmost ancestor, so siblings and cousins are rewritten too.
    ''' Returns True when every UPDATE changes a row, which includes the case where the tree query
    ''' returns no rows. It stops and returns False at the first UPDATE that affects none.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
        Dim blnResult As Boolean = False
        Dim blnFlagExcep As Boolean = False
        Dim SqlCmd As SqlCommand = New SqlCommand()

        Try
            ' The recursive query only walks downward, so it must begin at the root for every row
            ' to get its complete prefix.
            Dim MostUpperRowID_ As Long = Get_MostUpperRowID(RowID_)
            Dim FullRowCodeTable_ As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)

            Dim iCount As Integer = FullRowCodeTable_.Rows.Count - 1

            For i As Integer = 0 To iCount
                ' Values come from the tree query's rows; a null RowID or RowLevel reads as -1
                ' through the default.
                Dim RowID__ As Long = Convert.ToInt64(WelmeviaValidation.GetNumericValue(FullRowCodeTable_.Rows(i)(RowID), -1))
                Dim FullRowCode_ As String = WelmeviaValidation.GetStringValue(FullRowCodeTable_.Rows(i)(FullRowCode), "")
                Dim FullRowName_ As String = WelmeviaValidation.GetStringValue(FullRowCodeTable_.Rows(i)(FullRowName), "")
                Dim RowLevel_ As Integer = Convert.ToInt32(WelmeviaValidation.GetNumericValue(FullRowCodeTable_.Rows(i)(RowLevel), -1))

                Dim ColumnNames_() As Object = {FullRowCode, FullRowName, RowLevel}
                Dim ColumnValues_() As Object = {FullRowCode_, FullRowName_, RowLevel_}

                SqlCmd.Dispose()
                SqlCmd = SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, ColumnValues_, "(RowID = @RowID)")
                SqlCmd.Connection = Connection_
                SqlCmd.Transaction = Transaction_
                SqlCmd.CommandTimeout = 300
                SqlCmd.Parameters.AddWithValue("@RowID", RowID__)
                Dim nResult As Integer = SqlCmd.ExecuteNonQuery()
                ' Zero rows affected means no row has that RowID any more. The loop stops without
                ' updating the remaining rows.
                If nResult <= 0 Then
                    blnFlagExcep = True
                    Exit For
                End If
            Next
            If blnFlagExcep = False Then
                blnResult = True
            End If


        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
        Finally
            SqlCmd.Dispose()
        End Try


        Return blnResult
    End Function

    ''' <summary>
    ''' Removes only the row with this RowID. Its CM_GoodCategoryPath rows and any child categories
    ''' are not touched by this method.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim blnResult As Boolean = False
        Dim cmm As SqlCommand = New SqlCommand()
        Try
            Dim ColumnNames_() As Object = {RowID}
            Dim ColumnValues_() As Object = {RowID_}

            cmm = Build_Delete_Command(TableName_, ColumnNames_, ColumnValues_)

            cmm.Connection = Connection_
            cmm.Transaction = Transaction_
            cmm.CommandTimeout = 300
            cmm.ExecuteNonQuery()
            blnResult = True
        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmm.Dispose()
        End Try

        Return blnResult
    End Function
#End Region

#Region " Select "

    ''' <summary>
    ''' Reads one row on its own connection, outside Transaction; a missing RowID gives a table with
    ''' no rows. Errors are recorded in Err_ and then rethrown, unlike in the write methods.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable
        Dim ds As Data.DataSet = New Data.DataSet()
        Dim dp As SqlDataAdapter = New SqlDataAdapter()
        Dim cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim cmm As SqlCommand = New SqlCommand()

        Try
            cn.Open()

            cmm = Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            cmm.Connection = cn
            cmm.CommandTimeout = 2000
            cmm.Parameters.AddWithValue("@RowID", RowID_)
            dp.SelectCommand = cmm
            dp.Fill(ds)

        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmm.Dispose()
            dp.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's categories that have the given parent (-1 for top-level ones).
    ''' Each row also carries a count of its direct children, the parent's code and name, and the
    ''' names of the inserting and updating users. Returns an empty table when the query fails.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As Enums.IsActive, _
    ByVal CM_GoodCategory_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds As Data.DataSet = New Data.DataSet()
        Dim dp As SqlDataAdapter = New SqlDataAdapter()
        Dim cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim cmd As SqlCommand = New SqlCommand()
        Dim sb As StringBuilder = New StringBuilder()
        Try

            ' This local shadows the IsActive column constant inside this method. It holds the
            ' extra filter text, which stays empty for All_.
            Dim IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All_
                    IsActive = ""
                Case Enums.IsActive.Yes
                    IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActive = "and (A.IsActive=0)"
            End Select
            Dim SelectQuery_ As String = ""
            SelectQuery_ &= "SELECT A.*" & vbCrLf
            SelectQuery_ &= ",(SELECT COUNT(*) FROM CM_GoodCategory AS CountSubItems WHERE (CountSubItems.CM_GoodCategory_ID = A.RowID)) AS Count_SubItems" & vbCrLf
            SelectQuery_ &= ",GC.RowCode AS CM_GoodCategory_ID_C" & vbCrLf
            SelectQuery_ &= ",GC.RowName AS CM_GoodCategory_ID_N" & vbCrLf
            SelectQuery_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SelectQuery_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SelectQuery_ &= "FROM CM_GoodCategory A" & vbCrLf
            SelectQuery_ &= "LEFT JOIN CM_GoodCategory GC ON A.CM_GoodCategory_ID = GC.RowID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            SelectQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' With -1 the parent filter becomes IS NULL, and the @CM_GoodCategory_ID parameter
            ' added below goes unused.
            If CM_GoodCategory_ID_ = -1 Then
                SelectQuery_ &= "AND (A.CM_GoodCategory_ID IS NULL)" & vbCrLf
            Else
                SelectQuery_ &= "AND (A.CM_GoodCategory_ID = @CM_GoodCategory_ID)" & vbCrLf
            End If
            SelectQuery_ &= IsActive & vbCrLf

            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT * FROM " & vbCrLf
            ' The query is wrapped as derived table Q so Where_ and SortFileds_ can name computed
            ' columns such as Count_SubItems and CM_GoodCategory_ID_N. Where_ is appended after
            ' WHERE (1=1), so it must begin with AND or OR, or be empty.
            Query_ &= "(" & SelectQuery_ & ")Q" & vbCrLf
            Query_ &= "WHERE (1=1) " & vbCrLf
            Query_ &= Where_ & vbCrLf

            ' An empty or blank SortFileds_ leaves the rows in no set order.
            If SortFileds_.Trim.Length > 0 Then
                Query_ &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            Query_ &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text

            cmd.CommandText = Query_
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
            End With

            dp.SelectCommand = cmd

            dp.Fill(ds)

        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_"
        Finally
            cmd.Dispose()
            dp.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        ' The dataset has no table when an exception stopped the fill.
        If ds.Tables.Count = 0 Then
            Return New DataTable()
        End If
        Return ds.Tables(0)
    End Function

    Public Function Get_RowLevel() As DataTable
        Dim ds As Data.DataSet = New Data.DataSet()

        Return ds.Tables(0)
    End Function
#End Region

#Region " Utility "
    ''' <summary>
    ''' True when no other row of the current company under the same parent (-1 meaning top level)
    ''' has this code. The code is compared as given and in its GetFarsi and GetArabic forms, so a
    ''' match on any of the three counts. RowID_ is excluded, so an edited row does not clash with
    ''' itself. Any error also yields False, which reads the same as not unique.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal CM_GoodCategory_ID_ As Long) As Boolean

        Dim blnResult As Boolean = False
        Dim cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim cmm As SqlCommand = New SqlCommand()

        Try
            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM CM_GoodCategory A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If CM_GoodCategory_ID_ = -1 Then
                Query_ &= "AND (A.CM_GoodCategory_ID IS NULL)" & vbCrLf
            Else
                Query_ &= "AND (A.CM_GoodCategory_ID = @CM_GoodCategory_ID)" & vbCrLf
            End If
            Query_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            ' For a new row, pass a RowID_ that no existing row has.
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= vbCrLf

            cn.Open()
            cmm.Connection = cn
            cmm.CommandTimeout = 2000
            cmm.CommandType = CommandType.Text

            cmm.CommandText = Query_
            With cmm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaValidation.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaValidation.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
            End With

            ' A null scalar counts as zero matches.
            Dim nResultCount_ As Long = Convert.ToInt64(WelmeviaValidation.GetNumericValue(cmm.ExecuteScalar(), 0))
            If nResultCount_ <> 0 Then
                blnResult = False
            Else
                blnResult = True
            End If

        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            cmm = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode, applied to RowName among the siblings under the same parent.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal CM_GoodCategory_ID_ As Long) As Boolean

        Dim blnResult As Boolean = False
        Dim cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim cmm As SqlCommand = New SqlCommand()

        Try
            Dim Query_ As String = ""

            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM CM_GoodCategory A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If CM_GoodCategory_ID_ = -1 Then
                Query_ &= "AND (A.CM_GoodCategory_ID IS NULL)" & vbCrLf
            Else
                Query_ &= "AND (A.CM_GoodCategory_ID = @CM_GoodCategory_ID)" & vbCrLf
            End If
            Query_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= vbCrLf

            cn.Open()
            cmm.Connection = cn
            cmm.CommandTimeout = 2000
            cmm.CommandType = CommandType.Text

            cmm.CommandText = Query_
            With cmm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@CM_GoodCategory_ID", CM_GoodCategory_ID_)
            End With

            Dim nResultCount_ As Long = Convert.ToInt64(WelmeviaValidation.GetNumericValue(cmm.ExecuteScalar(), 0))
            If nResultCount_ <> 0 Then
                blnResult = False
            Else
                blnResult = True
            End If

        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            cmm = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Returns RowID_ and all its descendants, with FullRowCode, FullRowName and RowLevel built by
    ''' a recursive CTE. Example: root 01 Food, child 02 Dairy and grandchild 05 Milk give 01 / Food
    ''' / 1, then 01-02 / Food-Dairy / 2, then 01-02-05 / Food-Dairy-Milk / 3. Errors are rethrown
    ''' after being recorded in Err_.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As System.Data.DataTable
        Dim ds As Data.DataSet = New Data.DataSet()
        Dim dp As SqlDataAdapter = New SqlDataAdapter()
        Dim cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim cmm As SqlCommand = New SqlCommand()

        Try
            Dim Query_ As String = ""

            ' This runs on a new connection. READ UNCOMMITTED lets it read rows written but not
            ' yet committed under Transaction_, such as those Insert_ and Update_ have just
            ' written.
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,CM_GoodCategory_ID,IsActive, RowLevel)" & vbCrLf
            Query_ &= "AS" & vbCrLf
            Query_ &= "(" & vbCrLf
            Query_ &= "SELECT A.RowID " & vbCrLf
            ' The anchor casts to NVARCHAR(4000) so its column types match the concatenated values
            ' of the recursive part, as a recursive CTE joined by UNION ALL requires.
            Query_ &= ",CAST(A.RowCode AS NVARCHAR(4000)) " & vbCrLf
            Query_ &= ",CAST(A.RowName AS NVARCHAR(4000)) " & vbCrLf
            Query_ &= ", A.CM_GoodCategory_ID " & vbCrLf
            Query_ &= ", A.IsActive" & vbCrLf
            Query_ &= ", 1 AS RowLevel" & vbCrLf
            Query_ &= "FROM CM_GoodCategory A" & vbCrLf
            Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query_ &= "UNION ALL" & vbCrLf
            Query_ &= "SELECT A.RowID " & vbCrLf
            Query_ &= ", CTE.FullRowCode + '-' + A.RowCode " & vbCrLf
            Query_ &= ", CTE.FullRowName + '-' +  A.RowName " & vbCrLf
            Query_ &= ",A.CM_GoodCategory_ID" & vbCrLf
            Query_ &= ",A.IsActive" & vbCrLf
            Query_ &= ", CTE.RowLevel + 1" & vbCrLf
            Query_ &= "FROM CTE " & vbCrLf
            ' Each step joins children on their parent column and adds one level. Rows not
            ' reachable from @RowID are never returned.
            Query_ &= "INNER JOIN dbo.CM_GoodCategory A ON  CTE.RowID = A.CM_GoodCategory_ID" & vbCrLf
            Query_ &= ")" & vbCrLf
            Query_ &= "SELECT CTE.* " & vbCrLf
            Query_ &= "FROM CTE" & vbCrLf
            Query_ &= vbCrLf
            cn.Open()

            cmm.Connection = cn
            cmm.CommandTimeout = 2000
            cmm.CommandType = CommandType.Text

            cmm.CommandText = Query_
            With cmm
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            dp.SelectCommand = cmm

            dp.Fill(ds)
        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            Throw
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            Throw
        Finally
            cmm.Dispose()
            dp.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Climbs parent links one row at a time until it reaches a row with no parent, and returns
    ''' that row's RowID. Example: 7 has parent 3, 3 has parent 1 and 1 has none, so the result is
    ''' 1. A row with no parent, or a RowID not found, returns RowID_ itself. Each step runs a
    ''' separate query.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
        Dim ResultRowID_ As Long = RowID_

        Dim SubRowID_ As Long = Get_CM_GoodCategory_ID(RowID_)
        If SubRowID_ = -1 Then
            Return ResultRowID_
        Else
            ResultRowID_ = SubRowID_
        End If

        While SubRowID_ <> -1
            SubRowID_ = Get_CM_GoodCategory_ID(SubRowID_)
            If SubRowID_ <> -1 Then
                ResultRowID_ = SubRowID_
            End If
        End While

        Return ResultRowID_
    End Function

    ''' <summary>
    ''' Returns the parent RowID of the given row, or -1 when the row is missing or its parent
    ''' column reads as -1.
    ''' </summary>
    Public Function Get_CM_GoodCategory_ID(ByVal RowID_ As Long) As Long
        Dim RowResultID_ As Long = -1

        Dim ValueIDDatatable_ As DataTable = Select_By_RowID(RowID_)

        If ValueIDDatatable_.Rows.Count > 0 Then
            ' The -1 default stands for an empty parent column, matching the -1 convention the
            ' other methods use for top level.
            Dim nResulRowID As Long = Convert.ToInt64(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(CM_GoodCategory_ID), -1))
            If nResulRowID <> -1 Then
                RowResultID_ = nResulRowID
            End If
        End If

        Return RowResultID_
    End Function

    ''' <summary>
    ''' Writes one CM_GoodCategoryPath row for the category itself and one for each ancestor, each
    ''' carrying that node's RowLevel and RowID. Example: row 7 at level 3, under row 3 at level 2,
    ''' under row 1 at level 1, gives (7, 3, 7), (7, 2, 3) and (7, 1, 1). Relies on the RowLevel
    ''' values already written by Update_FullRowCode.
    ''' </summary>
    Private Function Insert_Path(ByVal CM_GoodCategory_ID_ As Long) As Boolean
        Dim blnResult As Boolean = False
        Try
            ' Built with this object's transaction and connection, so the path rows are written in
            ' the same transaction as the category.
            Dim CM_GoodCategoryPath_ As New CM_GoodCategoryPath(Transaction_, Connection_)

            Dim MainRowID_ As Long = -1
            Dim MainLevel_ As Integer = -1
            Dim ValueIDDatatable_ As DataTable = Select_By_RowID(CM_GoodCategory_ID_)
            If ValueIDDatatable_.Rows.Count > 0 Then
                MainRowID_ = Convert.ToInt64(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(CM_GoodCategory_ID), -1))
                MainLevel_ = Convert.ToInt32(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(RowLevel), -1))
            End If


            Dim Str_UniqueIdentifierValue_ As String = General.Functions.Get_UniqueIdentifier().ToString

            ' The first path row is the category as its own entry, at its own level.
            If CM_GoodCategoryPath_.Insert_(CM_GoodCategory_ID_, _
             MainLevel_, CM_GoodCategory_ID_, _
             Str_UniqueIdentifierValue_) = False Then
                Exit Try
            End If

            ' Each pass reads the current ancestor, takes its RowID and level for the next path
            ' row, and moves on to its parent.
            While MainRowID_ > -1
                ValueIDDatatable_ = Nothing
                ValueIDDatatable_ = Select_By_RowID(MainRowID_)
                Dim SubRowID_ As Long = -1
                If ValueIDDatatable_.Rows.Count > 0 Then
                    SubRowID_ = Convert.ToInt64(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(RowID), -1))
                    ' Parent of the ancestor just read; a value of -1 at the root ends the loop
                    ' after this pass's insert.
                    MainRowID_ = Convert.ToInt64(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(CM_GoodCategory_ID), -1))
                    MainLevel_ = Convert.ToInt32(WelmeviaValidation.GetNumericValue(ValueIDDatatable_.Rows(0)(RowLevel), -1))
                End If
                Str_UniqueIdentifierValue_ = General.Functions.Get_UniqueIdentifier().ToString

                If CM_GoodCategoryPath_.Insert_(CM_GoodCategory_ID_, _
                MainLevel_, SubRowID_, _
                Str_UniqueIdentifierValue_) = False Then
                    Exit Try
                End If

            End While


            blnResult = True
        Catch SqlExcep As SqlException
            Err_.ErrDesc = SqlExcep.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_Path"
        Catch Excep As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_Path"
        End Try

        Return blnResult
    End Function

#End Region

End Class
End Namespace
