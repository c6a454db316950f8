Option Strict On
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace CRM
  ''' <summary>
  ''' Data access for the CR_SocialNetworks table: each row links a contact to a social network type
  ''' with a URL, a primary flag and a sort position. Insert, update and delete run on the caller's
  ''' Connection and Transaction. Every select and lookup opens and closes its own connection from
  ''' PublicVariables.CnString. Failures are recorded in PublicVariables.Err_ instead of being
  ''' thrown, except in the two selects that rethrow.
  ''' </summary>
  Public Class CR_SocialNetworks
#Region "Class Declration"
    ''' <summary>
    ''' Prefix for the ErrRutine text in every catch block, so a logged error names this class
    ''' followed by the method, for example ending in "Update_SortIndex".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_SocialNetworks."

#End Region

#Region "General Fields Name Declration"
    ''' <summary>
    ''' Passed to SQL_Builder as the target table. The column constants below serve as column names
    ''' in the built commands and, prefixed with @, as parameter names.
    ''' </summary>
    Public Const TableName_ As String = "CR_SocialNetworks"

    ''' <summary>
    ''' Column name constants. The insert and update methods pair them by position with their value
    ''' arrays, so renaming a column means changing only its constant here.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Contact_ID As String = "CR_Contact_ID"
    Public Const GN_SocialNetworkType_ID As String = "GN_SocialNetworkType_ID"
    Public Const SocialNetworkURL As String = "SocialNetworkURL"
    Public Const IsPrimary As String = "IsPrimary"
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

#Region "Variables"
    ''' <summary>
    ''' Transaction that every write command is enlisted in. Reads ignore it because they run on
    ''' their own connections.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
      Get
        Return Transaction_
      End Get
      Set(ByVal Value As SqlTransaction)
        Transaction_ = Value
      End Set
    End Property
    Dim Transaction_ As SqlTransaction

    ''' <summary>
    ''' Open connection used by Insert_, the Update methods and Delete_. It must be the connection
    ''' that owns Transaction, or ADO.NET rejects the command when it executes.
    ''' </summary>
    Public Property Connection() As SqlConnection
      Get
        Return Connection_
      End Get
      Set(ByVal Value As SqlConnection)
        Connection_ = Value
      End Set
    End Property
    Dim Connection_ As SqlConnection
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Use this constructor for writes. The caller keeps ownership of the connection and
    ''' transaction, and commits or rolls them back.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
      Me.Transaction_ = _Transaction
      Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor Connection_ and Transaction_ stay Nothing. Reads and the
    ''' CanEdit/CanDelete checks still work, but a write fails at ExecuteNonQuery and the error is
    ''' caught, so the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Insert Command"
    ''' <summary>
    ''' Adds one row for the current company and user and returns True once ExecuteNonQuery
    ''' completes without an exception. The number of affected rows is not checked, and the new
    ''' RowID is not returned.
    ''' </summary>
    Public Function Insert_(ByVal CR_Contact_ID_ As Int64, _
                            ByVal GN_SocialNetworkType_ID_ As Int64, _
                            ByVal SocialNetworkURL_ As String, _
                            ByVal IsPrimary_ As Boolean, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
      ' Stays False whenever either catch block runs, so callers check the return value and then
      ' read PublicVariables.Err_ for the reason.
      Dim RetVal As Boolean = False

      Dim cmd As New SqlCommand
      Try
        ' Company and inserting user come from the session-wide CurrentCompanyInfo_ and
        ' CurrentUserInfo_. Callers cannot override them. CInt fails for ids outside the Int32
        ' range, and that failure lands in the general catch.
        Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
        Dim InsertedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
        ' Insert date and time are stored as strings built by the library at the client, not by
        ' the database server.
        Dim FDateInsert_ As String = FarsiDate.strFarsiDate
        Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

        ' Names and values must line up index by index: entry 0 is the company, entry 7 the
        ' inserting user, and so on. Adding a column means adding it at the same position in both
        ' arrays.
        Dim FieldsName_() As Object = {GN_Company_ID, _
                                       CR_Contact_ID, _
                                       GN_SocialNetworkType_ID, _
                                       SocialNetworkURL, _
                                       IsPrimary, _
                                       SortIndex, _
                                       RowDesc, _
                                       InsertedBy, _
                                       FDateInsert, _
                                       FTimeInsert, _
                                       UniqueIdentifierValue}

        Dim FieldsValue_() As Object = {GN_Company_ID_, _
                                        CR_Contact_ID_, _
                                        GN_SocialNetworkType_ID_, _
                                        SocialNetworkURL_, _
                                        IsPrimary_, _
                                        SortIndex_, _
                                        RowDesc_, _
                                        InsertedBy_, _
                                        FDateInsert_, _
                                        FTimeInsert_, _
                                        UniqueIdentifierValue_}

        ' The builder returns a new command, so the SqlCommand created above is replaced before
        ' use. The Finally block disposes whichever command cmd holds at that point.
        cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName_, FieldsValue_)
        cmd.Connection = Connection_
        cmd.Transaction = Transaction_
        ' Connection and transaction are attached just before execution. If the transaction is
        ' rolled back later, the row disappears even though this method already returned True.
        cmd.ExecuteNonQuery()

        RetVal = True

      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Insert_"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Insert_"
        End With
      Finally
        cmd.Dispose()
      End Try

      Return RetVal
    End Function

#End Region

#Region "Update Command"
    ''' <summary>
    ''' Overwrites the editable columns of one row and stamps the updating user, date, time, server
    ''' time and version. GN_Company_ID, InsertedBy, the insert stamps and UniqueIdentifierValue are
    ''' not in the field list, so they keep their inserted values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal CR_Contact_ID_ As Int64, _
                            ByVal GN_SocialNetworkType_ID_ As Int64, _
                            ByVal SocialNetworkURL_ As String, _
                            ByVal IsPrimary_ As Boolean, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean _
                            ) As Boolean
      Dim RetVal As Boolean = False

      Dim cmd As New SqlCommand
      Try
        Dim UpdatedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
        Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
        Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
        ' These two values are strings holding a marker followed by an SQL expression, GETDATE()
        ' and RowUpdateVersion + 1, not ordinary data. Keep the prefix text exactly as written,
        ' because SQL_Builder receives them in the same array as the literal values.
        Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
        Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

        ' IsActive is listed first here but not in Insert_, so order differs between the two
        ' methods. Only the pairing with FieldsValue_ by position matters.
        Dim FieldsName_() As Object = {IsActive, _
                                       CR_Contact_ID, _
                                       GN_SocialNetworkType_ID, _
                                       SocialNetworkURL, _
                                       IsPrimary, _
                                       SortIndex, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}

        Dim FieldsValue_() As Object = {IsActive_, _
                                        CR_Contact_ID_, _
                                        GN_SocialNetworkType_ID_, _
                                        SocialNetworkURL_, _
                                        IsPrimary_, _
                                        SortIndex_, _
                                        RowDesc_, _
                                        UpdatedBy_, _
                                        FDateUpdate_, _
                                        FTimeUpdate_, _
                                        UpdateServerDateTime_, _
                                        RowUpdateVersion_}

        ' The WHERE text refers to @RowID, a parameter the builder does not receive. It has to be
        ' added to the returned command below before execution.
        cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(" & RowID & " = @" & RowID & ")")
        cmd.Connection = Connection_
        cmd.Transaction = Transaction_

        ' Added after building so it joins the parameters the builder created for the SET values.
        cmd.Parameters.AddWithValue("@" & RowID, RowID_)

        ' True only when at least one row matched. A RowID that no longer exists returns False
        ' without writing anything to Err_.
        If cmd.ExecuteNonQuery > 0 Then RetVal = True

      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Update_"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Update_"
        End With
      Finally
        cmd.Dispose()
      End Try

      Return RetVal
    End Function

    ''' <summary>
    ''' Changes only SortIndex on one row and leaves the audit and version columns untouched. It
    ''' returns True only if the row exists. It takes a RowID and a value, so a caller walking the
    ''' rows from Select_RowIDsFor_RenumberSortIndex can assign consecutive positions.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Int64, _
                                     ByVal SortIndex_ As Decimal _
                                     ) As Boolean
      Dim RetVal As Boolean = False

      Dim cmd As New SqlCommand
      Try
        Dim FieldsName_() As Object = {SortIndex}

        Dim FieldsValue_() As Object = {SortIndex_}

        cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(" & RowID & " = @" & RowID & ")")
        cmd.Connection = Connection_
        cmd.Transaction = Transaction_

        cmd.Parameters.AddWithValue("@" & RowID, RowID_)

        If cmd.ExecuteNonQuery > 0 Then RetVal = True

      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Update_SortIndex"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Update_SortIndex"
        End With
      Finally
        cmd.Dispose()
      End Try

      Return RetVal
    End Function

    ''' <summary>
    ''' Clears IsPrimary on every row of the given contact. Running it on the same transaction
    ''' before an Insert_ or Update_ that passes IsPrimary_ True leaves that row as the only primary
    ''' one.
    ''' </summary>
    Public Function Update_IsPrimary_To_False(ByVal CR_Contact_ID_ As Int64) As Boolean
      Dim RetVal As Boolean = False

      Dim cmd As New SqlCommand
      Try
        Dim FieldsName_() As Object = {IsPrimary}

        Dim FieldsValue_() As Object = {False}

        ' The filter is on the contact column, not RowID, so one call can affect many rows.
        cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(" & CR_Contact_ID & " = @" & CR_Contact_ID & ")")
        cmd.Connection = Connection_
        cmd.Transaction = Transaction_

        cmd.Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)

        ' The affected count is ignored, because a contact with no rows is a valid case. True
        ' means only that no exception occurred.
        cmd.ExecuteNonQuery()

        RetVal = True

      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
        End With
      Finally
        cmd.Dispose()
      End Try

      Return RetVal
    End Function

#End Region

#Region "Delete Command"
    ''' <summary>
    ''' Deletes one row by RowID and returns True only if a row was actually removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
      Dim RetVal As Boolean = False

      Dim cmd As New SqlCommand
      Try
        Dim FieldsName_() As Object = {RowID}

        Dim FieldsValue_() As Object = {RowID_}

        ' Here the key is passed as a field/value pair, so the builder creates the condition and
        ' its parameter. No parameter is added by hand, unlike the update methods.
        cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldsName_, FieldsValue_)
        cmd.Connection = Connection_
        cmd.Transaction = Transaction_

        If cmd.ExecuteNonQuery > 0 Then RetVal = True

      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Delete_"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Delete_"
        End With
      Finally
        cmd.Dispose()
      End Try

      Return RetVal
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Reads every column of one row. The result is never Nothing: on failure or no match the
    ''' caller gets a table with zero rows, which CanEdit and CanDelete rely on when they check
    ''' Rows.Count.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
      Select_By_RowID = Nothing
      Dim RetVal As New DataSet
      Dim da As New SqlDataAdapter
      ' Reads open a separate connection, so they run outside Transaction and do not see its
      ' uncommitted rows unless the query itself lowers the isolation level.
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        cn.Open()

        cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
        cmd.Connection = cn
        cmd.Parameters.AddWithValue("@" & RowID, RowID_)
        da.SelectCommand = cmd
        da.Fill(RetVal)
      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Select_By_RowID"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Select_By_RowID"
        End With
      Finally
        cmd.Dispose()
        da.Dispose()
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

      ' If Fill never ran because an exception was caught, the DataSet has no tables. An empty
      ' DataTable is returned instead of indexing Tables(0).
      If RetVal.Tables.Count = 0 Then Return New DataTable
      Return RetVal.Tables(0)
    End Function


    ''' <summary>
    ''' Lists a contact's rows within the current company, with display-name columns for the network
    ''' type and the inserting and updating users. Errors are logged and an empty table is returned.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal CR_Contact_ID_ As Int64, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String _
                               ) As DataTable

      Dim RetVal As New DataSet
      Dim da As New SqlDataAdapter
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        ' Enums.IsActive.All adds no condition. Yes and No add an AND on the bit column. Any other
        ' enum value also falls through to no condition.
        Dim WhereIsActive As String = ""
        Select Case (IsActive_)
          Case Enums.IsActive.All : WhereIsActive = ""
          Case Enums.IsActive.Yes : WhereIsActive = "and (A.IsActive=1)"
          Case Enums.IsActive.No : WhereIsActive = "and (A.IsActive=0)"
        End Select

        Dim St1, St2 As String

        ' The inner query resolves display names through LEFT JOINs. A row whose type or user id
        ' has no match is still returned, with the _N column null.
        St1 = ""
        St1 += "SELECT A.*" & vbCrLf
        St1 += ",SNT.RowName AS GN_SocialNetworkType_ID_N" & vbCrLf
        St1 += ",U1.RowName AS InsertedBy_N" & vbCrLf
        St1 += ",U2.RowName AS UpdatedBy_N" & vbCrLf
        St1 += "FROM CR_SocialNetworks A " & vbCrLf
        St1 += "LEFT JOIN GN_SocialNetworkType SNT ON A.GN_SocialNetworkType_ID = SNT.RowID" & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
        ' WHERE (1=1) lets every following condition, including the optional WhereIsActive, begin
        ' with AND.
        St1 += "WHERE (1=1)" & vbCrLf
        St1 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
        St1 += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
        St1 += WhereIsActive & vbCrLf


        ' The inner query is wrapped as Q so that Where_ and SortFileds_ can refer to the alias
        ' columns such as GN_SocialNetworkType_ID_N. These names do not exist at the inner level.
        St2 = ""
        St2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St2 += "SELECT * FROM " & vbCrLf
        St2 += "(" & St1 & ")Q" & vbCrLf
        St2 += "WHERE (1=1) " & vbCrLf
        ' Where_ is pasted in as raw SQL after WHERE (1=1), so it must be empty or begin with AND
        ' or OR.
        St2 += Where_ & vbCrLf
        ' SortFileds_ must not be Nothing, because Trim would throw. An empty or blank value falls
        ' back to ascending SortIndex.
        If SortFileds_.Trim.Length > 0 Then
          St2 += "ORDER BY " & SortFileds_ & vbCrLf
        Else
          St2 += "ORDER BY SortIndex ASC" & vbCrLf
        End If
        St2 += vbCrLf
        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St2
        With cmd
          ' Company comes from the session, not from the caller, so one contact id never returns
          ' rows of another company.
          .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
          .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
        End With
        da.SelectCommand = cmd
        da.Fill(RetVal)
      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Select_All"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Select_All"
        End With
      Finally
        cmd.Dispose()
        da.Dispose()
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

      If RetVal.Tables.Count = 0 Then Return New DataTable
      Return RetVal.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the contact's rows flagged as primary, with the same joins as Select_All but no
    ''' ORDER BY. If more than one row is flagged, all of them come back in unspecified order.
    ''' </summary>
    Public Function Select_Contact_Primary_Record(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                  ByVal CR_Contact_ID_ As Int64, _
                                                  ByVal Where_ As String _
                                                  ) As DataTable

      Dim RetVal As New DataSet
      Dim da As New SqlDataAdapter
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim WhereIsActive As String = ""
        Select Case (IsActive_)
          Case Enums.IsActive.All : WhereIsActive = ""
          Case Enums.IsActive.Yes : WhereIsActive = "and (A.IsActive=1)"
          Case Enums.IsActive.No : WhereIsActive = "and (A.IsActive=0)"
        End Select

        Dim St1, St2 As String

        St1 = ""
        St1 += "SELECT A.*" & vbCrLf
        St1 += ",SNT.RowName AS GN_SocialNetworkType_ID_N" & vbCrLf
        St1 += ",U1.RowName AS InsertedBy_N" & vbCrLf
        St1 += ",U2.RowName AS UpdatedBy_N" & vbCrLf
        St1 += "FROM CR_SocialNetworks A " & vbCrLf
        St1 += "LEFT JOIN GN_SocialNetworkType SNT ON A.GN_SocialNetworkType_ID = SNT.RowID" & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
        St1 += "WHERE (1=1)" & vbCrLf
        St1 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
        St1 += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
        ' SQL Server converts the string 'True' to bit 1 for this comparison, so the condition
        ' matches IsPrimary = 1.
        St1 += "AND (A.IsPrimary = 'True')" & vbCrLf
        St1 += WhereIsActive & vbCrLf


        St2 = ""
        St2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St2 += "SELECT * FROM " & vbCrLf
        St2 += "(" & St1 & ")Q" & vbCrLf
        St2 += "WHERE (1=1) " & vbCrLf
        St2 += Where_ & vbCrLf
        St2 += vbCrLf
        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St2
        With cmd
          .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
          .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
        End With
        da.SelectCommand = cmd
        da.Fill(RetVal)
      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
        End With
        ' Unlike Select_All, both catch blocks record the error and rethrow, so callers must
        ' handle the exception. An empty result means only that no primary row exists.
        Throw
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
        End With
        Throw
      Finally
        cmd.Dispose()
        da.Dispose()
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

      ' Reached only after Fill ran without throwing, because every failure path above rethrows.
      Return RetVal.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for the contact, ordered by SortFileds_ or by ascending
    ''' SortIndex. It suits walking the rows in display order. Errors are rethrown, as in
    ''' Select_Contact_Primary_Record.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                       ByVal CR_Contact_ID_ As Int64, _
                                                       ByVal Where_ As String, _
                                                       ByVal SortFileds_ As String _
                                                       ) As DataTable

      Dim RetVal As New DataSet
      Dim da As New SqlDataAdapter
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim WhereIsActive As String = ""
        Select Case (IsActive_)
          Case Enums.IsActive.All : WhereIsActive = ""
          Case Enums.IsActive.Yes : WhereIsActive = "and (A.IsActive=1)"
          Case Enums.IsActive.No : WhereIsActive = "and (A.IsActive=0)"
        End Select

        Dim St1, St2 As String

        St1 = ""
        ' Same filters as Select_All, but no display names are selected, so Where_ and SortFileds_
        ' can refer only to RowID and SortIndex.
        St1 += "SELECT A.RowID, A.SortIndex " & vbCrLf
        St1 += "FROM CR_SocialNetworks A " & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
        St1 += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
        St1 += "WHERE (1=1)" & vbCrLf
        St1 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
        St1 += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
        St1 += WhereIsActive & vbCrLf

        St2 = ""
        St2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St2 += "SELECT * FROM " & vbCrLf
        St2 += "(" & St1 & ")Q" & vbCrLf
        St2 += "WHERE (1=1) " & vbCrLf
        St2 += Where_ & vbCrLf
        If SortFileds_.Trim.Length > 0 Then
          St2 += "ORDER BY " & SortFileds_ & vbCrLf
        Else
          St2 += "ORDER BY SortIndex ASC" & vbCrLf
        End If
        St2 += vbCrLf
        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St2
        With cmd
          .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
          .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
        End With
        da.SelectCommand = cmd
        da.Fill(RetVal)
      Catch sqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = sqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & sqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Select_RowIDs"
        End With
        Throw
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Select_RowIDs"
        End With
        Throw
      Finally
        cmd.Dispose()
        da.Dispose()
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

      Return RetVal.Tables(0)
    End Function

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns one more than the highest SortIndex among the contact's rows in the current company,
    ''' active or not. Existing indexes 1, 2 and 5 give 6. A contact with no rows gives ISNULL(NULL,
    ''' 0) + 1 = 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Int64) As Decimal
      ' This 1 is also the result when the query throws, because the catch blocks fall through to
      ' End Function without returning anything else.
      Get_New_SortIndex = 1
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim St1 As String = ""
        St1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        ' READ UNCOMMITTED above means rows inserted by another open transaction count toward MAX.
        ' Two callers running at the same moment can still receive the same value.
        St1 += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
        St1 += "FROM CR_SocialNetworks A" & vbCrLf
        St1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
        St1 += "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
        St1 += "" & vbCrLf

        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St1
        With cmd
          .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
          .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
        End With
        ' The 1 passed to Validating.GetNumericValue is its fallback argument. The value goes
        ' through CLng and then widens to the Decimal return type, so a fractional maximum such as
        ' 2.5 comes back as 3.5 rounded to a whole number.
        Return CLng(Validating.GetNumericValue(cmd.ExecuteScalar, 1))

      Catch SqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = SqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & SqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        End With
      Finally
        cmd = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

    End Function

    ''' <summary>
    ''' Looks up the contact that owns a row. The result is -1 when the query fails, and -1 is also
    ''' the fallback handed to GetNumericValue.
    ''' </summary>
    Public Function Get_CR_Contact_ID(ByVal RowID_ As Int64) As Int64
      Get_CR_Contact_ID = -1
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim St1 As String = ""
        St1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St1 += "SELECT A.CR_Contact_ID " & vbCrLf
        St1 += "FROM CR_SocialNetworks A" & vbCrLf
        St1 += "WHERE (A.RowID = @RowID)" & vbCrLf
        St1 += "" & vbCrLf

        cn.Open()
        cmd.Connection = cn
        ' The timeout is set in seconds. The other readers here keep the default timeout.
        cmd.CommandTimeout = 2000
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St1
        cmd.Parameters.AddWithValue("@RowID", RowID_)
        Return CLng(Validating.GetNumericValue(cmd.ExecuteScalar, -1))

      Catch SqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = SqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & SqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
        End With
      Finally
        cmd = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

    End Function

    ''' <summary>
    ''' Same pattern as Get_CR_Contact_ID, applied to the network type column: -1 on error, or -1
    ''' through the fallback argument.
    ''' </summary>
    Public Function Get_GN_SocialNetworkType_ID(ByVal RowID_ As Int64) As Int64
      Get_GN_SocialNetworkType_ID = -1
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim St1 As String = ""
        St1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St1 += "SELECT A.GN_SocialNetworkType_ID " & vbCrLf
        St1 += "FROM CR_SocialNetworks A" & vbCrLf
        St1 += "WHERE (A.RowID = @RowID)" & vbCrLf
        St1 += "" & vbCrLf

        cn.Open()
        cmd.Connection = cn
        cmd.CommandTimeout = 2000
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St1
        cmd.Parameters.AddWithValue("@RowID", RowID_)
        Return CLng(Validating.GetNumericValue(cmd.ExecuteScalar, -1))

      Catch SqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = SqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & SqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Get_GN_SocialNetworkType_ID"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Get_GN_SocialNetworkType_ID"
        End With
      Finally
        cmd = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

    End Function

    ''' <summary>
    ''' Returns the id of the user who inserted the row, or -1. CanEdit and CanDelete compare this
    ''' value with the current user to decide ownership.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Int64) As Int64
      Get_InsertedBy = -1
      Dim cn As New SqlConnection(PublicVariables.CnString)
      Dim cmd As New SqlCommand
      Try
        Dim St1 As String = ""
        St1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
        St1 += "SELECT A.InsertedBy " & vbCrLf
        St1 += "FROM CR_SocialNetworks A" & vbCrLf
        St1 += "WHERE (A.RowID = @RowID)" & vbCrLf
        St1 += "" & vbCrLf

        cn.Open()
        cmd.Connection = cn
        cmd.CommandTimeout = 2000
        cmd.CommandType = CommandType.Text
        cmd.CommandText = St1
        cmd.Parameters.AddWithValue("@RowID", RowID_)
        Return CLng(Validating.GetNumericValue(cmd.ExecuteScalar, -1))

      Catch SqlExp As SqlException
        With PublicVariables.Err_
          .ErrDesc = SqlExp.Message
          .ErrNumber = (Err.Number.ToString & "/" & SqlExp.ErrorCode.ToString)
          .ErrRutine = ClassFullName_ & "Get_InsertedBy"
        End With
      Catch Exp As Exception
        With PublicVariables.Err_
          .ErrDesc = Err.Description
          .ErrNumber = Err.Number.ToString
          .ErrRutine = ClassFullName_ & "Get_InsertedBy"
        End With
      Finally
        cmd = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
      End Try

    End Function

    ''' <summary>
    ''' Allows an edit when the row exists and the user either holds the edit-all access right or
    ''' inserted the row. When the result is False the reason is left in
    ''' PublicVariables.Err_.ErrDesc, and it is shown when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
      CanEdit = False
      ' Clearing first ensures that the IsNullOrEmpty test below sees only messages set during
      ' this call.
      PublicVariables.Err_.ClearErr()

      ' Select_By_RowID never returns Nothing, so Rows.Count is safe here even when the lookup
      ' failed. A failed lookup is reported the same way as a missing row.
      Dim DT_ As DataTable = Select_By_RowID(RowID_)
      If DT_.Rows.Count = 0 Then
        PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        GoTo Finish
      End If

      ' AndAlso skips the ownership query for users with the access right. If Get_InsertedBy fails
      ' it returns -1, which never matches a user id, so the edit is refused.
      If (Not General.Functions.IsAccess(ERP_Common.Enums.eAccessConstants.CRM_Cont_Address_Edit_All, False)) AndAlso _
         (Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID) Then
        ' When Get_InsertedBy failed it already set ErrDesc with the database error. That message
        ' is kept, and the ownership message is written only when nothing else is recorded.
        If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                                       "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
        GoTo Finish
      End If

      CanEdit = True

Finish:
      ' The message is shown only for a refusal. A successful check leaves Err_ cleared.
      If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
    End Function

    ''' <summary>
    ''' Same rules as CanEdit, but it checks the delete-all access right and sets its own not-found
    ''' and ownership messages.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
      CanDelete = False
      PublicVariables.Err_.ClearErr()

      Dim DT_ As DataTable = Select_By_RowID(RowID_)
      If DT_.Rows.Count = 0 Then
        PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        GoTo Finish
      End If

      ' Users without the delete-all right may delete only rows they inserted. A failed owner
      ' lookup, -1, refuses the delete.
      If (Not General.Functions.IsAccess(ERP_Common.Enums.eAccessConstants.CRM_Cont_Address_Delete_All, False)) AndAlso _
         (Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID) Then
        If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                                       "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
        GoTo Finish
      End If

      CanDelete = True

Finish:
      ' As in CanEdit, the stored message is displayed only when the delete is refused and
      ' IsShowErrMsg_ is True.
      If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
    End Function
#End Region

  End Class
End Namespace
