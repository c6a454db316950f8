Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports ERP_Common


Imports WelmeviaLibrary

Namespace Warehouse
''' <summary>
''' Data-access class for the WH_OutputDocH header table. Insert_, the Update_ methods and Delete_
''' write through the Connection_ and Transaction_ supplied by the caller, so they take part in the
''' caller's unit of work. Select_ and Get_ methods each open and close their own connection from
''' PublicVariables.CnString. Failures are recorded in PublicVariables.Err_, and the method then
''' returns a sentinel value (False, -1 or ""). Select_By_RowID, Select_All and
''' Select_For_WH_InputDocH rethrow the exception after recording it.
''' </summary>
Public Class WH_OutputDocH
    ''' <summary>
    ''' Prefix for the routine name written to PublicVariables.Err_.ErrRutine; each catch block
    ''' appends its own method name to it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_OutputDocH."
#Region "Properties"

    ''' <summary>
    ''' Table name handed to the SQL builder helpers; the hand-written queries below spell
    ''' WH_OutputDocH out literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "WH_OutputDocH"

#Region "Fileds"

    ''' <summary>
    ''' Column-name constants; they are passed as the ColumnNames arrays of the insert, update and
    ''' delete builders, so each constant must match the real column name exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WH_Fix_OutputDocHType_ID As String = "WH_Fix_OutputDocHType_ID"
    Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
    Public Const WH_StockClerk_ID As String = "WH_StockClerk_ID"
    Public Const WH_Fix_OutputDocHDestination_ID As String = "WH_Fix_OutputDocHDestination_ID"
    Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
    Public Const WH_Warehouse_ID_To As String = "WH_Warehouse_ID_To" ' 13901025
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"

    ''' <summary>
    ''' AutoDocID and IsAutomatic link a header to the record that generated it automatically;
    ''' Get_RowID and Get_RowID_2 look headers up by AutoDocID, and CanEdit and CanDelete consult
    ''' IsAutomatic.
    ''' </summary>
    Public Const AutoDocID As String = "AutoDocID"
    Public Const IsAutomatic As String = "IsAutomatic"

    ''' <summary>
    ''' Distinct from WH_Fix_OutputDocHType_ID: both are stored and joined separately in Select_All
    ''' (FODHT and ODHT), and only this one is nullable through the -1 sentinel.
    ''' </summary>
    Public Const WH_OutputDocHType_ID As String = "WH_OutputDocHType_ID"

    ''' <summary>
    ''' Not written by Insert_ or Update_; only Update_WH_OutputDocHTypeAccounting_ID sets this
    ''' column.
    ''' </summary>
    Public Const WH_OutputDocHTypeAccounting_ID As String = "WH_OutputDocHTypeAccounting_ID" '1400/07/17

    Public Const RowDesc As String = "RowDesc"

    ' <<<< Sc_RowInfo
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' Audit columns: Insert_ fills InsertedBy, FDateInsert and FTimeInsert, and every update
    ''' method fills UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion.
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Incremented relative to its stored value by each update method rather than set to a value
    ''' computed in VB.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    Public Const IsLocked As String = "IsLocked"
    ' >>>>

#End Region

    ''' <summary>
    ''' Shared by every write method; the read methods never use it and read through a separate
    ''' connection instead.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Exposed so a caller can attach this object to a transaction after building it with the
    ''' parameterless constructor.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Use this constructor when writing: Insert_, the Update_ methods and Delete_ assign these two
    ''' objects to their commands, and Delete_ passes them on to the appendix, detail and accounting
    ''' objects it creates.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which suits the read methods; a write method
    ''' called on such an instance throws when ExecuteNonQuery has no connection, records the error
    ''' and returns False.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Methods"

    '----------------------------------------------------

#Region "Insert_Update_Delete"

    ''' <summary>
    ''' Groups a subset of header values in one value type; WH_Fix_OutputDocHDestination_ID is an
    ''' Integer here while the other IDs are Long, matching the parameter types of Insert_.
    ''' </summary>
    Public Structure WH_OutputDocH_INFO
        Public WH_Warehouse_ID As Long
        Public WH_StockClerk_ID As Long
        Public HO_OrganizationChart_ID As Long
        Public GN_Person_GN_Fix_PersonType_ID As Long
        Public WH_Fix_OutputDocHDestination_ID As Integer
        Public GN_Person_ID As Long
        Public FDate As String
        Public DocNo As Long
        Public RowDesc As String
    End Structure


#Region "With All Info"

#Region "Insert_"

    ''' <summary>
    ''' Inserts one header row inside the caller's transaction and returns True only when
    ''' ExecuteNonQuery completes. Parameters typed Object accept -1 to mean no value and are
    ''' written as NULL. The company and the inserting user are not parameters but are read from
    ''' PublicVariables, so the current company and user must be set before calling.
    ''' </summary>
    Public Function Insert_ _
        (ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal WH_Warehouse_ID_ As Long, _
         ByVal WH_Warehouse_ID_To_ As Object, ByVal WH_StockClerk_ID_ As Long, _
         ByVal GN_Person_ID_ As Object, ByVal WH_Fix_OutputDocHDestination_ID_ As Integer, _
         ByVal HO_OrganizationChart_ID_ As Object, ByVal GN_Person_GN_Fix_PersonType_ID_ As Object, _
         ByVal IsAutomatic_ As Boolean, ByVal AutoDocID_ As Object, ByVal DocNo_ As Long, _
         ByVal FDate_ As String, ByVal WH_OutputDocHType_ID_ As Object, _
         ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim flag_ As Boolean = False
        Dim SqlComm As New SqlCommand

        Try

            ' -1 is the caller's marker for an empty optional reference; for example GN_Person_ID_
            ' = -1 becomes DBNull.Value and the column is stored as NULL, while 25 is stored as
            ' 25. Only the Object-typed parameters can be replaced this way.
            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value
            If HO_OrganizationChart_ID_ = -1 Then HO_OrganizationChart_ID_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            If WH_Warehouse_ID_To_ = -1 Then WH_Warehouse_ID_To_ = DBNull.Value

            If AutoDocID_ = -1 Then AutoDocID_ = DBNull.Value

            If WH_OutputDocHType_ID_ = -1 Then WH_OutputDocHType_ID_ = DBNull.Value

            ' Audit and ownership values are taken from global state at call time: company RowID,
            ' user RowID, the current date from FarsiDate.strFarsiDate and the formatted current
            ' time.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' ColumnNames and ListOfValuesToColumns_ are paired by position, so adding or moving a
            ' column means editing both arrays at the same index; for instance the fourth entries
            ' are WH_Warehouse_ID_To and WH_Warehouse_ID_To_.
            Dim ColumnNames As Object() = {GN_Company_ID, WH_Fix_OutputDocHType_ID, WH_Warehouse_ID, _
                                           WH_Warehouse_ID_To, WH_StockClerk_ID, _
                                           GN_Person_ID, DocNo, FDate, IsAutomatic, AutoDocID, WH_Fix_OutputDocHDestination_ID, _
                                           HO_OrganizationChart_ID, GN_Person_GN_Fix_PersonType_ID, WH_OutputDocHType_ID, RowDesc, _
                                           UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}

            Dim ListOfValuesToColumns_ As Object() = {GN_Company_ID_, WH_Fix_OutputDocHType_ID_, WH_Warehouse_ID_, _
                                                      WH_Warehouse_ID_To_, WH_StockClerk_ID_, _
                                                      GN_Person_ID_, DocNo_, FDate_, IsAutomatic_, AutoDocID_, WH_Fix_OutputDocHDestination_ID_, _
                                                      HO_OrganizationChart_ID_, GN_Person_GN_Fix_PersonType_ID_, WH_OutputDocHType_ID_, RowDesc_, _
                                                      UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' The builder returns a new command, replacing the empty one created above; the
            ' Finally block disposes whichever command SqlComm points to at that time.
            SqlComm = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, ListOfValuesToColumns_)

            ' Setting Transaction_ as well as Connection_ is required when the caller has begun a
            ' transaction on that connection, since ADO.NET rejects a command on such a connection
            ' without the matching transaction.
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            ' Timeout in seconds for the write; the read methods use 2000 instead.
            SqlComm.CommandTimeout = 300
            SqlComm.ExecuteNonQuery()

            ' Reached only when no exception was raised; a statement that affects no rows still
            ' counts as success.
            flag_ = True

        Catch ex As SqlException
            ' SQL errors are not rethrown: the message and the combined Err.Number/ErrorCode go to
            ' PublicVariables.Err_ and the method returns False, so callers must check the return
            ' value and read Err_ for details.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' Any other failure, such as a missing connection, is recorded through the VB Err
            ' object and likewise ends in a False return.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on both the success and the failure path, so the command is released even when
            ' the insert fails.
            SqlComm.Dispose()
        End Try

        Return flag_
    End Function

#End Region
#Region "Update_"

    ''' <summary>
    ''' Rewrites the editable header columns of the row whose RowID is RowID_, inside the caller's
    ''' transaction. The same -1 to NULL rule as Insert_ applies to the Object parameters. Company,
    ''' IsAutomatic, AutoDocID and the insert audit columns are not in the column list, so they keep
    ''' their stored values.
    ''' </summary>
    Public Function Update_ _
            (ByVal RowID_ As Long, ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal WH_Warehouse_ID_ As Long, ByVal WH_Warehouse_ID_To_ As Object, _
             ByVal WH_StockClerk_ID_ As Long, ByVal GN_Person_ID_ As Object, ByVal WH_Fix_OutputDocHDestination_ID_ As Integer, ByVal HO_OrganizationChart_ID_ As Object, ByVal GN_Person_GN_Fix_PersonType_ID_ As Object, _
             ByVal DocNo_ As Long, ByVal FDate_ As String, ByVal WH_OutputDocHType_ID_ As Object, ByVal RowDesc_ As String) As Boolean


        Dim flag_ As Boolean = False
        Dim SqlComm As New SqlCommand

        Try

            ' Same sentinel conversion as Insert_; it must stay in step with it so that a header
            ' saved with -1 and then edited with -1 keeps NULL in these columns.
            If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value
            If HO_OrganizationChart_ID_ = -1 Then HO_OrganizationChart_ID_ = DBNull.Value
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            If WH_Warehouse_ID_To_ = -1 Then WH_Warehouse_ID_To_ = DBNull.Value

            If WH_OutputDocHType_ID_ = -1 Then WH_OutputDocHType_ID_ = DBNull.Value

            ' The user, date and time of this edit come from global state, so the update is
            ' stamped with whoever is logged in when the call runs, not with a value from the
            ' caller.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two strings are not data but SQL expressions tagged with <<Sql_Keyword>> and
            ' handed to Build_Update_Command in the value list; evaluated on the server, a row
            ' whose RowUpdateVersion is 4 moves to 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Seventeen names matched position by position with the seventeen values below;
            ' UpdateServerDateTime and RowUpdateVersion sit last, paired with the tagged
            ' expression strings.
            Dim ColumnNames As Object() = {WH_Fix_OutputDocHType_ID, WH_Warehouse_ID, WH_Warehouse_ID_To, WH_StockClerk_ID, GN_Person_ID, _
                                           DocNo, FDate, WH_Fix_OutputDocHDestination_ID, HO_OrganizationChart_ID, GN_Person_GN_Fix_PersonType_ID, WH_OutputDocHType_ID, RowDesc, _
                                           UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ListOfValuesToColumns_ As Object() = {WH_Fix_OutputDocHType_ID_, WH_Warehouse_ID_, WH_Warehouse_ID_To_, WH_StockClerk_ID_, GN_Person_ID_, _
                                                      DocNo_, FDate_, WH_Fix_OutputDocHDestination_ID_, HO_OrganizationChart_ID_, GN_Person_GN_Fix_PersonType_ID_, WH_OutputDocHType_ID_, RowDesc_, _
                                                      UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The filter text names @RowID but carries no value; the parameter is added to the
            ' returned command further down, so the two must keep the same name.
            SqlComm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ListOfValuesToColumns_, "(RowID = @RowID)")


            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            SqlComm.CommandTimeout = 300
            ' Added after the builder returns, because the builder receives only the filter text
            ' and not its value.
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            SqlComm.ExecuteNonQuery()

            ' A RowID that matches no row still reaches this line and returns True, because the
            ' affected-row count from ExecuteNonQuery is not checked.
            flag_ = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SqlComm.Dispose()
        End Try


        Return flag_
    End Function

#End Region
#Region "Update_AutoDocID"

    ''' <summary>
    ''' Changes only AutoDocID and the update audit columns of one header, within the caller's
    ''' transaction; passing -1 clears the link by storing NULL.
    ''' </summary>
    Public Function Update_AutoDocID( _
         ByVal RowID_ As Long _
        , ByVal AutoDocID_ As Object) As Boolean


        Dim flag_ As Boolean = False
        Dim SqlComm As New SqlCommand

        Try

            ' -1 becomes NULL; any other value is written as given, so a header can be relinked to
            ' a different source record.
            If AutoDocID_ = -1 Then AutoDocID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Six columns paired with six values by position, with the same audit stamping as
            ' Update_.
            Dim ColumnNames As Object() = {AutoDocID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ListOfValuesToColumns_ As Object() = {AutoDocID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            SqlComm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ListOfValuesToColumns_, "(RowID = @RowID)")


            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            SqlComm.CommandTimeout = 300
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            SqlComm.ExecuteNonQuery()

            flag_ = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_AutoDocID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_AutoDocID"
        Finally
            SqlComm.Dispose()
        End Try
        Return flag_
    End Function

#End Region

    ''' <summary>
    ''' Sets or clears WH_OutputDocHTypeAccounting_ID for one header inside the caller's
    ''' transaction; this is the only method in the class that writes that column. It returns False
    ''' and records the error in Err_ on failure.
    ''' </summary>
    Public Function Update_WH_OutputDocHTypeAccounting_ID( _
       ByVal RowID_ As Long _
      , ByVal WH_OutputDocHTypeAccounting_ID_ As Object) As Boolean


        Dim flag_ As Boolean = False
        Dim SqlComm As New SqlCommand

        Try

            ' -1 stores NULL, which leaves ODHTA unmatched in the Select_All join, so
            ' WH_OutputDocHTypeAccounting_ID_N comes back as NULL for that row.
            If WH_OutputDocHTypeAccounting_ID_ = -1 Then WH_OutputDocHTypeAccounting_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnNames As Object() = {WH_OutputDocHTypeAccounting_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ListOfValuesToColumns_ As Object() = {WH_OutputDocHTypeAccounting_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            SqlComm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ListOfValuesToColumns_, "(RowID = @RowID)")


            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            SqlComm.CommandTimeout = 300
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            SqlComm.ExecuteNonQuery()

            flag_ = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_WH_OutputDocHTypeAccounting_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_WH_OutputDocHTypeAccounting_ID"
        Finally
            SqlComm.Dispose()
        End Try
        Return flag_
    End Function

#Region "Delete_"

    ''' <summary>
    ''' Deletes a header together with its dependants, inside the caller's transaction, in a fixed
    ''' order: appendices, detail rows and accounting lines first, then the header row last. If a
    ''' dependant step reports failure, the method returns False at once and the header stays.
    ''' Deletions already done are not undone here; they remain in Transaction_ for the caller to
    ''' commit or roll back.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean


        Dim flag_ As Boolean = False
        Dim SqlComm As New SqlCommand

        Try

            'Attch  -----------------------------------------------------
            Dim GN_Appendix_Obj As New ERP_DatabaseLayer.General.GN_Appendix(Transaction_, Connection_)
            ' Attachments are removed first, keyed by the WH_OutputDocH appendix type and this
            ' RowID; a False result ends the method with False, and the command created above is
            ' still disposed by Finally.
            If Not GN_Appendix_Obj.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.WH_OutputDocH, RowID_) Then Exit Function

            Dim WH_OutputDocD_Obj As New WH_OutputDocD(Transaction_, Connection_)
            ' Detail rows are removed through WH_OutputDocD.Delete_4 with this header's RowID, on
            ' the same connection and transaction.
            If Not WH_OutputDocD_Obj.Delete_4(RowID_) Then Exit Function

            Dim AC_DocD_Obj As New ERP_DatabaseLayer.Accounting.AC_DocD(Transaction_, Connection_)
            ' Accounting document lines created for this header are removed through
            ' AC_DocD.Delete_2, keyed by the WH_OutputDocH auto-document kind and RowID_.
            If Not AC_DocD_Obj.Delete_2(ERP_Common.Enums.AC_Fix_AutoDoc.WH_OutputDocH, RowID_, False) Then Exit Function


            ' The header itself is deleted only after all three dependant steps returned True; the
            ' column and value arrays pair RowID with RowID_.
            Dim ColumnNames As Object() = {RowID}

            Dim ListOfValuesToColumns_ As Object() = {RowID_}

            SqlComm = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ListOfValuesToColumns_)

            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            SqlComm.CommandTimeout = 300
            SqlComm.ExecuteNonQuery()

            flag_ = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SqlComm.Dispose()
        End Try


        Return flag_
    End Function

#End Region

#End Region

#End Region


#Region "Select_"

#Region "Select_By_RowID"

    ''' <summary>
    ''' Returns every column of the header with the given RowID as a DataTable with zero or one
    ''' rows. It opens its own connection rather than using Transaction_, so it does not take part
    ''' in the caller's transaction. It does not filter by company. Unlike the write methods, it
    ''' rethrows errors after recording them.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim sqlDA As New SqlDataAdapter
        ' A fresh connection per call from PublicVariables.CnString; it is closed in Finally
        ' whether or not the fill succeeds.
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try

            sqlConn.Open()

            ' The builder produces SELECT * with the given filter; @RowID is supplied as a
            ' parameter below, not concatenated into the text.
            SqlComm = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000


            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            sqlDA.SelectCommand = SqlComm

            ' Fill adds one table to ds even when no row matches, which is why CanEdit and
            ' CanDelete can test Rows.Count for existence.
            sqlDA.Fill(ds)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Rethrowing means an exception propagates out of callers such as CanEdit and
            ' CanDelete instead of being reported as a False result.
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            SqlComm.Dispose()
            sqlDA.Dispose()

            ' Closing only when Open also covers the case where Open itself threw and the
            ' connection never opened.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        ' Tables(0) is the table Fill created; the line is reached only on success, because both
        ' catch blocks rethrow.
        Return ds.Tables(0)
    End Function

#End Region
    ''' <summary>
    ''' Lists the current company's output document headers with lookup names, line totals and the
    ''' linked accounting document. Optional filters use -1 to mean no filter. SearchDocs_ picks a
    ''' date range, a number range or no range. Where_ and SortFileds_ are raw SQL fragments added
    ''' to an outer query. The whole query runs with READ UNCOMMITTED.
    ''' </summary>
    Public Function Select_All( _
            ByVal WH_Warehouse_ID_ As Long _
            , ByVal WH_Fix_OutputDocHType_ID_ As Integer _
            , ByVal FDate_1_ As String _
            , ByVal FDate_2_ As String _
            , ByVal DocNo_1_ As Long _
            , ByVal DocNo_2_ As Long _
            , ByVal SearchDocs_ As Enums.SearchDocs _
            , ByVal Where_ As String _
            , ByVal SortFileds_ As String) As DataTable
        Dim ds As New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter
        Dim sqlConn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try

            Dim strSQL As String = ""


            ' All header columns plus display columns whose names end in _N or _C; callers can
            ' refer to these names in Where_ and SortFileds_ because the outer query selects from
            ' this result.
            strSQL &= "SELECT A.*" & vbCrLf
            strSQL &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
            strSQL &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            strSQL &= ",FODHT.RowName AS WH_Fix_OutputDocHType_ID_N" & vbCrLf
            strSQL &= ",ODHT.RowName AS WH_OutputDocHType_ID_N" & vbCrLf
            strSQL &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
            strSQL &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
            strSQL &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            strSQL &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            strSQL &= ",ODHTA.RowName AS WH_OutputDocHTypeAccounting_ID_N" & vbCrLf

            strSQL &= ",Acc_DD.AC_DocH_ID " & vbCrLf
            strSQL &= ",Acc_DH.DocNo AS DocH_DocNo" & vbCrLf
            strSQL &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf


            strSQL &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSQL &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            strSQL &= "FROM WH_OutputDocH A " & vbCrLf

            ' The DD derived table sums TotalPrice and counts detail rows per header, restricted
            ' to the current company; ISNULL in the select list turns a header with no detail rows
            ' into 0 and 0 instead of NULL.
            strSQL &= "LEFT JOIN " & vbCrLf
            strSQL &= "(" & vbCrLf
            strSQL &= "SELECT A.WH_OutputDocH_ID" & vbCrLf
            strSQL &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
            strSQL &= ",COUNT(*) AS Count_DocD" & vbCrLf
            strSQL &= "FROM dbo.WH_OutputDocD A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Only detail rows whose WH_OutputDocD_ID is NULL are summed and counted, so a detail
            ' row that refers to another detail row is left out of both Sum_TotalPrice and
            ' Count_DocD.
            strSQL &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf

            strSQL &= "GROUP BY A.WH_OutputDocH_ID" & vbCrLf
            strSQL &= ")DD" & vbCrLf
            strSQL &= "ON A.RowID = DD.WH_OutputDocH_ID" & vbCrLf


            ' All lookups are LEFT JOINs, so a header whose referenced row is missing or NULL is
            ' still listed, with NULL in the matching _N column.
            strSQL &= "LEFT JOIN WH_Fix_OutputDocHType FODHT ON A.WH_Fix_OutputDocHType_ID = FODHT.RowID" & vbCrLf
            strSQL &= "LEFT JOIN WH_OutputDocHType ODHT ON A.WH_OutputDocHType_ID = ODHT.RowID" & vbCrLf
            strSQL &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
            strSQL &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
            ' The stock clerk's name comes through two joins: from the header to WH_StockClerk,
            ' then from the clerk's GN_Person_ID to GN_Person, aliased P_SC to keep it apart from
            ' the header's own person P.
            strSQL &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
            strSQL &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf

            strSQL &= "LEFT JOIN WH_OutputDocHTypeAccounting ODHTA ON A.WH_OutputDocHTypeAccounting_ID = ODHTA.RowID" & vbCrLf

            strSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Matches accounting document lines by AutoDocID equal to the header RowID, with the
            ' fixed AC_Fix_AutoDoc_ID and AutoDoc_Recognition values written here; AC_DocH and
            ' AC_FinancialYear are then reached through that line.
            strSQL &= "LEFT JOIN AC_DocD Acc_DD ON A.RowID = Acc_DD.AutoDocID AND Acc_DD.AC_Fix_AutoDoc_ID = 57 AND Acc_DD.AutoDoc_Recognition = 1" & vbCrLf
            strSQL &= "LEFT JOIN AC_DocH Acc_DH ON Acc_DD.AC_DocH_ID = Acc_DH.RowID" & vbCrLf
            strSQL &= "LEFT JOIN AC_FinancialYear FY ON Acc_DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' The company filter appears both in DD and here, and both use the single
            ' @GN_Company_ID parameter.
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' -1 skips the warehouse filter; for example WH_Warehouse_ID_ = 3 adds the condition
            ' and lists only warehouse 3, while -1 lists every warehouse of the company.
            If WH_Warehouse_ID_ <> -1 Then
                strSQL &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            End If
            If WH_Fix_OutputDocHType_ID_ <> -1 Then
                strSQL &= "AND (A.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" & vbCrLf
            End If
            ' ByDocDate compares FDate as text with BETWEEN, so both bounds must use the same
            ' fixed-width date format as the stored values; ByDocNo bounds are inclusive, so 10 to
            ' 12 returns documents 10, 11 and 12; ByRowID adds no range.
            Select Case SearchDocs_
                Case Enums.SearchDocs.ByDocDate
                    strSQL &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.ByDocNo
                    strSQL &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.ByRowID
                    'None
            End Select
            strSQL &= vbCrLf

            ' Wrapping the built query as derived table Q lets Where_ and SortFileds_ use computed
            ' aliases such as Sum_TotalPrice, which cannot be referenced in the inner WHERE
            ' clause.
            Dim sqlQuery As String = ""
            ' The isolation level is set in the same batch, so rows still uncommitted in other
            ' transactions, including the caller's own open Transaction_, can appear in the
            ' result.
            sqlQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlQuery &= "SELECT * FROM " & vbCrLf
            sqlQuery &= "(" & strSQL & ")Q" & vbCrLf
            sqlQuery &= "WHERE (1=1) " & vbCrLf
            ' Appended after WHERE (1=1) with nothing in between, so a non-empty Where_ must begin
            ' with AND or OR; an empty string leaves the outer filter as 1=1.
            sqlQuery &= Where_ & vbCrLf

            ' ORDER BY is added only when SortFileds_ has non-blank text; otherwise row order is
            ' not defined.
            If SortFileds_.Trim.Length > 0 Then
                sqlQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            sqlQuery &= vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = sqlQuery

            ' Every parameter is added even when its condition was not built into the text, so the
            ' command carries the same parameter set for every combination of filters.
            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", WH_Fix_OutputDocHType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            sqlDA.SelectCommand = SqlComm
            ' The outer SELECT is the only result set the batch returns, so it lands in Tables(0).
            sqlDA.Fill(ds)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' Rethrown after recording, as in Select_By_RowID, so callers see the exception
            ' itself.
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            SqlComm.Dispose()
            sqlDA.Dispose()

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other header of the current company in the same warehouse already has
    ''' DocNo_. RowID_ is excluded so an existing header being edited does not clash with itself.
    ''' For example, if DocNo 15 in warehouse 3 belongs to RowID 40, checking with RowID 40 gives
    ''' True and with RowID 41 gives False.
    ''' </summary>
    Public Function IsUnique_DocNo( _
          ByVal DocNo_ As Long _
        , ByVal WH_Warehouse_ID_ As Long _
        , ByVal RowID_ As Long) As Boolean
        ' Starts as not unique, so an exception reported in the catch blocks makes the method
        ' answer False.
        Dim flag_ As Boolean = False 'False= not Unique
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT COUNT(*) " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL &= "AND (A.DocNo = @DocNo)" & vbCrLf
            strSQL &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            ' Excludes the row being edited; a RowID that exists in no row, such as -1, makes
            ' every existing header count.
            strSQL &= "AND (A.RowID <> @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()

            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) always returns one value; 0 is given as the fallback for GetNumericValue.
            Dim CountRow_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, 0)

            ' Any count above zero, for example 1 when a single other header has this number,
            ' means the number is taken.
            If CountRow_ = 0 Then
                flag_ = True
            Else
                flag_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return flag_
    End Function


#Region "Get_"

    ''' <summary>
    ''' Proposes the next document number for one warehouse of the current company as the highest
    ''' existing DocNo plus one. It reads through its own connection, so it does not wait on the
    ''' caller's transaction, and READ UNCOMMITTED lets it count rows that transaction has inserted
    ''' but not yet committed. It returns -1 if the query fails.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal WH_Warehouse_ID_ As Long) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' For a warehouse whose headers hold DocNo 7 and 9 the result is 10; for a warehouse
            ' with no headers MAX is NULL, ISNULL turns it into 0, and the result is 1.
            strSQL &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With

            ' 1 is the fallback passed to GetNumericValue, matching the empty-warehouse result;
            ' the -1 initial value survives only when an exception skips this line.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, 1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads the warehouse of one header by RowID without a company filter; -1 is the fallback
    ''' passed to GetNumericValue and is also the result when the query fails.
    ''' </summary>
    Public Function Get_WH_Warehouse_ID(ByVal RowID_ As Long) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT WH_Warehouse_ID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar yields the first column of the first row; a RowID that matches nothing
            ' makes it return Nothing, which is handed to GetNumericValue together with the -1
            ' fallback.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads HO_OrganizationChart_ID of one header; the column can be NULL when the header was
    ''' saved with -1, and -1 is the fallback passed to GetNumericValue.
    ''' </summary>
    Public Function Get_HO_OrganizationChart_ID(ByVal RowID_ As Long) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT HO_OrganizationChart_ID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads WH_Fix_OutputDocHType_ID of one header as an Integer, with -1 as the fallback value
    ''' and as the result when the query fails.
    ''' </summary>
    Public Function Get_WH_Fix_OutputDocHType_ID(ByVal RowID_ As Long) As Integer
        Dim Result As Integer = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT WH_Fix_OutputDocHType_ID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WH_Fix_OutputDocHType_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_WH_Fix_OutputDocHType_ID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads the AutoDocID link of one header, which Insert_ or Update_AutoDocID stores as NULL
    ''' when given -1; -1 is the fallback passed to GetNumericValue.
    ''' </summary>
    Public Function Get_AutoDocID(ByVal RowID_ As Long) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT AutoDocID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads IsAutomatic for one header, with False as the fallback when no value comes back. If
    ''' the query fails it returns True instead of False. CanEdit and CanDelete call it, so a failed
    ''' lookup makes them refuse, as they do for an automatic header.
    ''' </summary>
    Public Function Get_IsAutomatic(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT IsAutomatic " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            ' GetBooleanValue receives False as its fallback, so a NULL IsAutomatic column is
            ' passed with that default.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(SqlComm.ExecuteScalar, False)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsAutomatic"
            ' Failure counts as automatic; returning False here would let CanEdit and CanDelete
            ' allow a change whose status could not be read.
            Result = True
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsAutomatic"
            Result = True
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Finds the header that was generated for the source record AutoDocID_ with the given fixed
    ''' type and automatic flag, in the current company; -1 is the result when nothing is found or
    ''' the query fails.
    ''' </summary>
    Public Function Get_RowID(ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal AutoDocID_ As Long, ByVal IsAutomatic_ As Boolean) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT A.RowID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL &= "AND (A.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" & vbCrLf
            strSQL &= "AND (A.AutoDocID = @AutoDocID)" & vbCrLf
            ' ISNULL maps a NULL IsAutomatic to 0, so a header whose flag was never stored matches
            ' when IsAutomatic_ is False.
            strSQL &= "AND (ISNULL(A.IsAutomatic,0) = @IsAutomatic)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", WH_Fix_OutputDocHType_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
                .Parameters.AddWithValue("@IsAutomatic", IsAutomatic_)
            End With
            ' With several matching headers ExecuteScalar returns the RowID of the first row, and
            ' with no ORDER BY the choice among them is not fixed.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same lookup as Get_RowID but without the IsAutomatic condition, so a header matches
    ''' whichever flag it holds; -1 means not found or failed.
    ''' </summary>
    Public Function Get_RowID_2(ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal AutoDocID_ As Long) As Long
        Dim Result As Long = -1
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT A.RowID " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL &= "AND (A.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" & vbCrLf
            strSQL &= "AND (A.AutoDocID = @AutoDocID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", WH_Fix_OutputDocHType_ID_)
                .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
            End With
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads FDate of one header as text; "" is the fallback passed to GetStringValue and is also
    ''' the result when the query fails.
    ''' </summary>
    Public Function Get_FDate(ByVal RowID_ As Long) As String
        Dim Result As String = ""
        Dim sqlConn As New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT FDate " & vbCrLf
            strSQL &= "FROM WH_OutputDocH A" & vbCrLf
            strSQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL &= "" & vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = strSQL
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SqlComm.ExecuteScalar, "")

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDate"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDate"
        Finally
            SqlComm = Nothing
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return Result
    End Function
#End Region

#Region "Select_ Special"
    ''' <summary>
    ''' Lists output headers of the fixed Shipment_LeasingWarehouse type sent from one warehouse to
    ''' another. Headers that already have a WH_InputDocH linked to them are left out. Date or
    ''' number ranges and the Where_ fragment work as in Select_All. Both warehouse filters always
    ''' apply, since this method has no -1 shortcut.
    ''' </summary>
    Public Function Select_For_WH_InputDocH( _
           ByVal WH_Warehouse_ID_ As Long _
        , ByVal WH_Warehouse_ID_To_ As Long _
        , ByVal FDate_1_ As String _
        , ByVal FDate_2_ As String _
        , ByVal DocNo_1_ As Long _
        , ByVal DocNo_2_ As Long _
        , ByVal SearchDocs_ As Enums.SearchDocs _
        , ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter
        Dim sqlConn As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim SqlComm As New SqlCommand

        Try

            Dim strSQL As String = ""


            strSQL &= "SELECT A.*" & vbCrLf
            strSQL &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
            strSQL &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            strSQL &= ",FODHT.RowName AS WH_Fix_OutputDocHType_ID_N" & vbCrLf
            strSQL &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
            strSQL &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
            strSQL &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            strSQL &= ",P.RowName AS GN_Person_ID_N" & vbCrLf

            strSQL &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSQL &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            strSQL &= "FROM WH_OutputDocH A " & vbCrLf

            strSQL &= "LEFT JOIN " & vbCrLf
            strSQL &= "(" & vbCrLf
            strSQL &= "SELECT A.WH_OutputDocH_ID" & vbCrLf
            strSQL &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
            strSQL &= ",COUNT(*) AS Count_DocD" & vbCrLf
            strSQL &= "FROM dbo.WH_OutputDocD A" & vbCrLf
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf

            strSQL &= "GROUP BY A.WH_OutputDocH_ID" & vbCrLf
            strSQL &= ")DD" & vbCrLf
            strSQL &= "ON A.RowID = DD.WH_OutputDocH_ID" & vbCrLf


            strSQL &= "LEFT JOIN WH_Fix_OutputDocHType FODHT ON A.WH_Fix_OutputDocHType_ID = FODHT.RowID" & vbCrLf
            strSQL &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
            strSQL &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
            strSQL &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
            strSQL &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf

            ' An input header is treated as linked when its AutoDocID equals this output header's
            ' RowID and its WH_Fix_InputDocHType_ID is 8.
            strSQL &= "LEFT JOIN WH_InputDocH WIDH ON A.RowID = WIDH.AutoDocID AND WIDH.WH_Fix_InputDocHType_ID = 8" & vbCrLf

            strSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' Keeps only output headers for which the LEFT JOIN found no such input header, so
            ' each shipment appears here until an input document is created from it.
            strSQL &= "AND (WIDH.RowID IS NULL)" & vbCrLf

            ' Both the source and the destination warehouse must match exactly; a header whose
            ' WH_Warehouse_ID_To is NULL never satisfies the equality and is never listed.
            strSQL &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            strSQL &= "AND (A.WH_Warehouse_ID_To = @WH_Warehouse_ID_To)" & vbCrLf

            strSQL &= "AND (A.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" & vbCrLf
            Select Case SearchDocs_
                Case Enums.SearchDocs.ByDocDate
                    strSQL &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.ByDocNo
                    strSQL &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.ByRowID
                    'None
            End Select
            strSQL &= vbCrLf

            Dim sqlQuery As String = ""
            sqlQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlQuery &= "SELECT * FROM " & vbCrLf
            sqlQuery &= "(" & strSQL & ")Q" & vbCrLf
            sqlQuery &= "WHERE (1=1) " & vbCrLf
            ' Where_ follows WHERE (1=1) as in Select_All, but this method adds no ORDER BY, so
            ' row order is not defined.
            sqlQuery &= Where_ & vbCrLf
            sqlQuery &= vbCrLf

            sqlConn.Open()
            SqlComm.Connection = sqlConn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text

            SqlComm.CommandText = sqlQuery

            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID_To", WH_Warehouse_ID_To_)
                ' The type filter is fixed to the Shipment_LeasingWarehouse enum value and cannot
                ' be chosen by the caller.
                .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", Enums.WH_Fix_OutputDocHType.Shipment_LeasingWarehouse)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            sqlDA.SelectCommand = SqlComm
            sqlDA.Fill(ds)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number() & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
            Throw
        Finally
            SqlComm.Dispose()
            sqlDA.Dispose()

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function
#End Region


#Region "CanEdit & CanDelete"

    ''' <summary>
    ''' Returns True when the header exists and may be edited. It fails when the row is missing, or
    ''' when the application setting forbids editing automatic headers and this header is automatic.
    ''' On failure the reason is left in PublicVariables.Err_.ErrDesc and shown only when
    ''' IsShowErrMsg_ is True. An exception from Select_By_RowID propagates out of this method.
    ''' </summary>
    Public Function CanEdit( _
  ByVal RowID_ As Long _
, ByVal IsShowErrMsg_ As Boolean _
) As Boolean
        Dim flag_ As Boolean = False
        ' Clears Err_ first so that any error text left afterwards comes from this check.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID is used only for its row count; an empty table means the RowID is gone,
        ' and the method jumps to Exit_Line with flag_ still False.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Exit_Line
        End If


#Region "CHECK IsAutomatic"


        Dim GN_AppSetting_Obj As New General.GN_AppSetting

        ' AndAlso means Get_IsAutomatic is queried only when the setting disallows editing
        ' automatic headers; when the setting allows it, the automatic flag is never read.
        If Not GN_AppSetting_Obj.Get_WH_IsCanEdit_Auto_OutputDocH AndAlso Me.Get_IsAutomatic(RowID_) Then
            PublicVariables.Err_.ErrDesc = "این حواله بصورت اتوماتیک توسط سایر سیستمها ایجاد شده است، امکان ویرایش وجود ندارد"
            GoTo Exit_Line
        End If
#End Region


        flag_ = True
' Both failure branches jump here with flag_ False, and success falls through with flag_ True, so
' the message is shown only on failure and only when IsShowErrMsg_ is set.
Exit_Line:
        If flag_ = False Then
            If IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End If
        Return flag_
    End Function


    ''' <summary>
    ''' Mirror of CanEdit for deletion, using the delete setting Get_WH_IsCanDelete_Auto_OutputDocH
    ''' instead of the edit setting. It returns True only when the row exists and, where that
    ''' setting forbids it, the header is not automatic. Err_ is cleared first and holds the reason
    ''' on failure.
    ''' </summary>
    Public Function CanDelete( _
               ByVal RowID_ As Long _
             , ByVal IsShowErrMsg_ As Boolean _
             ) As Boolean
        Dim flag_ As Boolean = False
        PublicVariables.Err_.ClearErr()


        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo Exit_Line
        End If


#Region "CHECK IsAutomatic"


        Dim GN_AppSetting_Obj As New General.GN_AppSetting

        ' As in CanEdit, a failed Get_IsAutomatic returns True, so an unreadable flag blocks
        ' deletion whenever the setting disallows deleting automatic headers.
        If Not GN_AppSetting_Obj.Get_WH_IsCanDelete_Auto_OutputDocH AndAlso Me.Get_IsAutomatic(RowID_) Then
            PublicVariables.Err_.ErrDesc = "این حواله بصورت اتوماتیک توسط سایر سیستمها ایجاد شده است، امکان حذف وجود ندارد"
            GoTo Exit_Line
        End If
#End Region


        flag_ = True
Exit_Line:
        If flag_ = False Then
            If IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End If
        ' True only when both checks passed; this method does not delete anything itself, Delete_
        ' does.
        Return flag_

    End Function

#End Region


#End Region

#End Region

End Class
End Namespace
