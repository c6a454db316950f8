Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Accounting
''' <summary>
''' Reads and writes the article rows of the AC_DocD table. Each row is one account line (BedTot,
''' BesTot and the larger of the two in Tot) under a header row identified by AC_DocH_ID. Write
''' methods run on the Connection and Transaction the caller supplies, so several writes can share
''' one transaction. Read methods open and close their own connection from PublicVariables.CnString.
''' Most methods record failures in PublicVariables.Err_ or through ErrSql and return False, -1, 0
''' or an empty string. The DataTable selects record the error and then rethrow.
''' </summary>
Public Class AC_DocD

#Region "Properties -----------------------------"
    ''' <summary>
    ''' Prefix written into Err_.ErrRutine ahead of a method name, so an error report shows which
    ''' routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_DocD."
    ''' <summary>
    ''' Table name used by most statements. Get_SUM_BedTot and Get_SUM_BesTot take a parameter with
    ''' this same name, which hides this constant inside those two methods.
    ''' </summary>
    Public Const TableName_ As String = "AC_DocD"
    ''' <summary>
    ''' The column name constants are used as column names in the built SQL and, with "@" in front,
    ''' as parameter names. Renaming one therefore changes the SQL text and the parameter together,
    ''' and the constant must still match the database column.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_DocH_ID As String = "AC_DocH_ID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const AC_AccountFloat_ID As String = "AC_AccountFloat_ID"
    Public Const AC_ExpenseCenter_ID As String = "AC_ExpenseCenter_ID"
    Public Const AC_Project_ID As String = "AC_Project_ID"
    Public Const GN_Fix_Systems_ID As String = "GN_Fix_Systems_ID"
    ''' <summary>
    ''' Callers never pass Tot. Insert_, Update_ and Update_2 store the larger of BedTot and BesTot
    ''' here.
    ''' </summary>
    Public Const Tot As String = "Tot"
    Public Const BedTot As String = "BedTot"
    Public Const BesTot As String = "BesTot"
    ''' <summary>
    ''' Position of the article inside its header. The article selects order by it, and
    ''' Get_New_SortInDocH hands out the next free value.
    ''' </summary>
    Public Const SortInDocH As String = "SortInDocH"
    ''' <summary>
    ''' These three columns identify the source of an automatically generated article. Delete_2,
    ''' Delete_3, Get_AC_DocH_ID and the AutoDoc selects match on AC_Fix_AutoDoc_ID plus AutoDocID.
    ''' Get_RowID narrows further by AutoDoc_Recognition.
    ''' </summary>
    Public Const AC_Fix_AutoDoc_ID As String = "AC_Fix_AutoDoc_ID"
    Public Const AutoDoc_Recognition As String = "AutoDoc_Recognition"
    Public Const AutoDocID As String = "AutoDocID"
    ''' <summary>
    ''' INSERT_INTO_SELECT_FROM copies the tracing columns, but Insert_ does not write them.
    ''' </summary>
    Public Const TracingNumber As String = "TracingNumber"
    Public Const TracingFDate As String = "TracingFDate"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Filter choice for the daily summary select. The second member keeps only rows whose BesTot
    ''' is 0, the third keeps only rows whose BedTot is 0, and the first adds no amount filter.
    ''' </summary>
    Public Enum ShowBedOrBes
        نمایش_همه
        فقط_بدهکارها
        فقط_بستانکارها
    End Enum

    ''' <summary>
    ''' Every write method uses these two fields. The read methods ignore them and open their own
    ''' connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' When the connection has an open local transaction, ADO.NET requires every command on it to
    ''' carry that transaction. That is why each write method copies this value onto its command.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Must be set, through the two-argument constructor or this property, before any write method
    ''' runs. The parameterless constructor leaves it Nothing.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Only Update_AC_AccountTree_ID_Batch sets this, to the number of rows its UPDATE touched. It
    ''' starts at 0 and keeps the last batch result across calls to other methods.
    ''' </summary>
    Private CountAffected_LastCommand_ As Integer = 0
    Public ReadOnly Property CountAffected_LastCommand() As Integer
        Get
            Return CountAffected_LastCommand_
        End Get
    End Property
#End Region
#Region "Constructor -----------------------------"
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Enough for the read methods, which build their own connection. Write methods also need
    ''' Connection and Transaction set.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Insert-Update -----------------------------"
    ''' <summary>
    ''' Adds one article and returns True only when the INSERT reports at least one row. The
    ''' optional links (float account, expense center, project and the three AutoDoc values) are
    ''' typed Object so that -1 can stand for none and be turned into NULL. Company, financial year,
    ''' inserting user, date and time come from the current session, not from the caller.
    ''' </summary>
    Public Function Insert_(ByVal AC_DocH_ID_ As Long _
                            , ByVal AC_AccountTree_ID_ As Long _
                            , ByVal AC_AccountFloat_ID_ As Object _
                            , ByVal AC_ExpenseCenter_ID_ As Object _
                            , ByVal AC_Project_ID_ As Object _
                            , ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems _
                            , ByVal BedTot_ As Decimal _
                            , ByVal BesTot_ As Decimal _
                            , ByVal SortInDocH_ As Long _
                            , ByVal AC_Fix_AutoDoc_ID_ As Object _
                            , ByVal AutoDocID_ As Object _
                            , ByVal AutoDoc_Recognition_ As Object _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            , ByVal Control_Account_In_LastLevel_ As Boolean _
                            ) As Boolean
        ' The result starts as False. Every Exit Function, caught exception or zero-row insert
        ' returns that value.
        Insert_ = False
        Dim cm As SqlClient.SqlCommand = Nothing
        Try
            ' With the last-level rule on, an account that still has child accounts is refused.
            ' Err_.ErrDesc receives a message containing the account's full code and full name,
            ' and the function exits with False before any command is built.
            If Control_Account_In_LastLevel_ = True Then
                Dim AC_AccountTree As New AC_AccountTree
                If AC_AccountTree.Get_Count_SubNodes(AC_AccountTree_ID_) > 0 Then
                    Dim FullRowCode As String = AC_AccountTree.Get_FullRowCode(AC_AccountTree_ID_)
                    Dim FullRowName As String = AC_AccountTree.Get_FullRowName(AC_AccountTree_ID_)
                    PublicVariables.Err_.ErrDesc = "حساب" & vbNewLine & vbNewLine _
                        & FullRowCode & vbNewLine _
                        & FullRowName & vbNewLine & vbNewLine _
                        & "دارای زیر حساب می باشد" & vbNewLine _
                        & "امکان ثبت آرتیکل فقط در آخرین سطح حسابها وجود دارد"
                    Exit Function
                End If
            End If

            ' -1 is the marker for an absent link, and DBNull.Value makes the INSERT store NULL.
            ' Any other value, including 0, is written as given.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value
            If AC_ExpenseCenter_ID_ = -1 Then AC_ExpenseCenter_ID_ = DBNull.Value
            If AC_Project_ID_ = -1 Then AC_Project_ID_ = DBNull.Value
            If AC_Fix_AutoDoc_ID_ = -1 Then AC_Fix_AutoDoc_ID_ = DBNull.Value
            If AutoDocID_ = -1 Then AutoDocID_ = DBNull.Value
            If AutoDoc_Recognition_ = -1 Then AutoDoc_Recognition_ = DBNull.Value

            ' Tot takes the larger side. BedTot 0 with BesTot 250 gives 250. BedTot 300 with
            ' BesTot 100 gives 300. Equal amounts keep BedTot.
            Dim Tot_ As Decimal = BedTot_
            If BesTot_ > BedTot_ Then Tot_ = BesTot_


            ' The ownership columns come from the logged-in session, so an article always lands in
            ' the currently selected company and financial year, whatever header it belongs to.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = PublicVariables.CurrentFinancialYearInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Names and values pair up by position, 20 of each. Adding or moving a column means
            ' changing both arrays at the same index.
            Dim FieldsName() As Object = {GN_Company_ID, AC_FinancialYear_ID, AC_DocH_ID, AC_AccountTree_ID _
                                              , AC_AccountFloat_ID, AC_ExpenseCenter_ID, AC_Project_ID _
                                              , GN_Fix_Systems_ID, BedTot, BesTot, Tot, SortInDocH _
                                              , AC_Fix_AutoDoc_ID, AutoDocID, AutoDoc_Recognition _
                                              , RowDesc, InsertedBy, FDateInsert, FTimeInsert _
                                              , UniqueIdentifierValue _
                                              }
            Dim FieldsValue() As Object = {GN_Company_ID_, AC_FinancialYear_ID_, AC_DocH_ID_, AC_AccountTree_ID_ _
                                               , AC_AccountFloat_ID_, AC_ExpenseCenter_ID_, AC_Project_ID_ _
                                               , GN_Fix_Systems_ID_, BedTot_, BesTot_, Tot_, SortInDocH_ _
                                               , AC_Fix_AutoDoc_ID_, AutoDocID_, AutoDoc_Recognition_ _
                                               , RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_ _
                                               , UniqueIdentifierValue_ _
                                               }

            ' The builder supplies the command text and its parameters. Only the connection and
            ' transaction are attached here, so the insert joins the caller's transaction.
            cm = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsName, FieldsValue)
            cm.Connection = Connection_
            cm.Transaction = Transaction_

            ' If ExecuteNonQuery reports zero rows, control falls through and the function returns
            ' False.
            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            ' The Nothing check is needed because the last-level check exits before cm exists, and
            ' Finally still runs on Exit Function.
            If cm IsNot Nothing Then cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Copies every article of header AC_DocH_ID_SELECT_ from TableName_SELECT_ into
    ''' TableName_INSERT_, pointing the copies at AC_DocH_ID_INSERT_. Both tables must have every
    ''' listed column, Transfer_RowID included. Insert user, date and time are carried over from the
    ''' source rows rather than reset. Returns True whenever the statement runs, even if it copied
    ''' no rows.
    ''' </summary>
    Public Function INSERT_INTO_SELECT_FROM(ByVal TableName_INSERT_ As String, ByVal TableName_SELECT_ As String, ByVal AC_DocH_ID_SELECT_ As Long, ByVal AC_DocH_ID_INSERT_ As Long) As Boolean
        INSERT_INTO_SELECT_FROM = False
        Dim cm As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= "INSERT INTO " & TableName_INSERT_ & vbNewLine
            SQL &= "(GN_Company_ID, AC_FinancialYear_ID, AC_DocH_ID, AC_AccountTree_ID, AC_AccountFloat_ID, AC_ExpenseCenter_ID, AC_Project_ID, " & vbNewLine
            SQL &= "GN_Fix_Systems_ID, Tot, BedTot, BesTot, SortInDocH, AC_Fix_AutoDoc_ID, AutoDoc_Recognition, AutoDocID, TracingNumber, TracingFDate, " & vbNewLine
            SQL &= "RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert, Transfer_RowID)" & vbNewLine
            SQL &= "SELECT " & vbNewLine
            SQL &= "GN_Company_ID, AC_FinancialYear_ID, @AC_DocH_ID_INSERT, AC_AccountTree_ID, AC_AccountFloat_ID, AC_ExpenseCenter_ID, AC_Project_ID, " & vbNewLine
            SQL &= "GN_Fix_Systems_ID, Tot, BedTot, BesTot, SortInDocH, AC_Fix_AutoDoc_ID, AutoDoc_Recognition, AutoDocID, TracingNumber, TracingFDate, " & vbNewLine
            ' NEWID() replaces the source value, so each copied row gets a new
            ' UniqueIdentifierValue instead of repeating the original's.
            SQL &= "RowDesc, NEWID(), InsertedBy, FDateInsert, FTimeInsert, Transfer_RowID" & vbNewLine
            SQL &= "FROM " & TableName_SELECT_ & vbNewLine
            SQL &= "WHERE (AC_DocH_ID = @AC_DocH_ID_SELECT)" & vbNewLine
            SQL &= "" & vbNewLine

            ' 5 * 60 = 300 seconds, ten times the 30-second ADO.NET default.
            cm.CommandTimeout = 5 * 60
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.CommandType = CommandType.Text
            cm.CommandText = SQL

            With cm
                .Parameters.AddWithValue("@AC_DocH_ID_SELECT", AC_DocH_ID_SELECT_)
                .Parameters.AddWithValue("@AC_DocH_ID_INSERT", AC_DocH_ID_INSERT_)
            End With

            cm.ExecuteNonQuery()
            Return True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "INSERT_INTO_SELECT_FROM"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "INSERT_INTO_SELECT_FROM"
            End With
        Finally
            cm.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable fields of one article found by RowID: account, float account, expense
    ''' center, project, both amounts with a recomputed Tot, and the description. It does not apply
    ''' the last-level account check that Insert_ offers. Header, sort position and AutoDoc fields
    ''' stay as they were. Returns True only when a row was updated, so an unknown RowID gives
    ''' False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal AC_AccountTree_ID_ As Long _
                            , ByVal AC_AccountFloat_ID_ As Object _
                            , ByVal AC_ExpenseCenter_ID_ As Object _
                            , ByVal AC_Project_ID_ As Object _
                            , ByVal BedTot_ As Decimal _
                            , ByVal BesTot_ As Decimal _
                            , ByVal RowDesc_ As String _
                            ) As Boolean
        Update_ = False
        Dim cm As New SqlClient.SqlCommand
        Try
            ' Same -1 to NULL rule as Insert_, so passing -1 clears a link the article already
            ' has.
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value
            If AC_ExpenseCenter_ID_ = -1 Then AC_ExpenseCenter_ID_ = DBNull.Value
            If AC_Project_ID_ = -1 Then AC_Project_ID_ = DBNull.Value

            Dim Tot_ As Decimal = BedTot_
            If BesTot_ > BedTot_ Then Tot_ = BesTot_


            Dim FieldsName() As Object = {AC_AccountTree_ID _
                                          , AC_AccountFloat_ID _
                                          , AC_ExpenseCenter_ID _
                                          , AC_Project_ID _
                                          , BedTot _
                                          , BesTot _
                                          , Tot _
                                          , RowDesc}
            Dim FieldsValue() As Object = {AC_AccountTree_ID_ _
                                           , AC_AccountFloat_ID_ _
                                           , AC_ExpenseCenter_ID_ _
                                           , AC_Project_ID_ _
                                           , BedTot_ _
                                           , BesTot_ _
                                           , Tot_ _
                                           , RowDesc_}

            ' The builder receives WHERE text containing an @RowID placeholder, and that parameter
            ' is added afterwards. The placeholder and the name given to AddWithValue must stay
            ' identical.
            cm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.Parameters.AddWithValue("@RowID", RowID_)

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' A narrower form of Update_. Expense center and project are left untouched; only the account,
    ''' float account, amounts, Tot and description change.
    ''' </summary>
    Public Function Update_2(ByVal RowID_ As Long _
                            , ByVal AC_AccountTree_ID_ As Long _
                            , ByVal AC_AccountFloat_ID_ As Object _
                             , ByVal BedTot_ As Decimal _
                             , ByVal BesTot_ As Decimal _
                             , ByVal RowDesc_ As String _
                            ) As Boolean
        Update_2 = False
        Dim cm As New SqlClient.SqlCommand
        Try
            If AC_AccountFloat_ID_ = -1 Then AC_AccountFloat_ID_ = DBNull.Value

            Dim Tot_ As Decimal = BedTot_
            If BesTot_ > BedTot_ Then Tot_ = BesTot_

            Dim FieldsName() As Object = {AC_AccountTree_ID _
                                          , AC_AccountFloat_ID _
                                          , BedTot _
                                          , BesTot _
                                          , Tot _
                                          , RowDesc}
            Dim FieldsValue() As Object = {AC_AccountTree_ID_ _
                                           , AC_AccountFloat_ID_ _
                                           , BedTot_ _
                                           , BesTot_ _
                                           , Tot_ _
                                           , RowDesc_}
            cm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.Parameters.AddWithValue("@RowID", RowID_)

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Moves an article to a given header and sort position in one statement. Passing the article's
    ''' current header reorders it within that header. SortInDocH_ is written as given, and the
    ''' other articles are not renumbered.
    ''' </summary>
    Public Function Update_3(ByVal RowID_ As Long, ByVal AC_DocH_ID_ As Long, ByVal SortInDocH_ As Integer) As Boolean
        Update_3 = False
        Dim cm As New SqlClient.SqlCommand
        Try

            Dim FieldsName() As Object = {AC_DocH_ID _
                                          , SortInDocH}
            Dim FieldsValue() As Object = {AC_DocH_ID_ _
                                           , SortInDocH_}
            cm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.Parameters.AddWithValue("@RowID", RowID_)

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes only the account of one article. Amounts, the other links and the last-level rule
    ''' are not involved.
    ''' </summary>
    Public Function Update_AC_AccountTree_ID(ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Long) As Boolean
        Update_AC_AccountTree_ID = False
        Dim cm As New SqlClient.SqlCommand
        Try

            Dim FieldsName() As Object = {AC_AccountTree_ID}
            Dim FieldsValue() As Object = {AC_AccountTree_ID_}
            cm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.Parameters.AddWithValue("@RowID", RowID_)

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reassigns articles in bulk within the current company and financial year. Each Destination
    ''' argument other than -1 adds that column to the SET list, and each Source argument other than
    ''' -1 adds an equality filter. Example: tree source 10, tree destination 20, everything else -1
    ''' sets AC_AccountTree_ID to 20 where company, year and AC_AccountTree_ID = 10 match. Returns
    ''' True once the statement runs; the affected row count goes to CountAffected_LastCommand.
    ''' </summary>
    Public Function Update_AC_AccountTree_ID_Batch _
    (ByVal AC_AccountTree_ID_Source_ As Long _
    , ByVal AC_AccountTree_ID_Destination_ As Long _
    , ByVal AC_AccountFloat_ID_Source_ As Long _
    , ByVal AC_AccountFloat_ID_Destination_ As Long _
    , ByVal AC_ExpenseCenter_ID_Source_ As Long _
    , ByVal AC_ExpenseCenter_ID_Destination_ As Long _
    , ByVal AC_Project_ID_Source_ As Long _
    , ByVal AC_Project_ID_Destination_ As Long _
    ) As Boolean
        Update_AC_AccountTree_ID_Batch = False
        Dim cm As New SqlClient.SqlCommand
        Try
            ' Both arrays start empty, with UBound -1. Each ReDim Preserve grows an array by one,
            ' so the first added column lands at index 0 and later ones follow in argument order.
            Dim FieldsName() As Object = {}
            Dim FieldsValue() As Object = {}

            If AC_AccountTree_ID_Destination_ <> -1 Then
                ReDim Preserve FieldsName(0 To UBound(FieldsName) + 1)
                FieldsName(UBound(FieldsName)) = AC_AccountTree_ID
                ReDim Preserve FieldsValue(0 To UBound(FieldsValue) + 1)
                FieldsValue(UBound(FieldsValue)) = AC_AccountTree_ID_Destination_
            End If
            If AC_AccountFloat_ID_Destination_ <> -1 Then
                ReDim Preserve FieldsName(0 To UBound(FieldsName) + 1)
                FieldsName(UBound(FieldsName)) = AC_AccountFloat_ID
                ReDim Preserve FieldsValue(0 To UBound(FieldsValue) + 1)
                FieldsValue(UBound(FieldsValue)) = AC_AccountFloat_ID_Destination_
            End If
            If AC_ExpenseCenter_ID_Destination_ <> -1 Then
                ReDim Preserve FieldsName(0 To UBound(FieldsName) + 1)
                FieldsName(UBound(FieldsName)) = AC_ExpenseCenter_ID
                ReDim Preserve FieldsValue(0 To UBound(FieldsValue) + 1)
                FieldsValue(UBound(FieldsValue)) = AC_ExpenseCenter_ID_Destination_
            End If
            If AC_Project_ID_Destination_ <> -1 Then
                ReDim Preserve FieldsName(0 To UBound(FieldsName) + 1)
                FieldsName(UBound(FieldsName)) = AC_Project_ID
                ReDim Preserve FieldsValue(0 To UBound(FieldsValue) + 1)
                FieldsValue(UBound(FieldsValue)) = AC_Project_ID_Destination_
            End If
            ' The company and year filters are always present, and the optional source filters are
            ' appended with AND. With every Source argument at -1, the update covers all articles
            ' of the current company and year.
            Dim Where_ As String = "(" & GN_Company_ID & " = @" & GN_Company_ID & ")"
            Where_ &= "AND (" & AC_FinancialYear_ID & " = @" & AC_FinancialYear_ID & ")" & vbNewLine
            If AC_AccountTree_ID_Source_ <> -1 Then Where_ &= "AND (" & AC_AccountTree_ID & " = @" & AC_AccountTree_ID & "_Source)" & vbNewLine
            If AC_AccountFloat_ID_Source_ <> -1 Then Where_ &= "AND (" & AC_AccountFloat_ID & " = @" & AC_AccountFloat_ID & "_Source)" & vbNewLine
            If AC_ExpenseCenter_ID_Source_ <> -1 Then Where_ &= "AND (" & AC_ExpenseCenter_ID & " = @" & AC_ExpenseCenter_ID & "_Source)" & vbNewLine
            If AC_Project_ID_Source_ <> -1 Then Where_ &= "AND (" & AC_Project_ID & " = @" & AC_Project_ID & "_Source)" & vbNewLine

            cm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, Where_)
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            With cm
                ' All four Source parameters are added, even when their filter was left out of the
                ' WHERE text.
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID & "_Source", AC_AccountTree_ID_Source_)
                .Parameters.AddWithValue("@" & AC_AccountFloat_ID & "_Source", AC_AccountFloat_ID_Source_)
                .Parameters.AddWithValue("@" & AC_ExpenseCenter_ID & "_Source", AC_ExpenseCenter_ID_Source_)
                .Parameters.AddWithValue("@" & AC_Project_ID & "_Source", AC_Project_ID_Source_)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID & "_Destination", AC_AccountTree_ID_Destination_)
            End With

            ' ExecuteNonQuery returns the number of rows affected. Callers read
            ' CountAffected_LastCommand to learn how many articles were reassigned, because the
            ' True result alone does not tell them.
            CountAffected_LastCommand_ = cm.ExecuteNonQuery
            Return True
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Catch ex As Exception
            ErrSql(ex.Message)
        Finally
            cm.Dispose()
        End Try
    End Function
#End Region

#Region "Delete -----------------------------"
    ''' <summary>
    ''' Deletes one article by RowID and returns True only when a row was removed. The header stays
    ''' in place even if this was its last article.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim cm As New SqlClient.SqlCommand
        Try
            Dim FieldsName() As Object = {RowID}
            Dim FieldsValue() As Object = {RowID_}

            cm = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)
            cm.Connection = Connection_
            cm.Transaction = Transaction_

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every article of a header and returns True when at least one row was removed. A
    ''' header with no articles therefore yields False. The header row itself is not deleted here.
    ''' </summary>
    Public Function Delete_by_AC_DocH_ID(ByVal AC_DocH_ID_ As Long) As Boolean
        Delete_by_AC_DocH_ID = False
        Dim cm As New SqlClient.SqlCommand
        Try
            Dim FieldsName() As Object = {AC_DocH_ID}
            Dim FieldsValue() As Object = {AC_DocH_ID_}

            cm = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)
            cm.Connection = Connection_
            cm.Transaction = Transaction_

            If cm.ExecuteNonQuery > 0 Then Return True

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes all articles produced by one AutoDoc source, and removes their header too when that
    ''' leaves it empty. Unless DisableValidation_ is True, it first refuses with a message in
    ''' Err_.ErrDesc and a False result when the header is locked or belongs to a different
    ''' financial year than the current one. When no article matches, validation is skipped and the
    ''' delete still runs.
    ''' </summary>
    Public Function Delete_2(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, Optional ByVal DisableValidation_ As Boolean = False) As Boolean
        Delete_2 = False
        Dim cm As New SqlClient.SqlCommand
        Try
            If DisableValidation_ = False Then
                ' The lookups use fresh instances, so they run on their own connections, outside
                ' the caller's transaction.
                Dim AC_DocD As New AC_DocD
                Dim AC_DocH As New AC_DocH
                Dim AC_DocH_ID As Long = AC_DocD.Get_AC_DocH_ID(AC_Fix_AutoDoc_ID_, AutoDocID_)
                If AC_DocH_ID <> -1 Then
                    Dim AC_DocH_DT As DataTable = AC_DocH.Select_By_RowID(AC_DocH_ID)
                    ' Stays -1 when the header row is missing. That value then fails the
                    ' current-year comparison below and blocks the delete.
                    Dim DocH_AC_FinancialYear_ID As Long = -1
                    If AC_DocH_DT.Rows.Count > 0 Then
                        DocH_AC_FinancialYear_ID = GetNumericValue(AC_DocH_DT.Rows(0).Item(AC_FinancialYear_ID), -1)
                    End If
                    ' The lock check runs before the year check, so a locked header reports the
                    ' lock message even if it also belongs to another year.
                    If ERP_DatabaseLayer.General.Functions.IsLocked(GN_Fix_LockedRecordsType.AC_AutoDoc, AC_DocH_ID, False) = True Then
                        PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                        Exit Function
                    End If
                    If DocH_AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                        PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                        Exit Function
                    End If
                End If
            End If

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "DECLARE @AC_DocH_ID AS INT" & vbNewLine
            ' The header id is captured before the articles are deleted, because afterwards no row
            ' would be left to find it by. Because of MAX, when one source's articles sit under
            ' several headers, only the header with the largest id is considered for removal.
            SQL &= "SET @AC_DocH_ID =(SELECT MAX(AC_DocH_ID) FROM AC_DocD WHERE (AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID) AND (AutoDocID=@AutoDocID))" & vbNewLine
            SQL &= "" & vbNewLine
            SQL &= "DELETE FROM dbo.AC_DocD" & vbNewLine
            SQL &= "WHERE (AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
            SQL &= "AND (AutoDocID = @AutoDocID)" & vbNewLine
            SQL &= "" & vbNewLine
            ' When no articles matched, @AC_DocH_ID is NULL. The count is then 0, but DELETE on
            ' RowID = NULL matches nothing, so no header is removed.
            SQL &= "IF (SELECT COUNT(*) FROM AC_DocD DD WHERE (DD.AC_DocH_ID = @AC_DocH_ID)) = 0" & vbNewLine
            SQL &= "BEGIN" & vbNewLine
            SQL &= vbTab & "DELETE AC_DocH WHERE (RowID = @AC_DocH_ID)" & vbNewLine
            SQL &= "END" & vbNewLine
            SQL &= "" & vbNewLine

            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.CommandType = CommandType.Text
            cm.CommandText = SQL

            With cm
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
            End With

            ' Returns True whenever the batch runs, even if nothing matched.
            cm.ExecuteNonQuery()
            Return True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Finally
            cm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the same articles as Delete_2, but without validation and without removing a header
    ''' left empty. Returns True even when no row matched.
    ''' </summary>
    Public Function Delete_3(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long) As Boolean
        Delete_3 = False
        Dim cm As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "DELETE FROM dbo.AC_DocD" & vbNewLine
            SQL &= "WHERE (AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbNewLine
            SQL &= "AND (AutoDocID = @AutoDocID)" & vbNewLine
            SQL &= "" & vbNewLine
            SQL &= "" & vbNewLine

            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.CommandType = CommandType.Text
            cm.CommandText = SQL

            With cm
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
            End With

            cm.ExecuteNonQuery()
            Return True
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Finally
            cm.Dispose()
        End Try
    End Function
#End Region

#Region "Select -----------------------------"
    ''' <summary>
    ''' Returns the full row of one article. Only SqlException is caught. After such a failure, or
    ''' whenever no table was filled, an empty DataTable is returned, so callers must check
    ''' Rows.Count rather than wait for an exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Cn.Open()

            CM = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            CM.Connection = Cn
            CM.Parameters.AddWithValue("@" & RowID, RowID_)
            DA.SelectCommand = CM

            DA.Fill(DS)
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Next free sort position in a header, computed as MAX(SortInDocH) + 1. ISNULL makes it 1 for
    ''' a header with no articles. Positions 1, 2 and 5 give 6.
    ''' </summary>
    Public Function Get_New_SortInDocH(ByVal AC_DocH_ID_ As Long) As Long
        Get_New_SortInDocH = 1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            ' This query runs on a separate connection. READ UNCOMMITTED lets it see articles that
            ' a caller's still-open transaction has written, and keeps it from waiting on that
            ' transaction's locks.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT (ISNULL(MAX(A." & SortInDocH & "),0) + 1) " & vbNewLine
            SQL &= "FROM AC_DocD A " & vbNewLine
            SQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ") " & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            ' 1 is both the starting result and the fallback handed to GetNumericValue. After an
            ' SqlException the result stays 1.
            Get_New_SortInDocH = GetNumericValue(CM.ExecuteScalar, 1)
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Finds the header of an AutoDoc source's articles. ISNULL(MAX(...), -1) turns no article into
    ''' -1, and Delete_2 uses that value to skip its validation. When the articles sit under several
    ''' headers, the largest header id wins.
    ''' </summary>
    Public Function Get_AC_DocH_ID(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long) As Long
        Get_AC_DocH_ID = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT ISNULL(MAX(A." & AC_DocH_ID & "),-1) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & AC_Fix_AutoDoc_ID & " = @" & AC_Fix_AutoDoc_ID & ")" & vbNewLine
            SQL &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
            End With

            Get_AC_DocH_ID = GetNumericValue(CM.ExecuteScalar, -1)
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Header of one article, looked up by RowID. With no matching row ExecuteScalar yields
    ''' Nothing; -1 is both the starting result and the fallback handed to GetNumericValue.
    ''' </summary>
    Public Function Get_AC_DocH_ID(ByVal RowID_ As Long) As Long
        Get_AC_DocH_ID = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT A." & AC_DocH_ID & " " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & RowID, RowID_)

            Get_AC_DocH_ID = GetNumericValue(CM.ExecuteScalar, -1)
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' RowID of the article for one AutoDoc source and recognition value. If several rows match,
    ''' ExecuteScalar returns the first column of the first row, and no ORDER BY fixes which row
    ''' that is. With no match the result is the -1 fallback.
    ''' </summary>
    Public Function Get_RowID(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, ByVal AutoDoc_Recognition_ As Long) As Long
        Get_RowID = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT ISNULL(A." & RowID & ",-1) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & AC_Fix_AutoDoc_ID & " = @" & AC_Fix_AutoDoc_ID & ")" & vbNewLine
            SQL &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbNewLine
            SQL &= "AND (A." & AutoDoc_Recognition & " = @" & AutoDoc_Recognition & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
                .Parameters.AddWithValue("@" & AutoDoc_Recognition, AutoDoc_Recognition_)
            End With

            Get_RowID = GetNumericValue(CM.ExecuteScalar, -1)
        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Articles of one AutoDoc source, with a code column and a name column for each linked item,
    ''' ordered by SortInDocH. The alias columns are named from the constants plus "_C" or "_N",
    ''' such as AC_AccountTree_ID_C.
    ''' </summary>
    Public Function Select_AutoDoc_Articles(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT A.*" & vbNewLine
            TSQL &= ",FY.RowName AS " & AC_FinancialYear_ID & "_N" & vbNewLine
            TSQL &= ",AT.FullRowCode AS " & AC_AccountTree_ID & "_C" & vbNewLine
            TSQL &= ",AT.FullRowName AS " & AC_AccountTree_ID & "_N" & vbNewLine
            TSQL &= ",AF.RowCode AS " & AC_AccountFloat_ID & "_C" & vbNewLine
            TSQL &= ",AF.RowName AS " & AC_AccountFloat_ID & "_N" & vbNewLine
            TSQL &= ",EC.FullRowCode AS " & AC_ExpenseCenter_ID & "_C" & vbNewLine
            TSQL &= ",EC.FullRowName AS " & AC_ExpenseCenter_ID & "_N" & vbNewLine
            TSQL &= ",P.FullRowCode AS " & AC_Project_ID & "_C" & vbNewLine
            TSQL &= ",P.FullRowName AS " & AC_Project_ID & "_N" & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            ' The LEFT JOINs keep articles whose float account, expense center or project is NULL.
            ' Their _C and _N columns come back NULL.
            TSQL &= "LEFT JOIN AC_FinancialYear FY ON A." & AC_FinancialYear_ID & " = FY.RowID" & vbNewLine
            TSQL &= "LEFT JOIN AC_AccountTree AT ON A." & AC_AccountTree_ID & " = AT.RowID" & vbNewLine
            TSQL &= "LEFT JOIN AC_AccountFloat AF ON A." & AC_AccountFloat_ID & " = AF.RowID" & vbNewLine
            TSQL &= "LEFT JOIN AC_ExpenseCenter EC ON A." & AC_ExpenseCenter_ID & " = EC.RowID" & vbNewLine
            TSQL &= "LEFT JOIN AC_Project P ON A." & AC_Project_ID & " = P.RowID" & vbNewLine
            TSQL &= "WHERE (A." & AC_Fix_AutoDoc_ID & " = @" & AC_Fix_AutoDoc_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbNewLine
            TSQL &= "" & vbNewLine
            TSQL &= "" & vbNewLine

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' Wrapping the query as Q lets Where_ refer to the alias columns. WHERE (1=1) lets
            ' Where_ be empty or begin with AND. Where_ is inserted as raw SQL text.
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "ORDER BY " & SortInDocH & " ASC" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
            End With

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Sums the amounts per combination of account, float account, expense center and project for
    ''' one AutoDoc source in the current company. Rows with BesTot 0 and rows with BedTot 0 are
    ''' summed in separate groups. Example: one account's rows with BedTot 100, BedTot 50 and BesTot
    ''' 30 give two rows, Sum_BedTot 150 with Sum_BesTot 0, and Sum_BedTot 0 with Sum_BesTot 30.
    ''' There is no financial year filter.
    ''' </summary>
    Public Function Select_AutoDoc_Articles_Grouped(ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal AutoDocID_ As Long, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT A." & AC_AccountTree_ID & ", A." & AC_AccountFloat_ID & ", A." & AC_ExpenseCenter_ID & ", A." & AC_Project_ID & " " & vbNewLine
            TSQL &= ",SUM(A." & BedTot & ") AS Sum_" & BedTot & vbNewLine
            TSQL &= ",SUM(A." & BesTot & ") AS Sum_" & BesTot & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            TSQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AC_Fix_AutoDoc_ID & " = @" & AC_Fix_AutoDoc_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbNewLine
            ' The first branch takes rows whose BesTot is 0 and the second takes rows whose BedTot
            ' is 0. A row with both amounts 0 appears in both branches, and a row with both
            ' amounts nonzero appears in neither.
            TSQL &= "AND (A." & BesTot & " = 0)" & vbNewLine
            ' GROUP BY puts all NULLs of a column into one group, so articles with no float
            ' account, expense center or project are summed together.
            TSQL &= "GROUP BY A." & AC_AccountTree_ID & ", A." & AC_AccountFloat_ID & ", A." & AC_ExpenseCenter_ID & ", A." & AC_Project_ID & " " & vbNewLine
            TSQL &= "UNION ALL" & vbNewLine
            TSQL &= "SELECT A." & AC_AccountTree_ID & ", A." & AC_AccountFloat_ID & ", A." & AC_ExpenseCenter_ID & ", A." & AC_Project_ID & " " & vbNewLine
            TSQL &= ",SUM(A." & BedTot & ") AS Sum_" & BedTot & vbNewLine
            TSQL &= ",SUM(A." & BesTot & ") AS Sum_" & BesTot & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            TSQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AC_Fix_AutoDoc_ID & " = @" & AC_Fix_AutoDoc_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbNewLine
            TSQL &= "AND (A." & BedTot & " = 0)" & vbNewLine
            TSQL &= "GROUP BY A." & AC_AccountTree_ID & ", A." & AC_AccountFloat_ID & ", A." & AC_ExpenseCenter_ID & ", A." & AC_Project_ID & " " & vbNewLine
            TSQL &= "" & vbNewLine


            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_Fix_AutoDoc_ID, AC_Fix_AutoDoc_ID_)
                .Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
            End With

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Every article of a header with no extra columns, ordered by SortInDocH. Where_ is appended
    ''' as additional raw filter text.
    ''' </summary>
    Public Function Select_All(ByVal AC_DocH_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT A.*" & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            TSQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            TSQL &= "" & vbNewLine
            TSQL &= "" & vbNewLine

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "ORDER BY " & SortInDocH & " ASC" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Same as Select_All, plus the account's FullRowCode and FullRowName. The INNER JOIN drops any
    ''' article whose AC_AccountTree_ID has no matching AC_AccountTree row.
    ''' </summary>
    Public Function Select_All_2(ByVal AC_DocH_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT A.*" & vbNewLine
            TSQL &= ",AT.FullRowCode" & vbNewLine
            TSQL &= ",AT.FullRowName" & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            TSQL &= "INNER JOIN AC_AccountTree AT ON A." & AC_AccountTree_ID & " = AT.RowID" & vbNewLine
            TSQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            TSQL &= "" & vbNewLine

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "ORDER BY " & SortInDocH & " ASC" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Articles of a header for export, with the account's code and name and the float account's
    ''' code and name. The LEFT JOINs keep articles whose lookups are missing or NULL.
    ''' </summary>
    Public Function Select_For_Excel_Export_01(ByVal AC_DocH_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT A.*" & vbNewLine
            TSQL &= ",AT.FullRowCode" & vbNewLine
            TSQL &= ",AT.FullRowName" & vbNewLine
            TSQL &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbNewLine
            TSQL &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbNewLine
            TSQL &= "FROM " & TableName_ & " A" & vbNewLine
            TSQL &= "LEFT JOIN AC_AccountTree AT ON A." & AC_AccountTree_ID & " = AT.RowID" & vbNewLine
            TSQL &= "LEFT JOIN AC_AccountFloat AF ON A." & AC_AccountFloat_ID & " = AF.RowID" & vbNewLine
            TSQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            TSQL &= "" & vbNewLine

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "ORDER BY " & SortInDocH & " ASC" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Daily summary for one header date. Each article is rolled up to its level-1 ancestor
    ''' account, and BedTot and BesTot are summed per ancestor within the current company and year.
    ''' ShowBedOrBes_ can limit the rows to those with BesTot 0 or with BedTot 0. Rows are ordered
    ''' by the ancestor's FullRowCode.
    ''' </summary>
    Public Function Select_For__AC_FrmReportDaftarRoznameSummurize_2 _
    (ByVal FDate_ As String _
     , ByVal ShowBedOrBes_ As AC_DocD.ShowBedOrBes _
     , ByVal Where_ As String _
     ) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            TSQL &= "SELECT " & vbNewLine
            ' The ancestor's id is returned under the name AC_AccountTree_ID, not the article's
            ' own account.
            TSQL &= "ATP.AC_AccountTree_ID_RowLevel AS AC_AccountTree_ID" & vbNewLine
            TSQL &= ", AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
            TSQL &= ", AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
            TSQL &= ", SUM(A.BedTot) AS Sum_BedTot" & vbNewLine
            TSQL &= ", SUM(A.BesTot) AS Sum_BesTot" & vbNewLine
            TSQL &= "FROM AC_DocD A" & vbNewLine
            TSQL &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbNewLine
            ' The path row with RowLevel = 1 supplies the level-1 ancestor. An article with no
            ' such path row is grouped under a NULL ancestor.
            TSQL &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID = A.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbNewLine
            TSQL &= "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbNewLine
            TSQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            TSQL &= "AND (A." & AC_FinancialYear_ID & " = @" & AC_FinancialYear_ID & ")" & vbNewLine
            ' Filtering on DH.FDate in WHERE drops articles whose header is missing, so that LEFT
            ' JOIN acts as an inner join. FDate_ is compared for equality with the stored header
            ' date.
            TSQL &= "AND (DH.FDate = @FDate)" & vbNewLine
            Select Case ShowBedOrBes_
                Case ShowBedOrBes.فقط_بدهکارها
                    TSQL &= "AND (A." & BesTot & " = 0)" & vbNewLine
                Case ShowBedOrBes.فقط_بستانکارها
                    TSQL &= "AND (A." & BedTot & " = 0)" & vbNewLine
                Case ShowBedOrBes.نمایش_همه

            End Select
            TSQL &= "GROUP BY ATP.AC_AccountTree_ID_RowLevel, AT.FullRowCode, AT.FullRowName" & vbNewLine
            TSQL &= "" & vbNewLine

            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            ' Ordering uses the _C alias, which holds the ancestor's FullRowCode, so rows are
            ' sorted by code text.
            SQL &= "ORDER BY " & AC_AccountTree_ID & "_C ASC" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@FDate", FDate_)
            End With

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_FDate_DISTINCT"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Select_FDate_DISTINCT"
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function
#End Region

    ''' <summary>
    ''' Returns True when any article of the current company, in any financial year, uses the
    ''' account. On failure Err_ is filled and the result stays False, which looks the same as
    ''' unused.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            ' 2000 seconds, far above the 30-second ADO.NET default.
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            ' COUNT(*) always returns one row, so the fallback 0 applies only if the scalar comes
            ' back empty.
            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sum of BedTot over one header's rows. The TableName_ parameter hides the class constant, so
    ''' the caller picks the table, which must have BedTot and AC_DocH_ID columns. ISNULL makes a
    ''' header with no rows give 0, and after a failure the result also stays 0.
    ''' </summary>
    Public Function Get_SUM_BedTot(ByVal TableName_ As String, ByVal AC_DocH_ID_ As Long) As Decimal
        Get_SUM_BedTot = 0
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT ISNULL(SUM(A." & BedTot & "),0) " & vbNewLine
            SQL &= "FROM " & TableName_ & " A" & vbNewLine
            SQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            Get_SUM_BedTot = GetNumericValue(CM.ExecuteScalar, 0)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SUM_BedTot"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Get_SUM_BedTot"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same query as Get_SUM_BedTot, but over BesTot. Subtracting one result from the other gives
    ''' the gap between a header's BedTot and BesTot totals.
    ''' </summary>
    Public Function Get_SUM_BesTot(ByVal TableName_ As String, ByVal AC_DocH_ID_ As Long) As Decimal
        Get_SUM_BesTot = 0
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT ISNULL(SUM(A." & BesTot & "),0) " & vbNewLine
            SQL &= "FROM " & TableName_ & " A" & vbNewLine
            SQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            Get_SUM_BesTot = GetNumericValue(CM.ExecuteScalar, 0)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SUM_BesTot"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Get_SUM_BesTot"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Number of articles under a header. The result is 0 for an empty or unknown header, and also
    ''' after a failure.
    ''' </summary>
    Public Function Get_Count(ByVal AC_DocH_ID_ As Long) As Long
        Get_Count = 0
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & AC_DocH_ID & " = @" & AC_DocH_ID & ")" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            CM.Parameters.AddWithValue("@" & AC_DocH_ID, AC_DocH_ID_)

            Get_Count = GetNumericValue(CM.ExecuteScalar, 0)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Latest header FDate among the current company and year's articles. Where_ is appended as raw
    ''' SQL and can use the aliases A and H. An empty string is both the starting result and the
    ''' fallback handed to GetStringValue, so no matching article gives "".
    ''' </summary>
    Public Function Get_LastTransactionFDate(ByVal Where_ As String) As String
        Get_LastTransactionFDate = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT MAX(H.FDate) AS MAX_FDate " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            ' With the LEFT JOIN, articles without a header contribute NULL, which MAX ignores.
            SQL &= "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @" & AC_FinancialYear_ID & ")" & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
            End With

            Get_LastTransactionFDate = GetStringValue(CM.ExecuteScalar, "")
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_LastTransactionFDate"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Get_LastTransactionFDate"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one article of the account in the current company and year has a
    ''' float account. The Without variants test the opposite condition, so a With check and a
    ''' Without check can both be True for one account.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_With_Any_AccountFloat(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_With_Any_AccountFloat = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountFloat_ID & " IS NOT NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_AccountFloat"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_AccountFloat"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same test as the float account variant, but for a non-NULL project.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_With_Any_Project(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_With_Any_Project = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_Project_ID & " IS NOT NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_Project"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_Project"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same test as the float account variant, but for a non-NULL expense center.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_With_Any_ExpenseCenter(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_With_Any_ExpenseCenter = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_ExpenseCenter_ID & " IS NOT NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_ExpenseCenter"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_With_Any_ExpenseCenter"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one article of the account in the current company and year has no
    ''' float account.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_Without_Any_AccountFloat(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_Without_Any_AccountFloat = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountFloat_ID & " IS NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_AccountFloat"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_AccountFloat"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one article of the account in the current company and year has no
    ''' project.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_Without_Any_Project(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_Without_Any_Project = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_Project_ID & " IS NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_Project"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_Project"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one article of the account in the current company and year has no
    ''' expense center.
    ''' </summary>
    Public Function IsExist_AC_AccountTree_ID_Without_Any_ExpenseCenter(ByVal AC_AccountTree_ID_ As Long) As Boolean
        IsExist_AC_AccountTree_ID_Without_Any_ExpenseCenter = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "SELECT COUNT(*) " & vbNewLine
            SQL &= "FROM AC_DocD A" & vbNewLine
            SQL &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            SQL &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID) " & vbNewLine
            SQL &= "AND (A." & AC_AccountTree_ID & " = @AC_AccountTree_ID) " & vbNewLine
            SQL &= "AND (A." & AC_ExpenseCenter_ID & " IS NULL)" & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()
            CM.Connection = Cn
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_AccountTree_ID, AC_AccountTree_ID_)
            End With

            If CLng(GetNumericValue(CM.ExecuteScalar, 0)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_ExpenseCenter"
            End With
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "IsExist_AC_AccountTree_ID_Without_Any_ExpenseCenter"
            End With
        Finally
            CM = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' For the current company and year, lists each combination of account, float account, expense
    ''' center and project whose BedTot and BesTot sums differ. MonType names the larger side and
    ''' Mon holds the absolute difference; sums of 1000 and 400 give MonType 'Bed' and Mon 600. A
    ''' group type or account type of -1 means no filter on that attribute of the level-1 ancestor's
    ''' account group.
    ''' </summary>
    Public Function Select_Mondeh_Fore_CloseFinancialYear(ByVal AC_Fix_AccountGroupType_ID_ As Int32 _
                                     , ByVal AC_Fix_AccountType_ID_ As Int32 _
                                     , ByVal Where_ As String _
                                     ) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM As New SqlClient.SqlCommand
        Try
            Dim TSQL As String = ""
            ' TSQL is placed ahead of the main SELECT in the batch. It is empty here, so it adds
            ' only a blank line.
            TSQL &= "" & vbNewLine

            Dim TSQL2 As String = ""
            TSQL2 &= "SELECT V." & AC_AccountTree_ID & vbNewLine
            TSQL2 &= ",V." & AC_AccountFloat_ID & vbNewLine
            TSQL2 &= ",V." & AC_ExpenseCenter_ID & vbNewLine
            TSQL2 &= ",V." & AC_Project_ID & vbNewLine
            TSQL2 &= ",CASE " & vbNewLine
            TSQL2 &= vbTab & "WHEN V.SUM_BedTot > V.SUM_BesTot THEN 'Bed'" & vbNewLine
            TSQL2 &= vbTab & "WHEN V.SUM_BedTot < V.SUM_BesTot THEN 'Bes'" & vbNewLine
            TSQL2 &= "END AS MonType" & vbNewLine
            TSQL2 &= ",CASE " & vbNewLine
            TSQL2 &= vbTab & "WHEN V.SUM_BedTot > V.SUM_BesTot THEN V.SUM_BedTot - V.SUM_BesTot" & vbNewLine
            TSQL2 &= vbTab & "WHEN V.SUM_BedTot < V.SUM_BesTot THEN V.SUM_BesTot - V.SUM_BedTot" & vbNewLine
            ' HAVING already removes equal sums, so this branch never produces a row and MonType
            ' is never NULL in the output.
            TSQL2 &= vbTab & "WHEN V.SUM_BedTot = V.SUM_BesTot THEN 0" & vbNewLine
            TSQL2 &= "END AS Mon" & vbNewLine
            TSQL2 &= "FROM" & vbNewLine
            TSQL2 &= "(" & vbNewLine
            TSQL2 &= "SELECT " & vbNewLine
            ' The level-1 ancestor takes part in grouping only; the outer SELECT does not return
            ' it.
            TSQL2 &= "ATP.AC_AccountTree_ID_RowLevel AS " & AC_AccountTree_ID & "_Kol" & vbNewLine
            TSQL2 &= ",A." & AC_AccountTree_ID & vbNewLine
            TSQL2 &= ",A." & AC_AccountFloat_ID & vbNewLine
            TSQL2 &= ",A." & AC_ExpenseCenter_ID & vbNewLine
            TSQL2 &= ",A." & AC_Project_ID & vbNewLine
            TSQL2 &= ",SUM(A." & BedTot & ") AS SUM_" & BedTot & vbNewLine
            TSQL2 &= ",SUM(A." & BesTot & ") AS SUM_" & BesTot & vbNewLine
            TSQL2 &= "FROM " & TableName_ & " A" & vbNewLine
            ' The INNER JOINs drop articles that lack a level-1 path row, an ancestor account or
            ' an account group.
            TSQL2 &= "INNER JOIN AC_AccountTreePath ATP ON A." & AC_AccountTree_ID & " = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbNewLine
            TSQL2 &= "INNER JOIN AC_AccountTree AT_Kol ON ATP.AC_AccountTree_ID_RowLevel = AT_Kol.RowID" & vbNewLine
            TSQL2 &= "INNER JOIN AC_AccountGroup AG ON AT_Kol.AC_AccountGroup_ID = AG.RowID" & vbNewLine
            TSQL2 &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbNewLine
            TSQL2 &= "AND (A." & AC_FinancialYear_ID & " = @AC_FinancialYear_ID)" & vbNewLine
            If AC_Fix_AccountGroupType_ID_ <> -1 Then
                TSQL2 &= "AND (AG.AC_Fix_AccountGroupType_ID = @AC_Fix_AccountGroupType_ID)" & vbNewLine
            End If
            If AC_Fix_AccountType_ID_ <> -1 Then
                TSQL2 &= "AND (AG.AC_Fix_AccountType_ID = @AC_Fix_AccountType_ID)" & vbNewLine
            End If
            TSQL2 &= "GROUP BY A." & AC_AccountTree_ID & " ,A." & AC_AccountFloat_ID & " ,A." & AC_ExpenseCenter_ID & " " & vbNewLine
            TSQL2 &= vbTab & "    ,A." & AC_Project_ID & " ,ATP.AC_AccountTree_ID_RowLevel" & vbNewLine
            TSQL2 &= "HAVING SUM(A." & BedTot & ") <> SUM(A." & BesTot & ")" & vbNewLine
            TSQL2 &= ")V" & vbNewLine
            TSQL2 &= "" & vbNewLine


            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL &= "" & TSQL & vbNewLine
            ' There is no ORDER BY, so the row order is not fixed.
            SQL &= "SELECT * FROM " & vbNewLine
            SQL &= "(" & TSQL2 & ")Q" & vbNewLine
            SQL &= "WHERE (1=1) " & vbNewLine
            SQL &= "" & Where_ & vbNewLine
            SQL &= "" & vbNewLine
            Cn.Open()

            CM.Connection = Cn
            ' 2000 seconds, as in the existence checks.
            CM.CommandTimeout = 2000
            CM.CommandType = CommandType.Text
            CM.CommandText = SQL

            With CM
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AC_FinancialYear_ID, PublicVariables.CurrentFinancialYearInfo_.RowID)
                ' Both filter parameters are always added. When a filter is -1, its placeholder is
                ' absent from the text and the value goes unused.
                .Parameters.AddWithValue("@AC_Fix_AccountGroupType_ID", AC_Fix_AccountGroupType_ID_)
                .Parameters.AddWithValue("@AC_Fix_AccountType_ID", AC_Fix_AccountType_ID_)
            End With

            DA.SelectCommand = CM
            DA.Fill(DS)
        Catch Ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Information.Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Information.Err.Description
                .ErrNumber = Information.Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            CM.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function

End Class
End Namespace
