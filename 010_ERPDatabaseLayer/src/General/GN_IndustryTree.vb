Imports ERP_Common.PublicVariables
Imports ERP_Common.Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL

Namespace General
Public Class GN_IndustryTree

    ''' <summary>
    ''' Prefix for the ErrRutine value written to Err_, so a recorded error names this class
    ''' followed by the failing method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_IndustryTree."
    Public Const TableName_ As String = "GN_IndustryTree"


    '------Select And Insert And Update And Delete-------------




    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants for GN_IndustryTree, used both to build the SQL and to read fields out
    ''' of returned DataRows; RowID and GN_IndustryTree_ID are what link each row to its parent in
    ''' the same table.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_IndustryTree_ID As String = "GN_IndustryTree_ID"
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

    ''' <summary>
    ''' Caller-supplied connection and transaction used by Insert_, Update_, Update_FullRowCode,
    ''' Delete_ and Insert_Path, so their writes join one unit of work. The read methods open their
    ''' own connection from CnString instead.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor before calling any write method; the parameterless one leaves
    ''' Transaction_ and Connection_ as Nothing.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one node, then fills in its derived columns and its path rows. Like the other write
    ''' methods, it returns False instead of throwing and leaves the error text in Err_. The caller
    ''' should roll back Transaction_ on False, because the row may already be written.
    ''' </summary>
    Public Function Insert_(ByVal GN_IndustryTree_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' -1 is the value this class uses for "no parent": it is stored as NULL, which makes
            ' the node a root. Select_All_ and the uniqueness checks read -1 the same way, as IS
            ' NULL.
            If GN_IndustryTree_ID_ = -1 Then GN_IndustryTree_ID_ = DBNull.Value

            Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID
            ' RowCodeSort is computed here from RowCode on every insert and update, so it is never
            ' taken from the caller.
            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim InsertedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            Dim FieldsName_() As Object = {GN_Company_ID, GN_IndustryTree_ID, RowCode, RowCodeSort, RowName _
            , UniqueIdentifierValue, RowDesc, InsertedBy _
            , FDateInsert, FTimeInsert}

            Dim FieldsVlue_() As Object = {GN_Company_ID_, GN_IndustryTree_ID_, RowCode_, RowCodeSort_, RowName_ _
           , UniqueIdentifierValue_, RowDesc_, InsertedBy_ _
           , FDateInsert_, FTimeInsert_}

            Command_ = Build_Insert_Command(TableName_, FieldsName_, FieldsVlue_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()

            ' The new RowID is found by the unique identifier the caller supplied, so that value
            ' must be new for each insert.
            Dim NewRowID_ As Int64 = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)
            ' Order matters here: Update_FullRowCode stores RowLevel, and Insert_Path reads
            ' RowLevel to build the path rows.
            If Update_FullRowCode(NewRowID_) = False Then Exit Try

            If Insert_Path(NewRowID_) = False Then Exit Try
            ReturnValue = True

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"

            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"

            End With
        Finally
            Command_.Dispose()

        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Rewrites one node. Because RowCode, RowName or the parent may have changed, it then rebuilds
    ''' the derived columns and the path rows of the node and all of its descendants.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal GN_IndustryTree_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try
            ' The same -1 to NULL rule as in Insert_: passing -1 moves the node to root level.
            If GN_IndustryTree_ID_ = -1 Then GN_IndustryTree_ID_ = DBNull.Value

            Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are SQL text rather than data: the server's current time, and the
            ' stored version plus one. Both carry the <<Sql_Keyword>> prefix that
            ' Build_Update_Command receives.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim FieldsName_() As Object = {GN_IndustryTree_ID, RowCode, RowCodeSort, RowName, IsActive, RowDesc _
            , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim FieldsVlue_() As Object = {GN_IndustryTree_ID_, RowCode_, RowCodeSort_, RowName_, IsActive_, RowDesc_ _
            , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            Command_ = Build_Update_Command(TableName_, FieldsName_, FieldsVlue_, "(RowID = @RowID)")

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()

            ' The full codes are refreshed for the whole tree under the node's topmost ancestor
            ' before the path rows are rebuilt, so Insert_Path reads the new RowLevel values.
            If Update_FullRowCode(RowID_) = False Then Exit Try
            ' The subtree query starts at RowID_ itself, so the edited node and each descendant
            ' get their GN_IndustryTreePath rows deleted and written again. Only the RowID of each
            ' returned row is used here.
            For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                Command_ = Build_Delete_Command(GN_IndustryTreePath.TableName_, {GN_IndustryTreePath.GN_IndustryTree_ID}, {Row_(RowID)})
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.ExecuteNonQuery()
                If Insert_Path(Row_(RowID)) = False Then Exit Try
            Next
            ReturnValue = True

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Recomputes FullRowCode, FullRowName and RowLevel for every row in the tree that contains
    ''' RowID_. It first climbs to the topmost ancestor, so the levels and joined codes are
    ''' absolute. For example, root "1" with child "2" and grandchild "5" gives the grandchild
    ''' "1-2-5" at level 3.
    ''' </summary>
    Public Function Update_FullRowCode(ByVal RowID_ As Int64) As Boolean
        Dim ReturnValue As Boolean = False

        Dim HasError As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Dim MostUpperRowID_ As Int64 = Get_MostUpperRowID(RowID_)
            Dim Table_ As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)

            For i As Int32 = 0 To Table_.Rows.Count - 1
                Dim CurrRowID_ As Int64 = GetNumericValue(Table_.Rows(i)(RowID), -1)
                Dim CurrFullRowCode_ As String = GetStringValue(Table_.Rows(i)(FullRowCode), "")
                Dim CurrFullRowName_ As String = GetStringValue(Table_.Rows(i)(FullRowName), "")
                Dim CurrRowLevel_ As Int32 = GetNumericValue(Table_.Rows(i)(RowLevel), -1)

                Dim FieldsName_() As Object = {FullRowCode, FullRowName, RowLevel}
                Dim FieldsVlue_() As Object = {CurrFullRowCode_, CurrFullRowName_, CurrRowLevel_}
                Command_ = Build_Update_Command(TableName_, FieldsName_, FieldsVlue_, _
                "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                Command_.Parameters.AddWithValue("@RowID", CurrRowID_)
                ' An update that matches no row marks the run as failed and stops the loop, so the
                ' method returns False.
                If Command_.ExecuteNonQuery < 1 Then HasError = True : Exit For
            Next


            If HasError = False Then
                ReturnValue = True
            End If

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_FullRowCode"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_FullRowCode"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Removes only the row whose RowID matches. Child rows and GN_IndustryTreePath rows are not
    ''' touched here.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim ReturnValue As Boolean = False

        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim FieldsName_() As Object = {RowID}
            Dim FieldsVlue_() As Object = {RowID_}

            Command_ = Build_Delete_Command(TableName_, FieldsName_, FieldsVlue_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()


            ReturnValue = True

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command_.Dispose()
        End Try
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads one row on a fresh connection, outside Transaction_. An unknown RowID gives an empty
    ''' table. Unlike the write methods, it records the error in Err_ and then rethrows it.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable


        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Connection_.Open()
            Command_ = Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000

            Command_.Parameters.AddWithValue("@RowID", RowID_)


            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)


        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the direct children of one parent (-1 means root rows) for the current company,
    ''' filtered by IsActive_. Each row also carries a Count_SubItems column, the parent's code and
    ''' name as GN_IndustryTree_ID_C and GN_IndustryTree_ID_N, and the names of the inserting and
    ''' updating users.
    ''' </summary>
    Public Function Select_All_(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_IndustryTree_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try

            Dim Str_IsActive As String = ""
            ' All adds no filter; the other two values add a condition that is joined with AND.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    Str_IsActive = ""
                Case ERP_Common.Enums.IsActive.YesActive
                    Str_IsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.NoActive
                    Str_IsActive = "and (A.IsActive=0)"
            End Select


            Dim Str_Select As String = ""
            Str_Select += "SELECT A.*" & vbCrLf
            ' Counts direct children only, meaning rows whose parent is A. This value tells the
            ' caller whether a node can be expanded.
            Str_Select += ",(SELECT COUNT(*) FROM " & TableName_ & " AS CountSubItems WHERE (CountSubItems.GN_IndustryTree_ID = A.RowID)) AS Count_SubItems" & vbCrLf

            'Optional Lookup Fields

            Str_Select += ",GC." & RowCode & " AS " & GN_IndustryTree_ID & "_C" & vbCrLf
            Str_Select += ",GC." & RowName & " AS " & GN_IndustryTree_ID & "_N" & vbCrLf

            Str_Select += ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf
            Str_Select += ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf

            Str_Select += "FROM " & TableName_ & " A" & vbCrLf
            Str_Select += "LEFT JOIN " & TableName_ & " GC ON A." & GN_IndustryTree_ID & " = GC." & RowID & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf

            Str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' When the value is -1, the IS NULL branch is used and the @GN_IndustryTree_ID
            ' parameter added below is present but not referenced.
            If GN_IndustryTree_ID_ = -1 Then
                Str_Select += "AND (A.GN_IndustryTree_ID IS NULL)" & vbCrLf
            Else
                Str_Select += "AND (A.GN_IndustryTree_ID = @GN_IndustryTree_ID)" & vbCrLf
            End If
            Str_Select += Str_IsActive & vbCrLf

            Dim Str_Main As String = ""


            Str_Main += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The inner query is wrapped as Q so that Where_ and SortFileds_ can refer to the
            ' computed aliases such as Count_SubItems. Because Where_ follows "WHERE (1=1)", it
            ' must be empty or start with AND/OR.
            Str_Main += "SELECT * FROM " & vbCrLf
            Str_Main += "(" & Str_Select & ")Q" & vbCrLf
            Str_Main += "WHERE (1=1) " & vbCrLf
            Str_Main += Where_ & vbCrLf
            ' The sort text is used as given; when it is empty or only spaces, no ORDER BY is
            ' added and row order is left to the server.
            If SortFileds_.Trim.Length > 0 Then
                Str_Main += "ORDER BY " & SortFileds_ & vbCrLf
            End If
            Str_Main += vbCrLf



            Connection_.Open()
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Main

                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@GN_IndustryTree_ID", GN_IndustryTree_ID_)
                End With
            End With


            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)


        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row under the same parent in the current company has this code.
    ''' The check compares the code as typed and also its GetFarsi and GetArabic forms. To test a
    ''' new row, pass a RowID_ that matches no row, so every sibling is compared.
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64, ByVal GN_IndustryTree_ID_ As Int64) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Dim Str_Main As String = ""


            Str_Main += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Main += "SELECT COUNT(*) " & vbCrLf
            Str_Main += "FROM " & TableName_ & " A" & vbCrLf
            Str_Main += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If GN_IndustryTree_ID_ = -1 Then
                Str_Main += "AND (A.GN_IndustryTree_ID IS NULL)" & vbCrLf
            Else
                Str_Main += "AND (A.GN_IndustryTree_ID = @GN_IndustryTree_ID)" & vbCrLf
            End If

            Str_Main += "AND ((A." & RowCode & " = @RowCode)" & vbCrLf
            Str_Main += "OR (A." & RowCode & " = @RowCode_Farsi)" & vbCrLf
            Str_Main += "OR (A." & RowCode & " = @RowCode_Arabic))" & vbCrLf
            ' Excluding the row's own RowID lets an edited row keep its current code without
            ' counting as a duplicate.
            Str_Main += "AND (A." & RowID & " <> @RowID)" & vbCrLf
            Str_Main += vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Str_Main

            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                .AddWithValue("@RowCode", RowCode_)
                .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))
                .AddWithValue("@RowID", RowID_)
                .AddWithValue("@GN_IndustryTree_ID", GN_IndustryTree_ID_)
            End With

            ' Any error is caught and not rethrown, so the method then returns False, the same
            ' answer as "not unique".
            Dim ScopeResult_ As Int64 = GetNumericValue(Command_.ExecuteScalar, 0)
            If ScopeResult_ = 0 Then
                ReturnValue = True
            Else
                ReturnValue = False
            End If

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same check as IsUnique_RowCode, applied to RowName among siblings of the same parent: it
    ''' compares the name as typed plus its GetFarsi and GetArabic forms, and skips the row's own
    ''' RowID.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64, ByVal GN_IndustryTree_ID_ As Int64) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Dim Str_Main As String = ""


            Str_Main += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Main += "SELECT COUNT(*) " & vbCrLf
            Str_Main += "FROM " & TableName_ & " A" & vbCrLf
            Str_Main += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If GN_IndustryTree_ID_ = -1 Then
                Str_Main += "AND (A.GN_IndustryTree_ID IS NULL)" & vbCrLf
            Else
                Str_Main += "AND (A.GN_IndustryTree_ID = @GN_IndustryTree_ID)" & vbCrLf
            End If

            Str_Main += "AND ((A." & RowName & " = @RowName)" & vbCrLf
            Str_Main += "OR (A." & RowName & " = @RowName_Farsi)" & vbCrLf
            Str_Main += "OR (A." & RowName & " = @RowName_Arabic))" & vbCrLf
            Str_Main += "AND (A." & RowID & " <> @RowID)" & vbCrLf
            Str_Main += vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Str_Main

            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                .AddWithValue("@RowName", RowName_)
                .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .AddWithValue("@RowID", RowID_)
                .AddWithValue("@GN_IndustryTree_ID", GN_IndustryTree_ID_)
            End With

            ' A count of 0 means no clash. An exception leaves the result False, so a failed check
            ' reads as a duplicate name.
            Dim ScopeResult_ As Int64 = GetNumericValue(Command_.ExecuteScalar, 0)
            If ScopeResult_ = 0 Then
                ReturnValue = True
            Else
                ReturnValue = False
            End If

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Recursive query that returns the given row and every descendant. The starting row is always
    ''' level 1 with its own code and name. Each child adds one level and appends "-" plus its code
    ''' and name to its parent's values. The result is absolute only when RowID_ is a root, which is
    ''' how Update_FullRowCode calls it.
    ''' </summary>
    Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Int64) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Dim Str_Main As String = ""


            ' READ UNCOMMITTED lets this separate connection see rows that the caller's open
            ' transaction has written but not yet committed, such as a node just inserted by
            ' Insert_.
            Str_Main += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Main += "WITH CTE (RowID , FullRowCode , FullRowName ," & GN_IndustryTree_ID & "," & IsActive & ", RowLevel)" & vbCrLf
            Str_Main += "AS" & vbCrLf
            Str_Main += "(" & vbCrLf

            Str_Main += "SELECT A." & RowID & " " & vbCrLf
            ' Casting to NVARCHAR(4000) gives the starting part and the recursive part of the
            ' query the same column type, which a recursive query needs for its concatenated
            ' strings.
            Str_Main += ",CAST(A." & RowCode & " AS NVARCHAR(4000)) " & vbCrLf
            Str_Main += ",CAST(A." & RowName & " AS NVARCHAR(4000)) " & vbCrLf
            Str_Main += ", A." & GN_IndustryTree_ID & " " & vbCrLf
            Str_Main += ", A." & IsActive & vbCrLf
            Str_Main += ", 1 AS RowLevel" & vbCrLf
            Str_Main += "FROM " & TableName_ & " A" & vbCrLf
            Str_Main += "WHERE (A." & RowID & " = @RowID)" & vbCrLf
            Str_Main += "UNION ALL" & vbCrLf

            Str_Main += "SELECT A." & RowID & " " & vbCrLf
            Str_Main += ", CTE." & FullRowCode & " + '-' + A." & RowCode & " " & vbCrLf
            Str_Main += ", CTE." & FullRowName & " + '-' + " & " A." & RowName & " " & vbCrLf
            Str_Main += ",A." & GN_IndustryTree_ID & vbCrLf
            Str_Main += ",A." & IsActive & vbCrLf
            Str_Main += ", CTE." & RowLevel & " + 1" & vbCrLf
            Str_Main += "FROM CTE " & vbCrLf
            ' The recursion follows parent links downward. If the parent links form a cycle, the
            ' query keeps recursing until SQL Server's default recursion limit of 100 raises an
            ' error.
            Str_Main += "INNER JOIN dbo." & TableName_ & " A ON " & " CTE." & RowID & " = A." & GN_IndustryTree_ID & vbCrLf
            Str_Main += ")" & vbCrLf
            Str_Main += "SELECT CTE.* " & vbCrLf
            Str_Main += "FROM CTE" & vbCrLf
            Str_Main += vbCrLf

            ' The connection is not opened here; SqlDataAdapter.Fill opens a closed connection
            ' itself and closes it again when it finishes.
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Str_Main
            Command_.Parameters.AddWithValue("@RowID", RowID_)


            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)


        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Walks parent links upward, one Select_By_RowID per step, and returns the topmost ancestor. A
    ''' root returns its own RowID. For example, with 7 under 3 and 3 under 1, the steps are 7→3 and
    ''' then 3→1; 1 has no parent, so the result is 1.
    ''' </summary>
    Public Function Get_MostUpperRowID(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = RowID_

        Dim GN_IndustryTree_ID_ As Int64 = Get_GN_IndustryTree_ID(RowID_)
        If GN_IndustryTree_ID_ = -1 Then Return ReturnValue
        ReturnValue = GN_IndustryTree_ID_
        Do While GN_IndustryTree_ID_ <> -1
            GN_IndustryTree_ID_ = Get_GN_IndustryTree_ID(GN_IndustryTree_ID_)
            If GN_IndustryTree_ID_ <> -1 Then ReturnValue = GN_IndustryTree_ID_
        Loop

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Returns the parent RowID, or -1 when the row is not found or its parent value falls back to
    ''' -1 in GetNumericValue, which is the root case.
    ''' </summary>
    Public Function Get_GN_IndustryTree_ID(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1

        Dim Table_ As DataTable = Select_By_RowID(RowID_)
        If Table_.Rows.Count > 0 Then
            Dim Temp_ As Int64 = GetNumericValue(Table_.Rows(0)(GN_IndustryTree_ID), -1)
            If Temp_ <> -1 Then
                ReturnValue = Temp_
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Writes one GN_IndustryTreePath row linking the node to itself, then one row for each
    ''' ancestor up to the root, each with that ancestor's level. For example, node 7 (level 3)
    ''' under 3 (level 2) under 1 (level 1) gets the rows (7,3,7), (7,2,3) and (7,1,1).
    ''' </summary>
    Private Function Insert_Path(ByVal GN_IndustryTree_ID_ As Int64) As Boolean

        Dim ReturnValue As Boolean = False
        Try
            ' The path rows are written through the same connection and transaction as the tree
            ' rows, so both are committed or rolled back together.
            Dim PathClass As New GN_IndustryTreePath(Transaction_, Connection_)

            Dim NewPathClassID_ As Int64 = -1
            Dim NewPathClassLevel_ As Int32 = -1

            Dim GN_IndustryTree_Table_ As DataTable = Select_By_RowID(GN_IndustryTree_ID_)
            If GN_IndustryTree_Table_.Rows.Count > 0 Then
                ' This starts the upward walk at the node's parent; -1 here means the node is a
                ' root, so only the self row is written.
                NewPathClassID_ = GetNumericValue(GN_IndustryTree_Table_.Rows(0)(GN_IndustryTree_ID), -1)
                NewPathClassLevel_ = GetNumericValue(GN_IndustryTree_Table_.Rows(0)(RowLevel), -1)
            End If

            If PathClass.Insert_(GN_IndustryTree_ID_, NewPathClassLevel_, GN_IndustryTree_ID_, Get_UniqueIdentifier().ToString) = False Then
                Exit Try
            End If


            Do While NewPathClassID_ > -1
                GN_IndustryTree_Table_ = Nothing
                GN_IndustryTree_Table_ = Select_By_RowID(NewPathClassID_)
                Dim NewPathProductID_ As Int64 = -1
                If GN_IndustryTree_Table_.Rows.Count > 0 Then
                    NewPathProductID_ = GetNumericValue(GN_IndustryTree_Table_.Rows(0)(RowID), -1)
                    ' Moves one step up. When the ancestor just read has no parent, the value
                    ' becomes -1 and the loop ends after writing this row.
                    NewPathClassID_ = GetNumericValue(GN_IndustryTree_Table_.Rows(0)(GN_IndustryTree_ID), -1)
                    NewPathClassLevel_ = GetNumericValue(GN_IndustryTree_Table_.Rows(0)(RowLevel), -1)
                End If
                If PathClass.Insert_(GN_IndustryTree_ID_, NewPathClassLevel_, NewPathProductID_, Get_UniqueIdentifier().ToString) = False Then
                    Exit Try
                End If
            Loop
            ReturnValue = True
        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_Path"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_Path"
            End With
        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Proposes the next numeric code under a parent: the largest all-digit sibling RowCode plus
    ''' one, or 1 when there is none. For example, siblings "1", "2", "10" and "A1" give "11". On
    ''' error, it returns an empty string.
    ''' </summary>
    Public Function Get_New_RowCode(ByVal GN_IndustryTree_ID_ As Int64) As String
        Dim ReturnValue As String = ""
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand


        Try
            Dim Str_Main As String = ""
            Str_Main += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNUMERIC also accepts text such as signs or exponents. The CASE therefore keeps
            ' only codes made of digits, so the CAST to BIGINT gets pure digits and a value that
            ' is not a plain number becomes NULL, which MAX ignores.
            Str_Main += "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
            Str_Main += "FROM" & vbCrLf
            Str_Main += "(" & vbCrLf
            Str_Main += "SELECT A.RowCode" & vbCrLf
            Str_Main += "FROM GN_IndustryTree A" & vbCrLf
            Str_Main += "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
            Str_Main += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            If GN_IndustryTree_ID_ = -1 Then
                Str_Main += "AND (A.GN_IndustryTree_ID IS NULL)" & vbCrLf
            Else
                Str_Main += "AND (A.GN_IndustryTree_ID = @GN_IndustryTree_ID)" & vbCrLf
            End If


            Str_Main += ")V" & vbCrLf
            Str_Main += vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Str_Main

            With Command_.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@GN_IndustryTree_ID", GN_IndustryTree_ID_)
            End With

            ' The number is turned into text when it is assigned to the String return value.
            ' ISNULL in the query means a missing maximum still gives 1, not the fallback.
            ReturnValue = GetNumericValue(Command_.ExecuteScalar, -1)

        Catch SqlExc As SqlException
            With Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return ReturnValue
    End Function
End Class
End Namespace
