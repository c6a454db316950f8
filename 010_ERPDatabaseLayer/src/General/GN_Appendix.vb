Namespace General
Public Class GN_Appendix
    ''' <summary>
    ''' Column-name constants for the GN_Appendix table. TableName_ is passed to SQL_Builder by
    ''' Delete_ and Select_By_RowID. RowID, GN_Fix_AppendixType_ID and DocumentID are used as column
    ''' keys in the Delete_ overloads, and BinaryData names the column GetImage reads back from its
    ''' DataRow.
    ''' </summary>
    Public Const TableName_ As String = "GN_Appendix"
    Public Const [RowID] As String = "RowID"
    Public Const [GN_Company_ID] As String = "GN_Company_ID"
    Public Const [GN_Fix_AppendixType_ID] As String = "GN_Fix_AppendixType_ID"
    Public Const [DocumentID] As String = "DocumentID"
    Public Const [BinaryData] As String = "BinaryData"
    Public Const [SaveMode] As String = "SaveMode"
    Public Const [HardDiskPath] As String = "HardDiskPath"
    Public Const [RowDesc] As String = "RowDesc"
    Public Const [InsertedBy] As String = "InsertedBy"
    Public Const [UpdatedBy] As String = "UpdatedBy"
    Public Const [FDateInsert] As String = "FDateInsert"
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"

    ''' <summary>
    ''' Every write method (inserts, updates, deletes) runs on this transaction and the Connection
    ''' below. The three read methods ignore both and open their own connection from
    ''' PublicVariables.CnString.
    ''' </summary>
    Public Property [Transaction]() As SqlClient.SqlTransaction
        Get
            Return [Transaction_]
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            [Transaction_] = Value
        End Set
    End Property
    Public Property [Connection]() As SqlClient.SqlConnection
        Get
            Return [Connection_]
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            [Connection_] = Value
        End Set
    End Property
    '*****************************************************************************
    Private [Transaction_] As SqlClient.SqlTransaction
    Private [Connection_] As SqlClient.SqlConnection
    '*****************************************************************************
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        [Transaction_] = _Transaction
        [Connection_] = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so the properties must be set before any
    ''' write method is called. Without a connection, ExecuteNonQuery throws
    ''' InvalidOperationException, which is not a SqlException and so escapes every write method
    ''' except INSERT_INTO_SELECT_FROM.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Inserts one attachment whose bytes live in the BinaryData column, tagged SaveMode
    ''' "Database". The company, the user and the Farsi date and time stamps come from global state,
    ''' not from the arguments. A SqlException is shown to the user and turned into a False result;
    ''' other exceptions propagate to the caller.
    ''' </summary>
    Public Function Insert_(ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType, ByVal DocumentID_ As Long, ByVal BinaryData_ As Byte(), ByVal RowDesc_ As String, ByVal FileExtension_ As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim Insert_Command As New SqlClient.SqlCommand
        Try
            ' Reading RowID from CurrentCompanyInfo_ and CurrentUserInfo_ requires both to be set.
            ' If either is Nothing, the NullReferenceException is not caught here.
            Dim _GN_Company_ID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            'Hard Coded Part
            Dim SQL__ As String = ""
            SQL__ &= "INSERT INTO GN_Appendix" & ControlChars.NewLine
            ' Only these ten columns are written. RowID, the update columns, HardDiskPath, the
            ' server time and RowUpdateVersion are left to the table's own defaults.
            SQL__ &= "(GN_Company_ID, GN_Fix_AppendixType_ID, DocumentID, BinaryData ,FileExtension ,SaveMode, RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & ControlChars.NewLine
            SQL__ &= "VALUES" & ControlChars.NewLine
            SQL__ &= "(@GN_Company_ID, @GN_Fix_AppendixType_ID, @DocumentID, @BinaryData ,@FileExtension ,@SaveMode,  @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & ControlChars.NewLine
            SQL__ &= "" & ControlChars.NewLine
            ''*****
            Insert_Command.Connection = [Connection_]
            Insert_Command.Transaction = [Transaction_]
            Insert_Command.CommandType = CommandType.Text
            Insert_Command.CommandText = SQL__
            ' Parameters are matched to the SQL by name, so the order of the AddWithValue calls
            ' need not follow the column list. An argument passed as Nothing becomes a parameter
            ' with no value, which SQL Server rejects as not supplied, and the call then returns
            ' False.
            With Insert_Command
                .Parameters.AddWithValue("@GN_Company_ID", _GN_Company_ID)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID", GN_Fix_AppendixType_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                .Parameters.AddWithValue("@FDateInsert", _FDateInsert)
                .Parameters.AddWithValue("@FTimeInsert", _FTimeInsert)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                ' This literal must stay spelled "Database" because Update_SaveMode compares
                ' against the same word (trimmed, case-insensitive) to decide which storage column
                ' to clear.
                .Parameters.AddWithValue("@SaveMode", "Database")
            End With
            ' ExecuteNonQuery reports affected rows, so a single successful insert yields 1 and
            ' the method returns True.
            If Insert_Command.ExecuteNonQuery() > 0 Then
                functionReturnValue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            ' The exception is swallowed after the message. The caller learns of the failure only
            ' through the False return and must still roll back its transaction itself.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            Insert_Command.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Records an attachment stored on disk rather than in the table: BinaryData is not in the
    ''' column list, and SaveMode is "Hard Disk" with the given path. No file is written here; only
    ''' the path and extension are saved, so the file must be placed at HardDiskPath_ by other code.
    ''' </summary>
    Public Function Insert_2_(ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType, ByVal DocumentID_ As Long, ByVal RowDesc_ As String, ByVal FileExtension_ As String, ByVal HardDiskPath_ As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim Insert_Command As New SqlClient.SqlCommand
        Try
            Dim _GN_Company_ID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            'Hard Coded Part
            Dim SQL__ As String = ""
            SQL__ &= "INSERT INTO GN_Appendix" & ControlChars.NewLine
            SQL__ &= "(GN_Company_ID, GN_Fix_AppendixType_ID, DocumentID, FileExtension , SaveMode, HardDiskPath,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & ControlChars.NewLine
            SQL__ &= "VALUES" & ControlChars.NewLine
            SQL__ &= "(@GN_Company_ID, @GN_Fix_AppendixType_ID, @DocumentID, @FileExtension , @SaveMode, @HardDiskPath, @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & ControlChars.NewLine
            SQL__ &= "" & ControlChars.NewLine
            ''*****
            Insert_Command.Connection = [Connection_]
            Insert_Command.Transaction = [Transaction_]
            Insert_Command.CommandType = CommandType.Text
            Insert_Command.CommandText = SQL__
            With Insert_Command
                .Parameters.AddWithValue("@GN_Company_ID", _GN_Company_ID)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID", GN_Fix_AppendixType_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                .Parameters.AddWithValue("@FDateInsert", _FDateInsert)
                .Parameters.AddWithValue("@FTimeInsert", _FTimeInsert)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                ' "Hard Disk", with its space, is the second value Update_SaveMode recognises. A
                ' different spelling would not match that method's branch that clears BinaryData.
                .Parameters.AddWithValue("@SaveMode", "Hard Disk")
                .Parameters.AddWithValue("@HardDiskPath", HardDiskPath_)
            End With
            If Insert_Command.ExecuteNonQuery() > 0 Then
                functionReturnValue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            Insert_Command.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Copies every appendix row of one (type, document) pair in the current company onto another
    ''' pair, in a single INSERT ... SELECT. For example, source type 3 / document 120 with three
    ''' rows, target type 3 / document 450, produces three new rows for 450 with identical data.
    ''' Types arrive as Integer here, not as the enum the other methods take.
    ''' </summary>
    Public Function INSERT_INTO_SELECT_FROM(ByVal GN_Fix_AppendixType_ID_SELECT_ As Integer, ByVal DocumentID_SELECT_ As Long, ByVal GN_Fix_AppendixType_ID_INSERT_ As Integer, ByVal DocumentID_INSERT_ As Long) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim Insert_Command_ As New SqlClient.SqlCommand
        Try
            '*****
            Dim SQL_ As String = ""
            SQL_ &= "INSERT INTO GN_Appendix" & ControlChars.NewLine
            ' Apart from the two replaced key values, all listed columns are carried over
            ' unchanged, including the original InsertedBy, dates, RowUpdateVersion,
            ' UniqueIdentifierValue, SaveMode and HardDiskPath. Copied disk-mode rows therefore
            ' point at the same file path as their source.
            SQL_ &= "(GN_Company_ID, GN_Fix_AppendixType_ID, DocumentID, BinaryData, FileExtension, RowDesc, " & ControlChars.NewLine
            SQL_ &= "InsertedBy, UpdatedBy, FDateInsert, FDateUpdate, FTimeInsert, FTimeUpdate, " & ControlChars.NewLine
            SQL_ &= "InsertServerDateTime, UpdateServerDateTime, RowUpdateVersion, UniqueIdentifierValue, SaveMode, HardDiskPath)" & ControlChars.NewLine
            SQL_ &= "SELECT " & ControlChars.NewLine
            SQL_ &= "GN_Company_ID, @GN_Fix_AppendixType_ID_INSERT, @DocumentID_INSERT, BinaryData, FileExtension, RowDesc, " & ControlChars.NewLine
            SQL_ &= "InsertedBy, UpdatedBy, FDateInsert, FDateUpdate, FTimeInsert, FTimeUpdate, " & ControlChars.NewLine
            SQL_ &= "InsertServerDateTime, UpdateServerDateTime, RowUpdateVersion, UniqueIdentifierValue, SaveMode, HardDiskPath" & ControlChars.NewLine
            SQL_ &= "FROM GN_Appendix" & ControlChars.NewLine
            SQL_ &= "WHERE (GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            SQL_ &= "AND (GN_Fix_AppendixType_ID = @GN_Fix_AppendixType_ID_SELECT)" & ControlChars.NewLine
            SQL_ &= "AND (DocumentID = @DocumentID_SELECT)" & ControlChars.NewLine
            '*****
            Insert_Command_.CommandTimeout = 300
            Insert_Command_.Connection = [Connection_]
            Insert_Command_.Transaction = [Transaction_]
            Insert_Command_.CommandType = CommandType.Text
            Insert_Command_.CommandText = SQL_
            With Insert_Command_
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID_SELECT", GN_Fix_AppendixType_ID_SELECT_)
                .Parameters.AddWithValue("@DocumentID_SELECT", DocumentID_SELECT_)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID_INSERT", GN_Fix_AppendixType_ID_INSERT_)
                .Parameters.AddWithValue("@DocumentID_INSERT", DocumentID_INSERT_)
            End With
            ' The affected-row count is not checked. The result is True even when the source pair
            ' has no rows and nothing is copied.
            Insert_Command_.ExecuteNonQuery()
            functionReturnValue = True
        Catch ex As SqlClient.SqlException
            ' Unlike the other methods, this one shows no message. It records the failure in
            ' PublicVariables.Err_ for the caller to read after a False result.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                ' ErrNumber is built as the VB Err.Number, a slash, then the SqlException's
                ' ErrorCode.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
            End With
        Finally
            Insert_Command_.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Changes only the description of one row and stamps the update audit columns.
    ''' UpdateServerDateTime comes from the server clock through GETDATE(), while the date and time
    ''' strings come from the client. RowUpdateVersion is raised by one in the same statement, e.g.
    ''' 4 becomes 5.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowDesc_ As String) As Boolean
        Dim Functionreturnvalue As Boolean = False
        Dim Update_Command_ As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim [_FDateUpdate] As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim [_FTimeUpdate] As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            '*****
            Dim SQL_ As String = ""
            SQL_ &= "UPDATE GN_Appendix" + ControlChars.NewLine
            SQL_ &= "SET " + ControlChars.NewLine
            SQL_ &= "RowDesc = @RowDesc" + ControlChars.NewLine
            SQL_ &= ",UpdatedBy = @UpdatedBy" + ControlChars.NewLine
            SQL_ &= ",FDateUpdate = @FDateUpdate" + ControlChars.NewLine
            SQL_ &= ",FTimeUpdate = @FTimeUpdate" + ControlChars.NewLine
            SQL_ &= ",UpdateServerDateTime = GETDATE()" + ControlChars.NewLine
            SQL_ &= ",RowUpdateVersion = (RowUpdateVersion + 1)" + ControlChars.NewLine
            SQL_ &= "WHERE (RowID = @RowID)" + ControlChars.NewLine
            SQL_ &= "" + ControlChars.NewLine
            '*****
            Update_Command_.Connection = [Connection_]
            Update_Command_.Transaction = [Transaction_]
            Update_Command_.CommandType = CommandType.Text
            Update_Command_.CommandText = SQL_
            With Update_Command_
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@UpdatedBy", UpdatedBy_)
                .Parameters.AddWithValue("@FDateUpdate", [_FDateUpdate])
                .Parameters.AddWithValue("@FTimeUpdate", [_FTimeUpdate])
            End With
            ' A RowID that matches no row updates nothing and yields False without any message,
            ' because no exception is raised.
            If Update_Command_.ExecuteNonQuery() > 0 Then
                Functionreturnvalue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            Update_Command_.Dispose()
        End Try
Leave_Function:
        Return Functionreturnvalue
    End Function
    ''' <summary>
    ''' Rewrites only the disk path and file extension of one row. SaveMode, BinaryData, the audit
    ''' columns and RowUpdateVersion are left as they are. Switching the storage mode and clearing
    ''' the other storage column is done by Update_SaveMode.
    ''' </summary>
    Public Function Update_HardDiskPath(ByVal RowID_ As Long, ByVal FileExtension_ As String, ByVal HardDiskPath_ As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim UpdateCommand As New SqlClient.SqlCommand
        Try
            Dim _UpdatedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            '*****
            Dim SQL__ As String = ""
            SQL__ &= "UPDATE GN_Appendix" & ControlChars.NewLine
            SQL__ &= "SET " & ControlChars.NewLine
            SQL__ &= "HardDiskPath = @HardDiskPath" & ControlChars.NewLine
            SQL__ &= ",FileExtension = @FileExtension" & ControlChars.NewLine
            SQL__ &= "WHERE (RowID = @RowID)" & ControlChars.NewLine
            SQL__ &= "" & ControlChars.NewLine
            '*****
            UpdateCommand.Connection = [Connection_]
            UpdateCommand.Transaction = [Transaction_]
            UpdateCommand.CommandType = CommandType.Text
            UpdateCommand.CommandText = SQL__
            With UpdateCommand
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@HardDiskPath", HardDiskPath_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With
            If UpdateCommand.ExecuteNonQuery() > 0 Then
                functionReturnValue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            UpdateCommand.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Sets SaveMode and clears the storage column the new mode no longer uses: "Database" nulls
    ''' HardDiskPath, "Hard Disk" nulls BinaryData. Because the bytes are discarded in the same
    ''' statement, any data needed from BinaryData, for example through GetImage, must be read
    ''' before switching to "Hard Disk".
    ''' </summary>
    Public Function Update_SaveMode(ByVal RowID_ As Long, ByVal SaveMode_ As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim UpdateCommand As New SqlClient.SqlCommand
        Try
            ' A blank or whitespace-only value falls back to "Database". Passing Nothing instead
            ' throws NullReferenceException at .Trim, which is outside the SqlException catch.
            If SaveMode_.Trim.Length = 0 Then SaveMode_ = "Database"
            Dim _UpdatedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim SQL__ As String = ""
            SQL__ &= "UPDATE GN_Appendix" & ControlChars.NewLine
            SQL__ &= "SET " & ControlChars.NewLine
            SQL__ &= "SaveMode = @SaveMode" & ControlChars.NewLine
            ' The comparison uses the trimmed, lower-cased text, so "  HARD DISK " takes the
            ' second branch. Any other value matches neither case: it is stored but no column is
            ' cleared.
            Select Case SaveMode_.Trim.ToLower
                Case "Database".ToLower
                    SQL__ &= ",HardDiskPath = null" & ControlChars.NewLine
                Case "Hard Disk".ToLower
                    SQL__ &= ",BinaryData = null" & ControlChars.NewLine
            End Select
            SQL__ &= "WHERE (RowID = @RowID)" & ControlChars.NewLine
            SQL__ &= "" & ControlChars.NewLine
            UpdateCommand.Connection = [Connection_]
            UpdateCommand.Transaction = [Transaction_]
            UpdateCommand.CommandType = CommandType.Text
            UpdateCommand.CommandText = SQL__
            With UpdateCommand
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The parameter receives SaveMode_ as passed, not the trimmed and lower-cased form
                ' used for the match. "  HARD DISK " is therefore stored with its spaces and
                ' capitals.
                .Parameters.AddWithValue("@SaveMode", SaveMode_)
            End With
            If UpdateCommand.ExecuteNonQuery() > 0 Then
                functionReturnValue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            UpdateCommand.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Replaces the stored bytes and extension of one row. SaveMode, HardDiskPath and the audit
    ''' columns are untouched, so a row in "Hard Disk" mode keeps that mode until Update_SaveMode is
    ''' called.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Long, ByVal BinaryData_ As Byte(), ByVal FileExtension_ As String) As Boolean
        Dim functionReturnValue As Boolean = False
        Dim UpdateCommand As New SqlClient.SqlCommand
        Try
            Dim SQL__ As String = ""
            SQL__ &= "UPDATE GN_Appendix" & ControlChars.NewLine
            SQL__ &= "SET BinaryData = @BinaryData" & ControlChars.NewLine
            SQL__ &= ",FileExtension = @FileExtension" & ControlChars.NewLine
            SQL__ &= "WHERE (RowID = @RowID)" & ControlChars.NewLine
            SQL__ &= "" & ControlChars.NewLine
            UpdateCommand.Connection = [Connection_]
            UpdateCommand.Transaction = [Transaction_]
            UpdateCommand.CommandType = CommandType.Text
            UpdateCommand.CommandText = SQL__
            With UpdateCommand
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With
            If UpdateCommand.ExecuteNonQuery() > 0 Then
                functionReturnValue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            UpdateCommand.Dispose()
        End Try
Leave_Function:
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Deletes a single row by its key. The column-name array and the value array are paired by
    ''' position when handed to SQL_Builder.Build_Delete_Command.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Functionreturnvalue As Boolean = False
        Dim Delete_Command As New SqlClient.SqlCommand
        Try
            ' The command built by SQL_Builder replaces the one created above. Connection and
            ' transaction are attached afterwards, so they must be set on this new object.
            Delete_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() {[RowID]}, New Object() {RowID_})
            Delete_Command.Connection = [Connection_]
            Delete_Command.Transaction = [Transaction_]
            ' Returns True only when a row was actually removed; an unknown RowID gives False
            ' without a message.
            If Delete_Command.ExecuteNonQuery() > 0 Then
                Functionreturnvalue = True
            End If
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            Delete_Command.Dispose()
        End Try
Leave_Function:
        Return Functionreturnvalue
    End Function
    ''' <summary>
    ''' Deletes all attachments of one (type, document) pair. The unsuffixed names in the first
    ''' array are the column constants, and the underscore-suffixed ones in the second array are the
    ''' values, matched by position.
    ''' </summary>
    Public Function Delete_(ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType, ByVal DocumentID_ As Long) As Boolean
        Dim Functionreturnvalue As Boolean = False
        Dim Delete_Command As New SqlClient.SqlCommand
        Try
            Delete_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() {GN_Fix_AppendixType_ID, DocumentID}, New Object() {GN_Fix_AppendixType_ID_, DocumentID_})
            Delete_Command.Connection = [Connection_]
            Delete_Command.Transaction = [Transaction_]
            ' The row count is ignored, so the result is True whether zero, one or many rows were
            ' removed. A False result therefore means only that a SqlException occurred.
            Delete_Command.ExecuteNonQuery()
            Functionreturnvalue = True
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            Delete_Command.Dispose()
        End Try
Leave_Function:
        Return Functionreturnvalue
    End Function

    ''' <summary>
    ''' Reads every column of one row on a fresh connection outside the shared transaction, so rows
    ''' the caller has written but not committed cannot be seen here. An unknown RowID returns a
    ''' table with zero rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim SQLConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLCommand As New SqlClient.SqlCommand
        Try
            SQLConnection.Open()
            SQLCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SQLCommand.Connection = SQLConnection
            SQLCommand.Parameters.AddWithValue("@RowID", RowID_)
            DataAdapter.SelectCommand = SQLCommand
            DataAdapter.Fill(ds)
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            SQLCommand.Dispose()
            DataAdapter.Dispose()
            ' The private connection is closed here on both success and error; disposing the
            ' command and adapter does not close it.
            If SQLConnection.State = ConnectionState.Open Then SQLConnection.Close()
        End Try
Leave_Function:
        ' Tables.Count is 0 only when Fill never completed, for example after a SqlException. The
        ' caller then gets an empty DataTable with no columns instead of Nothing.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the attachments of one (type, document) pair in the current company, adding the
    ''' inserting and updating users' names. Where_ is raw SQL appended after "WHERE (1=1)", so it
    ''' must start with AND, e.g. "AND SaveMode = 'Database'". An empty string adds no filter.
    ''' </summary>
    Public Function Select_All(ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType, ByVal DocumentID_ As Long, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim SQLConnection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLCommand As New SqlClient.SqlCommand
        Try

            Dim strSQL As String = ""
            strSQL &= "SELECT A.*" & ControlChars.NewLine
            strSQL &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
            strSQL &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
            strSQL &= "FROM GN_Appendix A " & ControlChars.NewLine
            ' LEFT JOIN keeps appendix rows whose InsertedBy or UpdatedBy has no matching
            ' SC_UserInfo row. Their InsertedBy_N or UpdatedBy_N is then NULL, and UpdatedBy_N is
            ' NULL for rows never updated through Update_.
            strSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
            strSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
            strSQL &= "WHERE (1=1)" & ControlChars.NewLine
            strSQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "AND (A.GN_Fix_AppendixType_ID = @GN_Fix_AppendixType_ID)" & ControlChars.NewLine
            strSQL &= "AND (A.DocumentID = @DocumentID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine
            ''*****
            Dim SQL As String = ""
            ' READ UNCOMMITTED lets this read include rows from transactions that have not
            ' committed yet, including the caller's own pending inserts, without waiting on their
            ' locks.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            SQL &= "SELECT * FROM " & ControlChars.NewLine
            ' Wrapping the joined query as derived table Q lets Where_ filter on the alias columns
            ' InsertedBy_N and UpdatedBy_N as well as the table's own columns, without the A.
            ' prefix.
            SQL &= "(" & strSQL & ")Q" & ControlChars.NewLine
            SQL &= "WHERE (1=1) " & ControlChars.NewLine
            SQL &= Where_ & ControlChars.NewLine
            SQL &= "" & ControlChars.NewLine
            SQLConnection.Open()
            SQLCommand.Connection = SQLConnection
            SQLCommand.CommandType = CommandType.Text
            SQLCommand.CommandText = SQL
            With SQLCommand
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID", GN_Fix_AppendixType_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)
            End With
            DataAdapter.SelectCommand = SQLCommand
            DataAdapter.Fill(ds)
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            SQLCommand.Dispose()
            DataAdapter.Dispose()
            If SQLConnection.State = ConnectionState.Open Then SQLConnection.Close()
        End Try
Leave_Function:
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Loads the BinaryData of one row into a MemoryStream positioned at 0. A missing row, a NULL
    ''' BinaryData (as after Update_SaveMode switches to "Hard Disk") or a SqlException all yield
    ''' the same empty stream, so a zero Length does not tell the caller which case occurred.
    ''' </summary>
    Public Function GetImage(ByVal RowID_ As Long) As System.IO.MemoryStream
        Dim sqlcon As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim ImageMemoryStream As New System.IO.MemoryStream
        Try
            ''**** GetImage
            sqlcon.Open()
            Dim SqlDa As New SqlClient.SqlDataAdapter("SELECT BinaryData FROM GN_Appendix WHERE RowID = @RowID", sqlcon)
            SqlDa.SelectCommand.CommandType = CommandType.Text
            SqlDa.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)
            Dim Ds As New DataSet
            SqlDa.Fill(Ds)
            ' AndAlso keeps Rows(0) from being read when the query found no row. The IsDBNull test
            ' prevents casting DBNull to a Byte array.
            If Ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(Ds.Tables(0).Rows(0).Item(BinaryData)) Then
                Dim Bytes() As Byte = Ds.Tables(0).Rows(0).Item(BinaryData)
                ' The stream wraps the fetched array directly, so it can be read from the start
                ' but cannot grow.
                ImageMemoryStream = New System.IO.MemoryStream(Bytes)
            End If
            sqlcon.Close()
            ''****
        Catch SQL_Exception As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SQL_Exception))
        Finally
            ' Closes the connection only when the explicit Close above was skipped by an
            ' exception; on the normal path it is already closed.
            If sqlcon.State = ConnectionState.Open Then sqlcon.Close()
        End Try
Leave_Function:
        Return ImageMemoryStream
    End Function

End Class
End Namespace
