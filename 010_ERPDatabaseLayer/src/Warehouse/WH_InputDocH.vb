Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.Accounting

Namespace Warehouse


''' <summary>
''' Reads and writes rows of the WH_InputDocH table: document header rows whose detail lines live in
''' WH_InputDocD and which can be linked to accounting lines in AC_DocD. The write methods (Insert_,
''' Update_, Update_AutoDocID, Update_WH_InputDocHTypeAccounting_ID and Delete_) run on the
''' Connection_ and Transaction_ given to the constructor and never commit or roll back, so the
''' caller owns the transaction. The read methods each open their own connection from CnString, and
''' most of them run under READ UNCOMMITTED. Each method with a Try block records failures in the
''' shared Err_ object, with ClassFullName_ followed by its own name. Writes and scalar getters then
''' return False or a sentinel, while Select_By_RowID and Select_All rethrow. CanEdit and CanDelete
''' check that the row exists, whether it was created automatically, whether its accounting document
''' is locked and which financial year that document belongs to, before the caller changes it.
''' </summary>
Public Class WH_InputDocH

    'Default Values
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_InputDocH."

    ''' <summary>
    ''' Table name passed to every SQL_Builder call. The hand-written queries below spell
    ''' WH_InputDocH out literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "WH_InputDocH"

    ''' <summary>
    ''' From here on, the column-name constants are used as FieldArray_ entries, so each value must
    ''' match its column in WH_InputDocH exactly. The square brackets are only VB identifier
    ''' escaping and do not change the string.
    ''' </summary>
    Public Const [RowID] As String = "RowID"
    Public Const [GN_Company_ID] As String = "GN_Company_ID"

    ''' <summary>
    ''' Two independent fixed-type columns. Insert_ and Update_ take both as Int32 and write them as
    ''' given, and Select_All can filter on each one separately, with -1 meaning no filter.
    ''' </summary>
    Public Const WH_Fix_InputDocHType_ID As String = "WH_Fix_InputDocHType_ID"
    Public Const WH_Fix_InputDocHType_2_ID As String = "WH_Fix_InputDocHType_2_ID"

    Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
    Public Const WH_StockClerk_ID As String = "WH_StockClerk_ID"

    Public Const GN_Person_ID As String = "GN_Person_ID"
    ''' <summary>
    ''' Source warehouse column. It is nullable: the write methods store NULL when the caller passes
    ''' -1.
    ''' </summary>
    Public Const WH_Warehouse_ID_From As String = "WH_Warehouse_ID_From"


    ''' <summary>
    ''' DocNo is numbered per company and warehouse by Get_New_DocNo and checked by IsUnique_DocNo.
    ''' FDate is stored as a string and compared as text in Select_All's date range.
    ''' </summary>
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"

    ''' <summary>
    ''' AutoDocID and IsAutomatic tie a header to a source record. Get_RowID and Get_RowID_2 look
    ''' headers up by these columns, and CanEdit and CanDelete refuse automatic headers unless an
    ''' app setting allows changing them.
    ''' </summary>
    Public Const AutoDocID As String = "AutoDocID"
    Public Const IsAutomatic As String = "IsAutomatic"

    ''' <summary>
    ''' Written only through Update_WH_InputDocHTypeAccounting_ID; neither Insert_ nor Update_
    ''' includes this column.
    ''' </summary>
    Public Const WH_InputDocHTypeAccounting_ID As String = "WH_InputDocHTypeAccounting_ID"

    Public Const WH_InputDocHType_ID As String = "WH_InputDocHType_ID"
    Public Const [RowDesc] As String = "RowDesc"


    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. The update methods
    ''' fill UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion. No
    ''' method in this class writes InsertServerDateTime or IsLocked.
    ''' </summary>
    Public Const [InsertedBy] As String = "InsertedBy"
    Public Const [UpdatedBy] As String = "UpdatedBy"

    Public Const [FDateInsert] As String = "FDateInsert"
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
    Public Const [IsLocked] As String = "IsLocked"

    ''' <summary>
    ''' Used only by the write methods. Every read opens its own connection from CnString, so reads
    ''' run outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Constructor for writes. Insert_, the update methods and Delete_ never open the connection
    ''' themselves, so it must already be open and must own the given transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Such an instance suits the reads and the Can
    ''' checks; a write on it fails inside its Try block and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Save"

    ''' <summary>
    ''' Inserts one header row inside the caller's transaction and returns True once ExecuteNonQuery
    ''' completes; the new RowID is not read back. The Object parameters accept -1 as "no value",
    ''' while the typed parameters are always written as given. Apart from Update_AutoDocID,
    ''' IsAutomatic and AutoDocID are set only here.
    ''' </summary>
    Public Function Insert_(ByVal WH_Fix_InputDocHType_ID_ As Int32, _
                           ByVal WH_Fix_InputDocHType_2_ID_ As Int32, _
                           ByVal WH_Warehouse_ID_ As Int64, _
                           ByVal WH_Warehouse_ID_From_ As Object, _
                           ByVal WH_StockClerk_ID_ As Int64, _
                           ByVal GN_Person_ID_ As Object, _
                           ByVal IsAutomatic_ As Boolean, _
                           ByVal AutoDocID_ As Object, _
                           ByVal DocNo_ As Int64, _
                           ByVal FDate_ As String, _
                           ByVal WH_InputDocHType_ID_ As Object, _
                           ByVal RowDesc_ As String, _
                           ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False on any exception, so the caller learns of a failure only through this return
        ' value and Err_.
        Dim Result_ As Boolean = False
        ' This initial command is replaced by the builder's command below. It exists so that the
        ' Finally block always has an object to dispose, even if an exception occurs before the
        ' builder call.
        Dim Command_ As New SqlClient.SqlCommand
        Try

            ' The four Object parameters use -1 as a NULL sentinel. For example, GN_Person_ID_ =
            ' -1 becomes DBNull.Value and the column is stored as NULL, while 17 is stored as 17.
            ' The comparison is late-bound because the parameter is typed Object.
            If GN_Person_ID_ = -1 Then
                GN_Person_ID_ = DBNull.Value
            End If

            If WH_Warehouse_ID_From_ = -1 Then
                WH_Warehouse_ID_From_ = DBNull.Value
            End If

            If AutoDocID_ = -1 Then
                AutoDocID_ = DBNull.Value
            End If


            If WH_InputDocHType_ID_ = -1 Then
                WH_InputDocHType_ID_ = DBNull.Value
            End If

            ' The local names differ from the columns they fill. InsertedBy_ holds the company
            ' RowID and goes to GN_Company_ID. UpdatedBy_ holds the user RowID and goes to
            ' InsertedBy. FDateUpdate_ holds the formatted time and goes to FTimeInsert.
            Dim InsertedBy_ As Int32 = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FDateUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' FieldArray_ and ValueArray_ are paired by position, with seventeen entries each.
            ' Adding a column means inserting it into both arrays at the same index; otherwise
            ' values land in the wrong columns.
            Dim FieldArray_() As Object = {GN_Company_ID, WH_Fix_InputDocHType_ID, WH_Fix_InputDocHType_2_ID, _
                                           WH_Warehouse_ID, WH_Warehouse_ID_From, WH_StockClerk_ID, GN_Person_ID, _
                                           DocNo, FDate, IsAutomatic, AutoDocID, WH_InputDocHType_ID, RowDesc, UniqueIdentifierValue, _
                                           InsertedBy, FDateInsert, FTimeInsert}
            Dim ValueArray_() As Object = {InsertedBy_, WH_Fix_InputDocHType_ID_, WH_Fix_InputDocHType_2_ID_, _
                                            WH_Warehouse_ID_, WH_Warehouse_ID_From_, WH_StockClerk_ID_, GN_Person_ID_, _
                                            DocNo_, FDate_, IsAutomatic_, AutoDocID_, WH_InputDocHType_ID_, RowDesc_, UniqueIdentifierValue_, _
                                           UpdatedBy_, FDateInsert_, FDateUpdate_}

            ' The builder returns a new command that replaces the one created at the top of the
            ' method. The Finally block disposes whichever object Command_ holds at that point.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldArray_, ValueArray_)

            ' Attaching Transaction_ is required: SqlClient rejects a command on a connection that
            ' has an open transaction unless the command is enlisted in it.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' Five minutes (300 seconds), the same for every write in this class; the reads use
            ' 2000 seconds.
            Command_.CommandTimeout = 5 * 60
            ' The affected-row count is ignored. Success means only that no exception was raised.
            Command_.ExecuteNonQuery()

            Result_ = True

        Catch ExceptionObj As SqlClient.SqlException

            ' SQL errors record the server message and join the VB Err.Number with the exception's
            ' ErrorCode, separated by a slash.
            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ExceptionObj As Exception

            ' Any other failure, such as a missing or closed connection, is recorded from the VB
            ' Err object. The exception is swallowed and the method returns False.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            Command_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Rewrites the editable header columns of row RowID_ inside the caller's transaction and
    ''' stamps the update audit columns. GN_Company_ID, IsAutomatic, AutoDocID,
    ''' UniqueIdentifierValue, WH_InputDocHTypeAccounting_ID and the insert audit columns are left
    ''' untouched. Returns True whenever the statement runs, even if no row has that RowID.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                           ByVal WH_Fix_InputDocHType_ID_ As Int32, _
                           ByVal WH_Fix_InputDocHType_2_ID_ As Int32, _
                           ByVal WH_Warehouse_ID_ As Int64, _
                           ByVal WH_Warehouse_ID_From_ As Object, _
                           ByVal WH_StockClerk_ID_ As Int64, _
                           ByVal GN_Person_ID_ As Object, _
                           ByVal DocNo_ As Int64, _
                           ByVal FDate_ As String, _
                           ByVal WH_InputDocHType_ID_ As Object, _
                           ByVal RowDesc_ As String) As Boolean

        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try

            ' Same -1-to-NULL rule as Insert_, applied to the three nullable Object parameters.
            If GN_Person_ID_ = -1 Then
                GN_Person_ID_ = DBNull.Value
            End If

            If WH_Warehouse_ID_From_ = -1 Then
                WH_Warehouse_ID_From_ = DBNull.Value
            End If

            If WH_InputDocHType_ID_ = -1 Then
                WH_InputDocHType_ID_ = DBNull.Value
            End If

            ' The user RowID goes to UpdatedBy here, unlike Insert_, where the company RowID fills
            ' GN_Company_ID.
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL expression text tagged with the <<Sql_Keyword>> marker
            ' rather than plain data. They ask for the server clock and for the current version
            ' plus one. Insert_ supplies neither column.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            ' Fifteen field/value pairs matched by position, with the two marker expressions last.
            Dim FieldArray_() As Object = {WH_Fix_InputDocHType_ID, WH_Fix_InputDocHType_2_ID, _
                                           WH_Warehouse_ID, WH_Warehouse_ID_From, WH_StockClerk_ID, GN_Person_ID, _
                                           DocNo, FDate, WH_InputDocHType_ID, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                           UpdateServerDateTime, RowUpdateVersion}
            Dim ValueArray_() As Object = {WH_Fix_InputDocHType_ID_, WH_Fix_InputDocHType_2_ID_, _
                                            WH_Warehouse_ID_, WH_Warehouse_ID_From_, WH_StockClerk_ID_, GN_Person_ID_, _
                                            DocNo_, FDate_, WH_InputDocHType_ID_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, _
                                            UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text refers to @RowID; its value is bound after this call.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldArray_, ValueArray_, "(RowID = @RowID)")

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 5 * 60
            ' RowID_ must be bound to the builder's command here. A parameter added to the initial
            ' command would be lost when the builder's command replaced it.
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()

            Result_ = True

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally
            Command_.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Sets or clears only AutoDocID on one row and stamps the update audit columns the same way
    ''' Update_ does. Passing -1 stores NULL.
    ''' </summary>
    Public Function Update_AutoDocID(ByVal RowID_ As Int64, _
                                   ByVal AutoDocID_ As Object) As Boolean

        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try

            ' Same -1-to-NULL rule as Insert_.
            If AutoDocID_ = -1 Then
                AutoDocID_ = DBNull.Value
            End If

            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            ' Six pairs matched by position: the column itself, followed by the same five audit
            ' entries that end Update_'s list.
            Dim FieldArray_() As Object = {AutoDocID, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                           UpdateServerDateTime, RowUpdateVersion}
            Dim ValueArray_() As Object = {AutoDocID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, _
                                           UpdateServerDateTime_, RowUpdateVersion_}


            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldArray_, ValueArray_, "(RowID = @RowID)")

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 5 * 60
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()

            Result_ = True

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_AutoDocID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_AutoDocID"
            End With

        Finally
            Command_.Dispose()
        End Try

        Return Result_


    End Function

    ''' <summary>
    ''' Sets or clears WH_InputDocHTypeAccounting_ID alone; this is the only write path for that
    ''' column in this class. Passing -1 stores NULL, and the audit stamp matches Update_.
    ''' </summary>
    Public Function Update_WH_InputDocHTypeAccounting_ID(ByVal RowID_ As Int64, _
                       ByVal WH_InputDocHTypeAccounting_ID_ As Object) As Boolean

        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try

            If WH_InputDocHTypeAccounting_ID_ = -1 Then
                WH_InputDocHTypeAccounting_ID_ = DBNull.Value
            End If

            ' The audit values are computed exactly as in Update_AutoDocID, so both single-column
            ' updates leave the same trail.
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim FieldArray_() As Object = {WH_InputDocHTypeAccounting_ID, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                           UpdateServerDateTime, RowUpdateVersion}
            Dim ValueArray_() As Object = {WH_InputDocHTypeAccounting_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, _
                                           UpdateServerDateTime_, RowUpdateVersion_}


            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldArray_, ValueArray_, "(RowID = @RowID)")

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 5 * 60
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()

            Result_ = True

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_WH_InputDocHTypeAccounting_ID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_WH_InputDocHTypeAccounting_ID"
            End With

        Finally
            Command_.Dispose()
        End Try

        Return Result_


    End Function

    ''' <summary>
    ''' Deletes a header and the rows that hang off it, in this order: appendices of kind
    ''' GN_Fix_AppendixType.WH_InputDocH, detail rows through WH_InputDocD.Delete_4, accounting
    ''' lines through AC_DocD.Delete_2 for AC_Fix_AutoDoc.WH_InputDocH, and finally the header row.
    ''' Every helper shares Transaction_ and Connection_. When False comes back, earlier steps may
    ''' already have run, so the caller must roll the transaction back.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim Result_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand
        Try

            ' Each step leaves the Try block on a False result, skipping the remaining steps while
            ' Result_ is still False. The Finally block still disposes Command_.
            Dim GN_Appendix_ As New General.GN_Appendix(Me.Transaction_, Me.Connection_)
            If GN_Appendix_.Delete_(GN_Fix_AppendixType.WH_InputDocH, RowID_) = False Then
                Exit Try
            End If

            Dim WH_InputDocD_ As New WH_InputDocD(Me.Transaction_, Me.Connection_)
            ' Detail rows go before the header, so no WH_InputDocD line is left referring to a
            ' removed header.
            If WH_InputDocD_.Delete_4(RowID_) = False Then
                Exit Try
            End If

            ' Select_All links AC_DocD rows to a header through AutoDocID = RowID, so these lines
            ' are removed before the header itself.
            Dim AC_DocD_ As New AC_DocD(Me.Transaction_, Me.Connection_)
            If AC_DocD_.Delete_2(Enums.AC_Fix_AutoDoc.WH_InputDocH, RowID_, False) = False Then
                Exit Try
            End If

            ' Deletion is keyed on RowID alone, with no company filter.
            Dim FieldArray_() As Object = {RowID}
            Dim ValueArray_() As Object = {RowID_}

            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldArray_, ValueArray_)

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 5 * 60
            Command_.ExecuteNonQuery()

            Result_ = True

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            Command_.Dispose()
        End Try

        Return Result_


    End Function

#End Region

#Region "Select Rows"

    ''' <summary>
    ''' Typed holder for a few header fields. GN_Person_ID is Int64 here, while the write methods
    ''' take it as Object so that it can be stored as NULL.
    ''' </summary>
    Public Structure WH_InputDocH_INFO

        Public WH_Warehouse_ID As Int64
        Public WH_StockClerk_ID As Int64
        Public WH_Fix_InputDocHType_2_ID As Int32
        Public GN_Person_ID As Int64

        Public FDate As String
        Public DocNo As Int64
        Public RowDesc As String

    End Structure

    ''' <summary>
    ''' Returns every column of the row with RowID_, or an empty table when there is none; CanEdit
    ''' and CanDelete use the row count as an existence test. It opens its own connection from
    ''' CnString and sets no isolation level itself. After recording an error it rethrows, so
    ''' callers get an exception rather than a table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        ' Named like a table but holds a DataSet; Fill creates Tables(0) from the single result
        ' set.
        Dim ReturnDataTable As New DataSet
        Dim MyAdapter As New SqlClient.SqlDataAdapter
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            MyConnection.Open()
            ' Only the filter text goes to the builder; RowID_ is bound as a parameter after the
            ' command is returned.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command_.Connection = MyConnection
            ' 2000 seconds, about 33 minutes, used by every read in this class.
            Command_.CommandTimeout = 2000
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            MyAdapter.SelectCommand = Command_
            MyAdapter.Fill(ReturnDataTable)

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows after recording, unlike the write methods, which return False.
            Throw

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally
            Command_.Dispose()
            MyAdapter.Dispose()
            ' The connection is closed only if Open succeeded; the command and adapter are
            ' disposed first.
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        ' Reached only when Fill succeeded, so Tables(0) exists even when it has no rows.
        Return ReturnDataTable.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's headers with display names, detail totals and the linked
    ''' accounting document. The warehouse and fixed-type filters apply only when their argument is
    ''' not -1, and SearchDocs_ picks a date range, a number range or no range. Where_ and
    ''' SortFileds_ are appended as raw SQL to an outer query. They must therefore use the inner
    ''' select's column aliases, such as WH_Warehouse_ID_N, and Where_ must be empty or start with
    ''' AND or OR.
    ''' </summary>
    Public Function Select_All(ByVal WH_Warehouse_ID_ As Int64, _
                                ByVal WH_Fix_InputDocHType_ID_ As Int32, _
                                ByVal WH_Fix_InputDocHType_2_ID_ As Int32, _
                                ByVal FDate_1_ As String, _
                                ByVal FDate_2_ As String, _
                                ByVal DocNo_1_ As Int64, _
                                ByVal DocNo_2_ As Int64, _
                                ByVal SearchDocs_ As SearchDocs, _
                                ByVal Where_ As String, _
                                ByVal SortFileds_ As String) As DataTable

        Dim ReturnDataTable As New DataSet
        Dim MyAdapter As New SqlClient.SqlDataAdapter
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            ' sql_ref is the inner query. Wrapping it as Q below lets Where_ and SortFileds_ refer
            ' to the computed aliases, which a plain WHERE on the same level could not.
            Dim sql_ref As String = ""
            sql_ref &= "SELECT A.*" & vbNewLine
            ' ISNULL turns headers that have no detail rows into a total of 0 and a count of 0
            ' instead of NULL.
            sql_ref &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbNewLine
            sql_ref &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbNewLine
            sql_ref &= ",FIDHT.RowName AS WH_Fix_InputDocHType_ID_N" & vbNewLine
            sql_ref &= ",FIDHT_2.RowName AS WH_Fix_InputDocHType_2_ID_N" & vbNewLine

            sql_ref &= ",WH.RowName AS WH_Warehouse_ID_N" & vbNewLine

            sql_ref &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbNewLine

            ' The person's code and name come from GN_Person joined directly on the header. The
            ' clerk's name goes through WH_StockClerk to its own GN_Person row, which is why there
            ' are two aliases, P and P_SC.
            sql_ref &= ",P.RowCode AS GN_Person_ID_C" & vbNewLine
            sql_ref &= ",P.RowName AS GN_Person_ID_N" & vbNewLine

            sql_ref &= ",IDHTA.RowName AS WH_InputDocHTypeAccounting_ID_N" & vbNewLine

            sql_ref &= ",IDHT.RowName AS WH_InputDocHType_ID_N" & vbNewLine

            ' The accounting columns stay NULL when no matching AC_DocD line exists, because every
            ' join here is a LEFT JOIN.
            sql_ref &= ",Acc_DD.AC_DocH_ID " & vbNewLine
            sql_ref &= ",Acc_DH.DocNo AS DocH_DocNo" & vbNewLine
            sql_ref &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine

            sql_ref &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            sql_ref &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            sql_ref &= "FROM WH_InputDocH A " & vbNewLine

            sql_ref &= "LEFT JOIN " & vbNewLine
            sql_ref &= "(" & vbNewLine
            ' =========================================================================================
            sql_ref &= "SELECT A.WH_InputDocH_ID" & vbNewLine
            ' Per-header aggregate over WH_InputDocD: the sum of TotalPrice and the number of
            ' lines. It is limited to the same company and to lines whose WH_InputDocD_ID is NULL,
            ' so lines that carry a WH_InputDocD_ID value are left out of both figures.
            sql_ref &= ",SUM(A.TotalPrice) AS TotalPrice" & vbNewLine
            sql_ref &= ",COUNT(*) AS Count_DocD" & vbNewLine
            sql_ref &= "FROM dbo.WH_InputDocD A" & vbNewLine
            sql_ref &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            sql_ref &= "AND (A.WH_InputDocD_ID IS NULL)" & vbNewLine
            sql_ref &= "GROUP BY A.WH_InputDocH_ID" & vbNewLine
            ' =========================================================================================
            sql_ref &= ")DD" & vbNewLine
            ' Joined on the header RowID. Because of the GROUP BY, each header matches at most one
            ' aggregate row.
            sql_ref &= "ON A.RowID = DD.WH_InputDocH_ID" & vbNewLine

            sql_ref &= "LEFT JOIN WH_Fix_InputDocHType FIDHT ON A.WH_Fix_InputDocHType_ID = FIDHT.RowID" & vbNewLine

            sql_ref &= "LEFT JOIN WH_Fix_InputDocHType_2 FIDHT_2 ON A.WH_Fix_InputDocHType_2_ID = FIDHT_2.RowID" & vbNewLine

            ' The lookup joins are LEFT JOINs, so a header whose referenced type, warehouse or
            ' person row is missing still appears, with a NULL name.
            sql_ref &= "LEFT JOIN WH_InputDocHType IDHT ON A.WH_InputDocHType_ID = IDHT.RowID" & vbNewLine
            sql_ref &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbNewLine
            sql_ref &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbNewLine
            ' The clerk's display name is the name of the person row linked from WH_StockClerk,
            ' not a column of WH_StockClerk itself.
            sql_ref &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbNewLine


            sql_ref &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine

            sql_ref &= "LEFT JOIN WH_InputDocHTypeAccounting IDHTA ON A.WH_InputDocHTypeAccounting_ID = IDHTA.RowID" & vbNewLine

            ' Two joins to SC_UserInfo, one for InsertedBy and one for UpdatedBy, give the two
            ' user-name columns.
            sql_ref &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            sql_ref &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            ' Only AC_DocD lines with AC_Fix_AutoDoc_ID 56 and AutoDoc_Recognition 1 whose
            ' AutoDocID equals the header RowID are linked. If several such lines match, the
            ' header appears once for each line in the result.
            sql_ref &= "LEFT JOIN AC_DocD Acc_DD ON A.RowID = Acc_DD.AutoDocID AND Acc_DD.AC_Fix_AutoDoc_ID = 56 AND Acc_DD.AutoDoc_Recognition = 1" & vbNewLine
            sql_ref &= "LEFT JOIN AC_DocH Acc_DH ON Acc_DD.AC_DocH_ID = Acc_DH.RowID" & vbNewLine
            ' The financial year name is reached through the accounting header, so it is NULL
            ' whenever no accounting line matched.
            sql_ref &= "LEFT JOIN AC_FinancialYear FY ON Acc_DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine


            ' The company filter is always applied. The same @GN_Company_ID, bound to
            ' CurrentCompanyInfo_.RowID below, also restricts the detail aggregate.
            sql_ref &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            ' -1 means no warehouse filter; any other value, including 0, adds the condition.
            If WH_Warehouse_ID_ <> -1 Then
                sql_ref &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
            End If

            If WH_Fix_InputDocHType_ID_ <> -1 Then
                sql_ref &= "AND (A.WH_Fix_InputDocHType_ID = @WH_Fix_InputDocHType_ID)" & vbNewLine
            End If

            If WH_Fix_InputDocHType_2_ID_ <> -1 Then
                sql_ref &= "AND (A.WH_Fix_InputDocHType_2_ID = @WH_Fix_InputDocHType_2_ID)" & vbNewLine
            End If

            ' BETWEEN is inclusive at both ends: DocNo_1_ = 10 and DocNo_2_ = 20 select numbers 10
            ' through 20. FDate is compared as a string, so a date range follows text order and
            ' works only if every stored date uses the same zero-padded layout.
            Select Case SearchDocs_
                Case SearchDocs.FDate
                    sql_ref &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.DocNo
                    sql_ref &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                ' SearchAll adds no range, and so does any value not listed here. The range
                ' parameters are still bound but go unused.
                Case SearchDocs.SearchAll
            End Select

            sql_ref &= vbNewLine

            Dim sql_final As String = ""
            ' READ UNCOMMITTED lets the listing read rows held by other open transactions without
            ' waiting on their locks, so it can show data that is later rolled back.
            sql_final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            sql_final &= "SELECT * FROM " & vbNewLine
            sql_final &= "(" & sql_ref & ")Q" & vbNewLine

            ' (1=1) lets Where_ be empty or begin with AND.
            sql_final &= "WHERE (1=1) " & vbNewLine
            sql_final &= Where_ & vbNewLine

            ' An empty or blank SortFileds_ leaves the row order to the server. Nothing would
            ' throw on Trim, and the error would be recorded and rethrown.
            If SortFileds_.Trim.Length > 0 Then
                sql_final &= "ORDER BY " & SortFileds_ & vbNewLine
            End If


            sql_final &= vbNewLine


            ' The connection is opened only after the SQL text is complete, so errors while
            ' building the string never leave a connection open.
            MyConnection.Open()

            '============================================================> Select
            Command_.Connection = MyConnection
            Command_.CommandTimeout = 2000

            Command_.CommandType = CommandType.Text
            Command_.CommandText = sql_final

            With Command_
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' These parameters are bound whichever filters were chosen above. A parameter
                ' whose condition was skipped is present but is not referenced by the text.
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@WH_Fix_InputDocHType_ID", WH_Fix_InputDocHType_ID_)
                .Parameters.AddWithValue("@WH_Fix_InputDocHType_2_ID", WH_Fix_InputDocHType_2_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                '-----------------------------------------------
            End With
            MyAdapter.SelectCommand = Command_
            ' Fill runs the whole batch, including the SET statement, and creates Tables(0) from
            ' the SELECT.
            MyAdapter.Fill(ReturnDataTable)
            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Finally
            Command_.Dispose()
            MyAdapter.Dispose()
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return ReturnDataTable.Tables(0)

    End Function
#End Region

#Region "Select Fields"

  
    ''' <summary>
    ''' Returns True when no other header of the current company in warehouse WH_Warehouse_ID_ uses
    ''' DocNo_. RowID_ excludes the row being edited. For example, if row 42 holds DocNo 15 in
    ''' warehouse 3, asking for (15, 3, 42) counts 0 and returns True, while asking for (15, 3, -1)
    ''' for a new row counts 1 and returns False. Any error leaves the result False.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, _
                                     ByVal WH_Warehouse_ID_ As Int64, _
                                     ByVal RowID_ As Int64) As Boolean
        Dim Result_ As Boolean = False
        Dim MyConnection As New System.Data.SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            ' Dirty read: numbers used by rows that other transactions have inserted but not yet
            ' committed also count as taken.
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT COUNT(*) " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSQL_ &= "AND (A.DocNo = @DocNo)" & vbNewLine
            strSQL_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
            ' Without this exclusion, saving an unchanged existing document would find itself and
            ' report its own number as a duplicate.
            strSQL_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            ' COUNT(*) always returns exactly one row; 0 is passed as the fallback for an empty
            ' scalar.
            Dim Count_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, 0)

            If Count_ = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If

            '============================================================<Select


        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_


    End Function


    ''' <summary>
    ''' Proposes the next document number for a warehouse of the current company as the highest
    ''' existing DocNo plus one. Numbers 1, 2 and 7 give 8, and a warehouse with no documents gives
    ''' ISNULL(NULL,0)+1 = 1. Gaps are never refilled. Returns -1 when the query fails.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal WH_Warehouse_ID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            ' The numbering is scoped by company and warehouse, the same scope that IsUnique_DocNo
            ' checks.
            strSQL_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSQL_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)


                '-----------------------------------------------
            End With

            ' ISNULL guarantees a value, so the fallback of 1 only guards against an empty scalar.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, 1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Reads one header's warehouse by RowID alone, with no company filter. -1 is the fallback for
    ''' no row or a NULL column, and it is also returned when the query fails.
    ''' </summary>
    Public Function Get_WH_Warehouse_ID(ByVal RowID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            ' WH_Warehouse_ID is unqualified but unambiguous, since only alias A is in scope.
            strSQL_ &= "SELECT WH_Warehouse_ID " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Returns the first fixed-type column of one header as Int32, with -1 as the fallback for a
    ''' missing row and on failure.
    ''' </summary>
    Public Function Get_WH_Fix_InputDocHType_ID(ByVal RowID_ As Int64) As Int32

        Dim Result_ As Int32 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT WH_Fix_InputDocHType_ID " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_WH_Fix_InputDocHType_ID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_WH_Fix_InputDocHType_ID"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Returns the header's AutoDocID. -1 is the fallback for an empty result and on failure, the
    ''' same value the write methods store as NULL.
    ''' </summary>
    Public Function Get_AutoDocID(ByVal RowID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT AutoDocID " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_AutoDocID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_AutoDocID"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Finds the current company's header created for source record AutoDocID_ of fixed type
    ''' WH_Fix_InputDocHType_ID_. ISNULL treats a NULL IsAutomatic as False, so IsAutomatic_ = False
    ''' also matches rows that never set the flag. If several rows match, ExecuteScalar takes the
    ''' first RowID in no defined order; -1 means none matched or the query failed.
    ''' </summary>
    Public Function Get_RowID(ByVal WH_Fix_InputDocHType_ID_ As Int32, _
                                ByVal AutoDocID_ As Int64, _
                                ByVal IsAutomatic_ As Boolean) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT A.RowID " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSQL_ &= "AND (A.WH_Fix_InputDocHType_ID = @WH_Fix_InputDocHType_ID)" & vbNewLine
            strSQL_ &= "AND (A.AutoDocID = @AutoDocID)" & vbNewLine
            ' IsAutomatic_ is bound as a Boolean, which SQL Server receives as bit 0 or 1 and
            ' compares with the ISNULL result.
            strSQL_ &= "AND (ISNULL(A.IsAutomatic,0) = @IsAutomatic)" & vbNewLine
            strSQL_ &= vbNewLine


            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Fix_InputDocHType_ID", WH_Fix_InputDocHType_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
                .Parameters.AddWithValue("@IsAutomatic", IsAutomatic_)

                '-----------------------------------------------
            End With

            ' -1 is the fallback when no header matches.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same lookup as Get_RowID but without the IsAutomatic condition, so automatic and manual
    ''' headers match alike.
    ''' </summary>
    Public Function Get_RowID_2(ByVal WH_Fix_InputDocHType_ID_ As Int32, _
                                ByVal AutoDocID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT A.RowID " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSQL_ &= "AND (A.WH_Fix_InputDocHType_ID = @WH_Fix_InputDocHType_ID)" & vbNewLine
            strSQL_ &= "AND (A.AutoDocID = @AutoDocID)" & vbNewLine
            strSQL_ &= vbNewLine


            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Fix_InputDocHType_ID", WH_Fix_InputDocHType_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)


                '-----------------------------------------------
            End With

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Returns the source warehouse of one header by RowID, with -1 as the fallback for an empty
    ''' result or a failure; the write methods store -1 as NULL.
    ''' </summary>
    Public Function Get_WH_Warehouse_ID_From(ByVal RowID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT WH_Warehouse_ID_From " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID_From"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID_From"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Reads the IsAutomatic flag, with False as the fallback for a missing row or an empty value.
    ''' On an exception it returns True instead, so CanEdit and CanDelete treat an unreadable flag
    ''' as automatic and refuse unless the app setting allows such changes.
    ''' </summary>
    Public Function Get_IsAutomatic(ByVal RowID_ As Int64) As Boolean

        Dim Result_ As Boolean = False
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT IsAutomatic " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            ' Unlike the other getters, the fallback here is False rather than a numeric sentinel.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(myCommand.ExecuteScalar, False)

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IsAutomatic"
            End With
            ' A failed read reports True, the restrictive answer for the Can checks.
            Result_ = True

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IsAutomatic"
            End With
            Result_ = True

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Returns the stored date string of one header. An empty string comes back both when the row
    ''' is absent and when the query fails, and callers cannot tell these cases apart.
    ''' </summary>
    Public Function Get_FDate(ByVal RowID_ As Int64) As String

        Dim Result_ As String = ""
        Dim MyConnection As New SqlClient.SqlConnection(CnString)
        Dim myCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL_ As String = ""

            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

            strSQL_ &= "SELECT FDate " & vbNewLine
            strSQL_ &= "FROM WH_InputDocH A" & vbNewLine
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            strSQL_ &= vbNewLine

            MyConnection.Open()

            '============================================================> Select
            myCommand.Connection = MyConnection
            myCommand.CommandTimeout = 2000

            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = strSQL_

            With myCommand
                '-----------------------------------------------
                'Fields For Select Command
                '-----------------------------------------------

                .Parameters.AddWithValue("@RowID", RowID_)

                '-----------------------------------------------
            End With

            ' The value is returned exactly as stored, with no reformatting.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(myCommand.ExecuteScalar, "")

            '============================================================<Select

        Catch ExceptionObj As SqlClient.SqlException

            With Err_
                .ErrDesc = ExceptionObj.Message
                .ErrNumber = Err.Number & "/" & ExceptionObj.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_FDate"
            End With

        Catch ExceptionObj As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_FDate"
            End With

        Finally
            myCommand = Nothing
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()
            End If
        End Try


        Return Result_

    End Function

    ''' <summary>
    ''' Decides whether a header may be edited, checking in order: the row exists; the header is not
    ''' automatic, unless GN_AppSetting allows editing automatic headers; and, when an accounting
    ''' document is linked, that document is not locked and belongs to the current financial year.
    ''' The first failing check sets Err_.ErrDesc and stops. Headers with no linked accounting
    ''' document pass after the first two checks.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False
        ' Clears earlier error state before the checks below set ErrDesc, so MsgErr reports only
        ' this call's reason.
        Err_.ClearErr()


        ' Select_By_RowID rethrows on database errors, so a connection failure surfaces here as an
        ' exception rather than as a False result.
        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Dim GN_AppSetting_ As New General.GN_AppSetting

            ' AndAlso skips the database read of IsAutomatic when the setting already allows
            ' editing automatic headers.
            If GN_AppSetting_.Get_WH_IsCanEdit_Auto_InputDocH = False _
                       AndAlso Me.Get_IsAutomatic(RowID_) = True Then
                Err_.ErrDesc = "این رسید بصورت اتوماتیک توسط سایر سیستمها ایجاد شده است، امکان ویرایش وجود ندارد"
            Else
                ' These helpers are created without a transaction, so they read committed state
                ' through their own connections.
                Dim AC_DocD_ As New AC_DocD
                Dim AC_DocH_ As New AC_DocH

                ' When Get_AC_DocH_ID returns -1, the lock and year checks are skipped and editing
                ' is allowed.
                Dim AC_DocH_ID_ As Int64 = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.WH_InputDocH, RowID_)

                If AC_DocH_ID_ <> -1 Then

                    Dim dt_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)

                    ' Stays -1 when the accounting header row is not found. That then fails the
                    ' year comparison unless the current year's RowID is also -1.
                    Dim AC_FinancialYear_ID As Int64 = -1

                    If dt_.Rows.Count > 0 Then
                        '---------------------------------------------------------
                        AC_FinancialYear_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_.Rows(0).Item("AC_FinancialYear_ID"), -1)
                    End If

                    '---------------------------------------------------------

                    If General.Functions.IsLocked(GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) = True Then
                        ' The lock is tested first, so a locked document from another year reports
                        ' the lock message, not the year message.
                        Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"

                    ElseIf AC_FinancialYear_ID <> CurrentFinancialYearInfo_.RowID Then
                        ' For example, a linked document in year 7 while the current year is 8
                        ' refuses the edit even though the lock check passed.
                        Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"

                    Else
                        Result_ = True
                    End If
                Else

                    '---------------------------------------------------------

                    Result_ = True
                End If
            End If

        End If

        ' The message is shown only on refusal and only when asked; otherwise callers read
        ' Err_.ErrDesc themselves.
        If Result_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

    ''' <summary>
    ''' Same checks in the same order as CanEdit, but using the app setting for deleting automatic
    ''' headers and wording the messages for deletion. Delete_ performs none of these checks itself,
    ''' so callers run this first.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False
        Err_.ClearErr()


        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Dim GN_AppSetting_ As New General.GN_AppSetting

            If GN_AppSetting_.Get_WH_IsCanDelete_Auto_InputDocH = False _
                       AndAlso Me.Get_IsAutomatic(RowID_) = True Then
                Err_.ErrDesc = "این رسید بصورت اتوماتیک توسط سایر سیستمها ایجاد شده است، امکان حذف وجود ندارد"
            Else
                Dim AC_DocD_ As New AC_DocD
                Dim AC_DocH_ As New AC_DocH

                ' Accounting documents matter for deletion because Delete_ removes their AC_DocD
                ' lines through AC_DocD.Delete_2.
                Dim AC_DocH_ID_ As Int64 = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.WH_InputDocH, RowID_)

                If AC_DocH_ID_ <> -1 Then

                    Dim dt_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)

                    Dim AC_FinancialYear_ID As Int64 = -1

                    If dt_.Rows.Count > 0 Then
                        '---------------------------------------------------------
                        AC_FinancialYear_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_.Rows(0).Item("AC_FinancialYear_ID"), -1)
                    End If

                    '---------------------------------------------------------

                    If General.Functions.IsLocked(GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) = True Then
                        Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"

                    ElseIf AC_FinancialYear_ID <> CurrentFinancialYearInfo_.RowID Then
                        ' As in CanEdit, this uses the financial year of the linked accounting
                        ' header, not the header's own FDate.
                        Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"

                    Else
                        Result_ = True
                    End If
                Else

                    '---------------------------------------------------------

                    Result_ = True
                End If
            End If

        End If

        ' Same reporting rule as CanEdit: the message box appears only on refusal, and only when
        ' IsShowErrMsg_ is True.
        If Result_ = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

#End Region

End Class


End Namespace
