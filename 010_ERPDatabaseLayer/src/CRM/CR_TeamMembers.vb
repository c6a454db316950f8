Option Strict On
Option Explicit On
Imports ERP_Common
Imports WelmeviaLibrary
Imports System.Data.SqlClient


Namespace CRM
''' <summary>
''' Data access for the CR_TeamMembers table. The insert, update and delete methods run on the
''' caller's Connection and Transaction, so several writes can commit or roll back together. The
''' select and lookup methods each open and close their own connection from CnString. No method
''' throws: every failure is written to Err_, and the method returns its fallback value (False, -1,
''' 1 or an empty table).
''' </summary>
Public Class CR_TeamMembers

#Region "Class Info"
   ''' <summary>
   ''' Prefix for the routine name stored in Err_.ErrRutine, so that a logged error names both this
   ''' class and the failing method.
   ''' </summary>
   Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM." & "CR_TeamMembers."
   Public Const TableName_ As String = "CR_TeamMembers"

   ''' <summary>
   ''' Column names of the table. They are passed to the SQL builder as field lists and used in
   ''' ORDER BY, so each one must match the database column exactly.
   ''' </summary>
   Public Const RowID As String = "RowID"
   Public Const GN_Company_ID As String = "GN_Company_ID"
   Public Const CR_Team_ID As String = "CR_Team_ID"
   Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
   Public Const SortIndex As String = "SortIndex"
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
   ''' The transaction and connection that the write methods use. Both must be set before Insert_,
   ''' Update_, Update_SortIndex or Delete_ is called. The transaction must belong to that
   ''' connection, because SqlCommand rejects a transaction from another connection.
   ''' </summary>
   Private Transaction_ As SqlTransaction
   Private Connection_ As SqlConnection

   Public Property Transaction() As SqlTransaction
      Get
         Return Transaction_
      End Get
      Set(ByVal Value As SqlTransaction)
         Transaction_ = Value
      End Set
   End Property

   Public Property Connection() As SqlConnection
      Get
         Return Connection_
      End Get
      Set(ByVal Value As SqlConnection)
         Connection_ = Value
      End Set
   End Property

   ''' <summary>
   ''' Binds the write methods to an existing open connection and its transaction. The caller keeps
   ''' ownership and must commit, roll back and close them itself.
   ''' </summary>
   Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
      Transaction_ = _Transaction
      Connection_ = _Connection

   End Sub

   ''' <summary>
   ''' Leaves Transaction_ and Connection_ as Nothing. Only the select, lookup and Can* methods work
   ''' until both properties are assigned. With no connection, a write method fails inside
   ''' ExecuteNonQuery and returns False.
   ''' </summary>
   Public Sub New()
   End Sub

#End Region

#Region "Insert Data"

   ''' <summary>
   ''' Inserts one member row for the current company and user. Caller data and audit values are
   ''' paired by position and sent through Build_Insert_Command. IsActive, UpdatedBy and the update
   ''' columns are not in the field list, so the database supplies their values. Returns True only
   ''' when ExecuteNonQuery completes without an exception.
   ''' </summary>
   Public Function Insert_(ByVal CR_Team_ID_ As Long, ByVal SC_UserInfo_ID_ As Long, _
                           ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, _
                           ByVal UniqueIdentifierValue_ As String) As Boolean

      Dim Result As Boolean = False
      Dim mCommand As New SqlCommand
      Try
         ' CInt raises if the company or user RowID exceeds Integer range. That error lands in the
         ' general Exception handler, and the method returns False.
         Dim _GN_Company_ID As Integer = CInt(CurrentCompanyInfo_.RowID)
         Dim _InsertedBy As Integer = CInt(CurrentUserInfo_.RowID)
         ' The insert date and time are taken from the client clock as strings, not from the
         ' server.
         Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
         Dim _FTimeInsert As String = WelmeviaLibrary.Common.MyFormatTime()

         ' Fields and Values are matched index by index. Adding, removing or reordering an entry
         ' in one array without the other writes values into the wrong columns.
         Dim Fields As Object() = New Object() {GN_Company_ID, CR_Team_ID, SC_UserInfo_ID, _
                                                SortIndex, RowDesc, _
                                                InsertedBy, FDateInsert, FTimeInsert, _
                                                UniqueIdentifierValue}

         Dim Values As Object() = New Object() {_GN_Company_ID, CR_Team_ID_, SC_UserInfo_ID_, _
                                                SortIndex_, RowDesc_, _
                                                _InsertedBy, _FDateInsert, _FTimeInsert, _
                                                UniqueIdentifierValue_}

         ' The builder returns a new command, so the SqlCommand created on declaration is
         ' replaced. The connection and transaction must then be attached before execution.
         mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
         mCommand.Connection = Connection_
         mCommand.Transaction = Transaction_
         mCommand.ExecuteNonQuery()
         Result = True

      Catch exSQL As SqlException
         ' SQL errors record both the VB Err.Number and the SqlException ErrorCode. Nothing is
         ' rethrown, so callers must check the Boolean result and then read Err_.
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Insert_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Insert_"

      Finally
         mCommand.Dispose()
      End Try

      Return Result
   End Function

#End Region

#Region "Update Data"

   ''' <summary>
   ''' Rewrites the editable columns and the update audit columns of the row whose RowID equals
   ''' RowID_. GN_Company_ID, InsertedBy and the insert stamps are left untouched. Unlike Insert_,
   ''' this method also sets IsActive.
   ''' </summary>
   Public Function Update_(ByVal RowID_ As Long, ByVal CR_Team_ID_ As Long, ByVal SC_UserInfo_ID_ As Long, _
                           ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, _
                           ByVal IsActive_ As Boolean) As Boolean
      Dim Result As Boolean = False
      Dim mCommand As New SqlCommand

      Try
         Dim _UpdatedBy As Integer = CInt(CurrentUserInfo_.RowID)
         Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
         Dim _FTimeUpdate As String = WelmeviaLibrary.Common.MyFormatTime()
         ' These two values are not data but SQL expressions marked with a "<<Sql_Keyword>>"
         ' prefix. They carry the server time and the increment of the stored RowUpdateVersion.
         ' How they become part of the statement is decided inside Build_Update_Command.
         Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
         Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

         Dim Fields As Object() = New Object() {IsActive, CR_Team_ID, SC_UserInfo_ID, _
                                                SortIndex, RowDesc, _
                                                UpdatedBy, FDateUpdate, FTimeUpdate, _
                                                UpdateServerDateTime, RowUpdateVersion}

         Dim Values As Object() = New Object() {IsActive_, CR_Team_ID_, SC_UserInfo_ID_, _
                                                SortIndex_, RowDesc_, _
                                                _UpdatedBy, _FDateUpdate, _FTimeUpdate, _
                                                _UpdateServerDateTime, _RowUpdateVersion}

         ' The WHERE text names @RowID, and that parameter is added to the returned command only
         ' after the command is built.
         mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")

         mCommand.Connection = Connection_
         mCommand.Transaction = Transaction_
         mCommand.Parameters.AddWithValue("@RowID", RowID_)
         mCommand.ExecuteNonQuery()
         ' True means only that no exception occurred. If no row has RowID_, zero rows change and
         ' the result is still True.
         Result = True

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Update_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Update_"

      Finally
         mCommand.Dispose()
      End Try

      Return Result
   End Function
#End Region

#Region "Update SortIndex"

   ''' <summary>
   ''' Changes only SortIndex for a single row and leaves the audit columns and RowUpdateVersion as
   ''' they were. It pairs with Select_RowIDsFor_RenumberSortIndex for reordering a team's members
   ''' inside the caller's transaction.
   ''' </summary>
   Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
      Dim Result As Boolean = False
      Dim mCommand As New SqlCommand

      Try
         Dim Fields As Object() = New Object() {SortIndex}
         Dim Values As Object() = New Object() {SortIndex_}
         mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
         mCommand.Connection = Connection_
         mCommand.Transaction = Transaction_
         mCommand.Parameters.AddWithValue("@RowID", RowID_)

         mCommand.ExecuteNonQuery()
         Result = True

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

      Finally
         mCommand.Dispose()
      End Try

      Return Result
   End Function

#End Region

#Region "Delete Data"

   ''' <summary>
   ''' Deletes the row whose RowID matches, by passing RowID as the single key field to
   ''' Build_Delete_Command. A RowID that matches nothing still returns True. It runs in the
   ''' caller's transaction, so the delete is final only when the caller commits.
   ''' </summary>
   Public Function Delete_(ByVal RowID_ As Long) As Boolean
      Dim Result As Boolean = False
      Dim mCommand As New SqlCommand
      Try
         Dim Fields As Object() = New Object() {RowID}
         Dim Values As Object() = New Object() {RowID_}
         mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
         mCommand.Connection = Connection_
         mCommand.Transaction = Transaction_
         mCommand.ExecuteNonQuery()
         Result = True

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Delete_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Delete_"

      Finally
         mCommand.Dispose()
      End Try

      Return Result
   End Function

#End Region

#Region "Select Data"

   ''' <summary>
   ''' Reads every column of one row by RowID on a separate connection. No company filter is
   ''' applied. CanEdit and CanDelete use this method as their existence check.
   ''' </summary>
   Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
      Dim mDataSet As New DataSet
      Dim mAdapter As New SqlDataAdapter
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try
         mSqlConnection.Open()

         ' The filter text uses the @RowID parameter, which is added to the command after the
         ' builder returns it.
         mCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

         mCommand.Connection = mSqlConnection
         mCommand.Parameters.AddWithValue("@RowID", RowID_)
         mAdapter.SelectCommand = mCommand
         mAdapter.Fill(mDataSet)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

      Finally
         mCommand.Dispose()
         mAdapter.Dispose()
         ' The connection is closed only if Open succeeded. A failed Open leaves it closed, and
         ' calling Close on it again is not needed.
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      ' A failed query leaves the DataSet with no tables. The method then returns an empty
      ' DataTable with no columns instead of Nothing, so callers can always read Rows.Count.
      If mDataSet.Tables.Count = 0 Then Return New DataTable
      Return mDataSet.Tables(0)
   End Function

   ''' <summary>
   ''' Lists the members of one team in the current company, with the user names resolved for the
   ''' member, the inserter and the last updater. The inner query fixes the company, team and
   ''' active-state filters. Where_ and SortFileds_ are then applied to its result set Q.
   ''' </summary>
   Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal CR_Team_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
      Dim mDataSet As New DataSet
      Dim mAdapter As New SqlDataAdapter
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try
         Dim IsActive_Where As String = ""

         ' Any enum value other than OnlyActives or OnlyUnActives leaves the filter empty, which
         ' behaves like All.
         Select Case IsActive_
            Case Enums.IsActive.All : IsActive_Where = ""
            Case Enums.IsActive.OnlyActives : IsActive_Where = "and (A.IsActive=1)"
            Case Enums.IsActive.OnlyUnActives : IsActive_Where = "and (A.IsActive=0)"
         End Select

         Dim _SqlText As String = ""
         _SqlText += "SELECT A.*" & vbCrLf
         ' All three joins are LEFT JOINs, so a row whose user id has no SC_UserInfo match is
         ' still returned, with a null name column.
         _SqlText += ",UIM.RowName AS SC_UserInfo_ID_N" & vbCrLf
         _SqlText += ",U1.RowName AS InsertedBy_N" & vbCrLf
         _SqlText += ",U2.RowName AS UpdatedBy_N" & vbCrLf
         _SqlText += "FROM CR_TeamMembers A " & vbCrLf
         _SqlText += "LEFT JOIN SC_UserInfo UIM ON A.SC_UserInfo_ID = UIM.RowID" & vbCrLf
         _SqlText += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         _SqlText += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         _SqlText += "WHERE (1=1)" & vbCrLf
         _SqlText += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         _SqlText += "AND (A.CR_Team_ID = @CR_Team_ID)" & vbCrLf
         _SqlText += IsActive_Where & vbCrLf

         Dim _SqlExp As String = ""
         ' The isolation level is set for the whole session of this connection. These reads
         ' therefore see uncommitted rows, including rows written but not yet committed through
         ' the Transaction_ of another instance.
         _SqlExp += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         _SqlExp += "SELECT * FROM " & vbCrLf
         ' Wrapping the query as Q lets Where_ and SortFileds_ refer to the computed columns, such
         ' as SC_UserInfo_ID_N or UpdatedBy_N, as well as to table columns without the A. prefix.
         _SqlExp += "(" & _SqlText & ")Q" & vbCrLf
         _SqlExp += "WHERE (1=1) " & vbCrLf
         ' Where_ is appended as raw SQL after WHERE (1=1). It must be empty or start with AND or
         ' OR, for example "AND SortIndex > 3".
         _SqlExp += Where_ & vbCrLf
         ' A blank or whitespace-only SortFileds_ falls back to SortIndex ascending. Passing
         ' Nothing raises on Trim, which is caught, and the method returns an empty table.
         If SortFileds_.Trim.Length > 0 Then
            _SqlExp += "ORDER BY " & SortFileds_ & vbCrLf
         Else
            _SqlExp += "ORDER BY " & SortIndex & " ASC" & vbCrLf
         End If
         _SqlExp += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         mCommand.CommandType = CommandType.Text
         mCommand.CommandText = _SqlExp

         With mCommand
            ' The company id always comes from CurrentCompanyInfo_, so a caller cannot list
            ' another company's team members through this method.
            .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@CR_Team_ID", CR_Team_ID_)
         End With

         mAdapter.SelectCommand = mCommand
         mAdapter.Fill(mDataSet)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Select_All"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Select_All"

      Finally
         mCommand.Dispose()
         mAdapter.Dispose()
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      If mDataSet.Tables.Count = 0 Then Return New DataTable
      Return mDataSet.Tables(0)
   End Function

   ''' <summary>
   ''' Same filters and ordering as Select_All, but returns only RowID and SortIndex. A caller can
   ''' walk the rows in their current order and write new sequential values back with
   ''' Update_SortIndex.
   ''' </summary>
   Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal CR_Team_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
      Dim mDataSet As New DataSet
      Dim mAdapter As New SqlDataAdapter
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try
         Dim IsActive_Where As String = ""

         Select Case IsActive_
            Case Enums.IsActive.All : IsActive_Where = ""
            Case Enums.IsActive.OnlyActives : IsActive_Where = "and (A.IsActive=1)"
            Case Enums.IsActive.OnlyUnActives : IsActive_Where = "and (A.IsActive=0)"
         End Select

         Dim _SqlText As String = ""
         _SqlText += "SELECT A.RowID, A.SortIndex " & vbCrLf
         _SqlText += "FROM CR_TeamMembers A " & vbCrLf
         _SqlText += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         _SqlText += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         _SqlText += "WHERE (1=1)" & vbCrLf
         _SqlText += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         _SqlText += "AND (A.CR_Team_ID = @CR_Team_ID)" & vbCrLf
         _SqlText += IsActive_Where & vbCrLf

         Dim _SqlExp As String = ""
         _SqlExp += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         _SqlExp += "SELECT * FROM " & vbCrLf
         _SqlExp += "(" & _SqlText & ")Q" & vbCrLf
         _SqlExp += "WHERE (1=1) " & vbCrLf
         _SqlExp += Where_ & vbCrLf
         If SortFileds_.Trim.Length > 0 Then
            _SqlExp += "ORDER BY " & SortFileds_ & vbCrLf
         Else
            _SqlExp += "ORDER BY " & SortIndex & " ASC" & vbCrLf
         End If
         _SqlExp += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         mCommand.CommandType = CommandType.Text

         mCommand.CommandText = _SqlExp

         With mCommand
            .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@CR_Team_ID", CR_Team_ID_)
         End With

         mAdapter.SelectCommand = mCommand
         mAdapter.Fill(mDataSet)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

      Finally
         mCommand.Dispose()
         mAdapter.Dispose()
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      If mDataSet.Tables.Count = 0 Then Return New DataTable
      Return mDataSet.Tables(0)
   End Function

   ''' <summary>
   ''' Proposes the next SortIndex for a team: one above the current highest in the current company.
   ''' Inactive rows are counted too. The query runs on its own connection and outside the caller's
   ''' transaction, so two callers reading at the same time can get the same value.
   ''' </summary>
   Public Function Get_New_SortIndex(ByVal CR_Team_ID_ As Long) As Decimal
      Dim Result As Long = 1
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand

      Try

         Dim _SqlText As String = ""
         _SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         ' Example: existing SortIndex values 1, 2 and 5 give 6. A team with no rows gives
         ' ISNULL(NULL, 0) + 1 = 1.
         _SqlText += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
         _SqlText += "FROM CR_TeamMembers A" & vbCrLf
         _SqlText += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         _SqlText += "AND (A.CR_Team_ID = @CR_Team_ID)" & vbCrLf
         _SqlText += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         mCommand.CommandType = CommandType.Text
         mCommand.CommandText = _SqlText

         With mCommand
            .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@CR_Team_ID", CR_Team_ID_)
         End With

         ' The scalar is converted to Long, so a fractional maximum is rounded to a whole number
         ' before returning. If the query raises, Result keeps its starting value of 1.
         Result = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(mCommand.ExecuteScalar, 1D), Long)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

      Finally
         mCommand = Nothing
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      Return CDec(Result)
   End Function

   ''' <summary>
   ''' Returns True when no other row in the same company and team already uses this SC_UserInfo_ID.
   ''' Pass the row's own RowID when editing, so the row is not counted against itself. For a new
   ''' row, pass a RowID no row has. Any failure returns False, which reports the user as a
   ''' duplicate.
   ''' </summary>
   Public Function IsUnique_SC_UserInfo_ID(ByVal SC_UserInfo_ID_ As Long, ByVal CR_Team_ID_ As Long, ByVal RowID_ As Long) As Boolean
      Dim Result As Boolean = False
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try

         Dim _SqlText As String = ""
         _SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         _SqlText += "SELECT COUNT(*) " & vbCrLf
         _SqlText += "FROM CR_TeamMembers A" & vbCrLf
         _SqlText += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         _SqlText += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
         _SqlText += "AND (A.CR_Team_ID = @CR_Team_ID)" & vbCrLf
         ' This exclusion is what allows an unchanged user on an existing row to pass. Without it,
         ' every update would count its own row and fail the check.
         _SqlText += "AND (A.RowID <> @RowID)" & vbCrLf
         _SqlText += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         ' The timeout is raised to 2000 seconds from the SqlCommand default of 30.
         mCommand.CommandTimeout = 2000
         mCommand.CommandType = CommandType.Text
         mCommand.CommandText = _SqlText

         With mCommand
            .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            .Parameters.AddWithValue("@CR_Team_ID", CR_Team_ID_)
            .Parameters.AddWithValue("@RowID", RowID_)
         End With

         Dim CountRec_ As Long = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(mCommand.ExecuteScalar, 0D), Long)

         ' Example: one other member row in the team with this user gives CountRec_ = 1 and a
         ' result of False. Zero such rows gives True.
         If CountRec_ = 0 Then
            Result = True
         Else
            Result = False
         End If

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "IsUnique_SC_UserInfo_ID"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "IsUnique_SC_UserInfo_ID"

      Finally
         mCommand = Nothing
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      Return Result
   End Function

   ''' <summary>
   ''' Looks up the member's user id by RowID alone, without a company filter. Result starts at -1,
   ''' so a query that raises returns -1. Callers should treat -1 as "not found or failed".
   ''' </summary>
   Public Function Get_SC_UserInfo_ID(ByVal RowID_ As Long) As Long
      Dim Result As Long = -1
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try

         Dim _SqlText As String = ""
         _SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         _SqlText += "SELECT A.SC_UserInfo_ID " & vbCrLf
         _SqlText += "FROM CR_TeamMembers A" & vbCrLf
         _SqlText += "WHERE (A.RowID = @RowID)" & vbCrLf
         _SqlText += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         mCommand.CommandTimeout = 2000
         mCommand.CommandType = CommandType.Text
         mCommand.CommandText = _SqlText
         mCommand.Parameters.AddWithValue("@RowID", RowID_)
         ' ExecuteScalar yields Nothing when no row matches, and -1D is given to GetNumericValue
         ' as the default for that case.
         Result = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(mCommand.ExecuteScalar, -1D), Long)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID"

      Finally
         mCommand = Nothing
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      Return Result
   End Function

   ''' <summary>
   ''' Same pattern as Get_SC_UserInfo_ID, but returns the team id of the row. It also returns -1
   ''' when the query fails.
   ''' </summary>
   Public Function Get_CR_Team_ID(ByVal RowID_ As Long) As Long
      Dim Result As Long = -1
      Dim mSqlConnection As New SqlConnection(CnString)
      Dim mCommand As New SqlCommand
      Try

         Dim _SqlText As String = ""
         _SqlText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         _SqlText += "SELECT A.CR_Team_ID " & vbCrLf
         _SqlText += "FROM CR_TeamMembers A" & vbCrLf
         _SqlText += "WHERE (A.RowID = @RowID)" & vbCrLf
         _SqlText += vbCrLf

         mSqlConnection.Open()
         mCommand.Connection = mSqlConnection
         mCommand.CommandTimeout = 2000
         mCommand.CommandType = CommandType.Text
         mCommand.CommandText = _SqlText
         mCommand.Parameters.AddWithValue("@RowID", RowID_)
         Result = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(mCommand.ExecuteScalar, -1D), Long)

      Catch exSQL As SqlException
         Err_.ErrDesc = exSQL.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(exSQL.ErrorCode)
         Err_.ErrRutine = ClassFullName_ & "Get_CR_Team_ID"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = ClassFullName_ & "Get_SC_CR_Team_ID"

      Finally
         mCommand = Nothing
         If mSqlConnection.State = ConnectionState.Open Then mSqlConnection.Close()
      End Try

      Return Result
   End Function

#End Region

#Region "Tools"
   ''' <summary>
   ''' Checks that the row still exists before an edit, using Select_By_RowID on its own connection.
   ''' Because read errors inside Select_By_RowID also produce an empty table, a failed read is
   ''' reported as "not found". IsShowErrMsg_ decides whether Err_ shows the message to the user.
   ''' </summary>
   Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
      Dim Result As Boolean = False
      ' Clearing first stops an error text left by an earlier call from being shown or read as
      ' this check's result.
      Err_.ClearErr()

      If Select_By_RowID(RowID_).Rows.Count = 0 Then
         ' The Persian message says the selected record was not found in the database, so it
         ' cannot be edited. It overwrites any ErrDesc that Select_By_RowID set on failure.
         Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
      Else
         Result = True
      End If

      ' The message is shown only on failure and only when asked for. On success Err_ stays
      ' cleared.
      If Not Result And IsShowErrMsg_ Then Err_.MsgErr()

      Return Result
   End Function

   ''' <summary>
   ''' The same existence check as CanEdit, with a delete-specific message. It does not look for
   ''' rows elsewhere that refer to this member.
   ''' </summary>
   Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
      Dim Result As Boolean = False
      Err_.ClearErr()

      If Select_By_RowID(RowID_).Rows.Count = 0 Then
         Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
      Else
         Result = True
      End If

      If Not Result And IsShowErrMsg_ Then Err_.MsgErr()

      Return Result
   End Function
#End Region

End Class
End Namespace
