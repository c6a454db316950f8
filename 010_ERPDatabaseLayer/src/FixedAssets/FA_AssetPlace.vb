Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_Common.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common
Imports ERP_DatabaseLayer.General.Functions
Imports WelmeviaLibrary

Namespace FixedAssets
    ''' <summary>
    ''' Data access for FA_AssetPlace, a tree of places per company in which each row points at its
    ''' parent through FA_AssetPlace_ID, with NULL for a top-level row. Insert_, Update_,
    ''' Update_FullRowCode, Delete_ and Insert_Path write through the Connection_ and Transaction_
    ''' given to the two-argument constructor, so the parameterless constructor only suits the read
    ''' methods. The read methods each open their own connection from CnString.
    ''' </summary>
    Public Class FA_AssetPlace

#Region "Columns"
        ''' <summary>
        ''' Prefix for Err_.ErrRutine, so a recorded error names the class and the method that
        ''' failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetPlace."

        ''' <summary>
        ''' Table and column names used to build all SQL text and the column arrays below, so each
        ''' must match the database exactly.
        ''' </summary>
        Public Const TableName_ As String = "FA_AssetPlace"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const FA_AssetPlace_ID As String = "FA_AssetPlace_ID"
        Public Const RowCode As String = "RowCode"
        Public Const RowCodeSort As String = "RowCodeSort"
        Public Const RowName As String = "RowName"
        ''' <summary>
        ''' FullRowCode, FullRowName and RowLevel are derived from the tree and are written only by
        ''' Update_FullRowCode, never by Insert_ or Update_ directly.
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
        ''' Raised by one on every Update_ call.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Properties"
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
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Both values are kept as given and are attached to every write command and handed on to
        ''' FA_AssetPlacePath in Insert_Path, so all writes for one place share one transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()
        End Sub
#End Region

        ''' <summary>
        ''' Inserts a place, then fills its derived columns and its FA_AssetPlacePath rows. Returns
        ''' True only when all three steps succeed; on failure it returns False, and when an
        ''' exception was caught the details are in Err_. Any partial work stays inside Transaction_
        ''' for the caller to roll back or commit.
        ''' </summary>
        Public Function Insert_(ByVal FA_AssetPlace_ID_ As Object _
          , ByVal RowCode_ As String _
          , ByVal RowName_ As String _
          , ByVal RowDesc_ As String _
          , ByVal UniqueIdentifierValue_ As String _
          ) As Boolean
            Insert_ = False

            Dim SqlCmd As New SqlCommand
            Try

                ' A parent ID of -1 means no parent, and it is stored as NULL so the row becomes a
                ' top-level place.
                If FA_AssetPlace_ID_ = -1 Then FA_AssetPlace_ID_ = DBNull.Value

                ' The row is tied to the current company; the list and uniqueness queries filter
                ' on this column.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID

                Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)

                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' Columns and Values are parallel arrays matched by position, so adding a column
                ' means adding its value at the same index.
                Dim Columns() As Object = New Object() { _
                   GN_Company_ID, FA_AssetPlace_ID, RowCode, RowCodeSort, RowName, UniqueIdentifierValue, RowDesc _
                   , InsertedBy, FDateInsert, FTimeInsert _
                   }

                Dim Values() As Object = New Object() {
                   GN_Company_ID_, FA_AssetPlace_ID_, RowCode_, RowCodeSort_, RowName_, UniqueIdentifierValue_, RowDesc_ _
                   , InsertedBy_, FDateInsert_, FTimeInsert_ _
                   }

                SqlCmd = Build_Insert_Command(TableName_, Columns, Values)

                SqlCmd.Connection = Connection_
                SqlCmd.Transaction = Transaction_
                SqlCmd.CommandTimeout = 300
                SqlCmd.ExecuteNonQuery()

                ' The new RowID is found again by UniqueIdentifierValue_, so the caller must pass
                ' a value not already present in the table.
                Dim RowID_ As Long = ERP_DatabaseLayer.General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                ' RowLevel must be written before Insert_Path runs, because Insert_Path reads each
                ' row's RowLevel to fill the path rows.
                If Not Update_FullRowCode(RowID_) Then
                    Exit Function
                End If

                If Not Insert_Path(RowID_) Then
                    Exit Function
                End If

                Insert_ = True

            Catch SqlEx As SqlException
                ' Write methods record the error in Err_ and return False instead of rethrowing;
                ' the read methods further down record and then rethrow.
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                SqlCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Updates one place and then rebuilds everything derived from its position, because a new
        ''' code or parent changes the full codes, levels and path rows of the place and of all its
        ''' descendants.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
            , ByVal FA_AssetPlace_ID_ As Object _
            , ByVal RowCode_ As String _
            , ByVal RowName_ As String _
            , ByVal RowDesc_ As String _
            , ByVal IsActive_ As Boolean _
          ) As Boolean
            Update_ = False

            Dim SqlCmd As New SqlCommand
            Try

                If FA_AssetPlace_ID_ = -1 Then FA_AssetPlace_ID_ = DBNull.Value
                Dim RowCodeSort_ As String = GetRowCodeSort(RowCode_, 10)

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two values carry a marker instead of plain data, so the server clock and
                ' the row's own RowUpdateVersion plus one are written rather than client-side
                ' values.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Columns() As Object = New Object() { _
                    FA_AssetPlace_ID, RowCode, RowCodeSort, RowName, IsActive, RowDesc _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion _
                   }

                Dim Values() As Object = New Object() {
                   FA_AssetPlace_ID_, RowCode_, RowCodeSort_, RowName_, IsActive_, RowDesc_ _
                   , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_ _
                   }

                ' Only the column values go through the builder; the @RowID parameter used by this
                ' filter is added to the command after it is built.
                Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"
                SqlCmd = Build_Update_Command(TableName_, Columns, Values, Where_)

                SqlCmd.Connection = Connection_
                SqlCmd.Transaction = Transaction_
                SqlCmd.CommandTimeout = 300

                'Where_
                SqlCmd.Parameters.AddWithValue("@" & RowID, RowID_)
                SqlCmd.ExecuteNonQuery()

                ' Refreshes the whole tree that now contains the row, found from its top-level
                ' ancestor, so levels are correct before the paths below are rebuilt.
                If Not Update_FullRowCode(RowID_) Then
                    Exit Function
                End If
                ' The CTE query returns the updated row and every descendant; for each one its old
                ' path rows are deleted and new ones are inserted from the current parent chain.
                For Each Row_ As DataRow In Select_AccountAndSubAccountsForUpdateFullRowCode(RowID_).Rows
                    ' Each pass replaces SqlCmd with a new command, so the previous one is
                    ' disposed first; the Finally block disposes the last.
                    SqlCmd.Dispose()
                    ' Deletes every FA_AssetPlacePath row whose FA_AssetPlace_ID equals this row's
                    ' RowID.
                    SqlCmd = Build_Delete_Command(FA_AssetPlacePath.TableName_, {FA_AssetPlacePath.FA_AssetPlace_ID}, {Row_(RowID)})
                    SqlCmd.Connection = Connection_
                    SqlCmd.Transaction = Transaction_
                    SqlCmd.ExecuteNonQuery()
                    If Not Insert_Path(Row_(RowID)) Then Exit Function
                Next

                Update_ = True

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                SqlCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Recomputes FullRowCode, FullRowName and RowLevel for the whole tree that contains
        ''' RowID_. Example: top row code 01, child 03, grandchild 7 gives the grandchild
        ''' FullRowCode 01-03-7 and RowLevel 3. Returns False if any row update affects no rows, and
        ''' in that case leaves Err_ unchanged.
        ''' </summary>
        Public Function Update_FullRowCode(ByVal RowID_ As Long) As Boolean
            Update_FullRowCode = False
            Dim InPartErr_ As Boolean = False

            Dim SqlCmd As New SqlCommand
            Try


                ' Starting from the top-level ancestor makes the CTE levels absolute, with the top
                ' row at level 1.
                Dim MostUpperRowID_ As Long = Get_MostUpperRowID(RowID_)
                Dim Dt_ As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)

                ' An empty table, for example when RowID_ no longer exists, skips the loop and
                ' returns True.
                For I As Integer = 0 To Dt_.Rows.Count - 1

                    Dim rowID__ As Long = Validating.GetNumericValue(Dt_.Rows(I).Item(RowID), -1)
                    Dim fullRowCode__ As String = Validating.GetStringValue(Dt_.Rows(I).Item(FullRowCode), "")
                    Dim fullRowName__ As String = Validating.GetStringValue(Dt_.Rows(I).Item(FullRowName), "")
                    Dim rowLevel__ As Integer = Validating.GetNumericValue(Dt_.Rows(I).Item(RowLevel), -1)

                    Dim Columns() As Object = New Object() { _
                      FullRowCode, FullRowName, RowLevel _
                    }
                    Dim Values() As Object = New Object() { _
                      fullRowCode__, fullRowName__, rowLevel__ _
                   }
                    Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"
                    SqlCmd.Dispose()
                    SqlCmd = Build_Update_Command(TableName_, Columns, Values, Where_)
                    SqlCmd.Connection = Connection_
                    SqlCmd.Transaction = Transaction_
                    SqlCmd.CommandTimeout = 300

                    'Where_
                    SqlCmd.Parameters.AddWithValue("@" & RowID, rowID__)
                    ' Zero affected rows means the row could not be found by its RowID, so the
                    ' refresh stops at that row.
                    Dim Eff As Integer = SqlCmd.ExecuteNonQuery()
                    If Eff <= 0 Then
                        InPartErr_ = True
                        Exit For
                    End If
                Next

                If Not InPartErr_ Then Update_FullRowCode = True

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_FullRowCode"
            Finally
                SqlCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Removes only the row whose RowID matches; its FA_AssetPlacePath rows and any child rows
        ''' are not touched here.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False

            Dim SqlCmd As New SqlCommand
            Try

                Dim Columns() As Object = New Object() {RowID}
                Dim Values() As Object = New Object() {RowID_}
                SqlCmd = Build_Delete_Command(TableName_, Columns, Values)

                SqlCmd.Connection = Connection_
                SqlCmd.Transaction = Transaction_
                SqlCmd.CommandTimeout = 300
                SqlCmd.ExecuteNonQuery()

                Delete_ = True
            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                SqlCmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads one row by RowID on a separate connection, outside Transaction_. With no match it
        ''' returns an empty table, which Get_FA_AssetPlace_ID and Insert_Path read as "not found".
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try

                Cn_.Open()

                Cmd_ = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000


                'Where_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' Fill puts its result in the first table of the DataSet; errors have already been
            ' rethrown by this point.
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the direct children of FA_AssetPlace_ID_ (or the top-level rows when it is -1) for
        ''' the current company, filtered by IsActive_. Where_ is appended as raw SQL after WHERE
        ''' (1=1), so it must be empty or begin with AND, and may use the computed columns.
        ''' </summary>
        Public Function Select_All_(ByVal IsActive_ As Enums.IsActive _
            , ByVal FA_AssetPlace_ID_ As Long _
            , ByVal Where_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                'WHERE---------------------------
                Dim whereIsActive As String = ""
                ' A value other than the three listed cases leaves the filter empty, the same as
                ' All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        whereIsActive = ""
                    Case Enums.IsActive.Active
                        whereIsActive = "and (" & "A" & "." & IsActive & "=1)"
                    Case Enums.IsActive.InActive
                        whereIsActive = "and (" & "A" & "." & IsActive & "=0)"
                End Select

                Dim SqlStr As String = ""
                SqlStr &= "SELECT A.*" & vbNewLine
                ' Count_SubItems counts direct children only, which lets a caller tell whether a
                ' row can be expanded.
                SqlStr &= ",(SELECT COUNT(*) FROM FA_AssetPlace AS CountSubItems WHERE (CountSubItems.FA_AssetPlace_ID = A.RowID)) AS Count_SubItems" & vbNewLine
                SqlStr &= ",AP.RowCode AS FA_AssetPlace_ID_C" & vbNewLine
                SqlStr &= ",AP.RowName AS FA_AssetPlace_ID_N" & vbNewLine
                SqlStr &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SqlStr &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SqlStr &= "FROM FA_AssetPlace A" & vbNewLine
                ' Self-join to the parent gives its code and name; LEFT JOIN keeps top-level rows,
                ' whose parent columns come back NULL.
                SqlStr &= "LEFT JOIN FA_AssetPlace AP ON A.FA_AssetPlace_ID = AP.RowID" & vbNewLine
                SqlStr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SqlStr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                SqlStr &= "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbNewLine


                ' -1 selects top-level rows with IS NULL, because a comparison with = never
                ' matches NULL.
                If FA_AssetPlace_ID_ = -1 Then
                    SqlStr &= "AND (A.FA_AssetPlace_ID IS NULL)" & vbNewLine
                Else
                    SqlStr &= "AND (A.FA_AssetPlace_ID = @" & FA_AssetPlace_ID & ")" & vbNewLine
                End If

                SqlStr &= whereIsActive & vbNewLine

                Dim SqlCmdText As String = ""
                'SET TRANSACTION---------------------------
                SqlCmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                'SELECT---------------------------
                SqlCmdText &= "SELECT * FROM " & vbNewLine
                ' Wrapping the query as derived table Q lets the caller's Where_ filter on the
                ' alias columns such as Count_SubItems or FA_AssetPlace_ID_N.
                SqlCmdText &= "(" & SqlStr & ")Q" & vbNewLine

                'WHERE---------------------------
                SqlCmdText &= "WHERE (1=1) " & vbNewLine
                SqlCmdText &= Where_ & vbNewLine

                SqlCmdText &= vbNewLine
                'SELECT---------------------------

                Cn_.Open()

                With Cmd_
                    .Connection = Cn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text

                    .CommandText = SqlCmdText

                    'Where_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    ' Added even when the text uses IS NULL; in that case the parameter is simply
                    ' not referenced.
                    .Parameters.AddWithValue("@" & FA_AssetPlace_ID, FA_AssetPlace_ID_)

                End With

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All_"
                Throw
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Ds_.Tables(0)
        End Function

#Region "IsUnique"

        ''' <summary>
        ''' True when no other row of the current company under the same parent (or among top-level
        ''' rows when FA_AssetPlace_ID_ is -1) has this code. RowID_ is excluded so that a row being
        ''' edited does not clash with itself. On an exception the result stays False and the error
        ''' is in Err_.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal FA_AssetPlace_ID_ As Long) As Boolean

            IsUnique_RowCode = False

            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand
            Try

                Dim SqlStr_ As String = ""
                'SET TRANSACTION-----------------------------------------
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                'SELECT-----------------------------------------
                SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
                SqlStr_ &= "FROM FA_AssetPlace A" & vbNewLine

                'Where-----------------------------------------
                SqlStr_ &= "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbNewLine
                If FA_AssetPlace_ID_ = -1 Then
                    SqlStr_ &= "AND (A.FA_AssetPlace_ID IS NULL)" & vbNewLine
                Else
                    SqlStr_ &= "AND (A.FA_AssetPlace_ID = @" & FA_AssetPlace_ID & ")" & vbNewLine
                End If
                ' The code is compared as given and in the forms returned by Validating.GetFarsi
                ' and Validating.GetArabic, so any of the three matching an existing code counts
                ' as a duplicate.
                SqlStr_ &= "AND ((A." & RowCode & " = @" & RowCode & ")" & vbNewLine
                SqlStr_ &= "OR (A." & RowCode & " = @" & RowCode & "_Farsi)" & vbNewLine
                SqlStr_ &= "OR (A." & RowCode & " = @" & RowCode & "_Arabic))" & vbNewLine

                ' For a new row, pass a RowID_ that matches no row so that nothing is excluded.
                SqlStr_ &= "AND (A.RowID <> @" & RowID & ")" & vbNewLine

                SqlStr_ &= vbNewLine
                Cn_.Open()

                With Cmd_
                    .Connection = Cn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text

                    .CommandText = SqlStr_

                    'Where_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowCode, RowCode_)
                    .Parameters.AddWithValue("@" & RowCode & "_Farsi", Validating.GetFarsi(RowCode_))
                    .Parameters.AddWithValue("@" & RowCode & "_Arabic", Validating.GetArabic(RowCode_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    .Parameters.AddWithValue("@" & FA_AssetPlace_ID, FA_AssetPlace_ID_)
                End With

                Dim Obj As Object = Cmd_.ExecuteScalar()
                Dim Count As Long = Validating.GetNumericValue(Obj, 0)

                ' ExecuteScalar returns the count; a null result is read as 0 and treated as
                ' unique.
                If Count = 0 Then
                    IsUnique_RowCode = True
                Else
                    IsUnique_RowCode = False
                End If

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Same check as IsUnique_RowCode, applied to RowName among siblings of the current
        ''' company, with the same RowID_ exclusion and the same False result on error.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal FA_AssetPlace_ID_ As Long) As Boolean

            IsUnique_RowName = False

            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand
            Try

                Dim SqlStr_ As String = ""
                'SET TRANSACTION-----------------------------------------
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                'SELECT-----------------------------------------
                SqlStr_ &= "SELECT COUNT(*) " & vbNewLine
                SqlStr_ &= "FROM FA_AssetPlace A" & vbNewLine

                'Where-----------------------------------------
                SqlStr_ &= "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbNewLine
                If FA_AssetPlace_ID_ = -1 Then
                    SqlStr_ &= "AND (A.FA_AssetPlace_ID IS NULL)" & vbNewLine
                Else
                    SqlStr_ &= "AND (A.FA_AssetPlace_ID = @" & FA_AssetPlace_ID & ")" & vbNewLine
                End If
                SqlStr_ &= "AND ((A." & RowName & " = @" & RowName & ")" & vbNewLine
                SqlStr_ &= "OR (A." & RowName & " = @" & RowName & "_Farsi)" & vbNewLine
                SqlStr_ &= "OR (A." & RowName & " = @" & RowName & "_Arabic))" & vbNewLine

                SqlStr_ &= "AND (A.RowID <> @" & RowID & ")" & vbNewLine

                SqlStr_ &= vbNewLine
                Cn_.Open()

                With Cmd_
                    .Connection = Cn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text

                    .CommandText = SqlStr_

                    'Where_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowName, RowName_)
                    .Parameters.AddWithValue("@" & RowName & "_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@" & RowName & "_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    .Parameters.AddWithValue("@" & FA_AssetPlace_ID, FA_AssetPlace_ID_)
                End With

                Dim Obj As Object = Cmd_.ExecuteScalar()
                Dim Count As Long = Validating.GetNumericValue(Obj, 0)

                If Count = 0 Then
                    IsUnique_RowName = True
                Else
                    IsUnique_RowName = False
                End If

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Returns the row RowID_ and all of its descendants, with full code, full name and level
        ''' computed relative to RowID_, which is level 1. It runs on its own connection at READ
        ''' UNCOMMITTED, so it can read rows that Transaction_ has written but not yet committed.
        ''' </summary>
        Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim SqlStr_ As String = ""
                'SET TRANSACTION-----------------------------------------
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                'with-----------------------------------------
                SqlStr_ &= "WITH CTE (" & RowID & " , " & FullRowCode & " , " & FullRowName & " ," & FA_AssetPlace_ID & "," & IsActive & ", " & RowLevel & ")" & vbNewLine
                SqlStr_ &= "AS" & vbNewLine
                SqlStr_ &= "(" & vbNewLine
                SqlStr_ &= "SELECT A." & RowID & " " & vbNewLine
                ' The anchor part is cast to NVARCHAR(4000) because SQL Server requires the anchor
                ' and recursive parts of a CTE to have matching column types, and the concatenated
                ' codes and names must fit that type.
                SqlStr_ &= ",CAST(A." & RowCode & " AS NVARCHAR(4000)) " & vbNewLine
                SqlStr_ &= ",CAST(A." & RowName & " AS NVARCHAR(4000)) " & vbNewLine
                SqlStr_ &= ", A." & FA_AssetPlace_ID & " " & vbNewLine
                SqlStr_ &= ", A." & IsActive & vbNewLine
                SqlStr_ &= ", 1 AS " & RowLevel & vbNewLine

                'Select....................................
                SqlStr_ &= "FROM FA_AssetPlace A" & vbNewLine
                'Where....................................
                SqlStr_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine

                ' Under SQL Server's default recursion limit, a tree more than 100 levels below
                ' RowID_ makes this query fail.
                SqlStr_ &= "UNION ALL" & vbNewLine

                SqlStr_ &= "SELECT A." & RowID & " " & vbNewLine
                ' Each child appends its own code and name to its parent's with a hyphen, for
                ' example 01-03 plus 7 gives 01-03-7.
                SqlStr_ &= ", CTE." & FullRowCode & " + '-' + A." & RowCode & " " & vbNewLine
                SqlStr_ &= ", CTE." & FullRowName & " + '-' +  A." & RowName & " " & vbNewLine
                SqlStr_ &= ",A." & FA_AssetPlace_ID & vbNewLine
                SqlStr_ &= ",A." & IsActive & vbNewLine
                SqlStr_ &= ", CTE." & RowLevel & " + 1" & vbNewLine

                'Select....................................
                SqlStr_ &= "FROM CTE " & vbNewLine
                SqlStr_ &= "INNER JOIN dbo.FA_AssetPlace A ON  CTE." & RowID & " = A." & FA_AssetPlace_ID & vbNewLine

                SqlStr_ &= ")" & vbNewLine

                SqlStr_ &= "SELECT CTE.* " & vbNewLine
                SqlStr_ &= "FROM CTE" & vbNewLine

                SqlStr_ &= vbNewLine
                'with-----------------------------------------

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text

                Cmd_.CommandText = SqlStr_

                'Where_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                Da_.SelectCommand = Cmd_
                ' Cn_ is never opened here; SqlDataAdapter.Fill opens a closed connection itself
                ' and closes it again afterwards.
                Da_.Fill(Ds_)

            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_AccountAndSubAccountsForUpdateFullRowCode"
                Throw
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Climbs the parent chain one query at a time until a row with no parent is reached, and
        ''' returns that row's ID; a top-level row returns itself. Trace for 9 under 5 under 2: the
        ''' parent of 9 is 5, the parent of 5 is 2, and 2 has no parent, so the result is 2.
        ''' </summary>
        Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long

            Dim FA_AssetPlace_ID_Parent_ As Long = RowID_
            Dim FA_AssetPlace_ID_ As Long = Get_FA_AssetPlace_ID(RowID_)
            ' A row with no parent, or one that does not exist, returns RowID_ unchanged without
            ' entering the loop.
            If FA_AssetPlace_ID_ = -1 Then GoTo ExitLabel

            FA_AssetPlace_ID_Parent_ = FA_AssetPlace_ID_

NextLevel:

            FA_AssetPlace_ID_ = Get_FA_AssetPlace_ID(FA_AssetPlace_ID_)
            ' The last ID seen that is not -1 is kept as the result, so reaching -1 does not
            ' overwrite the topmost ancestor.
            If FA_AssetPlace_ID_ <> -1 Then FA_AssetPlace_ID_Parent_ = FA_AssetPlace_ID_

ExitLabel:
            ' Loops back while a parent was found; this label is also the exit point jumped to at
            ' the start.
            If FA_AssetPlace_ID_ <> -1 Then
                GoTo NextLevel
            End If

            Return FA_AssetPlace_ID_Parent_
        End Function

        ''' <summary>
        ''' Returns the parent ID of RowID_, or -1 when the row is missing or GetNumericValue falls
        ''' back to its -1 default for the stored value.
        ''' </summary>
        Public Function Get_FA_AssetPlace_ID(ByVal RowID_ As Long) As Long
            Get_FA_AssetPlace_ID = -1
            Dim Dt_ As DataTable = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                Dim FA_AssetPlace_ID_ As Long = Validating.GetNumericValue(Dt_.Rows(0).Item(FA_AssetPlace_ID), -1)
                If FA_AssetPlace_ID_ <> -1 Then
                    Get_FA_AssetPlace_ID = FA_AssetPlace_ID_
                End If
            End If
        End Function

        ''' <summary>
        ''' Writes the FA_AssetPlacePath rows for one place: one for the place itself and one for
        ''' each ancestor. For 9 (level 3) under 5 (level 2) under 2 (level 1), it writes place 9
        ''' with (level 3, row 9), then (2, 5), then (1, 2). It relies on RowLevel already being set
        ''' by Update_FullRowCode.
        ''' </summary>
        Private Function Insert_Path(ByVal FA_AssetPlace_ID_ As Long) As Boolean
            Insert_Path = False
            Try

                ' The path writer shares this instance's transaction and connection, so the path
                ' rows commit or roll back together with the place.
                Dim [Class] As New FA_AssetPlacePath(Transaction_, Connection_)

                Dim FA_AssetPlace_ID__ As Long = -1
                Dim Level__ As Integer = -1

                ' The place's own row supplies its parent, the start of the climb, and its level;
                ' if the row is missing, both stay -1.
                Dim Dt_ As DataTable = Select_By_RowID(FA_AssetPlace_ID_)
                If Dt_.Rows.Count > 0 Then
                    FA_AssetPlace_ID__ = Validating.GetNumericValue(Dt_.Rows(0).Item(FA_AssetPlace_ID), -1)
                    Level__ = Validating.GetNumericValue(Dt_.Rows(0).Item(RowLevel), -1)
                End If

                Dim UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                ' The first path row points the place at itself.
                If Not [Class].Insert_(FA_AssetPlace_ID_, Level__, FA_AssetPlace_ID_, UniqueIdentifierValue_) Then Exit Function


                ' Each pass reads the current ancestor, writes a path row with that ancestor's
                ' level and RowID, and moves on to that ancestor's parent; the loop ends once a
                ' parent of -1 is read.
                While FA_AssetPlace_ID__ > -1
                    Dt_ = Nothing
                    Dt_ = Select_By_RowID(FA_AssetPlace_ID__)

                    Dim ParentRowID__ As Long = -1
                    If Dt_.Rows.Count > 0 Then
                        ParentRowID__ = Validating.GetNumericValue(Dt_.Rows(0).Item(RowID), -1)
                        FA_AssetPlace_ID__ = Validating.GetNumericValue(Dt_.Rows(0).Item(FA_AssetPlace_ID), -1)
                        Level__ = Validating.GetNumericValue(Dt_.Rows(0).Item(RowLevel), -1)
                    End If

                    UniqueIdentifierValue_ = Get_UniqueIdentifier.ToString
                    ' Every path row gets a fresh unique identifier, so no two rows share one.
                    If Not [Class].Insert_(FA_AssetPlace_ID_, Level__, ParentRowID__, UniqueIdentifierValue_) Then Exit Function

                End While


                Insert_Path = True
            Catch SqlEx As SqlException
                Err_.ErrDesc = SqlEx.Message
                Err_.ErrNumber = Err.Number & "/" & SqlEx.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_Path"
            End Try
        End Function
    End Class
End Namespace
