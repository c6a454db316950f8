' Stores and reads one settings row per user and company in the SC_AppUserSettings table. Insert_
' and the Update_ family build their commands through SQL_Builder and run them on the Connection_
' and Transaction_ the caller supplies, so the caller owns opening, committing and closing them.
' Select_By_RowID and every Get_ function instead open a new connection from CnString, run one
' query, and close it again, outside any caller transaction. The RowID that
' Get_RowID_By_SC_UserInfo_ID returns is the key that the Update_ methods and Select_By_RowID
' take. Only Select_By_RowID rethrows errors; every other method writes the failure into Err_ and
' returns False or its preset default.
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common.Common
Imports System.Data.SqlClient

Namespace Security
Public Class SC_AppUserSettings

  ''' <summary>
  ''' Prefix for the ErrRutine text each catch block records, so a failure in Insert_ is reported as
  ''' "ERP_DatabaseLayer.General.SC_AppUserSettings.Insert_".
  ''' </summary>
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.SC_AppUserSettings."

  ''' <summary>
  ''' Passed to each SQL_Builder call; the hand-written SELECT text in the Get_ functions spells the
  ''' same table name literally, so renaming the table means changing both places.
  ''' </summary>
  Public Const TableName_ = "SC_AppUserSettings"

  Public Const RowID = "RowID"
  ''' <summary>
  ''' Insert_ fills this from the current company, and every Get_ function filters on it together
  ''' with SC_UserInfo_ID, so a user's settings are separate per company.
  ''' </summary>
  Public Const GN_Company_ID = "GN_Company_ID"

  ''' <summary>
  ''' The user a settings row belongs to; Insert_ takes it as an argument, and the Get_ functions
  ''' look rows up by it.
  ''' </summary>
  Public Const SC_UserInfo_ID = "SC_UserInfo_ID"
  ''' <summary>
  ''' Written by Update_, where -1 from the caller becomes NULL, and read back by Get_TR_Coffer_ID,
  ''' which yields -1 for that case.
  ''' </summary>
  Public Const TR_Coffer_ID = "TR_Coffer_ID"                                              ' 5900/08/08    اضافه شد---- کد حساب صندوقی کاربر جاری 
  ''' <summary>
  ''' Handled like TR_Coffer_ID: Update_ stores -1 as NULL, and
  ''' Get_GN_Person_GN_Fix_PersonType_ID_Personnel returns -1 when nothing usable is found.
  ''' </summary>
  Public Const GN_Person_GN_Fix_PersonType_ID_Personnel = "GN_Person_GN_Fix_PersonType_ID_Personnel"            ' مطابق با جدول وضعیت پرسنل
  ''' <summary>
  ''' Boolean column that Update_ writes; Get_IsFormOwnerActive reads it with False as the fallback.
  ''' </summary>
  Public Const IsFormOwnerActive = "IsFormOwnerActive"

  ''' <summary>
  ''' This group of print columns is written only by Update_2, always all together, and each column
  ''' has its own Get_ function.
  ''' </summary>
  Public Const SK_Receipt_PrintMode = "SK_Receipt_PrintMode"                              ' نوع چاپ در فرم های کنترلر               ' چاپ غربالی-ستفی             ' پیش نمایش چاپ در فرم های کنترلر
  Public Const SK_Receipt_IsPrintPreview = "SK_Receipt_IsPrintPreview"                    ' پیش نمایش چاپ در فرم های کنترلر         ' TrackBarPrintMode.Value
  Public Const SK_ReceiptH_DefaultPrintLayout = "SK_ReceiptH_DefaultPrintLayout"          ' دیتفالت چاپ در فرم های کنترلرسفارشات   ' ChartReceiptD_PrintLayout.Value
  Public Const SK_ReceiptD_DefaultPrintLayout = "SK_ReceiptD_DefaultPrintLayout"          ' دیتفالت چاپ در فرم های کنترلرعملیات   ' ChartReceiptH_PrintLayout.Value
  Public Const SK_ReceiptH_IsClosePrint = "SK_ReceiptH_IsClosePrint"                      ' TextBoxReceiptH_ClosePrint.ThreeState
  Public Const SK_ReceiptH_ClosePrint_ItemNo = "SK_ReceiptH_ClosePrint_ItemNo"            ' TextBoxReceiptH_ClosePrint.Text
  Public Const SK_ReceiptH_ClosePrint_ItemName = "SK_ReceiptH_ClosePrint_ItemName"        ' TextBoxReceiptH_ClosePrint.Text
  Public Const SK_ReceiptH_ClosePrint_ItemSerial = "SK_ReceiptH_ClosePrint_ItemSerial"    ' TextBoxReceiptH_ClosePrint.Text
  Public Const SK_ReceiptH_ClosePrint_ItemModel = "SK_ReceiptH_ClosePrint_ItemModel"      ' TextBoxReceiptH_ClosePrint.Text
  Public Const SK_ReceiptH_ClosePrint_ItemCode = "SK_ReceiptH_ClosePrint_ItemCode"        ' TextBoxReceiptH_ClosePrint.Text

  ''' <summary>
  ''' Each of these four default-ID columns has its own single-column update method, where -1
  ''' becomes NULL, and a getter that returns -1 as its default.
  ''' </summary>
  Public Const SE_SecretariatUnit_ID_Default = "SE_SecretariatUnit_ID_Default"
  Public Const SE_IndicatorBook_ID_Default = "SE_IndicatorBook_ID_Default"
  Public Const SE_IndicatorBook_ID_Default_2 = "SE_IndicatorBook_ID_Default_2"
  Public Const AR_ArchiveUnit_ID_Default = "AR_ArchiveUnit_ID_Default"

  ''' <summary>
  ''' These two flags and MobileForSMS are written only through Update_, together with its other
  ''' columns.
  ''' </summary>
  Public Const BN_IsCanForceDelete = "BN_IsCanForceDelete"
  Public Const AC_IsCanDeleteAutomaticDocuments = "AC_IsCanDeleteAutomaticDocuments"
  Public Const MobileForSMS = "MobileForSMS"

  ''' <summary>
  ''' The lock flag and its minute count are written together by Update_SC_IsAutomaticPageLockActive
  ''' and read back by two separate getters.
  ''' </summary>
  Public Const SC_IsAutomaticPageLockActive = "SC_IsAutomaticPageLockActive"
  Public Const SC_AutomaticPageLockMinutes = "SC_AutomaticPageLockMinutes"
  ''' <summary>
  ''' Written by Update_ and read by Get_IsShowInMdiParent with False as the fallback.
  ''' </summary>
  Public Const IsShowInMdiParent = "IsShowInMdiParent"

  Public Const RowDesc = "RowDesc"
  ''' <summary>
  ''' Audit columns: Insert_ fills InsertedBy, FDateInsert and FTimeInsert, while Update_ and
  ''' Update_2 fill the Updated/Update columns and raise RowUpdateVersion. The single-column update
  ''' methods leave all of them untouched.
  ''' </summary>
  Public Const InsertedBy = "InsertedBy"
  Public Const UpdatedBy = "UpdatedBy"
  Public Const FDateInsert = "FDateInsert"
  Public Const FDateUpdate = "FDateUpdate"
  Public Const FTimeInsert = "FTimeInsert"
  Public Const FTimeUpdate = "FTimeUpdate"
  Public Const InsertServerDateTime = "InsertServerDateTime"
  Public Const UpdateServerDateTime = "UpdateServerDateTime"
  ''' <summary>
  ''' Update_ and Update_2 pass the text "(RowUpdateVersion + 1)" for this column, so each of their
  ''' updates moves a stored 4 to 5.
  ''' </summary>
  Public Const RowUpdateVersion = "RowUpdateVersion"
  ''' <summary>
  ''' Insert_ stores the caller's Guid here in its string form.
  ''' </summary>
  Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

  ''' <summary>
  ''' Only the write methods use these two fields. Readers ignore them and open their own
  ''' connection, so a reader never runs inside this transaction.
  ''' </summary>
  Private Transaction_ As SqlTransaction
  Private Connection_ As SqlConnection

  ''' <summary>
  ''' Can be replaced between calls; each write method reads the field when it runs, so the next
  ''' write uses whatever transaction is set at that moment.
  ''' </summary>
  Public Property Transaction() As SqlTransaction
    Get
      Return Transaction_
    End Get
    Set(ByVal value As SqlTransaction)
      ' ADO.NET requires a transaction assigned to a command to belong to that command's
      ' connection, so this must match Connection.
      Transaction_ = value
    End Set
  End Property

  ''' <summary>
  ''' Must already be open before any write method runs, because those methods never call Open on
  ''' it.
  ''' </summary>
  Public Property Connection() As SqlConnection
    Get
      Return Connection_
    End Get
    Set(ByVal value As SqlConnection)
      Connection_ = value
    End Set
  End Property

  ''' <summary>
  ''' Use this constructor before calling Insert_ or any Update_ method; the getters and
  ''' Select_By_RowID work without it.
  ''' </summary>
  Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
    Transaction_ = _Transaction
    Connection_ = _Connection
  End Sub
  ''' <summary>
  ''' Leaves Connection_ and Transaction_ as Nothing. Write methods then fail inside
  ''' ExecuteNonQuery, record the error in Err_ and return False until both properties are set.
  ''' </summary>
  Public Sub New()
  End Sub


  ''' <summary>
  ''' Creates the settings row for SC_UserInfo_ID_ in the current company, filling only the key,
  ''' audit and Guid columns. All other columns get whatever the table itself supplies. Returns True
  ''' once ExecuteNonQuery completes; on any error it returns False with the details left in Err_.
  ''' </summary>
  Public Function Insert_(ByVal SC_UserInfo_ID_ As Int64, ByVal UniqueIdentifierValue_ As Guid) As Boolean
    ' Preset to False so that every path through a catch block returns False without assigning it
    ' again.
    Insert_ = False
    ' Created up front so the Dispose in Finally always has an object, even if SQL_Builder throws
    ' before Cmd is replaced by the command it builds.
    Dim Cmd As New SqlCommand

    Try
      ' The company and inserting user come from the current session, not from arguments, so the
      ' row always belongs to the session's company.
      Dim Comp_ID As Integer = CurrentCompanyInfo_.RowID
      Dim UserID As Integer = CurrentUserInfo_.RowID
      ' SDate and STime are separate strings for the FDateInsert and FTimeInsert columns.
      Dim SDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate                                                   ' date of insert by ServerDate
      Dim STime As String = MyFormatTime()                                                                       ' time of insert by server time

      ' ####################################### Inserting Fields
      Dim FieldsList1() As Object = {GN_Company_ID, SC_UserInfo_ID, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
      ' This array pairs with FieldsList1 by position: six names against six values, so the first
      ' value goes to GN_Company_ID and the last to UniqueIdentifierValue. Adding a column means
      ' inserting into both arrays at the same index. ToString gives the 36-character hyphenated
      ' Guid form, xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx.
      Dim FieldsList2() As Object = {Comp_ID, SC_UserInfo_ID_, UserID, SDate, STime, UniqueIdentifierValue_.ToString()}
      ' ####################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsList1, FieldsList2)
      ' 300 seconds here, against the 30-second SqlCommand default that the Update_ methods keep.
      Cmd.CommandTimeout = 300

      ' The command runs on the caller's connection and transaction, so the new row commits or
      ' rolls back with the rest of the caller's work.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_

      Cmd.ExecuteNonQuery()
      ' Reached only after ExecuteNonQuery returns without throwing.
      Insert_ = True

    Catch ExSQL As SqlException
      ' The SqlException catch has to come before the general one: VB takes the first matching
      ' Catch, and Exception would otherwise also match SQL errors. ErrNumber joins the VB error
      ' number and the HRESULT, so 5 and -2146232060 are recorded as "5/-2146232060".
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Catch Ex As Exception
      With Err_
        ' Inside a Catch, VB fills the Err object from the caught exception, so Err.Description
        ' and Err.Number describe the exception in Ex.
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Finally
      ' Disposes whichever command Cmd refers to at this point; the caller's connection is left
      ' open for the caller to manage.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Overwrites the seven general settings of row RowID_ in one statement, and also stamps the
  ''' update audit columns and raises RowUpdateVersion. The two Object parameters accept -1 to mean
  ''' "clear to NULL", so a -1 read from Get_TR_Coffer_ID can be passed straight back. If no row has
  ''' RowID_, nothing changes and the function still returns True, because the affected-row count is
  ''' not checked.
  ''' </summary>
  Public Function Update_(ByVal RowID_ As Int64, ByVal TR_Coffer_ID_ As Object, ByVal IsFormOwnerActive_ As Boolean, ByVal GN_Person_GN_Fix_PersonType_ID_Personnel_ As Object, ByVal BN_IsCanForceDelete_ As Boolean, ByVal AC_IsCanDeleteAutomaticDocuments_ As Boolean, ByVal MobileForSMS_ As String, ByVal IsShowInMdiParent_ As Boolean) As Boolean
    Update_ = False
    Dim Cmd As New SqlCommand

    Try
      ' With an Object parameter, this comparison is late-bound: 12 stays 12, while -1 is replaced
      ' by DBNull so the column is stored as NULL.
      If TR_Coffer_ID_ = -1 Then
        TR_Coffer_ID_ = System.DBNull.Value
      End If

      ' Same -1 to NULL rule as TR_Coffer_ID_, for the personnel type column.
      If GN_Person_GN_Fix_PersonType_ID_Personnel_ = -1 Then
        GN_Person_GN_Fix_PersonType_ID_Personnel_ = System.DBNull.Value
      End If

      ' The updating user is always the session user, whoever the row belongs to.
      Dim UserID As Integer = CurrentUserInfo_.RowID
      Dim SDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate                          ' date of update by ServerDate
      Dim STime As String = MyFormatTime()                                              ' time of update by server time
      ' This is not a date value but text starting with the <<Sql_Keyword>> marker, followed by
      ' GETDATE(). It is paired with UpdateServerDateTime.
      Dim SYear_ As String = "<<Sql_Keyword>> GETDATE() "                               ' date and time of update by server system date and time
      ' Also a marked expression rather than a number; paired with RowUpdateVersion, it makes the
      ' stored version go up by one on each call.
      Dim UpVer As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "                   ' increase 1 unite value of updating version

      ' #################################### Inserting Fields
      Dim Fields() As Object = {TR_Coffer_ID, IsFormOwnerActive, GN_Person_GN_Fix_PersonType_ID_Personnel, BN_IsCanForceDelete, AC_IsCanDeleteAutomaticDocuments, MobileForSMS, IsShowInMdiParent, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
      ' Twelve values that match the twelve names above by position. Reordering one array without
      ' the other would write values into the wrong columns.
      Dim FieldsValue() As Object = {TR_Coffer_ID_, IsFormOwnerActive_, GN_Person_GN_Fix_PersonType_ID_Personnel_, BN_IsCanForceDelete_, AC_IsCanDeleteAutomaticDocuments_, MobileForSMS_, IsShowInMdiParent_, UserID, SDate, STime, SYear_, UpVer}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Uses the caller's open connection and transaction, the same way Insert_ does.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' The parameter name must match the @RowID placeholder in the filter text given to
      ' Build_Update_Command. The parameter is added after the command is built.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' Set only after the statement runs without an exception, whether or not a row was matched.
      Update_ = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Overwrites every receipt print setting of row RowID_ at once, and updates the audit columns
  ''' and version just as Update_ does. There is no sentinel handling here: every argument is stored
  ''' as given, including empty strings and a layout ID of -1.
  ''' </summary>
  Public Function Update_2(ByVal RowID_ As Int64, _
                           ByVal SK_Receipt_PrintMode_ As Integer, ByVal SK_Receipt_IsPrintPreview_ As Boolean, _
                           ByVal SK_ReceiptH_DefaultPrintLayout_ As Int64, ByVal SK_ReceiptD_DefaultPrintLayout_ As Int64, _
                           ByVal SK_ReceiptH_IsClosePrint_ As Boolean, ByVal SK_ReceiptH_ClosePrint_ItemNo_ As String, _
                           ByVal SK_ReceiptH_ClosePrint_ItemName_ As String, ByVal SK_ReceiptH_ClosePrint_ItemSerial_ As String, ByVal SK_ReceiptH_ClosePrint_ItemModel_ As String, _
                           ByVal SK_ReceiptH_ClosePrint_ItemCode_ As String _
                                                                                               ) As Boolean
    ' Preset to False; it becomes True only after ExecuteNonQuery completes.
    Update_2 = False
    Dim Cmd As New SqlCommand

    Try
      ' As in Update_, the updater, date, time, server time marker and version expression are
      ' computed here rather than passed in.
      Dim UserID As Integer = CurrentUserInfo_.RowID
      Dim SDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate                                                      ' date of update by ServerDate
      Dim STime As String = MyFormatTime()                                                                          ' time of update by server time
      ' Marked GETDATE() expression for UpdateServerDateTime, as in Update_.
      Dim SYear_ As String = "<<Sql_Keyword>> GETDATE() "                                                           ' date and time of update by server system date and time
      ' Marked (RowUpdateVersion + 1) expression, so each call raises the stored version by one.
      Dim UpVer As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "                                               ' increase 1 unite value of updating version

      ' #################################### Inserting Fields
      Dim Fields() As Object = {SK_Receipt_PrintMode, SK_Receipt_IsPrintPreview, _
                                SK_ReceiptH_DefaultPrintLayout, SK_ReceiptD_DefaultPrintLayout, _
                                SK_ReceiptH_IsClosePrint, SK_ReceiptH_ClosePrint_ItemNo, _
                                SK_ReceiptH_ClosePrint_ItemName, SK_ReceiptH_ClosePrint_ItemSerial, SK_ReceiptH_ClosePrint_ItemModel, SK_ReceiptH_ClosePrint_ItemCode, _
                                UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
      ' Fifteen values, position-matched to the fifteen names in Fields. The five ClosePrint
      ' strings are each stored in their own column.
      Dim FieldsValue() As Object = {SK_Receipt_PrintMode_, SK_Receipt_IsPrintPreview_, _
                                     SK_ReceiptH_DefaultPrintLayout_, SK_ReceiptD_DefaultPrintLayout_, _
                                     SK_ReceiptH_IsClosePrint_, SK_ReceiptH_ClosePrint_ItemNo_, _
                                     SK_ReceiptH_ClosePrint_ItemName_, SK_ReceiptH_ClosePrint_ItemSerial_, SK_ReceiptH_ClosePrint_ItemModel_, SK_ReceiptH_ClosePrint_ItemCode_, _
                                     UserID, SDate, STime, SYear_, UpVer}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Fills the @RowID placeholder in the filter; a RowID with no row updates nothing and still
      ' returns True.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' Reached only when no exception was raised.
      Update_2 = True
    Catch ExSQL As SqlException
      ' Errors are recorded the same way as in the other write methods, SQL errors first.
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      ' Disposes the built command; the caller's connection stays open.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Sets only SE_SecretariatUnit_ID_Default on row RowID_, with -1 meaning NULL. The audit columns
  ''' and RowUpdateVersion are not touched, so this change does not appear in the row's update
  ''' stamp.
  ''' </summary>
  Public Function Update_SE_SecretariatUnit_ID_Default(ByVal RowID_ As Int64, ByVal SE_SecretariatUnit_ID_Default_ As Object) As Boolean
    Update_SE_SecretariatUnit_ID_Default = False
    Dim Cmd As New SqlCommand

    Try
      ' Late-bound check: -1 becomes DBNull so the column is cleared, and any other value is
      ' stored as given.
      If SE_SecretariatUnit_ID_Default_ = -1 Then
        SE_SecretariatUnit_ID_Default_ = System.DBNull.Value
      End If

      ' #################################### Inserting Fields
      Dim Fields() As Object = {SE_SecretariatUnit_ID_Default}
      ' One name and one value, paired by position.
      Dim FieldsValue() As Object = {SE_SecretariatUnit_ID_Default_}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Matches the @RowID placeholder used in the update filter.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' True once the statement ran, even if no row matched RowID_.
      Update_SE_SecretariatUnit_ID_Default = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SE_SecretariatUnit_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_SE_SecretariatUnit_ID_Default"
      End With
    Finally
      ' Disposes the command only; the caller's connection stays open.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Sets only SE_IndicatorBook_ID_Default on row RowID_, with -1 stored as NULL. Audit columns and
  ''' the version are left as they are.
  ''' </summary>
  Public Function Update_SE_IndicatorBook_ID_Default(ByVal RowID_ As Int64, ByVal SE_IndicatorBook_ID_Default_ As Object) As Boolean
    Update_SE_IndicatorBook_ID_Default = False
    Dim Cmd As New SqlCommand

    Try
      ' -1 becomes DBNull, which clears the column; any other value passes through unchanged.
      If SE_IndicatorBook_ID_Default_ = -1 Then
        SE_IndicatorBook_ID_Default_ = System.DBNull.Value
      End If

      ' #################################### Inserting Fields
      Dim Fields() As Object = {SE_IndicatorBook_ID_Default}
      ' Paired by position with the single column name above.
      Dim FieldsValue() As Object = {SE_IndicatorBook_ID_Default_}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Fills the @RowID placeholder from the update filter.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' True whenever no exception occurred, including when zero rows matched.
      Update_SE_IndicatorBook_ID_Default = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SE_IndicatorBook_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_SE_IndicatorBook_ID_Default"
      End With
    Finally
      ' Disposes the command; the caller's connection stays open.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Sets only SE_IndicatorBook_ID_Default_2 on row RowID_, using the same -1 to NULL rule as the
  ''' other default-ID updates. Audit columns and the version are left unchanged.
  ''' </summary>
  Public Function Update_SE_IndicatorBook_ID_Default_2(ByVal RowID_ As Int64, ByVal SE_IndicatorBook_ID_Default_2_ As Object) As Boolean
    Update_SE_IndicatorBook_ID_Default_2 = False
    Dim Cmd As New SqlCommand

    Try
      ' -1 becomes DBNull; any other value is written as is.
      If SE_IndicatorBook_ID_Default_2_ = -1 Then
        SE_IndicatorBook_ID_Default_2_ = System.DBNull.Value
      End If

      ' #################################### Inserting Fields
      Dim Fields() As Object = {SE_IndicatorBook_ID_Default_2}
      ' Paired by position with the one column name above.
      Dim FieldsValue() As Object = {SE_IndicatorBook_ID_Default_2_}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Fills the @RowID placeholder used in the filter.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' True once the statement ran without error.
      Update_SE_IndicatorBook_ID_Default_2 = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SE_IndicatorBook_ID_Default_2"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_SE_IndicatorBook_ID_Default_2"
      End With
    Finally
      ' Disposes the command; the caller's connection stays open.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Sets only AR_ArchiveUnit_ID_Default on row RowID_, with -1 stored as NULL. Audit columns and
  ''' RowUpdateVersion are not changed.
  ''' </summary>
  Public Function Update_AR_ArchiveUnit_ID_Default(ByVal RowID_ As Int64, ByVal AR_ArchiveUnit_ID_Default_ As Object) As Boolean
    Update_AR_ArchiveUnit_ID_Default = False
    Dim Cmd As New SqlCommand

    Try
      ' -1 becomes DBNull so the column is cleared; other values are stored directly.
      If AR_ArchiveUnit_ID_Default_ = -1 Then
        AR_ArchiveUnit_ID_Default_ = System.DBNull.Value
      End If

      ' #################################### Inserting Fields
      Dim Fields() As Object = {AR_ArchiveUnit_ID_Default}
      ' Paired by position with the single column name above.
      Dim FieldsValue() As Object = {AR_ArchiveUnit_ID_Default_}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Fills the @RowID placeholder used in the filter.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' True whenever the statement ran without an exception.
      Update_AR_ArchiveUnit_ID_Default = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_AR_ArchiveUnit_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_AR_ArchiveUnit_ID_Default"
      End With
    Finally
      ' Disposes the command only; the connection is left to the caller.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Writes the page-lock flag and its minute count together to row RowID_. Both are stored exactly
  ''' as given: there is no range check on the minutes and no -1 sentinel, and the audit columns are
  ''' not stamped.
  ''' </summary>
  Public Function Update_SC_IsAutomaticPageLockActive(ByVal RowID_ As Int64, ByVal SC_IsAutomaticPageLockActive_ As Boolean, ByVal SC_AutomaticPageLockMinutes_ As Int32) As Boolean
    Update_SC_IsAutomaticPageLockActive = False
    Dim Cmd As New SqlCommand

    Try
      ' #################################### Inserting Fields
      Dim Fields() As Object = {SC_IsAutomaticPageLockActive, SC_AutomaticPageLockMinutes}
      ' The flag goes to SC_IsAutomaticPageLockActive and the minutes to
      ' SC_AutomaticPageLockMinutes, matched by position.
      Dim FieldsValue() As Object = {SC_IsAutomaticPageLockActive_, SC_AutomaticPageLockMinutes_}
      ' #################################### Inserting Fields ... end

      Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields, FieldsValue, "(RowID = @RowID)")

      ' Runs on the caller's open connection and transaction.
      Cmd.Connection = Connection_
      Cmd.Transaction = Transaction_
      ' Fills the @RowID placeholder used in the update filter.
      Cmd.Parameters.AddWithValue("@RowID", RowID_)
      Cmd.ExecuteNonQuery()

      ' Set only after ExecuteNonQuery returns.
      Update_SC_IsAutomaticPageLockActive = True
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SC_IsAutomaticPageLockActive"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Update_SC_IsAutomaticPageLockActive"
      End With
    Finally
      ' Disposes the command; the connection stays with the caller.
      Cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns every column of the row with RowID_, read on a fresh connection, so it runs outside
  ''' any caller transaction. Unlike the getters, it sends no isolation-level statement.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
    Dim Ds As New DataSet
    Dim Adp As New SqlClient.SqlDataAdapter
    ' A new connection from CnString for this call only; the Finally block closes it.
    Dim Cn As New SqlClient.SqlConnection(CnString)
    Dim cmd As New SqlClient.SqlCommand

    Try
      ' Opened explicitly, so Fill leaves it open and the Finally block has to close it.
      Cn.Open()
      cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
      cmd.Connection = Cn
      ' 2000 seconds, the same long timeout the getters use.
      cmd.CommandTimeout = 2000

      ' Fills the @RowID placeholder in the filter passed to Build_SelectAll_Command.
      cmd.Parameters.AddWithValue("@RowID", RowID_)
      Adp.SelectCommand = cmd
      ' Adds the result to Ds as its first table, which the Return below reads.
      Adp.Fill(Ds)

    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      ' A bare Throw rethrows the same exception after Err_ is filled, keeping the original stack
      ' trace for the caller.
      Throw
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      ' Non-SQL errors are rethrown too, after being recorded.
      Throw
    Finally
      ' The command and adapter are always disposed, whether or not Fill succeeded.
      cmd.Dispose()
      Adp.Dispose()
      ' Close is skipped when Open itself failed, because the state is then not Open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
    ' If Fill failed, the catches rethrow the error to the caller, unlike the other methods,
    ' which only record the error. When no row matches,
    ' an empty table is returned.
    Return Ds.Tables(0)
  End Function

  ''' <summary>
  ''' Reads TR_Coffer_ID for the given user in the current company, on its own connection. The
  ''' result is -1 when the query throws, and otherwise it is what GetNumericValue makes of the
  ''' scalar with -1 given alongside it. -1 is also the sentinel that Update_ turns back into NULL.
  ''' </summary>
  Public Function Get_TR_Coffer_ID(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' Kept as the result when any exception occurs, because the assignment below never runs in
    ' that case.
    Get_TR_Coffer_ID = -1

    ' Each call opens and closes its own connection, independent of Connection_ and Transaction_.
    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Sent in the same batch as the SELECT, so the read does not wait on locks held by other
      ' transactions and can see their uncommitted values.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.TR_Coffer_ID " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      ' Filtering by company and user together means a user with rows in two companies gets the
      ' one for the current session. With no ORDER BY, ExecuteScalar takes whichever matching row
      ' comes first if more than one matches.
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      ' 2000 seconds, far above the 30-second default that the Update_ methods keep.
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        ' The company comes from the session, not from a parameter, so callers cannot read another
        ' company's row through this function.
        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is NULL.
        ' GetNumericValue receives that together with -1, and Convert.ToInt64 then fixes the
        ' result type.
        Get_TR_Coffer_ID = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      ' SQL errors are recorded in Err_ and swallowed, so the caller sees -1 and has to check Err_
      ' to tell a failure apart from a missing setting.
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_TR_Coffer_ID"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_TR_Coffer_ID"
      End With
    Finally
      ' Drops the reference only; the connection is what gets closed below.
      cmd = Nothing
      ' Skipped when Open itself failed, since the state is then not Open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the personnel person-type ID for the user in the current company. Like Get_TR_Coffer_ID,
  ''' it gives -1 on error or when GetNumericValue falls back, and Update_ turns -1 back into NULL.
  ''' </summary>
  Public Function Get_GN_Person_GN_Fix_PersonType_ID_Personnel(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 survives any exception, because the assignment below is then skipped.
    Get_GN_Person_GN_Fix_PersonType_ID_Personnel = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, as in every getter, so uncommitted writes by other sessions can be
      ' returned.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.GN_Person_GN_Fix_PersonType_ID_Personnel " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar, which is Nothing with no row and DBNull with NULL, goes through
        ' GetNumericValue with -1 and is then converted to Int64.
        Get_GN_Person_GN_Fix_PersonType_ID_Personnel = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Personnel"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Personnel"
      End With
    Finally
      ' Only the reference is cleared; the connection is closed on the next line.
      cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Finds the RowID of the settings row for the user in the current company. Update_, Update_2,
  ''' the single-column updates and Select_By_RowID all take that RowID. A result of -1 means no row
  ''' was read, either because of an error or because GetNumericValue fell back, which a caller can
  ''' use to decide on Insert_.
  ''' </summary>
  Public Function Get_RowID_By_SC_UserInfo_ID(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 stays in place when the query throws.
    Get_RowID_By_SC_UserInfo_ID = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Dirty reads are allowed, so a row inserted but not yet committed by another session can
      ' already be found here.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.RowID " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The RowID is converted to Int64 to match the parameter type of the update methods.
        Get_RowID_By_SC_UserInfo_ID = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_RowID_By_SC_UserInfo_ID"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_RowID_By_SC_UserInfo_ID"
      End With
    Finally
      ' The reference is cleared and the open connection is closed below.
      cmd = Nothing
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the IsFormOwnerActive flag for the user in the current company. It returns False on any
  ''' exception, and otherwise whatever GetBooleanValue makes of the scalar with False passed
  ''' alongside.
  ''' </summary>
  Public Function Get_IsFormOwnerActive(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' False remains the result if anything throws before the assignment below.
    Get_IsFormOwnerActive = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch as the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.IsFormOwnerActive " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The raw scalar, which is Nothing with no row and DBNull with NULL, goes to
        ' GetBooleanValue together with False.
        Get_IsFormOwnerActive = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_IsFormOwnerActive"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_IsFormOwnerActive"
      End With
    Finally
      cmd = Nothing
      ' Close only runs when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads IsShowInMdiParent for the user in the current company. On error the result stays False;
  ''' otherwise it is GetBooleanValue applied to the scalar, with False as the second argument.
  ''' </summary>
  Public Function Get_IsShowInMdiParent(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' Preset value that any exception leaves in place.
    Get_IsShowInMdiParent = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' The read runs at READ UNCOMMITTED, like every Get_ function here.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.IsShowInMdiParent " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar may be Nothing (no row) or DBNull (NULL column) before GetBooleanValue sees
        ' it.
        Get_IsShowInMdiParent = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_IsShowInMdiParent"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_IsShowInMdiParent"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection when it was opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the receipt print mode for the user. Unlike the ID getters, it uses 0 rather than -1 as
  ''' the preset and as the GetNumericValue argument, so 0 is what a caller gets after an error.
  ''' </summary>
  Public Function Get_SK_Receipt_PrintMode(ByVal SC_UserInfo_ID_ As Int64) As Integer
    ' 0 is kept when any exception occurs.
    Get_SK_Receipt_PrintMode = 0

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch as the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_Receipt_PrintMode " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' Convert.ToInt32 throws OverflowException for a value outside Int32; that lands in the
        ' general catch, so the function then returns 0.
        Get_SK_Receipt_PrintMode = Convert.ToInt32(GetNumericValue(cmd.ExecuteScalar, 0))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_Receipt_PrintMode"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_Receipt_PrintMode"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the header default print layout ID for the user, with -1 as the preset and as the
  ''' GetNumericValue argument. Update_2 stores whatever layout it is given, so -1 written there
  ''' comes back as -1 here.
  ''' </summary>
  Public Function Get_SK_ReceiptH_DefaultPrintLayout(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' Stays -1 when the query throws.
    Get_SK_ReceiptH_DefaultPrintLayout = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Dirty reads allowed, as in every getter.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_DefaultPrintLayout " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' Converted to Int64 after GetNumericValue has handled the scalar, which is Nothing or
        ' DBNull in the empty cases.
        Get_SK_ReceiptH_DefaultPrintLayout = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_DefaultPrintLayout"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_DefaultPrintLayout"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection if it was opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the detail default print layout ID for the user, handled exactly like the header layout:
  ''' -1 preset, -1 given to GetNumericValue, Int64 result.
  ''' </summary>
  Public Function Get_SK_ReceiptD_DefaultPrintLayout(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 is what a caller sees after any exception.
    Get_SK_ReceiptD_DefaultPrintLayout = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptD_DefaultPrintLayout " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' Int64 conversion of what GetNumericValue returns for the scalar.
        Get_SK_ReceiptD_DefaultPrintLayout = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_DefaultPrintLayout"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_DefaultPrintLayout"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection when open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the print-preview flag for the user, with False both as the preset result and as the
  ''' GetBooleanValue argument.
  ''' </summary>
  Public Function Get_SK_Receipt_IsPrintPreview(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' Left as False when anything throws.
    Get_SK_Receipt_IsPrintPreview = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, like the other reads.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_Receipt_IsPrintPreview " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' GetBooleanValue receives the raw scalar together with False.
        Get_SK_Receipt_IsPrintPreview = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_Receipt_IsPrintPreview"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_Receipt_IsPrintPreview"
      End With
    Finally
      cmd = Nothing
      ' Close runs only for a connection that actually opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the header close-print flag for the user; False on error, otherwise GetBooleanValue of
  ''' the scalar with False.
  ''' </summary>
  Public Function Get_SK_ReceiptH_IsClosePrint(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' False is kept after any exception.
    Get_SK_ReceiptH_IsClosePrint = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same dirty-read batch as the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_IsClosePrint " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar is Nothing when no row exists for the user in this company.
        Get_SK_ReceiptH_IsClosePrint = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_IsClosePrint"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_IsClosePrint"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only if Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the ItemNo close-print text for the user. An empty string is both the preset and the
  ''' GetStringValue argument, so callers cannot tell a failed read from a stored empty string
  ''' without looking at Err_.
  ''' </summary>
  Public Function Get_SK_ReceiptH_ClosePrint_ItemNo(ByVal SC_UserInfo_ID_ As Int64) As String
    ' Empty string stays the result when the query throws.
    Get_SK_ReceiptH_ClosePrint_ItemNo = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_ClosePrint_ItemNo " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' GetStringValue receives the scalar, which is Nothing with no row and DBNull with NULL,
        ' plus "".
        Get_SK_ReceiptH_ClosePrint_ItemNo = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemNo"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemNo"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection when open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the ItemName close-print text, following the same pattern as the ItemNo getter, with ""
  ''' as preset and fallback argument.
  ''' </summary>
  Public Function Get_SK_ReceiptH_ClosePrint_ItemName(ByVal SC_UserInfo_ID_ As Int64) As String
    ' "" is kept if anything throws.
    Get_SK_ReceiptH_ClosePrint_ItemName = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Dirty reads allowed, as elsewhere.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_ClosePrint_ItemName " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar and "" are passed to GetStringValue.
        Get_SK_ReceiptH_ClosePrint_ItemName = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemName"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemName"
      End With
    Finally
      cmd = Nothing
      ' Closes only a connection that opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the ItemSerial close-print text for the user, with "" as preset and as the
  ''' GetStringValue argument.
  ''' </summary>
  Public Function Get_SK_ReceiptH_ClosePrint_ItemSerial(ByVal SC_UserInfo_ID_ As Int64) As String
    ' Left as "" on any exception.
    Get_SK_ReceiptH_ClosePrint_ItemSerial = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch as the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_ClosePrint_ItemSerial " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar is Nothing when no row matches the company and user.
        Get_SK_ReceiptH_ClosePrint_ItemSerial = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemSerial"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemSerial"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the ItemModel close-print text, with the same "" preset and GetStringValue handling as
  ''' the other ClosePrint getters.
  ''' </summary>
  Public Function Get_SK_ReceiptH_ClosePrint_ItemModel(ByVal SC_UserInfo_ID_ As Int64) As String
    ' "" remains after any failure.
    Get_SK_ReceiptH_ClosePrint_ItemModel = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, as in every getter.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_ClosePrint_ItemModel " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar and "" are passed to GetStringValue.
        Get_SK_ReceiptH_ClosePrint_ItemModel = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemModel"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemModel"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection if it opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the ItemCode close-print text for the user, with "" as preset and as the GetStringValue
  ''' argument.
  ''' </summary>
  Public Function Get_SK_ReceiptH_ClosePrint_ItemCode(ByVal SC_UserInfo_ID_ As Int64) As String
    ' "" is kept when the query throws.
    Get_SK_ReceiptH_ClosePrint_ItemCode = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same dirty-read batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SK_ReceiptH_ClosePrint_ItemCode " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar is DBNull when the column holds NULL.
        Get_SK_ReceiptH_ClosePrint_ItemCode = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemCode"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptH_ClosePrint_ItemCode"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only when open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the default secretariat unit ID, with -1 as preset and GetNumericValue argument. -1 is
  ''' also the value that Update_SE_SecretariatUnit_ID_Default stores as NULL.
  ''' </summary>
  Public Function Get_SE_SecretariatUnit_ID_Default(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 survives any exception.
    Get_SE_SecretariatUnit_ID_Default = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, like the other reads.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SE_SecretariatUnit_ID_Default " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' GetNumericValue gets the scalar and -1, and the result is converted to Int64.
        Get_SE_SecretariatUnit_ID_Default = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SE_SecretariatUnit_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SE_SecretariatUnit_ID_Default"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the first default indicator-book ID, following the same -1 convention as its update
  ''' method Update_SE_IndicatorBook_ID_Default.
  ''' </summary>
  Public Function Get_SE_IndicatorBook_ID_Default(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 stays when the query throws.
    Get_SE_IndicatorBook_ID_Default = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SE_IndicatorBook_ID_Default " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar and -1 go to GetNumericValue, then the result is converted to Int64.
        Get_SE_IndicatorBook_ID_Default = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SE_IndicatorBook_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SE_IndicatorBook_ID_Default"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection if open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the second default indicator-book ID. -1 is the preset and the GetNumericValue argument,
  ''' matching the NULL sentinel of Update_SE_IndicatorBook_ID_Default_2.
  ''' </summary>
  Public Function Get_SE_IndicatorBook_ID_Default_2(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 is kept on any exception.
    Get_SE_IndicatorBook_ID_Default_2 = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Dirty reads allowed, as in the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SE_IndicatorBook_ID_Default_2 " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar is Nothing when no settings row exists for this user and company.
        Get_SE_IndicatorBook_ID_Default_2 = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SE_IndicatorBook_ID_Default_2"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SE_IndicatorBook_ID_Default_2"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only when opened.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the default archive unit ID, with the same -1 convention as
  ''' Update_AR_ArchiveUnit_ID_Default.
  ''' </summary>
  Public Function Get_AR_ArchiveUnit_ID_Default(ByVal SC_UserInfo_ID_ As Int64) As Int64
    ' -1 remains when the query throws.
    Get_AR_ArchiveUnit_ID_Default = -1

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.AR_ArchiveUnit_ID_Default " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' Converted to Int64 after GetNumericValue has handled the scalar together with -1.
        Get_AR_ArchiveUnit_ID_Default = Convert.ToInt64(GetNumericValue(cmd.ExecuteScalar, -1))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_AR_ArchiveUnit_ID_Default"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_AR_ArchiveUnit_ID_Default"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection when open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the BN_IsCanForceDelete flag for the user, with False as preset and as the
  ''' GetBooleanValue argument, so an error also yields False.
  ''' </summary>
  Public Function Get_BN_IsCanForceDelete(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' False survives any exception.
    Get_BN_IsCanForceDelete = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, as in every getter, so another session's uncommitted change to this flag
      ' can already be returned.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.BN_IsCanForceDelete " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' GetBooleanValue receives the scalar and False.
        Get_BN_IsCanForceDelete = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_BN_IsCanForceDelete"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_BN_IsCanForceDelete"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the AC_IsCanDeleteAutomaticDocuments flag for the user, with False as preset and as the
  ''' GetBooleanValue argument.
  ''' </summary>
  Public Function Get_AC_IsCanDeleteAutomaticDocuments(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' Left as False if anything throws.
    Get_AC_IsCanDeleteAutomaticDocuments = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same dirty-read batch as the other getters.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.AC_IsCanDeleteAutomaticDocuments " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar is Nothing with no row and DBNull with a NULL column.
        Get_AC_IsCanDeleteAutomaticDocuments = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_AC_IsCanDeleteAutomaticDocuments"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_AC_IsCanDeleteAutomaticDocuments"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection if open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the stored mobile number text for the user, with "" as preset and as the GetStringValue
  ''' argument; no format check is made here or in Update_.
  ''' </summary>
  Public Function Get_MobileForSMS(ByVal SC_UserInfo_ID_ As Int64) As String
    ' "" is the result after any exception.
    Get_MobileForSMS = ""

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' READ UNCOMMITTED, as in the other reads.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.MobileForSMS " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' GetStringValue receives the scalar and "".
        Get_MobileForSMS = GetStringValue(cmd.ExecuteScalar, "")

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_MobileForSMS"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_MobileForSMS"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection when Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the automatic page-lock flag for the user, with False as preset and as the
  ''' GetBooleanValue argument. The minute count it pairs with is fetched separately by the next
  ''' function, in its own query and connection.
  ''' </summary>
  Public Function Get_SC_IsAutomaticPageLockActive(ByVal SC_UserInfo_ID_ As Int64) As Boolean
    ' False is kept when the query throws.
    Get_SC_IsAutomaticPageLockActive = False

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Same READ UNCOMMITTED batch.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SC_IsAutomaticPageLockActive " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' The scalar and False are passed to GetBooleanValue.
        Get_SC_IsAutomaticPageLockActive = GetBooleanValue(cmd.ExecuteScalar, False)

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SC_IsAutomaticPageLockActive"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SC_IsAutomaticPageLockActive"
      End With
    Finally
      cmd = Nothing
      ' Closes the per-call connection when open.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads the page-lock minute count for the user, with 0 as preset and GetNumericValue argument.
  ''' Because the flag comes from a separate query, another session can change the row between the
  ''' two reads.
  ''' </summary>
  Public Function Get_SC_AutomaticPageLockMinutes(ByVal SC_UserInfo_ID_ As Int64) As Int32
    ' 0 remains after any exception.
    Get_SC_AutomaticPageLockMinutes = 0

    Dim Cn As New SqlConnection(CnString)
    Dim cmd As New SqlCommand
    Dim str As String

    Try
      str = ""
      ' Dirty reads allowed, as in every getter.
      str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
      str += "SELECT A.SC_AutomaticPageLockMinutes " & vbNewLine
      str += "FROM SC_AppUserSettings A" & vbNewLine
      str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
      str += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
      str += "" & vbNewLine

      Cn.Open()
      cmd.Connection = Cn
      cmd.CommandTimeout = 2000

      cmd.CommandType = CommandType.Text
      cmd.CommandText = str

      With cmd

        .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

        ' Convert.ToInt32 overflows for values outside Int32; the general catch then records the
        ' error and the function returns 0.
        Get_SC_AutomaticPageLockMinutes = Convert.ToInt32(GetNumericValue(cmd.ExecuteScalar, 0))

      End With
    Catch ExSQL As SqlException
      With Err_
        .ErrDesc = ExSQL.Message
        .ErrNumber = CStr(Err.Number) & "/" & ExSQL.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SC_AutomaticPageLockMinutes"
      End With
    Catch Ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = CStr(Err.Number)
        .ErrRutine = ClassFullName_ & "Get_SC_AutomaticPageLockMinutes"
      End With
    Finally
      cmd = Nothing
      ' Closes the connection only if Open succeeded.
      If Cn.State = ConnectionState.Open Then Cn.Close()
    End Try
  End Function

End Class
End Namespace
