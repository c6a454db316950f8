Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_Common.AppFunctions
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.Common.Common

Namespace CRM

''' <summary>
''' Reads and writes rows of the CR_CommentLogAssociation table, each linking a CR_Comment row to a
''' CR_Log row with a sort position. Insert_, Update_, Update_SortIndex and Delete_ run on the
''' Connection and Transaction set by the caller. Every select and lookup opens its own connection
''' from CnString and closes it in Finally. Failures are written to the shared Err_ object and
''' reported as False, an empty table or a fallback number; only Select_By_RowID rethrows. CanEdit
''' and CanDelete first confirm the row exists, then defer to CR_Comment's rule for the linked
''' comment.
''' </summary>
Public Class CR_CommentLogAssociation

#Region " Class Data "

   ''' <summary>
   ''' Joined with a method name into Err_.ErrRutine, so a recorded error names the routine that
   ''' raised it.
   ''' </summary>
   Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CommentLogAssociation."

   Public Const TableName_ As String = "CR_CommentLogAssociation"
   Public Const RowID As String = "RowID"
   Public Const GN_Company_ID As String = "GN_Company_ID"
   Public Const CR_Comment_ID As String = "CR_Comment_ID"
   Public Const CR_Log_ID As String = "CR_Log_ID"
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

#End Region

#Region " Properties "

   ''' <summary>
   ''' Caller-supplied transaction attached to every insert, update and delete command. ADO.NET
   ''' refuses to execute a command whose transaction belongs to a different connection, so it must
   ''' come from Connection_. The select methods never use it.
   ''' </summary>
   Private Transaction_ As SqlTransaction
   Public Property Transaction() As SqlTransaction
      Get
         Return Transaction_
      End Get
      Set(ByVal Value As SqlTransaction)
         Transaction_ = Value
      End Set
   End Property

   ''' <summary>
   ''' Caller-owned connection for the write methods. It is never opened or closed here, so it must
   ''' already be open when Insert_, Update_, Update_SortIndex or Delete_ runs.
   ''' </summary>
   Private Connection_ As SqlConnection
   Public Property Connection() As SqlConnection
      Get
         Return Connection_
      End Get
      Set(ByVal Value As SqlConnection)
         Connection_ = Value
      End Set
   End Property

#End Region

#Region " Constructor "

   ''' <summary>
   ''' Use this constructor before any write so the commands get a connection and a transaction.
   ''' Both can also be set later through the properties.
   ''' </summary>
   Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
      Transaction_ = _Transaction
      Connection_ = _Connection
   End Sub

   ''' <summary>
   ''' Enough for the select, lookup and permission methods, which open their own connections. The
   ''' write methods need Connection to be set first.
   ''' </summary>
   Public Sub New()

   End Sub

#End Region

#Region " Methods "

   ''' <summary>
   ''' Adds one association row and returns True once the insert executes. On any exception it
   ''' records the error in Err_ and returns False. Company, inserting user, Farsi date and time are
   ''' filled in here rather than passed in. IsActive and the update columns are not set by this
   ''' insert.
   ''' </summary>
   Public Function Insert_(ByVal CR_Comment_ID_ As Int64, ByVal CR_Log_ID_ As Int64, ByVal SortIndex_ As Decimal _
                           , ByVal RowDesc_ As String _
                           , ByVal UniqueIdentifierValue_ As String) As Boolean

      Insert_ = False

      ' Created up front so the Finally block always has an object to dispose, even when the
      ' builder call throws. On success it is replaced by the builder's command.
      Dim Command As New SqlCommand

      Try

         ' Taken from the session globals, so the row is stamped with whichever company and user
         ' are current at call time.
         Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
         Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
         Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
         Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

         ' Fields and Values are matched by position. Any column added to one array must be added
         ' at the same index in the other. SortIndex_ can be a value from Get_New_SortIndex to
         ' place the row last.
         Dim Fields() As Object = {GN_Company_ID _
                                  , CR_Comment_ID _
                                  , CR_Log_ID _
                                  , SortIndex _
                                  , RowDesc _
                                  , InsertedBy _
                                  , FDateInsert _
                                  , FTimeInsert _
                                  , UniqueIdentifierValue _
                                  }

         Dim Values() As Object = {GN_Company_ID_ _
                                  , CR_Comment_ID_ _
                                  , CR_Log_ID_ _
                                  , SortIndex_ _
                                  , RowDesc_ _
                                  , InsertedBy_ _
                                  , FDateInsert_ _
                                  , FTimeInsert_ _
                                  , UniqueIdentifierValue_ _
                                  }

         Command = Build_Insert_Command(TableName_, Fields, Values)
         ' Attaching the caller's connection and transaction makes the insert part of the caller's
         ' unit of work, so it commits or rolls back with the other writes.
         Command.Connection = Connection_
         Command.Transaction = Transaction_

         Command.ExecuteNonQuery()

         Insert_ = True

      Catch SqlExp As SqlException

         ' ErrNumber combines the VB Err.Number with the SqlException's ErrorCode, in the form
         ' "Err.Number/ErrorCode", so both codes are kept in one string.
         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Insert_"
         End With

      Catch Exp As Exception

         ' Non-SQL failures, such as executing with no connection set, keep only the VB error
         ' number and text.
         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Insert_"
         End With

      Finally
         Command.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Rewrites the editable columns of one row by RowID and stamps the updater, Farsi date and
   ''' time. Returns True once the command runs, even if no row matched. Returns False after
   ''' recording an exception in Err_. Company and the comment and log links cannot be changed
   ''' through this method.
   ''' </summary>
   Public Function Update_(ByVal RowID_ As Int64 _
                           , ByVal SortIndex_ As Decimal _
                           , ByVal RowDesc_ As String _
                           , ByVal IsActive_ As Boolean _
                           ) As Boolean

      Update_ = False

      Dim Command As New SqlCommand

      Try

         Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
         Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
         Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
         ' These two values are SQL expressions tagged with the keyword marker rather than plain
         ' data: the server's GETDATE() and the row's stored RowUpdateVersion plus one. For
         ' example, a row at version 3 becomes 4, whatever version the client last read.
         Dim s_UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
         Dim s_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

         Dim Fields() As Object = {IsActive _
                                 , SortIndex _
                                 , RowDesc _
                                 , UpdatedBy _
                                 , FDateUpdate _
                                 , FTimeUpdate _
                                 , UpdateServerDateTime _
                                 , RowUpdateVersion _
                                 }

         Dim Values() As Object = {IsActive_ _
                                 , SortIndex_ _
                                 , RowDesc_ _
                                 , UpdatedBy_ _
                                 , FDateUpdate_ _
                                 , FTimeUpdate_ _
                                 , s_UpdateServerDateTime _
                                 , s_RowUpdateVersion _
                                 }

         ' The WHERE text names @RowID. Its value is added only after Build_Update_Command
         ' returns, because the builder supplies the Command object that receives the parameter.
         Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"

         Command = Build_Update_Command(TableName_, Fields, Values, Where_)
         Command.Connection = Connection_
         Command.Transaction = Transaction_

         Command.Parameters.AddWithValue("@" & RowID, RowID_)
         Command.ExecuteNonQuery()

         Update_ = True

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Update_"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Update_"
         End With

      Finally
         Command.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Changes only SortIndex for one row and leaves the audit columns and RowUpdateVersion
   ''' untouched. Unlike Update_, it returns True only when at least one row was affected. A missing
   ''' RowID therefore yields False with no error recorded in Err_.
   ''' </summary>
   Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean

      Update_SortIndex = False

      Dim Command As New SqlCommand

      Try

         Dim Fields() As Object = {SortIndex}
         Dim Values() As Object = {SortIndex_}
         Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"

         Command = Build_Update_Command(TableName_, Fields, Values, Where_)
         Command.Connection = Connection_
         Command.Transaction = Transaction_

         Command.Parameters.AddWithValue("@" & RowID, RowID_)
         If Command.ExecuteNonQuery() > 0 Then
            Update_SortIndex = True
         End If

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Update_SortIndex"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Update_SortIndex"
         End With

      Finally
         Command.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Deletes by RowID through Build_Delete_Command, which receives the key as a field and value
   ''' pair. Returns True after execution even when no row had that RowID.
   ''' </summary>
   Public Function Delete_(ByVal RowID_ As Int64) As Boolean

      Delete_ = False

      Dim Command As New SqlCommand

      Try

         Dim Fields() As Object = {RowID}
         Dim Values() As Object = {RowID_}

         Command = Build_Delete_Command(TableName_, Fields, Values)
         Command.Connection = Connection_
         Command.Transaction = Transaction_

         Command.ExecuteNonQuery()

         Delete_ = True

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Delete_"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Delete_"
         End With

      Finally
         Command.Dispose()

      End Try

   End Function

   ''' <summary>
   ''' Returns the full row for one RowID on its own connection, outside any caller transaction.
   ''' Unlike the other reads, it records the error and then rethrows. CanEdit and CanDelete
   ''' therefore propagate database failures instead of treating them as missing rows.
   ''' </summary>
   Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

      Dim DS As New DataSet
      Dim DA As New SqlDataAdapter
      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try

         Connection.Open()

         Command = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
         Command.Connection = Connection
         Command.Parameters.AddWithValue("@" & RowID, RowID_)

         DA.SelectCommand = Command
         DA.Fill(DS)

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Select_By_RowID"
         End With
         Throw

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Select_By_RowID"
         End With
         Throw

      Finally

         Command.Dispose()
         DA.Dispose()
         If Connection.State = ConnectionState.Open Then Connection.Close()

      End Try

      ' Reached only when no exception was rethrown, so the table created by the fill is present.
      ' It is empty when no row matches.
      Return (DS.Tables(0))

   End Function

   ''' <summary>
   ''' Lists the associations of one log in the current company, with the comment text and the
   ''' inserting and updating user names, filtered by IsActive_. The inner query is wrapped as Q so
   ''' that Where_ and SortFileds_ can refer to any output column, including Comment, InsertedBy_N
   ''' and UpdatedBy_N.
   ''' </summary>
   Public Function Select_All(ByVal IsActive_ As IsActive _
                              , ByVal CR_Log_ID_ As Int64 _
                              , ByVal Where_ As String _
                              , ByVal SortFileds_ As String _
                              ) As DataTable

      Dim DS As New DataSet
      Dim DA As New SqlDataAdapter
      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try
            Dim SqlCriteria_ As String = ""
            Dim SqlFields_ As String
            Dim SqlFields_Both_R_Q_ As String
            ' All adds no condition. Active and InActive add an IsActive test; for example, Active
            ' appends "and (A.IsActive=1)" after the log condition.
            Select Case IsActive_
               Case ERP_Common.Enums.IsActive.All
                  SqlCriteria_ = ""
               Case ERP_Common.Enums.IsActive.Active
                  SqlCriteria_ = "and (A.IsActive=1)"
               Case ERP_Common.Enums.IsActive.InActive
                  SqlCriteria_ = "and (A.IsActive=0)"
            End Select

            SqlFields_ = ""
            SqlFields_ &= "SELECT A.*" & vbCrLf
            SqlFields_ &= ",C.Comment" & vbCrLf
            SqlFields_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlFields_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlFields_ &= "FROM CR_CommentLogAssociation A " & vbCrLf
            SqlFields_ &= "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & vbCrLf
            SqlFields_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlFields_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlFields_ &= "WHERE (1=1)" & vbCrLf
            SqlFields_ &= "AND (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
            SqlFields_ &= "AND (A.CR_Log_ID = @" & CR_Log_ID & ")" & vbCrLf
            SqlFields_ &= SqlCriteria_ & vbCrLf

            SqlFields_Both_R_Q_ = ""
            ' READ UNCOMMITTED lets the list load without waiting on rows locked by open
            ' transactions. The result can include changes that are later rolled back.
            SqlFields_Both_R_Q_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlFields_Both_R_Q_ &= "SELECT * FROM " & vbCrLf
            SqlFields_Both_R_Q_ &= "(" & SqlFields_ & ")Q" & vbCrLf
            SqlFields_Both_R_Q_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as SQL text after "WHERE (1=1)". It must be empty or start with
            ' AND or OR, e.g. "AND (IsActive = 1)", and it can use only columns of Q.
            SqlFields_Both_R_Q_ &= Where_ & vbCrLf
            ' An empty or blank SortFileds_ falls back to SortIndex ascending. Otherwise the value
            ' is used as written after ORDER BY, e.g. "FDateInsert DESC". A null SortFileds_
            ' throws on Trim and ends in the empty-table path.
            If SortFileds_.Trim.Length > 0 Then
               SqlFields_Both_R_Q_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
               SqlFields_Both_R_Q_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SqlFields_Both_R_Q_ &= vbCrLf

         Connection.Open()

         With Command
            .Connection = Connection
            .CommandType = CommandType.Text
            .CommandText = SqlFields_Both_R_Q_

            With Command.Parameters
               ' The company comes from the session rather than from a parameter, so results are
               ' limited to the current company.
               .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
               .AddWithValue("@" & CR_Log_ID, CR_Log_ID_)
            End With
         End With

            DA.SelectCommand = Command
            DA.Fill(DS)

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Select_All"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Select_All"
         End With

      Finally

         ' Ensures a table exists, so the Return below cannot fail after a swallowed error. In
         ' that case callers get an empty table with no columns and must check Err_ to tell a
         ' failure from no rows.
         If DS.Tables.Count = 0 Then DS.Tables.Add(New DataTable)

         Command.Dispose()
         DA.Dispose()
         If Connection.State = ConnectionState.Open Then Connection.Close()

      End Try

      Return (DS.Tables(0))

   End Function

   ''' <summary>
   ''' Applies the same filtering as Select_All but returns only RowID and SortIndex, a list that
   ''' can be passed row by row to Update_SortIndex. Because Q exposes just these two columns,
   ''' Where_ and SortFileds_ may refer only to RowID and SortIndex.
   ''' </summary>
   Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As IsActive _
                              , ByVal CR_Log_ID_ As Int64 _
                              , ByVal Where_ As String _
                              , ByVal SortFileds_ As String _
                              ) As DataTable

      Dim DS As New DataSet
      Dim DA As New SqlDataAdapter
      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try
         Dim SqlCriteria_ As String = ""
         Dim SqlFields_ As String
         Dim SqlFields_Both_R_Q_ As String
         Select Case IsActive_
            Case ERP_Common.Enums.IsActive.All
               SqlCriteria_ = ""
            Case ERP_Common.Enums.IsActive.Active
               SqlCriteria_ = "and (A.IsActive=1)"
            Case ERP_Common.Enums.IsActive.InActive
               SqlCriteria_ = "and (A.IsActive=0)"
         End Select

         SqlFields_ = ""
         SqlFields_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
         SqlFields_ &= "FROM CR_CommentLogAssociation A " & vbCrLf
         SqlFields_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         SqlFields_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         SqlFields_ &= "WHERE (1=1)" & vbCrLf
         SqlFields_ &= "AND (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
         SqlFields_ &= "AND (A.CR_Log_ID = @" & CR_Log_ID & ")" & vbCrLf
         SqlFields_ &= SqlCriteria_ & vbCrLf

         SqlFields_Both_R_Q_ = ""
         SqlFields_Both_R_Q_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlFields_Both_R_Q_ &= "SELECT * FROM " & vbCrLf
         SqlFields_Both_R_Q_ &= "(" & SqlFields_ & ")Q" & vbCrLf
         SqlFields_Both_R_Q_ &= "WHERE (1=1) " & vbCrLf
         SqlFields_Both_R_Q_ &= Where_ & vbCrLf
         If SortFileds_.Trim.Length > 0 Then
            SqlFields_Both_R_Q_ &= "ORDER BY " & SortFileds_ & vbCrLf
         Else
            SqlFields_Both_R_Q_ &= "ORDER BY SortIndex ASC" & vbCrLf
         End If
         SqlFields_Both_R_Q_ &= vbCrLf

         Connection.Open()

         With Command
            .Connection = Connection
            .CommandType = CommandType.Text
            .CommandText = SqlFields_Both_R_Q_

            With Command.Parameters
               .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
               .AddWithValue("@" & CR_Log_ID, CR_Log_ID_)
            End With
         End With

         DA.SelectCommand = Command
         DA.Fill(DS)

      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Select_RowIDs"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Select_RowIDs"
         End With

      Finally

         If DS.Tables.Count = 0 Then DS.Tables.Add(New DataTable)

         Command.Dispose()
         DA.Dispose()
         If Connection.State = ConnectionState.Open Then Connection.Close()

      End Try

      Return (DS.Tables(0))

   End Function

   ''' <summary>
   ''' Gives the next position at the end of a log's list in the current company: the largest
   ''' SortIndex plus one, or 1 when the log has no rows. For example, indexes 1, 2 and 5 give 6.
   ''' The result passes through Int64, so a fractional maximum is rounded: 2.5 + 1 = 3.5 becomes 4
   ''' under Convert's round-half-to-even.
   ''' </summary>
   Public Function Get_New_SortIndex(ByVal CR_Log_ID_ As Int64) As Decimal

      ' Also the value returned if the query throws, because errors are only recorded in Err_.
      Dim Val_ As Int64 = 1

      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try

         Dim SqlText As String = ""
         SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlText &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
         SqlText &= "FROM CR_CommentLogAssociation A" & vbCrLf
         SqlText &= "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
         SqlText &= "AND (A.CR_Log_ID = @" & CR_Log_ID & ")" & vbCrLf
         SqlText &= vbCrLf

         Connection.Open()
         With Command
            .Connection = Connection
            .CommandType = CommandType.Text
            .CommandText = SqlText

            With Command.Parameters
               .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
               .AddWithValue("@" & CR_Log_ID, CR_Log_ID_)
            End With

            Val_ = Convert.ToInt64(GetNumericValue(.ExecuteScalar, 1))

         End With


      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Get_New_SortIndex"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Get_New_SortIndex"
         End With

      Finally
         Command = Nothing
         If Connection.State = ConnectionState.Open Then Connection.Close()
      End Try

      Return Val_

   End Function

   ''' <summary>
   ''' Looks up the comment linked to an association row. Returns -1 if the query throws, because
   ''' the error is only recorded in Err_.
   ''' </summary>
   Public Function Get_CR_Comment_ID(ByVal RowID_ As Int64) As Int64

      Dim Val_ As Int64 = -1

      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try

         Dim SqlText As String = ""
         SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlText &= "SELECT A.CR_Comment_ID " & vbCrLf
         SqlText &= "FROM CR_CommentLogAssociation A" & vbCrLf
         ' Written literally as @RowID. It matches the parameter added below because the RowID
         ' constant holds "RowID".
         SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
         SqlText &= vbCrLf

         Connection.Open()

         With Command
            .Connection = Connection
            ' CommandTimeout is in seconds, so this single-row lookup may wait up to 2000 seconds
            ' before it fails.
            .CommandTimeout = 2000
            .CommandType = CommandType.Text
            .CommandText = SqlText
            .Parameters.AddWithValue("@" & RowID, RowID_)
            Val_ = Convert.ToInt64(GetNumericValue(.ExecuteScalar, -1))
         End With


      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Get_CR_Comment_ID"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Get_CR_Comment_ID"
         End With

      Finally
         Command = Nothing
         If Connection.State = ConnectionState.Open Then Connection.Close()

      End Try

      Return Val_

   End Function

   ''' <summary>
   ''' The same lookup as Get_CR_Comment_ID, but for the linked log, with the same -1 result on
   ''' failure and the same long timeout.
   ''' </summary>
   Public Function Get_CR_Log_ID(ByVal RowID_ As Int64) As Int64

      Dim Val_ As Int64 = -1

      Dim Connection As New SqlConnection(CnString)
      Dim Command As New SqlCommand

      Try

         Dim SqlText As String = ""
         SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlText &= "SELECT A.CR_Log_ID " & vbCrLf
         SqlText &= "FROM CR_CommentLogAssociation A" & vbCrLf
         SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
         SqlText &= vbCrLf

         Connection.Open()

         With Command
            .Connection = Connection
            .CommandTimeout = 2000
            .CommandType = CommandType.Text
            .CommandText = SqlText
            .Parameters.AddWithValue("@" & RowID, RowID_)
            Val_ = Convert.ToInt64(GetNumericValue(.ExecuteScalar, -1))
         End With


      Catch SqlExp As SqlException

         With Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = ClassFullName_ + "Get_CR_Log_ID"
         End With

      Catch Exp As Exception

         With Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = ClassFullName_ + "Get_CR_Log_ID"
         End With

      Finally
         Command = Nothing
         If Connection.State = ConnectionState.Open Then Connection.Close()

      End Try

      Return Val_

   End Function

   ''' <summary>
   ''' Allows editing only when the association row exists and its linked comment passes
   ''' CR_Comment.CanEdit. The association adds no other rule of its own.
   ''' </summary>
   Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
      CanEdit = False

      ' Cleared first so that a message left by an earlier call is not shown for this check.
      Err_.ClearErr()
      If Select_By_RowID(RowID_).Rows.Count = 0 Then
         Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
      Else

            Dim CommentObj As CR_Comment
            ' If the lookup fails it yields -1, and that value is passed to CR_Comment.CanEdit as
            ' the comment ID.
            Dim CR_Comment_ID_ As Int64 = Get_CR_Comment_ID(RowID_)
            CommentObj = New CR_Comment
            ' Passing False stops CR_Comment from showing its own message, so any message is shown
            ' only once, from Err_, below.
            If CommentObj.CanEdit(CR_Comment_ID_, False) Then CanEdit = True

      End If

      ' Shown only on refusal and only when the caller asks, so silent checks can read
      ' Err_.ErrDesc instead.
      If Not CanEdit And IsShowErrMsg_ Then Err_.MsgErr()
   End Function

   ''' <summary>
   ''' Applies the same checks as CanEdit but delegates to CR_Comment.CanDelete. A database error in
   ''' Select_By_RowID arrives as an exception rather than a False result.
   ''' </summary>
   Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
      CanDelete = False

      Err_.ClearErr()
      If Select_By_RowID(RowID_).Rows.Count = 0 Then
         Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
      Else

         Dim CommentObj As CR_Comment
         Dim CR_Comment_ID_ As Int64 = Get_CR_Comment_ID(RowID_)
         CommentObj = New CR_Comment
         If CommentObj.CanDelete(CR_Comment_ID_, False) Then CanDelete = True

      End If

      If Not CanDelete And IsShowErrMsg_ Then Err_.MsgErr()

   End Function

#End Region

End Class

End Namespace
