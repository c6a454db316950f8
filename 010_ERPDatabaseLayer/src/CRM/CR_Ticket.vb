Imports System.Data.SqlClient
Namespace CRM
''' <summary>
''' Data access for the CR_Ticket table. The writers (Insert_, Update_, Update_SortIndex, Delete_)
''' run on the Connection and Transaction the caller hands in. The readers each open and close their
''' own connection from ERP_Common.PublicVariables.CnString, so they run outside that transaction.
''' Every method that touches the database catches its own exceptions. It copies the message, the
''' number and its routine name into the shared ERP_Common.PublicVariables.Err_ and then returns a
''' failure value (False, -1, 1, an empty string or an empty table). Callers must therefore check
''' the return value or Err_, because nothing is thrown to them.
''' </summary>
Public Class CR_Ticket
#Region "Class Member Declarations"
    ''' <summary>
    ''' Prefixed to the method name in every ErrRutine, so Err_ reads like
    ''' "ERP_DatabaseLayer.CRM.CR_Ticket.Insert_". It is a literal and does not follow a rename of
    ''' the namespace or class.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Ticket."
    ''' <summary>
    ''' Passed to each SQL_Builder call. The hand-written SQL in the readers spells CR_Ticket out
    ''' literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "CR_Ticket"
    ''' <summary>
    ''' Column-name constants. Inside this class a bare name such as RowID is this string, not a
    ''' value. The value always carries a trailing underscore (RowID_), and the Fields arrays in the
    ''' writers are built only from these constants.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_TicketStatusType_ID As String = "CR_TicketStatusType_ID"
    Public Const CR_TicketSource_ID As String = "CR_TicketSource_ID"
    Public Const SC_UserInfo_ID_TicketOwner As String = "SC_UserInfo_ID_TicketOwner"
    Public Const CR_Fix_PriorityType_ID As String = "CR_Fix_PriorityType_ID"
    Public Const CR_TicketResolutionType_ID As String = "CR_TicketResolutionType_ID"
    Public Const CR_TicketCategoryType_ID As String = "CR_TicketCategoryType_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const TicketName As String = "TicketName"
    Public Const TicketDescribe As String = "TicketDescribe"
    ''' <summary>
    ''' Each date is kept twice. The F column stores the date string exactly as passed in. The M
    ''' column stores the DateTime that FarsiDate.En_Date makes from that string. Select_All's
    ''' report text takes year, month and day from the F column by character position, and weekday,
    ''' day-of-year and week from the M column.
    ''' </summary>
    Public Const CreateFDate As String = "CreateFDate"
    Public Const CreateMDate As String = "CreateMDate"
    Public Const CloseFDate As String = "CloseFDate"
    Public Const CloseMDate As String = "CloseMDate"
    Public Const IsTicketClosed As String = "IsTicketClosed"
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
    ''' <summary>
    ''' Update_ raises this counter inside SQL on every call. Update_SortIndex leaves it untouched,
    ''' and Insert_ writes no value for it.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    ''' <summary>
    ''' Used only by the write methods, which attach both to their command as they are. The
    ''' connection must already be open when a writer runs. If a transaction is pending on that
    ''' connection, the same transaction has to be set here, because SqlClient refuses a command on
    ''' such a connection without it.
    ''' </summary>
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
    Public Property Connection() As System.Data.SqlClient.SqlConnection
#End Region

#Region "Class Constractors and Destractors"
    ''' <summary>
    ''' Constructor for write work. The caller keeps ownership of both objects, including opening,
    ''' committing, rolling back and closing; this class never does any of that.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The readers and CanEdit/CanDelete still work.
    ''' Any writer fails at ExecuteNonQuery, records the error in Err_ and returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Inserts one ticket row. Data flows from the arguments, through the date and -1 conversions,
    ''' into the parallel Fields/Values arrays, and then to Build_Insert_Command. The four
    ''' Object-typed ids accept -1 to mean "none". Company, creator and insert date/time are not
    ''' arguments; they are taken from the process-wide current company, current user and clock.
    ''' Returns True only if ExecuteNonQuery finishes without an exception.
    ''' </summary>
    Public Function Insert_(ByVal CR_TicketStatusType_ID_ As Long _
                                 , ByVal CR_TicketSource_ID_ As Object _
                                 , ByVal SC_UserInfo_ID_TicketOwner_ As Long _
                                 , ByVal CR_TicketResolutionType_ID_ As Object _
                                 , ByVal CR_TicketCategoryType_ID_ As Object _
                                 , ByVal CR_Fix_PriorityType_ID_ As Object _
                                 , ByVal RowCode_ As String _
                                 , ByVal TicketName_ As String _
                                 , ByVal TicketDescribe_ As String _
                                 , ByVal CreateFDate_ As String _
                                 , ByVal CloseFDate_ As String _
                                 , ByVal IsTicketClosed_ As Boolean _
                                 , ByVal SortIndex_ As Decimal _
                                 , ByVal RowDesc_ As String _
                                 , ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Set to False first, so every exception path falls through to a False result; True is
        ' assigned only after the command has run.
        Insert_ = False
        ' Created up front so the Dispose in Finally always has an object, even if a failure
        ' happens before Build_Insert_Command returns.
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try
            ' No check comes before this conversion, unlike the close date. Any exception from
            ' En_Date lands in the general catch, and nothing is inserted.
            Dim CreateMDate_ As DateTime = WelmeviaLibrary.FarsiDate.En_Date(CreateFDate_)
            ' CloseMDate_ stays DBNull unless Test_Date returns an empty string for CloseFDate_.
            ' In that other case the close DateTime column is stored as NULL, while CloseFDate_
            ' itself is still written exactly as given.
            Dim CloseMDate_ As Object = DBNull.Value
            If WelmeviaLibrary.FarsiDate.Test_Date(CloseFDate_) = "" Then
                CloseMDate_ = WelmeviaLibrary.FarsiDate.En_Date(CloseFDate_)
            End If
            ' These four ids are declared Object so each can hold either a number or DBNull.Value;
            ' the comparison with -1 is late-bound. Example: a source id of -1 stores NULL, and 5
            ' stores 5. Select_All uses the same -1 to mean "do not filter on this column".
            If (CR_TicketSource_ID_ = -1) Then CR_TicketSource_ID_ = DBNull.Value
            If (CR_TicketResolutionType_ID_ = -1) Then CR_TicketResolutionType_ID_ = DBNull.Value
            If (CR_TicketCategoryType_ID_ = -1) Then CR_TicketCategoryType_ID_ = DBNull.Value
            If (CR_Fix_PriorityType_ID_ = -1) Then CR_Fix_PriorityType_ID_ = DBNull.Value

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim GN_Company_ID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            ' The company id on the line above and InsertedBy both come from
            ' ERP_Common.PublicVariables, so a ticket is filed under whichever company is current
            ' when Insert_ runs. Both RowIDs must fit in Integer for CInt. RowCodeSort_ is
            ' recomputed from RowCode_ here and in Update_, so the two columns stay in step only
            ' if every write goes through these methods.
            Dim InsertedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            ' The insert date string and time string come from the client machine's clock through
            ' the library helpers, not from the database server.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Fields() As Object = {GN_Company_ID _
                                  , CR_TicketStatusType_ID _
                                  , CR_TicketSource_ID _
                                  , TicketName _
                                  , TicketDescribe _
                                  , CloseFDate _
                                  , CloseMDate _
                                  , CreateFDate _
                                  , CreateMDate _
                                  , IsTicketClosed _
                                  , CR_Fix_PriorityType_ID _
                                  , SC_UserInfo_ID_TicketOwner _
                                  , CR_TicketResolutionType_ID _
                                  , CR_TicketCategoryType_ID _
                                  , RowCode _
                                  , RowCodeSort _
                                  , SortIndex _
                                  , RowDesc _
                                  , InsertedBy _
                                  , FDateInsert _
                                  , FTimeInsert _
                                  , UniqueIdentifierValue}

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Values() As Object = {GN_Company_ID_ _
                                  , CR_TicketStatusType_ID_ _
                                  , CR_TicketSource_ID_ _
                                  , TicketName_ _
                                  , TicketDescribe_ _
                                  , CloseFDate_ _
                                  , CloseMDate_ _
                                  , CreateFDate_ _
                                  , CreateMDate_ _
                                  , IsTicketClosed_ _
                                  , CR_Fix_PriorityType_ID_ _
                                  , SC_UserInfo_ID_TicketOwner_ _
                                  , CR_TicketResolutionType_ID_ _
                                 , CR_TicketCategoryType_ID_ _
                                  , RowCode_ _
                                  , RowCodeSort_ _
                                  , SortIndex_ _
                                  , RowDesc_ _
                                  , InsertedBy_ _
                                  , FDateInsert_ _
                                  , FTimeInsert_ _
                                  , UniqueIdentifierValue_}

            ' Fields and Values are parallel: position i of Fields names the column that receives
            ' position i of Values. Each array has 22 entries. A new column must be added to both
            ' arrays at the same index, because a shift would write values into the wrong columns.
            ' IsActive, RowUpdateVersion, InsertServerDateTime and the Updated* columns are not
            ' listed, so this method writes no value for them.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)

            ' Attaching the instance's connection and transaction here makes the insert part of
            ' the caller's unit of work. Commit or rollback is left to the caller, so a True
            ' result is not yet durable.
            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction

            ' The affected-row count is ignored; success means only that no exception was raised.
            cmd.ExecuteNonQuery()
            Insert_ = True
        Catch Ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and on failure, so the command is released even when the insert
            ' fails.
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose id is RowID_. IsActive_ is writable here, so
    ''' deactivating a ticket goes through this method. The WHERE clause matches RowID alone, so
    ''' RowUpdateVersion is incremented but never compared. GN_Company_ID, InsertedBy, the insert
    ''' date/time and UniqueIdentifierValue are not in the field list, so a ticket keeps its
    ''' company, its creator and its insert stamp.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                                 , ByVal CR_TicketStatusType_ID_ As Long _
                                 , ByVal CR_TicketSource_ID_ As Object _
                                 , ByVal SC_UserInfo_ID_TicketOwner_ As Long _
                                 , ByVal CR_TicketResolutionType_ID_ As Object _
                                 , ByVal CR_TicketCategoryType_ID_ As Object _
                                 , ByVal CR_Fix_PriorityType_ID_ As Object _
                                 , ByVal RowCode_ As String _
                                 , ByVal TicketName_ As String _
                                 , ByVal TicketDescribe_ As String _
                                 , ByVal CreateFDate_ As String _
                                 , ByVal CloseFDate_ As String _
                                 , ByVal IsTicketClosed_ As Boolean _
                                 , ByVal SortIndex_ As Decimal _
                                 , ByVal RowDesc_ As String _
                                 , ByVal IsActive_ As Boolean) As Boolean

        ' As in Insert_, the result is False on every path except a completed ExecuteNonQuery.
        Update_ = False
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try
            ' Same conversions as Insert_. The create date is converted unchecked, and the close
            ' DateTime is set only when Test_Date returns an empty string. The four optional ids
            ' turn -1 into DBNull.
            Dim CreateMDate_ As DateTime = WelmeviaLibrary.FarsiDate.En_Date(CreateFDate_)
            Dim CloseMDate_ As Object = DBNull.Value
            If WelmeviaLibrary.FarsiDate.Test_Date(CloseFDate_) = "" Then
                CloseMDate_ = WelmeviaLibrary.FarsiDate.En_Date(CloseFDate_)
            End If
            If (CR_TicketSource_ID_ = -1) Then CR_TicketSource_ID_ = DBNull.Value
            If (CR_TicketResolutionType_ID_ = -1) Then CR_TicketResolutionType_ID_ = DBNull.Value
            If (CR_TicketCategoryType_ID_ = -1) Then CR_TicketCategoryType_ID_ = DBNull.Value
            If (CR_Fix_PriorityType_ID_ = -1) Then CR_Fix_PriorityType_ID_ = DBNull.Value

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim UpdatedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            ' Client-side date and time strings for the update. UpdateServerDateTime, set next, is
            ' instead evaluated on the database server.
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values, unlike every other value here, are strings that start with the
            ' <<Sql_Keyword>> marker and hold SQL text: GETDATE() and RowUpdateVersion + 1. They
            ' rely on Build_Update_Command handling that marker. Without it they would be stored
            ' as ordinary text.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Fields() As Object = {IsActive _
                                  , CR_TicketStatusType_ID _
                                  , CR_TicketSource_ID _
                                  , TicketName _
                                  , TicketDescribe _
                                  , CloseFDate _
                                  , CloseMDate _
                                  , CreateFDate _
                                  , CreateMDate _
                                  , IsTicketClosed _
                                  , CR_Fix_PriorityType_ID _
                                  , SC_UserInfo_ID_TicketOwner _
                                  , CR_TicketResolutionType_ID _
                                  , CR_TicketCategoryType_ID _
                                  , RowCode _
                                  , RowCodeSort _
                                  , SortIndex _
                                  , RowDesc _
                                  , UpdatedBy _
                                  , FDateUpdate _
                                  , FTimeUpdate _
                                  , UpdateServerDateTime _
                                  , RowUpdateVersion}

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Values() As Object = {IsActive_ _
                                  , CR_TicketStatusType_ID_ _
                                  , CR_TicketSource_ID_ _
                                  , TicketName_ _
                                  , TicketDescribe_ _
                                  , CloseFDate_ _
                                  , CloseMDate_ _
                                  , CreateFDate_ _
                                  , CreateMDate_ _
                                  , IsTicketClosed_ _
                                  , CR_Fix_PriorityType_ID_ _
                                  , SC_UserInfo_ID_TicketOwner_ _
                                  , CR_TicketResolutionType_ID_ _
                                  , CR_TicketCategoryType_ID_ _
                                  , RowCode_ _
                                  , RowCodeSort_ _
                                  , SortIndex_ _
                                  , RowDesc_ _
                                  , UpdatedBy_ _
                                  , FDateUpdate_ _
                                  , FTimeUpdate_ _
                                  , UpdateServerDateTime_ _
                                  , RowUpdateVersion_}

            ' The two arrays have 23 entries each and must stay aligned index by index, as in
            ' Insert_. The WHERE text is passed with a @RowID placeholder, and its value is
            ' supplied as a real parameter below.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")

            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            ' Must be added after cmd receives the builder's command, because the assignment above
            ' replaces the object created at the top. If no row has this id, nothing changes and
            ' the method still returns True.
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            cmd.ExecuteNonQuery()
            Update_ = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only SortIndex of one row. It leaves the audit columns, RowUpdateVersion and
    ''' IsActive as they are. Select_RowIDsFor_RenumberSortIndex returns the RowID/SortIndex pairs
    ''' that this method rewrites one at a time, on the caller's transaction.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
                                 , ByVal SortIndex_ As Decimal) As Boolean

        Update_SortIndex = False
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Fields() As Object = {SortIndex}

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Values() As Object = {SortIndex_}

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")

            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            ' Added after the builder call for the same reason as in Update_. A RowID_ that
            ' matches no row still returns True.
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            cmd.ExecuteNonQuery()
            Update_SortIndex = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row with the given id on the caller's connection and transaction. The method
    ''' itself checks neither existence nor permission; CanDelete performs those checks. To keep a
    ''' row but hide it, set IsActive through Update_ instead.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Filds() As Object = {RowID}
            Dim Values() As Object = {RowID_}

            ' The column constant RowID and the value RowID_ form the only field/value pair handed
            ' to Build_Delete_Command. Unlike the update methods, no WHERE text or explicit
            ' parameter is added here.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Filds, Values)

            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction

            cmd.ExecuteNonQuery()
            Delete_ = True
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one full row on its own connection, so it runs outside any transaction held by this
    ''' instance. It returns the first result table, or an empty DataTable when the query fails.
    ''' CanEdit and CanDelete treat zero rows as "not found", which therefore also covers a failed
    ''' query.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable
        Dim DS As New DataSet
        Dim DA As New System.Data.SqlClient.SqlDataAdapter
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try
            cn.Open()
            ' The filter text carries a @RowID placeholder, and the matching parameter is added
            ' once cmd points at the builder's command.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = cmd
            DA.Fill(DS)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            cmd.Dispose()
            DA.Dispose()
            ' Closes only if Open succeeded, so a failed Open does not raise a second error inside
            ' Finally.
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        ' Sits after the Try block, so a table is returned on every path. A failed Fill leaves DS
        ' with no tables, and an empty DataTable is returned.
        Select_By_RowID = If(DS.Tables.Count > 0, DS.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Builds two SQL texts from one inner query. Select_Query_Main is executed, and its rows go to
    ''' the result's dt. SELECT_ is a report query with captioned and date-derived columns, returned
    ''' as text only. For each of the five id filters, -1 means "no filter". Where_ and SortFileds_
    ''' are appended verbatim to both texts. Where_ must therefore be empty or begin with AND, and
    ''' both may name any column of the inner query, including the _N names and CountComment.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                 , ByVal CR_IsTicketClosed_ As ERP_Common.Enums.CR_IsTicketClosed _
                                 , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs _
                                 , ByVal FDate_FieldName_ As String _
                                 , ByVal FDate_1_ As String _
                                 , ByVal FDate_2_ As String _
                                 , ByVal DocNo_FieldName_ As String _
                                 , ByVal DocNo_1_ As String _
                                 , ByVal DocNo_2_ As String _
                                 , ByVal SC_UserInfo_ID_TicketOwner_ As Long _
                                 , ByVal CR_TicketCategoryType_ID_ As Long _
                                 , ByVal CR_TicketStatusType_ID_ As Long _
                                 , ByVal CR_TicketSource_ID_ As Long _
                                 , ByVal CR_TicketResolutionType_ID_ As Long _
                                 , ByVal CR_Fix_PriorityType_ID_ As Integer _
                                 , ByVal Where_ As String _
                                 , ByVal SortFileds_ As String) As ERP_Common.General.SelectOutPuts
        ' Created first, so a caller always gets an object back: dt is assigned after the Try, and
        ' SELECT_ holds whatever was built before a failure.
        Select_All = New ERP_Common.General.SelectOutPuts

        Dim DT As New DataTable
        Dim DA As New System.Data.SqlClient.SqlDataAdapter
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim IsActive_Where As String = "" 'To Show Both Not Deleted and Deleted Items
            ' All adds nothing and the other two values add an IsActive condition. An enum value
            ' not listed here leaves the string empty, which also means no filter.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActive_Where = "" 'To Show Both Not Deleted  and Deleted Items
                Case ERP_Common.Enums.IsActive.Active_Is_True
                    IsActive_Where = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Active_Is_False
                    IsActive_Where = "and (A.IsActive=0)" 'To Show Deleted  Items 
            End Select

            Dim IsTicketClosed_Where As String = ""
            ' Same pattern for closed state: Closed keeps IsTicketClosed=1, Open keeps 0, and All
            ' or any other value adds nothing.
            Select Case CR_IsTicketClosed_
                Case ERP_Common.Enums.CR_IsTicketClosed.All
                    IsTicketClosed_Where = ""
                Case ERP_Common.Enums.CR_IsTicketClosed.Closed
                    IsTicketClosed_Where = "and (A.IsTicketClosed=1)"
                Case ERP_Common.Enums.CR_IsTicketClosed.Open
                    IsTicketClosed_Where = "and (A.IsTicketClosed=0)"
            End Select
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim Select_Qurey As String = ""
            Select_Qurey &= "SELECT A.*" & vbNewLine
            ' LEFT JOINs keep tickets whose optional ids are NULL; their _N columns then come back
            ' NULL. Example: a ticket saved with source -1 holds NULL in CR_TicketSource_ID and is
            ' still listed, with CR_TicketSource_ID_N NULL. The priority name is read from
            ' Caption, not RowName.
            Select_Qurey &= ",TST.RowName AS CR_TicketStatusType_ID_N" & vbNewLine
            Select_Qurey &= ",TS.RowName AS CR_TicketSource_ID_N" & vbNewLine
            Select_Qurey &= ",UIO.RowName AS SC_UserInfo_ID_TicketOwner_N" & vbNewLine
            Select_Qurey &= ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbNewLine
            Select_Qurey &= ",TRT.RowName AS CR_TicketResolutionType_ID_N" & vbNewLine
            Select_Qurey &= ",TCT.RowName AS CR_TicketCategoryType_ID_N" & vbNewLine
            ' A correlated count of active comment associations per ticket. COUNT yields 0, not
            ' NULL, for a ticket that has none.
            Select_Qurey &= ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTicketAssociation CTA WHERE (CTA.CR_Ticket_ID = A.RowID) AND (CTA.IsActive = 1))" & vbNewLine
            Select_Qurey &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Select_Qurey &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A " & vbNewLine
            Select_Qurey &= "LEFT JOIN CR_TicketStatusType TST ON A.CR_TicketStatusType_ID = TST.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN CR_TicketSource TS ON A.CR_TicketSource_ID = TS.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN SC_UserInfo UIO ON A.SC_UserInfo_ID_TicketOwner = UIO.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN CR_Fix_PriorityType FPT ON A.CR_Fix_PriorityType_ID = FPT.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN CR_TicketResolutionType TRT ON A.CR_TicketResolutionType_ID = TRT.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN CR_TicketCategoryType TCT ON A.CR_TicketCategoryType_ID = TCT.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' (1=1) lets every later condition start with AND, whether or not an earlier one was
            ' appended.
            Select_Qurey &= "WHERE (1=1)" & vbNewLine
            Select_Qurey &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            ' Each optional condition is appended only when its argument is not -1. Example: a
            ' status argument of 3 appends the status test, while -1 lists tickets of every
            ' status. The parameters themselves are added later, for all five, regardless.
            If SC_UserInfo_ID_TicketOwner_ <> -1 Then
                Select_Qurey &= "AND (A.SC_UserInfo_ID_TicketOwner = @SC_UserInfo_ID_TicketOwner)" & vbNewLine
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CR_TicketCategoryType_ID_ <> -1 Then
                Select_Qurey &= "AND (A.CR_TicketCategoryType_ID = @CR_TicketCategoryType_ID)" & vbNewLine
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CR_TicketResolutionType_ID_ <> -1 Then
                Select_Qurey &= "AND (A.CR_TicketResolutionType_ID = @CR_TicketResolutionType_ID)" & vbNewLine
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CR_Fix_PriorityType_ID_ <> -1 Then
                Select_Qurey &= "AND (A.CR_Fix_PriorityType_ID = @CR_Fix_PriorityType_ID)" & vbNewLine
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CR_TicketStatusType_ID_ <> -1 Then
                Select_Qurey &= "AND (A.CR_TicketStatusType_ID = @CR_TicketStatusType_ID)" & vbNewLine
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If CR_TicketSource_ID_ <> -1 Then
                Select_Qurey &= "AND (A.CR_TicketSource_ID = @CR_TicketSource_ID)" & vbNewLine
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select Case SearchDocs_
                ' The column name is inserted as text, and both bounds are inclusive under
                ' BETWEEN. Date strings compare character by character, so the range follows the
                ' calendar only when every value has the same fixed width. The combined search
                ' option appends no condition at all.
                Case ERP_Common.Enums.SearchDocs.SearchByFDate
                    Select_Qurey &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case ERP_Common.Enums.SearchDocs.SearchByDocNo
                    Select_Qurey &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case ERP_Common.Enums.SearchDocs.SearchByDocNoAndSearchByFDate
            End Select
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select_Qurey &= IsTicketClosed_Where & vbNewLine
            Select_Qurey &= IsActive_Where & vbNewLine

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Select_Query_Main As String = ""
            ' Wrapping the inner query as the derived table Q is what lets Where_ and ORDER BY use
            ' the alias names. READ UNCOMMITTED applies to this connection's session and lets the
            ' read see rows that other transactions have not committed.
            Select_Query_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Query_Main &= "SELECT * FROM " & vbNewLine
            Select_Query_Main &= "(" & Select_Qurey & ")Q" & vbNewLine
            Select_Query_Main &= "WHERE (1=1) " & vbNewLine
            Select_Query_Main &= Where_ & vbNewLine

            ' A blank SortFileds_ falls back to SortIndex ascending. SortFileds_ must not be
            ' Nothing: Trim would raise an exception that lands in the general catch and leaves dt
            ' empty.
            If SortFileds_.Trim.Length > 0 Then
                Select_Query_Main &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Select_Query_Main &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Select_Query_Main &= vbNewLine
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select_All.SELECT_ &= vbNewLine
            Select_All.SELECT_ &= "SELECT TOP(999999999)   " & vbNewLine
            Select_All.SELECT_ &= " RowID AS [کد سیستمی] " & vbNewLine
            Select_All.SELECT_ &= "" & vbNewLine

            Select_All.SELECT_ &= ",CreateFDate AS [تاریخ ایجاد تیکت] " & vbNewLine
            ' Year, month and day are taken from the F string by position (1–4, 6–7, 9–10). This
            ' assumes a four-digit year, a separator, a two-digit month, a separator and a
            ' two-digit day. Example: a value whose characters 6–7 are '07' yields month number
            ' '07' and season number 3. A month outside 01–12 gives NULL in each CASE.
            Select_All.SELECT_ &= ",SUBSTRING(CreateFDate,1, 4) AS [سال ایجاد تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "END AS [فصل ایجاد تیکت]" & vbNewLine

            ' Season numbers group months in threes: 01–03 give 1, 04–06 give 2, 07–09 give 3 and
            ' 10–12 give 4.
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '01' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '02' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '03' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '04' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '05' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '06' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '07' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '08' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '09' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '10' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '11' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '12' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "END AS [عدد فصل ایجاد تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '10' THEN 'دی'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CreateFDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
            Select_All.SELECT_ &= "END AS [نام ماه ایجاد تیکت]" & vbNewLine
            ' The month number and day stay strings, so they keep their leading zeros and sort as
            ' text. Positions 1–7 give year and month together for grouping.
            Select_All.SELECT_ &= ",SUBSTRING(CreateFDate,6, 2) AS [عدد ماه ایجاد تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",SUBSTRING(CreateFDate,9, 2) AS [روز ایجاد تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",SUBSTRING(CreateFDate,1, 7) AS [سال و ماه ایجاد تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            ' The weekday is read from the M column with DATENAME(dw). The WHEN tests compare
            ' against English day names, so they match only under an English session language;
            ' otherwise every weekday column is NULL.
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Saturday' THEN 'شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Sunday' THEN 'یکشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Monday' THEN 'دو شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Tuesday' THEN 'سه شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Wednesday' THEN 'چهارشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Thursday' THEN 'پنجشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Friday' THEN 'جمعه'" & vbNewLine
            Select_All.SELECT_ &= "END AS [نام روز هفته ایجاد تیکت]" & vbNewLine

            ' Days are numbered from Saturday as '01' through Friday as '07'. They are strings, so
            ' they sort in that order.
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Saturday' THEN '01'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Sunday' THEN '02'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Monday' THEN '03'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Tuesday' THEN '04'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Wednesday' THEN '05'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Thursday' THEN '06'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CreateMDate) = 'Friday' THEN '07'" & vbNewLine
            Select_All.SELECT_ &= "END AS [عدد روز هفته ایجاد تیکت]" & vbNewLine

            ' Day-of-year and week come from DATENAME on the DateTime column, so they count on the
            ' server's calendar rather than on the F string. The week number also depends on the
            ' session's DATEFIRST setting.
            Select_All.SELECT_ &= ",DATENAME(dy,CreateMDate) AS [روز سال ایجاد تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",DATENAME(wk,CreateMDate) AS [هفته ایجاد تیکت]" & vbNewLine
            Select_All.SELECT_ &= "" & vbNewLine
            Select_All.SELECT_ &= "" & vbNewLine

            ' Same breakdown for the close date. An open ticket has NULL close dates, and
            ' SUBSTRING and DATENAME of NULL are NULL, so every derived close column is NULL for
            ' it.
            Select_All.SELECT_ &= ",CloseFDate AS [تاریخ بستن تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",SUBSTRING(CloseFDate,1, 4) AS [سال بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 'بهار'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 'تابستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 'پائیز'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 'زمستان'" & vbNewLine
            Select_All.SELECT_ &= "END AS [فصل بستن تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 1" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 2" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 3" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 4" & vbNewLine
            Select_All.SELECT_ &= "END AS [عدد فصل بستن تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 'فروردین'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 'اردیبهشت'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 'خرداد'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 'تیر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 'مرداد'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 'شهریور'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 'مهر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 'آبان'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 'آذر'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 'دی'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 'بهمن'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 'اسفند'" & vbNewLine
            Select_All.SELECT_ &= "END AS [نام ماه بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",SUBSTRING(CloseFDate,6, 2) AS [عدد ماه بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",SUBSTRING(CloseFDate,9, 2) AS [روز بستن تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",SUBSTRING(CloseFDate,1, 7) AS [سال و ماه بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Saturday' THEN 'شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Sunday' THEN 'یکشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Monday' THEN 'دو شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Tuesday' THEN 'سه شنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Wednesday' THEN 'چهارشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Thursday' THEN 'پنجشنبه'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Friday' THEN 'جمعه'" & vbNewLine
            Select_All.SELECT_ &= "END AS [نام روز هفته بستن تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",CASE " & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Saturday' THEN '01'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Sunday' THEN '02'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Monday' THEN '03'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Tuesday' THEN '04'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Wednesday' THEN '05'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Thursday' THEN '06'" & vbNewLine
            Select_All.SELECT_ &= "	WHEN DATENAME(dw,CloseMDate) = 'Friday' THEN '07'" & vbNewLine
            Select_All.SELECT_ &= "END AS [عدد روز هفته بستن تیکت]" & vbNewLine

            Select_All.SELECT_ &= ",DATENAME(dy,CloseMDate) AS [روز سال بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= ",DATENAME(wk,CloseMDate) AS [هفته بستن تیکت]" & vbNewLine
            Select_All.SELECT_ &= "" & vbNewLine

            ' These read the aliases produced by the inner query, which is why the joined names
            ' had to be aliased there.
            Select_All.SELECT_ &= ",RowCode AS [کد تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",TicketName AS [نام تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",TicketDescribe AS [شرح تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",IsTicketClosed AS [وضعیت بسته شدن تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",CR_TicketStatusType_ID_N AS [وضعیت تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",SC_UserInfo_ID_TicketOwner_N AS [کاربر مالک این تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",CR_TicketSource_ID_N AS [منبع تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",CR_TicketResolutionType_ID_N AS [نوع راه حل تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",CR_TicketCategoryType_ID_N AS [دسته بندی تیکت] " & vbNewLine
            Select_All.SELECT_ &= ",CR_Fix_PriorityType_ID_N AS [اولویت] " & vbNewLine
            Select_All.SELECT_ &= ",CountComment AS [تعداد دیدگاه ها] " & vbNewLine
            Select_All.SELECT_ &= ",SortIndex AS [ترتیب] " & vbNewLine
            Select_All.SELECT_ &= ",IsActive AS [فعال] " & vbNewLine
            Select_All.SELECT_ &= ",RowDesc AS [توضیحات] " & vbNewLine
            Select_All.SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbNewLine
            Select_All.SELECT_ &= ",UpdatedBy_N AS [ویرایش کننده] " & vbNewLine
            Select_All.SELECT_ &= "" & vbNewLine

            ' Same derived table, Where_ and ORDER BY as the executed query. Given the same
            ' argument values, the report text selects the same rows in the same order as dt.
            Select_All.SELECT_ &= "FROM " & vbNewLine
            Select_All.SELECT_ &= "(" & Select_Qurey & ")Q" & vbNewLine
            Select_All.SELECT_ &= "WHERE (1=1) " & vbNewLine
            Select_All.SELECT_ &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                Select_All.SELECT_ &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Select_All.SELECT_ &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Select_All.SELECT_ &= vbNewLine

            ' SELECT_ is returned without a parameter collection, so each placeholder is replaced
            ' by a literal. Ids go in through CStr, and the current company and financial year
            ' come from PublicVariables. No placeholder name is a prefix of another, so the order
            ' of these replacements does not matter. Each result passes through GetStringValue
            ' with an empty fallback.
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@AC_FinancialYear_ID", CStr(ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@GN_Company_ID", CStr(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)), "")

            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@SC_UserInfo_ID_TicketOwner", CStr(SC_UserInfo_ID_TicketOwner_)), "")
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@CR_TicketCategoryType_ID", CStr(CR_TicketCategoryType_ID_)), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@CR_TicketStatusType_ID", CStr(CR_TicketStatusType_ID_)), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@CR_TicketSource_ID", CStr(CR_TicketSource_ID_)), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@CR_TicketResolutionType_ID", CStr(CR_TicketResolutionType_ID_)), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@CR_Fix_PriorityType_ID", CStr(CR_Fix_PriorityType_ID_)), "")
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@FDate_1", "'" & Replace(FDate_1_, "'", "''") & "'"), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@FDate_2", "'" & Replace(FDate_2_, "'", "''") & "'"), "")
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@DocNo_1", "'" & Replace(DocNo_1_, "'", "''") & "'"), "")
            Select_All.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Select_All.SELECT_.Replace("@DocNo_2", "'" & Replace(DocNo_2_, "'", "''") & "'"), "")

            ' The connection is opened only after both texts are built, so a failure while
            ' building strings never opens it.
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Query_Main


            With cmd
                ' All 11 parameters are added whether or not their conditions were appended; a
                ' parameter the text never mentions goes unused. Unlike SELECT_, the date and
                ' document bounds travel here as parameters, not literals.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_TicketOwner", SC_UserInfo_ID_TicketOwner_)

                .Parameters.AddWithValue("@CR_TicketCategoryType_ID", CR_TicketCategoryType_ID_)
                .Parameters.AddWithValue("@CR_TicketStatusType_ID", CR_TicketStatusType_ID_)
                .Parameters.AddWithValue("@CR_TicketSource_ID", CR_TicketSource_ID_)
                .Parameters.AddWithValue("@CR_TicketResolutionType_ID", CR_TicketResolutionType_ID_)
                .Parameters.AddWithValue("@CR_Fix_PriorityType_ID", CR_Fix_PriorityType_ID_)

                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)

                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA.SelectCommand = cmd
            ' On failure DT stays empty, and it is still assigned to the result after the Try.
            DA.Fill(DT)

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            cmd.Dispose()
            DA.Dispose()
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Select_All.dt = DT
    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for the current company, filtered by IsActive_. Because the
    ''' derived table Q exposes just those two columns, Where_ and SortFileds_ may reference only
    ''' RowID and SortIndex. The user joins add no columns. Errors from this method are recorded
    ''' under the routine name "...Select_RowIDs".
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                 , ByVal Where_ As String _
                                 , ByVal SortFileds_ As String) As System.Data.DataTable
        Dim DS As New DataSet
        Dim DA As New System.Data.SqlClient.SqlDataAdapter
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim IsActive_Where As String = "" 'To Show Both Not Deleted and Deleted Items
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActive_Where = "" 'To Show Both Not Deleted  and Deleted Items
                Case ERP_Common.Enums.IsActive.Active_Is_True
                    IsActive_Where = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Active_Is_False
                    IsActive_Where = "and (A.IsActive=0)" 'To Show Deleted  Items 
            End Select
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim Select_Qurey As String = ""
            Select_Qurey &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A " & vbNewLine
            Select_Qurey &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Select_Qurey &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Select_Qurey &= "WHERE (1=1)" & vbNewLine
            Select_Qurey &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Select_Qurey &= IsActive_Where & vbNewLine


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Select_Query_Main As String = ""
            ' Same wrapper as Select_All: uncommitted reads, an outer (1=1) so Where_ can start
            ' with AND, and SortIndex ascending when no sort is given.
            Select_Query_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Query_Main &= "SELECT * FROM " & vbNewLine
            Select_Query_Main &= "(" & Select_Qurey & ")Q" & vbNewLine
            Select_Query_Main &= "WHERE (1=1) " & vbNewLine
            Select_Query_Main &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                Select_Query_Main &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Select_Query_Main &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Select_Query_Main &= vbNewLine
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Query_Main
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            DA.SelectCommand = cmd
            DA.Fill(DS)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            cmd.Dispose()
            DA.Dispose()
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        ' Returns an empty DataTable when the query failed, so a caller looping over the rows does
        ' nothing.
        Select_RowIDsFor_RenumberSortIndex = If(DS.Tables.Count > 0, DS.Tables(0), New DataTable)
    End Function

    '################################################################################################################################
    Public Function Get_New_SortIndex() As Decimal

        ' The result is also 1 when the query fails, since tmp is returned unchanged from the
        ' catch paths. The query takes the largest SortIndex over all of the company's tickets,
        ' inactive ones included, and adds 1. Example: a largest value of 12 gives 13. No rows
        ' gives ISNULL(NULL,0)+1 = 1.
        Dim tmp As Long = 1 'Initial Value if no record!
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try
            Dim Select_QureySortIndex As String = ""
            Select_QureySortIndex &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_QureySortIndex &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            Select_QureySortIndex &= "FROM CR_Ticket A" & vbNewLine
            Select_QureySortIndex &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Select_QureySortIndex &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_QureySortIndex
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            ' The scalar goes through GetNumericValue with 1 as the fallback, then
            ' Convert.ToInt64. The result is a whole number even though the method returns
            ' Decimal.
            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            ' The command is released by dropping the reference, not by calling Dispose. The
            ' connection is closed only if it was opened.
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    '################################################################################################################################
    Public Function IsUnique_RowCode(ByVal RowCode_ As String _
                                 , ByVal RowID_ As Long) As Boolean

        ' Returns True when no other ticket of the current company uses RowCode_ or either of its
        ' two converted variants. A failure leaves tmp False, so an error reads as "not unique".
        Dim tmp As Boolean = False
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try
            Dim Select_Query As String = ""
            Select_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Query &= "SELECT COUNT(*) " & vbNewLine
            Select_Query &= "FROM CR_Ticket A" & vbNewLine
            Select_Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The three OR tests make a code that differs only by the GetFarsi/GetArabic
            ' conversion count as a duplicate of the stored code.
            Select_Query &= "AND ((A.RowCode = @RowCode)" & vbNewLine
            Select_Query &= "OR (A.RowCode = @RowCode_Farsi)" & vbNewLine
            Select_Query &= "OR (A.RowCode = @RowCode_Arabic))" & vbNewLine
            ' Excludes the row being edited. Example: when editing ticket 42, its own RowCode does
            ' not count against it. For a new ticket, pass any RowID_ that no row has.
            Select_Query &= "AND (A.RowID <> @RowID)" & vbNewLine
            Select_Query &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            ' The timeout is in seconds (SqlCommand.CommandTimeout).
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Query
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' Unique only if the count is 0. The fallback handed to GetNumericValue is also 0,
                ' so a null scalar would read as unique.
                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)) = 0 Then
                    tmp = True
                Else
                    tmp = False
                End If
            End With

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long
        ' Returns the creator's user id for the row, or -1 on failure. ExecuteScalar yields
        ' Nothing when no row matches, and -1 is the fallback handed to GetNumericValue.
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.InsertedBy " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the ticket's source id, with -1 as the fallback handed to GetNumericValue. The same
    ''' -1 is what Insert_ and Update_ turn into NULL for this column.
    ''' </summary>
    Public Function Get_CR_TicketSource_ID(ByVal RowID_ As Long) As Long
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.CR_TicketSource_ID " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_TicketSource_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_TicketSource_ID"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the owner user id, or -1. CanEdit and CanDelete compare it with the current user's
    ''' RowID, so a missing row or a failure never matches a real user id other than -1.
    ''' </summary>
    Public Function Get_SC_UserInfo_ID_TicketOwner(ByVal RowID_ As Long) As Long
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.SC_UserInfo_ID_TicketOwner " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_TicketOwner"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_TicketOwner"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the resolution type id, with -1 for failure and as the GetNumericValue fallback, the
    ''' same -1 the writers store as NULL.
    ''' </summary>
    Public Function Get_CR_TicketResolutionType_ID(ByVal RowID_ As Long) As Long
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.CR_TicketResolutionType_ID " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_TicketResolutionType_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_TicketResolutionType_ID"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the category type id, with -1 for failure and as the GetNumericValue fallback, the
    ''' same -1 the writers store as NULL.
    ''' </summary>
    Public Function Get_CR_TicketCategoryType_ID(ByVal RowID_ As Long) As Long
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.CR_TicketCategoryType_ID " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_TicketCategoryType_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_TicketCategoryType_ID"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the status type id, or -1. Unlike the four optional ids, the writers always store
    ''' this value as given, because it is not converted from -1 to NULL.
    ''' </summary>
    Public Function Get_CR_TicketStatusType_ID(ByVal RowID_ As Long) As Long
        Dim tmp As Long = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.CR_TicketStatusType_ID " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_TicketStatusType_ID"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_TicketStatusType_ID"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' The value is kept as Decimal with no Int64 conversion, so a fractional SortIndex comes back
    ''' intact. -1 signals failure or the fallback.
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal
        Dim tmp As Decimal = -1
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Select_Qurey &= "SELECT A.SortIndex " & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            tmp = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SortIndex"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SortIndex"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    '*************************************************************************************************
    Public Function Get_New_RowCode() As String
        ' Proposes the next ticket code for the current company as a string. tmp stays "" on
        ' failure, and "-1" comes back if GetNumericValue falls back.
        Dim tmp As String = ""
        Dim cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            Dim Select_Qurey As String = ""
            Select_Qurey &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNUMERIC alone also accepts forms such as '1e3'. The CASE keeps only codes made
            ' entirely of digits, and the others become NULL, which MAX ignores. Example: codes
            ' '5', '12', 'A7' and '1e3' give MAX 12, so the next code is 13. With no numeric
            ' codes, the result is 0+1 = 1.
            Select_Qurey &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbNewLine
            Select_Qurey &= "FROM" & vbNewLine
            Select_Qurey &= "(" & vbNewLine
            Select_Qurey &= "SELECT A.RowCode" & vbNewLine
            Select_Qurey &= "FROM CR_Ticket A" & vbNewLine
            Select_Qurey &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbNewLine
            Select_Qurey &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Select_Qurey &= ")V" & vbNewLine
            Select_Qurey &= "" & vbNewLine

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qurey
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            ' CStr turns the number into the code text, with no padding, so the result is '13',
            ' not a fixed-width string.
            tmp = CStr(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Decides whether the current user may edit the ticket. It checks that the row exists first,
    ''' then allows the edit if the user has the Edit_Ticket right or owns the ticket. When the
    ''' answer is False, Err_.ErrDesc explains why. The message is shown only if IsShowErrMsg_ is
    ''' True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
                                 , ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim tmp As Boolean = False
        ' Clearing first matters: the owner branch below writes its message only when ErrDesc is
        ' still empty. A leftover message from an earlier call would otherwise be reported
        ' instead.
        ERP_Common.PublicVariables.Err_.ClearErr()

        ' A query failure inside Select_By_RowID also yields zero rows, and its recorded
        ' description is overwritten here by this branch's message.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

        ElseIf Not ERP_DatabaseLayer.General.Functions.IsAccess(ERP_Common.Enums.SC_FormID.Edit_Ticket, False) AndAlso Get_SC_UserInfo_ID_TicketOwner(RowID_) <> ERP_Common.PublicVariables.CurrentUserInfo_.RowID Then
            ' This branch is reached only when the user lacks the edit right and is not the owner.
            ' Example: another user's ticket plus no right is refused, and your own ticket is
            ' allowed without the right. A description already written by IsAccess or the owner
            ' lookup is kept, not replaced.
            If String.IsNullOrEmpty(ERP_Common.PublicVariables.Err_.ErrDesc) Then ERP_Common.PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & "شما مجوز ویرایش تیکت های سایر کاربرها را ندارید"

        Else
            tmp = True
        End If
        ' Err_ is filled whenever the answer is False, so callers that pass False here can still
        ' read ErrDesc themselves.
        If Not tmp And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
        Return tmp
    End Function
    ''' <summary>
    ''' Mirrors CanEdit for deletion. It requires an existing row and then either the Delete_Ticket
    ''' right or ownership. Delete_ does none of these checks, so it relies on this method being
    ''' called first.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long _
                                 , ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim tmp As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()
        ' As in CanEdit, a failed lookup and a missing row both end here with this branch's
        ' message.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

        ElseIf Not ERP_DatabaseLayer.General.Functions.IsAccess(ERP_Common.Enums.SC_FormID.Delete_Ticket, False) AndAlso Get_SC_UserInfo_ID_TicketOwner(RowID_) <> ERP_Common.PublicVariables.CurrentUserInfo_.RowID Then
            ' Reached only without the delete right and for a ticket owned by someone else. An
            ' earlier description set during the checks is kept.
            If String.IsNullOrEmpty(ERP_Common.PublicVariables.Err_.ErrDesc) Then ERP_Common.PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbNewLine & vbNewLine & "شما مجوز حذف تیکت های سایر کاربرها را ندارید"

        Else
            tmp = True
        End If
        ' The message box appears only on refusal and when requested. The Boolean result is the
        ' only value callers need to test.
        If Not tmp And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
        Return tmp
    End Function
End Class
End Namespace
