Option Strict On
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace Secretariat
''' <summary>
''' Stores and maintains the ordered parts that make up an indicator book's number, where each part
''' is either fixed text or a numeric counter with optional zero padding. Writes (insert, update,
''' sort change, delete, counter advance) run on the connection and transaction the caller assigns.
''' Reads open their own connection from CnString and run under READ UNCOMMITTED.
''' Get_New_IndicatorBookNo builds the next number by joining the active parts in SortIndex order,
''' and UPDATE_IndicatorBookNo then stores the advanced counters so the following call yields the
''' next number. Most methods record failures in the shared Err_ object and return False or a
''' default instead of throwing; Select_By_RowID and Select_All rethrow after recording.
''' </summary>
Public Class SE_IndicatorBookNumberParts
  '========================================================================================
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Secretariat.SE_IndicatorBookNumberParts."
  ''' <summary>
  ''' Table name handed to SQL_Builder; the column constants below are the column names passed
  ''' alongside it, and callers can use them to read DataTable rows by name.
  ''' </summary>
  Public Const TableName_ As String = "SE_IndicatorBookNumberParts"

  ''' <summary>
  ''' RowID is the key that Update_, Update_SortIndex, Delete_, Select_By_RowID and Get_MainValue
  ''' filter on.
  ''' </summary>
  Public Const RowID As String = "RowID"
  Public Const GN_Company_ID As String = "GN_Company_ID"
  Public Const SE_IndicatorBook_ID As String = "SE_IndicatorBook_ID"
  Public Const MainValue As String = "MainValue"
  Public Const SortIndex As String = "SortIndex"
  ''' <summary>
  ''' IsAutoNumber marks a part whose numeric MainValue is advanced by one each time a number is
  ''' issued; NumberFixLen is the width it is zero-padded to.
  ''' </summary>
  Public Const IsAutoNumber As String = "IsAutoNumber"
  Public Const NumberFixLen As String = "NumberFixLen"
  Public Const IsActive As String = "IsActive"
  Public Const RowDesc As String = "RowDesc"

  ''' <summary>
  ''' Audit columns: Insert_ fills the insert trio from the current user, date and time, and both
  ''' update methods fill the update set and bump RowUpdateVersion.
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
  Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
  '===============================================================================
  Private Transaction_ As System.Data.SqlClient.SqlTransaction
  ''' <summary>
  ''' Connection and transaction used by every write in this class, including the loop in
  ''' UPDATE_IndicatorBookNo; the read methods ignore them and open a separate connection from
  ''' CnString.
  ''' </summary>
  Private Connection_ As System.Data.SqlClient.SqlConnection
  '===============================================================================
  Public Sub New()

  End Sub
  '================================================= 
  Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
    ' Lets one instance join a transaction the caller already opened, so several writes commit or
    ' roll back together; with the parameterless constructor both stay Nothing until the
    ' properties are set.
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub
  '========================================================================================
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
  '========================================================================================
  Public Function Insert_(ByVal SE_IndicatorBook_ID_ As Long, _
                          ByVal MainValue_ As String, _
                          ByVal SortIndex_ As Integer, _
                          ByVal IsAutoNumber_ As Boolean, _
                          ByVal NumberFixLen_ As Integer, _
                          ByVal RowDesc_ As String, _
                          ByVal UniqueIdentifierValue_ As String) As Boolean
    ' Stays False unless ExecuteNonQuery completes; both catch blocks only record into Err_, so
    ' callers must check the return value and read Err_ for the reason.
    Dim RetVal As Boolean = False
    Dim cmd As New SqlCommand
    Try
      ' Company and user come from the global session objects rather than from parameters, so
      ' every part is tied to the logged-in company and user.
      Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
      Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
      ' Date is stored as a Farsi date string and time as a formatted string, not as DateTime
      ' values.
      Dim FDateInsert_ As String = FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = Common.MyFormatTime()
      '---------------------------------------------------------------------------------------
      cmd = SQL_Builder.Build_Insert_Command(TableName_, _
            New Object() {GN_Company_ID, _
                          SE_IndicatorBook_ID, _
                          MainValue, _
                          SortIndex, _
                          IsAutoNumber, _
                          NumberFixLen, _
                          RowDesc, _
                          UniqueIdentifierValue, _
                          InsertedBy, _
                          FDateInsert, _
                          FTimeInsert}, _
            New Object() {GN_Company_ID_, _
                          SE_IndicatorBook_ID_, _
                          MainValue_, _
                          SortIndex_, _
                          IsAutoNumber_, _
                          NumberFixLen_, _
                          RowDesc_, _
                          UniqueIdentifierValue_, _
                          InsertedBy_, _
                          FDateInsert_, _
                          FTimeInsert_})
      ' SQL_Builder pairs the column array and the value array by position, so adding or
      ' reordering a column means changing both arrays in the same place.
      cmd.Connection = Connection_
      cmd.Transaction = Transaction_
      cmd.ExecuteNonQuery()
      RetVal = True
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Finally
      cmd.Dispose()
    End Try
    '------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Update_(ByVal RowID_ As Long, _
                          ByVal MainValue_ As String, _
                          ByVal IsAutoNumber_ As Boolean, _
                          ByVal NumberFixLen_ As Integer, _
                          ByVal RowDesc_ As String, _
                          ByVal IsActive_ As Boolean) As Boolean
    ' Same pattern as Insert_: False on any failure, with details left in Err_.
    Dim RetVal As Boolean = False
    Dim cmd As New SqlCommand
    Try
      Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
      Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = Common.MyFormatTime()
      ' These two values are SQL expressions, not data: server time and the current version plus
      ' one, both tagged with the <<Sql_Keyword>> prefix.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
      '-------------------------------
      cmd = SQL_Builder.Build_Update_Command(TableName_, _
            New Object() {MainValue, _
                          IsAutoNumber, _
                          NumberFixLen, _
                          IsActive, _
                          RowDesc, _
                          UpdatedBy, _
                          FDateUpdate, _
                          FTimeUpdate, _
                          UpdateServerDateTime, _
                          RowUpdateVersion}, _
            New Object() {MainValue_, _
                          IsAutoNumber_, _
                          NumberFixLen_, _
                          IsActive_, _
                          RowDesc_, _
                          UpdatedBy_, _
                          FDateUpdate_, _
                          FTimeUpdate_, _
                          UpdateServerDateTime_, _
                          RowUpdateVersion_}, _
            "(RowID = @RowID)")
      ' The WHERE text passed to the builder names @RowID, so the parameter is added to the built
      ' command here, before execution.
      cmd.Connection = Connection_
      cmd.Transaction = Transaction_
      ' Only MainValue, IsAutoNumber, NumberFixLen, IsActive and RowDesc change here; SortIndex is
      ' handled separately by Update_SortIndex.
      cmd.Parameters.AddWithValue("@RowID", RowID_)
      cmd.ExecuteNonQuery()
      RetVal = True
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      cmd.Dispose()
    End Try
    '------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                   ByVal SortIndex_ As Integer) As Boolean
    ' Changes only SortIndex plus the audit columns, which lets callers reorder parts without
    ' touching their values.
    Dim RetVal As Boolean = False
    Dim cmd As New SqlCommand
    Try
      Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
      Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = Common.MyFormatTime()
      ' Same server-side expressions as in Update_, so a reorder also advances RowUpdateVersion.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
      '-------------------------------
      cmd = SQL_Builder.Build_Update_Command(TableName_, _
            New Object() {SortIndex, _
                          UpdatedBy, _
                          FDateUpdate, _
                          FTimeUpdate, _
                          UpdateServerDateTime, _
                          RowUpdateVersion}, _
            New Object() {SortIndex_, _
                          UpdatedBy_, _
                          FDateUpdate_, _
                          FTimeUpdate_, _
                          UpdateServerDateTime_, _
                          RowUpdateVersion_}, _
            "(RowID = @RowID)")
      cmd.Connection = Connection_
      cmd.Transaction = Transaction_
      cmd.Parameters.AddWithValue("@RowID", RowID_)
      cmd.ExecuteNonQuery()
      RetVal = True
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      cmd.Dispose()
    End Try
    '------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Delete_(ByVal RowID_ As Long) As Boolean
    ' Removes a single part by key; the key column and its value are passed to the builder as
    ' matching one-element arrays.
    Dim RetVal As Boolean = False
    Dim cmd As New SqlClient.SqlCommand
    Try
      '---------------------------------------------------------------------------------------
      cmd = SQL_Builder.Build_Delete_Command(TableName_, _
            New Object() {RowID}, _
            New Object() {RowID_})
      cmd.Connection = Connection_
      cmd.Transaction = Transaction_
      ' Returns True after execution even if no row matched the RowID.
      cmd.ExecuteNonQuery()
      RetVal = True
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Finally
      cmd.Dispose()
    End Try
    '------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
    ' Reads on its own connection from CnString, so a row inserted inside the caller's open
    ' transaction is not guaranteed to be visible here.
    Dim RetDs As New DataSet
    Dim Da As New System.Data.SqlClient.SqlDataAdapter
    Dim Cn As New System.Data.SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlCommand
    Try
      Cn.Open()
      '------------------------------ 
      Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
      Cmd.Connection = Cn
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Da.SelectCommand = Cmd
      ' The result may have zero rows; CanEdit and CanDelete rely on that count to detect a
      ' missing record.
      Da.Fill(RetDs)
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      ' Unlike the write methods, the error is recorded and then rethrown, so callers of this
      ' method see the exception.
      Throw
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      Throw
    Finally
      Cmd.Dispose()
      Da.Dispose()
      ' The connection is closed whether the fill succeeded or threw.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
    '------------------------------ 
    Return RetDs.Tables(0)
  End Function
  '========================================================================================
  Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                             ByVal SE_IndicatorBook_ID_ As Long, _
                             ByVal Where_ As String) As DataTable
    ' Returns the parts of one indicator book for the current company, ordered by SortIndex, with
    ' the inserting and updating user names joined in as InsertedBy_N and UpdatedBy_N.
    Dim RetDs As New DataSet
    Dim Da As New System.Data.SqlClient.SqlDataAdapter
    Dim Cn As New System.Data.SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlCommand
    Try
      Dim Str_IsActive As String = ""
      ' An IsActive value outside these three cases leaves the filter empty, which behaves like
      ' All.
      Select Case IsActive_
        Case Enums.IsActive.All : Str_IsActive = ""
        Case Enums.IsActive.ActiveRows : Str_IsActive = "and (A.IsActive=1)"
        Case Enums.IsActive.InActiveRows : Str_IsActive = "and (A.IsActive=0)"
      End Select
      '-------------------------------
      Dim Str_Select As String = ""
      ' The inner query is wrapped as derived table Q so the caller's filter and the ORDER BY can
      ' use the joined name columns as well as table columns.
      Str_Select &= "SELECT A.*" & vbCrLf
      Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
      Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
      Str_Select &= "FROM SE_IndicatorBookNumberParts A " & vbCrLf
      Str_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      Str_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      Str_Select &= "WHERE (1=1)" & vbCrLf
      Str_Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      Str_Select &= "AND (A.SE_IndicatorBook_ID = @SE_IndicatorBook_ID)" & vbCrLf
      Str_Select &= Str_IsActive & vbCrLf
      '-------------------------------
      Dim StrSql As String = ""
      ' READ UNCOMMITTED lets this read return rows that other sessions have not yet committed.
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT * FROM " & vbCrLf
      StrSql &= "(" & Str_Select & ")Q" & vbCrLf
      StrSql &= "WHERE (1=1) " & vbCrLf
      ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start with AND and
      ' refer to columns of Q, e.g. "AND (IsAutoNumber = 1)".
      StrSql &= Where_ & vbCrLf
      StrSql &= "ORDER BY SortIndex ASC" & vbCrLf
      StrSql &= "" & vbCrLf
      '------------------------------ 
      Cn.Open()
      Cmd.Connection = Cn
      Cmd.CommandType = CommandType.Text
      Cmd.CommandText = StrSql
      With Cmd
        ' Company filter uses the session company rather than a parameter, so a call never returns
        ' another company's parts.
        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SE_IndicatorBook_ID", SE_IndicatorBook_ID_)
      End With
      Da.SelectCommand = Cmd
      Da.Fill(RetDs)
      '------------------------------ 
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Finally
      Cmd.Dispose()
      Da.Dispose()
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
    '------------------------------ 
    Return RetDs.Tables(0)
  End Function
  '========================================================================================
  Public Function Get_MainValue(ByVal RowID_ As Long) As String
    ' Returns "" when no row matches, when MainValue is NULL, or when an error was recorded in
    ' Err_.
    Dim RetVal As String = ""
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try
      '----------------------------------------------------------------------------------------------
      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT A.MainValue " & vbCrLf
      StrSql &= "FROM SE_IndicatorBookNumberParts A" & vbCrLf
      StrSql &= "WHERE (A.RowID = @RowID)" & vbCrLf
      StrSql &= "" & vbCrLf
      '----------------------------------------------------------------------------------------------
      Cn.Open()
      With Cmd
        .Connection = Cn
        ' CommandTimeout is in seconds, so this scalar read may wait up to 2000 seconds.
        .CommandTimeout = 2000
        .CommandType = CommandType.Text
        .CommandText = StrSql
        .Parameters.AddWithValue("@RowID", RowID_)
        ' ExecuteScalar yields Nothing for no row; GetStringValue maps that to the "" default.
        RetVal = Validating.GetStringValue(.ExecuteScalar, "")
      End With
      '----------------------------------------------------------------------------------------------
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Get_MainValue"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_MainValue"
      End With
    Finally
      ' The command is only released, not disposed; the connection is still closed below.
      Cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
    '----------------------------------------------------------------------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Get_NEW_SortIndex(ByVal SE_IndicatorBook_ID_ As Long) As Integer
    ' Starts at 1 and keeps that value if the query throws, since the catch blocks only record
    ' into Err_.
    Dim RetVal As Integer = 1
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim Cmd As New SqlClient.SqlCommand
    Try
      '----------------------------------------------------------------------------------------------
      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      ' MAX over the book's parts plus one; an empty book gives ISNULL(NULL,0)+1 = 1, and parts
      ' with SortIndex 1, 2, 5 give 6. Inactive parts count too, and the filter has no company
      ' condition.
      StrSql &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1 " & vbCrLf
      StrSql &= "FROM SE_IndicatorBookNumberParts A" & vbCrLf
      StrSql &= "WHERE (A.SE_IndicatorBook_ID = @SE_IndicatorBook_ID)" & vbCrLf
      StrSql &= "" & vbCrLf
      '----------------------------------------------------------------------------------------------
      Cn.Open()
      With Cmd
        .Connection = Cn
        .CommandTimeout = 2000
        .CommandType = CommandType.Text
        .CommandText = StrSql
        .Parameters.AddWithValue("@SE_IndicatorBook_ID", SE_IndicatorBook_ID_)
        ' The -1 default applies only if the scalar is not numeric, which ISNULL keeps from
        ' happening for an existing result.
        RetVal = CInt(Validating.GetNumericValue(.ExecuteScalar, -1))
      End With
      '----------------------------------------------------------------------------------------------
    Catch Ex As SqlException
      With Err_
        .ErrDesc = Ex.Message
        .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
        .ErrRutine = ClassFullName_ & "Get_NEW_SortIndex"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_NEW_SortIndex"
      End With
    Finally
      Cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
    '----------------------------------------------------------------------------------------------
    Return RetVal
  End Function
  '========================================================================================
  Public Function Get_New_IndicatorBookNo(ByVal SE_IndicatorBook_ID_ As Long) As String
    ' Builds the next number without saving anything; UPDATE_IndicatorBookNo must be called
    ' afterwards to advance the stored counters.
    Dim RetVal As String = ""
    Try
      ' Only active parts are used, in SortIndex order as returned by Select_All, so that order is
      ' the order of the pieces in the number.
      Dim Tbl As DataTable = Select_All(Enums.IsActive.ActiveRows, SE_IndicatorBook_ID_, "")
      For Rindex As Integer = 0 To Tbl.Rows.Count - 1
        Dim MainValue_ As String = CStr(Validating.GetStringValue(Tbl.Rows(Rindex)(MainValue), ""))
        Dim IsAutoNumber_ As Boolean = CBool(Validating.GetBooleanValue(Tbl.Rows(Rindex)(IsAutoNumber), False))
        Dim NumberFixLen_ As Integer = CInt(Validating.GetNumericValue(Tbl.Rows(Rindex)(NumberFixLen), 0))

        ' A numeric part is turned into a Decimal, advanced by one only when it is an auto number,
        ' then zero-padded on the left. For example MainValue "41", auto number, NumberFixLen 5
        ' gives "00042". A non-auto "7" with NumberFixLen 3 gives "007".
        If IsNumeric(MainValue_) Then
          Dim NewValue As Decimal = CDec(MainValue_)
          If IsAutoNumber_ Then
            NewValue += 1
          End If
          ' PadLeft never truncates: with NumberFixLen 0 or less, or a value already as long, the
          ' digits are kept as they are.
          RetVal &= NewValue.ToString.PadLeft(NumberFixLen_, "0"c)
        Else
          ' Non-numeric parts, such as a prefix or separator, are appended as stored with no
          ' padding; for example parts "IN", "/", "41" (auto, width 5) yield "IN/00042".
          RetVal &= MainValue_
        End If

      Next
    Catch Ex As Exception
      ' Errors are shown to the user in a message box rather than recorded in Err_, and whatever
      ' was built before the failure is returned.
      Msg.Err(Ex.Message, "خطا")
    End Try
    Return RetVal
  End Function
  '========================================================================================
  Public Function UPDATE_IndicatorBookNo(ByVal SE_IndicatorBook_ID_ As Long) As Boolean
    ' Stores the advanced counters that Get_New_IndicatorBookNo previewed, so the same increment
    ' rule is applied to the same active rows.
    Dim RetVal As Boolean = False
    Try
      ' The parts are read through Select_All on a separate connection, while the updates below go
      ' through Connection_ and Transaction_, which therefore must be set before calling.
      Dim Tbl As DataTable = Select_All(Enums.IsActive.ActiveRows, SE_IndicatorBook_ID_, "")
      For Rindex As Integer = 0 To Tbl.Rows.Count - 1
        Dim RowID_ As Long = CLng(Validating.GetNumericValue(Tbl.Rows(Rindex)(RowID), -1))
        Dim MainValue_ As String = CStr(Validating.GetStringValue(Tbl.Rows(Rindex)(MainValue), ""))
        Dim IsAutoNumber_ As Boolean = CBool(Validating.GetBooleanValue(Tbl.Rows(Rindex)(IsAutoNumber), False))
        Dim NewValue_ As String = MainValue_
        '---------------------------------------------------------------
        If IsAutoNumber_ Then
          '-------------
          If IsNumeric(MainValue_) Then
            Dim NewValue As Decimal = CDec(MainValue_)
            If IsAutoNumber_ Then
              NewValue += 1
            End If
            NewValue_ = NewValue.ToString()
          End If
          '-------------   
          Dim Str_Update As String = ""
          Str_Update &= "UPDATE SE_IndicatorBookNumberParts " & vbCrLf
          Str_Update &= "SET MainValue = @MainValue" & vbCrLf
          Str_Update &= "WHERE (RowID = @RowID)" & vbCrLf
          Str_Update &= "" & vbCrLf
          '---------------------------------------------------------------
          Dim Cmd As New SqlClient.SqlCommand()
          Cmd.Connection = Connection_
          Cmd.Transaction = Transaction_
          Cmd.CommandType = CommandType.Text
          Cmd.CommandText = Str_Update
          Cmd.Parameters.AddWithValue("@RowID", RowID_)
          Cmd.Parameters.AddWithValue("@MainValue", NewValue_)
          ' Each part is its own UPDATE inside the caller's transaction; if a later row fails,
          ' rows already updated stay in that transaction, and the caller decides whether to
          ' commit or roll back.
          Cmd.ExecuteNonQuery()
          Cmd.Dispose()
        End If
      Next
      ' True is reached only when every row's update ran without an exception; an empty book also
      ' returns True.
      RetVal = True
    Catch Ex As Exception
      Msg.Err(Ex.Message, "خطا")
    End Try
    Return RetVal
  End Function
  '========================================================================================
  Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
    ' Only checks that the row still exists; any other rule for editing would go between the
    ' lookup and RetVal = True.
    Dim RetVal As Boolean = False
    ' Err_ is cleared first, so after a False result ErrDesc holds only this method's reason.
    Err_.ClearErr()
    ' Select_By_RowID rethrows database errors, so an exception here leaves this method instead of
    ' returning False.
    Dim Tbl As DataTable = Select_By_RowID(RowID_)
    '---------------------------------------------
    If Tbl.Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" : GoTo LineExit
    End If
    '---------------------------------------------
    RetVal = True         '----> اگر به این خط رسیده است، یعنی کاربر مورد نظر اجازه تغییر این رکورد را دارد
LineExit:
    ' The message is shown only when the check failed and the caller asked for it; otherwise the
    ' caller can read Err_.ErrDesc.
    If Not (RetVal) And IsShowErrMsg_ Then Err_.MsgErr()
    Return RetVal
  End Function
  '========================================================================================
  Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
    ' Same existence check as CanEdit, with a message that mentions deletion instead of editing.
    Dim RetVal As Boolean = False
    Err_.ClearErr()
    ' As in CanEdit, a database error from the lookup propagates as an exception rather than a
    ' False result.
    Dim Tbl As DataTable = Select_By_RowID(RowID_)
    '---------------------------------------------
    If Tbl.Rows.Count = 0 Then
      Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" : GoTo LineExit
    End If
    '---------------------------------------------
    RetVal = True         '----> اگر به این خط رسیده است، یعنی کاربر مورد نظر اجازه تغییر این رکورد را دارد
LineExit:
    ' Shows the stored message only on failure and only when requested, leaving Err_ filled either
    ' way.
    If Not (RetVal) And IsShowErrMsg_ Then Err_.MsgErr()
    Return RetVal
  End Function
  '========================================================================================
End Class
End Namespace
