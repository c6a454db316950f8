Imports WelmeviaLibrary.CDate
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace Treasury

Public Class TR_BankBill

    ''' <summary>
    ''' Prefix for the routine name written to the shared error record; each method appends its own
    ''' name, giving for example "ERP_DatabaseLayer.Treasury.TR_BankBill.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankBill."
    ''' <summary>
    ''' Table name handed to the SQL_Builder helpers and used in the FROM clause of Select_All.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankBill"

    ''' <summary>
    ''' Column-name constants, used both to build the commands below and by callers to read columns
    ''' from the returned DataTables.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const BillDate As String = "BillDate"
    Public Const BillTime As String = "BillTime"
    Public Const DocNumber As String = "DocNumber"
    Public Const FDate As String = "FDate"

    Public Const BedTot As String = "BedTot"
    Public Const BesTot As String = "BesTot"
    Public Const Remained As String = "Remained"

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

    'Zero SqlCommand = Zero SqlDataReader = Zero SqlDataAdapter
    '-----------------------------------------------------------
    '                       Properties
    '-----------------------------------------------------------
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this transaction to their command; if it is set, it must
    ''' belong to Connection, because SqlCommand rejects a transaction from another connection when
    ''' it executes.
    ''' </summary>
    Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Write commands run on this connection, which the class never opens or closes, so the caller
    ''' must open it first; the two Select methods ignore it and open their own.
    ''' </summary>
    Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    '-----------------------------------------------------------
    '                       Methods
    '-----------------------------------------------------------

    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Stores the pair so that a group of writes can share one caller-owned transaction.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; they must be set before any write, or
    ''' ExecuteNonQuery throws, which the catch blocks turn into a False result.
    ''' </summary>
    Sub New()
    End Sub

    Public Function Insert_(ByVal TR_BankAccount_ID_ As Long _
                                             , ByVal BillDate_ As String _
                                             , ByVal BillTime_ As String _
                                             , ByVal DocNumber_ As String _
                                             , ByVal FDate_ As String _
                                             , ByVal BedTot_ As Decimal _
                                             , ByVal BesTot_ As Decimal _
                                             , ByVal Remained_ As Decimal _
                                             , ByVal RowDesc_ As String _
                                             , ByVal UniqueIdentifierValue_ As String _
                                            ) As Boolean
        ' Stays False unless the insert affects at least one row, so False means either no row was
        ' written or an error was recorded in Err_.
        Dim Function_Result As Boolean = False
        Dim Cmd_ As New SqlCommand

        Try
            Dim GN_Company_ID_ As Integer
            ' Company and inserting user come from the session-wide globals, not from parameters,
            ' so rows are always stamped with the current company and user.
            GN_Company_ID_ = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer
            InsertedBy_ = ERP_Common.PublicVariables.CurrentUserInfo_.RowID


            ' Client-side date and time strings for FDateInsert and FTimeInsert, taken from
            ' library helpers whose format this class does not inspect.
            Dim CurrentDate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CurrentTime_ = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' Names and values are matched by position, so both arrays must keep the same order
            ' and length (14 each); moving or adding a column in only one of them stores values
            ' under the wrong columns.
            Dim Str_Names As Object() = {GN_Company_ID _
                                        , TR_BankAccount_ID _
                                        , BillDate _
                                        , BillTime _
                                        , DocNumber _
                                        , FDate _
                                         , BedTot _
                                         , BesTot _
                                         , Remained _
                                        , RowDesc _
                                        , UniqueIdentifierValue _
                                        , InsertedBy _
                                        , FDateInsert _
                                        , FTimeInsert}

            Dim Str_Values As Object() = {GN_Company_ID_ _
                                          , TR_BankAccount_ID_ _
                                          , BillDate_ _
                                          , BillTime_ _
                                          , DocNumber_ _
                                          , FDate_ _
                                         , BedTot_ _
                                         , BesTot_ _
                                         , Remained_ _
                                          , RowDesc_ _
                                          , UniqueIdentifierValue_ _
                                          , InsertedBy_ _
                                          , CurrentDate_ _
                                          , CurrentTime_}

            ' The builder returns a new command for the table and the name/value pairs; the
            ' SqlCommand created at the top is replaced here.
            Cmd_ = Build_Insert_Command(TableName_, Str_Names, Str_Values)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' A positive row count is the only path to True; a zero count or any exception leaves
            ' the result False.
            If Cmd_.ExecuteNonQuery > 0 Then Function_Result = True

        Catch Ex As SqlException
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Ex As Exception
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            ' Non-SQL failures, such as a missing connection, are recorded from the VB Err object
            ' rather than from Ex.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and failure alike, disposing whichever command Cmd_ holds at that
            ' point.
            Cmd_.Dispose()
        End Try

        Insert_ = Function_Result
    End Function


    ''' <summary>
    ''' Rewrites every editable column of one row found by RowID; GN_Company_ID, InsertedBy, the
    ''' insert stamps and UniqueIdentifierValue are not touched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                                             , ByVal TR_BankAccount_ID_ As Long _
                                             , ByVal BillDate_ As String _
                                             , ByVal BillTime_ As String _
                                             , ByVal DocNumber_ As String _
                                             , ByVal FDate_ As String _
                                             , ByVal BedTot_ As Decimal _
                                             , ByVal BesTot_ As Decimal _
                                             , ByVal Remained_ As Decimal _
                                             , ByVal RowDesc_ As String _
                                            ) As Boolean
        Dim Function_Result As Boolean = False
        Dim Cmd_ As New SqlCommand

        Try
            ' The updating user, like the inserting user in Insert_, comes from the session
            ' globals.
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            Dim CurrentDate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CurrentTime_ = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values carry SQL expressions, the server clock and the incremented row
            ' version, behind a marker prefix, so UpdateServerDateTime and RowUpdateVersion take
            ' their values on the server rather than from client data.
            Dim UpdateServerDateTime_Value = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Must line up position by position with Str_Values below: 14 names for 14 values.
            Dim Str_Names As Object() = {TR_BankAccount_ID _
                                         , BillDate _
                                         , BillTime _
                                         , DocNumber _
                                         , FDate _
                                         , BedTot _
                                         , BesTot _
                                         , Remained _
                                         , RowDesc _
                                         , UpdatedBy _
                                         , FDateUpdate _
                                         , FTimeUpdate _
                                         , UpdateServerDateTime _
                                         , RowUpdateVersion}

            Dim Str_Values As Object() = {TR_BankAccount_ID_ _
                                         , BillDate_ _
                                         , BillTime_ _
                                         , DocNumber_ _
                                         , FDate_ _
                                           , BedTot_ _
                                             , BesTot_ _
                                             , Remained_ _
                                         , RowDesc_ _
                                         , UpdatedBy_ _
                                         , CurrentDate_ _
                                         , CurrentTime_ _
                                         , UpdateServerDateTime_Value _
                                         , RowUpdateVersion_Value}



            ' The WHERE text refers to an @RowID parameter, which is added just after the builder
            ' returns; the filter is on RowID alone, with no company condition.
            Cmd_ = Build_Update_Command(TableName_, Str_Names, Str_Values, "(" & TR_BankBill.RowID & " = @" & TR_BankBill.RowID & ")")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            ' The parameter name must equal the placeholder in the WHERE text above, since both
            ' are built from the same RowID constant.
            Cmd_.Parameters.AddWithValue("@" & TR_BankBill.RowID, RowID_)

            ' A RowID with no matching row gives 0 affected rows, so it returns False just like an
            ' error, but without writing to Err_.
            If Cmd_.ExecuteNonQuery > 0 Then Function_Result = True

        Catch Ex As SqlException
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Ex As Exception
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try

        Update_ = Function_Result
    End Function


    ''' <summary>
    ''' Deletes the row whose RowID matches, using the single name/value pair given to
    ''' Build_Delete_Command; it returns True only if a row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Function_Result As Boolean = False
        Dim Cmd_ As New SqlCommand

        Try
            Dim Str_Names As Object() = {TR_BankBill.RowID}
            Dim Str_Values As Object() = {RowID_}
            Cmd_ = Build_Delete_Command(TableName_, Str_Names, Str_Values)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' Runs inside Transaction when one is set, so the delete is undone if the caller rolls
            ' that transaction back.
            If Cmd_.ExecuteNonQuery > 0 Then Function_Result = True

        Catch Ex As SqlException
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Ex As Exception
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try

        Delete_ = Function_Result
    End Function

    '-----------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        ' Reads use a fresh connection from the global connection string, outside any transaction
        ' set on this instance, so rows written but not yet committed on Connection are not
        ' guaranteed to be visible.
        Dim CN As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand

        Try
            CN.Open()
            ' Selects every column of the table, filtered by RowID only; the value is bound as a
            ' parameter, not pasted into the SQL text.
            Cmd_ = Build_SelectAll_Command(TableName_, TR_BankBill.RowID & " = @" & TR_BankBill.RowID)
            Cmd_.Connection = CN
            Cmd_.Parameters.AddWithValue("@" & TR_BankBill.RowID, RowID_)
            DA.SelectCommand = Cmd_
            DA.Fill(DS)

        Catch Ex As SqlException
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, the read methods record the error and then rethrow it, so
            ' callers get the exception as well as the Err_ entry.
            Throw
        Catch Ex As Exception
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            DA.Dispose()
            ' The connection is closed only if Open succeeded, so a failed Open does not trigger a
            ' second error here.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' Reached only when Fill succeeded; a RowID with no row yields a table with the columns
        ' but zero rows.
        Select_By_RowID = DS.Tables(0)
    End Function
    '-----------------------------------------------------------
    Public Function Select_All(ByVal TR_BankAccount_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim CN As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand

        Try
            Dim StrSql As String = ""
            ' The _C and _N aliases add the related account code and name beside the raw IDs; the
            ' user joins are LEFT joins, so a row whose user ID has no SC_UserInfo match keeps a
            ' null name instead of being dropped.
            StrSql &= "SELECT A.*" & vbNewLine
            StrSql &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbNewLine
            StrSql &= ",BA.RowName AS TR_BankAccount_ID_N" & vbNewLine
            StrSql &= "" & vbNewLine
            StrSql &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            StrSql &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            StrSql &= "FROM " & TableName_ & " A " & vbNewLine
            StrSql &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbNewLine
            StrSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            StrSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' Company and account are always filtered through parameters, so Where_ can only
            ' narrow this set further.
            StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            StrSql &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbNewLine
            StrSql &= "" & vbNewLine

            Dim StrSql_SearchAll_Where As String = ""
            ' Lets this read see uncommitted rows and not wait on writers' locks; the setting
            ' applies to this connection's session.
            StrSql_SearchAll_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            StrSql_SearchAll_Where &= "SELECT * FROM " & vbNewLine
            ' Wrapping the joined query as subquery Q lets Where_ refer to the alias columns such
            ' as TR_BankAccount_ID_N and InsertedBy_N by name.
            StrSql_SearchAll_Where &= "(" & StrSql & ")Q" & vbNewLine
            StrSql_SearchAll_Where &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended as raw text after "WHERE (1=1)", so it must be empty or start
            ' with AND or OR; for example Where_ = "AND BedTot > 0" gives "WHERE (1=1) AND BedTot
            ' > 0", and an empty string returns every row of the account.
            StrSql_SearchAll_Where &= Where_ & vbNewLine
            StrSql_SearchAll_Where &= "" & vbNewLine

            CN.Open()
            Cmd_.Connection = CN
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = StrSql_SearchAll_Where
            With Cmd_
                ' The company ID is read from the session globals at call time, matching the value
                ' Insert_ stamps on new rows.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
            End With
            DA.SelectCommand = Cmd_
            ' The batch holds one result set, the outer SELECT, since the SET statement returns
            ' none, so Fill puts it into Tables(0).
            DA.Fill(DS)

        Catch Ex As SqlException
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' As in Select_By_RowID, the error is recorded and then rethrown to the caller.
            Throw
        Catch Ex As Exception
            Dim Err_ As ERP_Common.AppErrors = ERP_Common.PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' Zero matching bills still give a table with the full column set, so callers can bind it
        ' without checking for Nothing.
        Select_All = DS.Tables(0)
    End Function


End Class

End Namespace
