' Reads and writes customer photo rows (image bytes, file extension, description and audit stamps)
' in the BN_Customer_Photo table of the file database. Insert_, Update_BinaryData and Delete_ run
' on the Connection and Transaction held by the instance, so the caller opens that connection and
' commits or rolls back. The read methods open their own connection from
' PublicVariables.CnStringFileDB and close it before returning. No data method rethrows: each
' records the error in PublicVariables.Err_ and returns False, -1, an empty string, an empty table
' or an empty stream. GetImage chains two queries: Get_RowID_By_BN_Customer_ID first, then a read
' of BinaryData for that RowID.
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common

Namespace ERPFileDB
''' <summary>
''' Holds the table's column names as constants and shares one caller-owned connection and
''' transaction across the write methods.
''' </summary>
Public Class BN_Customer_Photo

#Region "Constants"
    'Class Full Name
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.ERPFileDB.BN_Customer_Photo."
    'Table Name
    Public Const TableName_ As String = "BN_Customer_Photo"
    'Columns
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Customer key; the lookup methods filter on this column rather than on RowID.
    ''' </summary>
    Public Const BN_Customer_ID As String = "BN_Customer_ID"
    ''' <summary>
    ''' Image bytes; GetImage returns them wrapped in a MemoryStream.
    ''' </summary>
    Public Const BinaryData As String = "BinaryData"
    ''' <summary>
    ''' Stored beside the bytes so callers can tell the image format, read back through
    ''' Get_FileExtension_By_BN_Customer_ID.
    ''' </summary>
    Public Const FileExtension As String = "FileExtension"
    ''' <summary>
    ''' Free description written only by Insert_; Update_BinaryData leaves it unchanged.
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"
    'FarsiInfo
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' The user stamp for updates; Insert_ fills InsertedBy and Update_BinaryData fills this one.
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"
    ''' <summary>
    ''' The insert date comes from FarsiDate.strFarsiDate and is stored as a string, not a SQL date.
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"
    ''' <summary>
    ''' The update date is set only by Update_BinaryData, using the same string form.
    ''' </summary>
    Public Const FDateUpdate As String = "FDateUpdate"
    ''' <summary>
    ''' The insert time comes from MyFormatTime and is stored as a string.
    ''' </summary>
    Public Const FTimeInsert As String = "FTimeInsert"
    ''' <summary>
    ''' The update time is set only by Update_BinaryData.
    ''' </summary>
    Public Const FTimeUpdate As String = "FTimeUpdate"
    'ServerDateTime
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    ''' <summary>
    ''' Update_BinaryData sets this column from the server clock with GETDATE(), not from the
    ''' client.
    ''' </summary>
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Update_BinaryData raises this counter by one on each successful update.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Used by Insert_, Update_BinaryData and Delete_ only; the read methods ignore it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Exposed so a caller can join these writes to a transaction it controls.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            ' Returns the transaction shared by Insert_, Update_BinaryData and Delete_.
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            ' Must belong to the same connection as Connection when both are set, or the write
            ' commands fail.
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Owned by the caller; this class never opens, closes or disposes it.
    ''' </summary>
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Exposed so the caller can provide an already open connection for the write methods.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            ' Returns the connection used by Insert_, Update_BinaryData and Delete_.
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            ' Only the write methods use it; the read methods create their own connections.
            Connection_ = Value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Binds the instance to the caller's transaction and connection for every later write.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Stored as given; Nothing is allowed and means the writes run outside a transaction.
        Transaction_ = _Transaction
        ' The connection must already be open before a write method runs.
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; set them before calling a write method,
    ''' otherwise only the read methods work.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' Returns True only when the INSERT reports at least one affected row; any exception yields
    ''' False, with details in PublicVariables.Err_.
    ''' </summary>
    Public Function Insert_(ByVal BN_Customer_ID_ As Int64, _
                            ByVal BinaryData_() As Byte, _
                            ByVal RowDesc_ As String, _
                            ByVal FileExtension_ As String) As Boolean

        ' The False default stays in place when an exception skips the assignment below.
        Insert_ = False
        ' The command is created outside the Try so the Finally block can dispose it.
        Dim Cmd As New SqlCommand
        Try
            ' The current user's RowID is narrowed to Integer; a value above the Int32 range
            ' raises an error, which the general catch records.
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' Today's date from the FarsiDate helper, taken in its string form.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            ' The client-side time in the library's time format.
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The SQL text is built by concatenation, but every value reaches it as a parameter.
            Dim SQLstr As String = ""

            'Modifications_____________________________________________
            SQLstr &= "INSERT INTO BN_Customer_Photo" & ControlChars.CrLf
            ' RowID and the update and server-time columns are left out, so the table supplies
            ' their values.
            SQLstr &= "(BN_Customer_ID, BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & ControlChars.CrLf
            ' The VALUES placeholders must match, one for one, the parameter names added below.
            SQLstr &= "VALUES" & ControlChars.CrLf
            ' Each placeholder gets its value from a named parameter set later in this method.
            SQLstr &= "(@BN_Customer_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & ControlChars.CrLf
            ' Appends an empty line, which does not change the command.
            SQLstr &= "" & ControlChars.CrLf

            ' Uses the caller's connection, so it has to be open already.
            Cmd.Connection = Connection_
            ' Joins the caller's transaction, so the row is kept only when the caller commits.
            Cmd.Transaction = Transaction_
            ' The command runs as plain SQL text, not as a stored procedure.
            Cmd.CommandType = CommandType.Text
            ' Sets the INSERT text built above.
            Cmd.CommandText = SQLstr

            ' SqlClient binds parameters by name, so the order here need not follow the column
            ' list.
            With Cmd
                ' The customer key is passed as a 64-bit integer.
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                ' The byte array is inferred as a varbinary parameter.
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                ' The user id comes from the value computed above.
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                ' The date string is sent exactly as FarsiDate returned it.
                .Parameters.AddWithValue("@FDateInsert", FDateInsert_)
                .Parameters.AddWithValue("@FTimeInsert", FTimeInsert_)
                ' Added last, but bound by name to @FileExtension.
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With


            ' An INSERT…VALUES of one row reports 1 here on success.
            If Cmd.ExecuteNonQuery() > 0 Then
                ' True is set only after the row count check passes.
                Insert_ = True
            End If

        Catch SqlExc As SqlException
            ' SQL errors record the server message and a number of the form "VB error
            ' number/ErrorCode".
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                ' For example, a VB error number of 5 and an ErrorCode of -2146232060 give
                ' "5/-2146232060".
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this class and method name.
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Exc As Exception
            ' Other errors are taken from the VB Err object, which the catch fills from the
            ' exception.
            With PublicVariables.Err_
                ' The message comes from the Err object, not from Exc.
                .ErrDesc = Err.Description
                ' Only the Err number is kept here, with no ErrorCode part.
                .ErrNumber = Err.Number
                ' Uses the same routine tag as the SQL branch.
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes only the command; the caller's connection stays open.
            Cmd.Dispose()
        End Try

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Replaces the image and extension of the row with this RowID and stamps the update fields;
    ''' returns False when no row has that RowID or when an error occurs.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Int64, _
                                      ByVal BinaryData_() As Byte, _
                                      ByVal FileExtension_ As String) As Boolean

        ' The False default survives any exception.
        Update_BinaryData = False
        ' Created outside the Try so Finally can dispose it.
        Dim Cmd As New SqlCommand
        Try
            ' Uses the same narrowing of the user's RowID as Insert_.
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' The update date in the same string form as Insert_.
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            ' The update time in the same library format.
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Parameter values are never inlined into this text.
            Dim SQLstr As String = ""

            'Modifications_____________________________________________
            SQLstr &= "UPDATE BN_Customer_Photo" & ControlChars.CrLf
            ' Writes the new image bytes.
            SQLstr &= "SET BinaryData = @BinaryData" & ControlChars.CrLf
            ' Replaces the stored extension together with the bytes, so the two stay consistent.
            SQLstr &= ",FileExtension = @FileExtension" & ControlChars.CrLf
            ' Stamps the user who made the change.
            SQLstr &= ",UpdatedBy = @UpdatedBy" & ControlChars.CrLf
            ' Stamps the date of the change.
            SQLstr &= ",FDateUpdate = @FDateUpdate" & ControlChars.CrLf
            ' Stamps the time of the change.
            SQLstr &= ",FTimeUpdate = @FTimeUpdate" & ControlChars.CrLf
            ' Server time, so it can differ from the client-side FDateUpdate and FTimeUpdate.
            SQLstr &= ",UpdateServerDateTime = GETDATE()" & ControlChars.CrLf
            ' The increment happens inside the UPDATE itself, so a stored 3 becomes 4 even when
            ' two updates run close together.
            SQLstr &= ",RowUpdateVersion = (RowUpdateVersion + 1)" & ControlChars.CrLf
            ' Matches at most the one row with the given RowID.
            SQLstr &= "WHERE (RowID = @RowID)" & ControlChars.CrLf
            ' Appends an empty line, which does not change the command.
            SQLstr &= "" & ControlChars.CrLf


            ' Writes through the caller's open connection.
            Cmd.Connection = Connection_
            ' Joins the caller's transaction.
            Cmd.Transaction = Transaction_
            ' The command runs as plain SQL text.
            Cmd.CommandType = CommandType.Text
            ' Sets the UPDATE text built above.
            Cmd.CommandText = SQLstr

            ' All six placeholders in the SQL receive a value here.
            With Cmd
                ' Selects the row to change.
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The new image bytes.
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                ' The new file extension.
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                ' The user id computed above.
                .Parameters.AddWithValue("@UpdatedBy", UpdatedBy_)
                ' The update date string.
                .Parameters.AddWithValue("@FDateUpdate", FDateUpdate_)
                ' The update time string.
                .Parameters.AddWithValue("@FTimeUpdate", FTimeUpdate_)
            End With

            ' Zero rows means the RowID was not found, so the method returns False without any
            ' error entry.
            If Cmd.ExecuteNonQuery() > 0 Then
                ' True is set only when a row was changed.
                Update_BinaryData = True
            End If

        Catch SqlExc As SqlException
            ' Uses the same error recording as Insert_.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors from the Err object.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
        Finally
            ' Releases the command only; the connection stays open.
            Cmd.Dispose()
        End Try

    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by RowID through the shared SQL builder; returns True once the command runs without
    ''' an exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        ' The False default survives any exception.
        Delete_ = False
        ' Replaced by the builder's command below; Finally disposes whichever one Cmd holds.
        Dim Cmd As New SqlCommand
        Try
            ' The column array and value array are paired by position, so RowID is matched with
            ' RowID_.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(BN_Customer_Photo.TableName_, _
                                                    New Object() {BN_Customer_Photo.RowID}, _
                                                    New Object() {RowID_})
            ' Runs on the caller's connection.
            Cmd.Connection = Connection_
            ' Joins the caller's transaction.
            Cmd.Transaction = Transaction_
            ' The affected-row count is not checked.
            Cmd.ExecuteNonQuery()
            ' True even when no row had that RowID.
            Delete_ = True

        Catch SqlExc As SqlException
            ' Uses the same error recording as the other methods.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors from the Err object.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            ' Disposes the command the builder returned.
            Cmd.Dispose()
        End Try

    End Function

#End Region

#Region "Select"
    ''' <summary>
    ''' Returns every column of the row with this RowID as a DataTable, on a private connection
    ''' outside any Transaction set on this instance.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        ' Fill adds the result table to this DataSet.
        Dim Ds As New DataSet
        ' The adapter runs the SELECT command built below.
        Dim DataAdapter_ As New SqlDataAdapter
        ' A private connection from the file-database connection string.
        Dim Cn As New SqlConnection(PublicVariables.CnStringFileDB)
        ' Replaced by the builder's command below.
        Dim Cmd As New SqlCommand
        ' Both the connection and the query are set up inside the Try.
        Try
            ' The connection is opened here and closed in Finally.
            Cn.Open()
            ' The filter text is "RowID = @RowID", so the parameter added below must use exactly
            ' that name.
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(BN_Customer_Photo.TableName_, _
                                                 BN_Customer_Photo.RowID & " = @" & BN_Customer_Photo.RowID)
            ' Runs on the private connection.
            Cmd.Connection = Cn
            ' Supplies the value for the @RowID placeholder in the filter.
            Cmd.Parameters.AddWithValue("@" & BN_Customer_Photo.RowID, RowID_)

            ' Gives the adapter the built command.
            DataAdapter_.SelectCommand = Cmd
            ' A query with no matching row still adds one empty table.
            DataAdapter_.Fill(Ds)

        Catch SqlExc As SqlException
            ' Uses the same error recording as the other methods.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors from the Err object.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            ' Disposes the command.
            Cmd.Dispose()
            ' Disposes the adapter.
            DataAdapter_.Dispose()
            ' The connection is closed only if the Open call succeeded.
            If (Cn.State = ConnectionState.Open) Then
                ' Closes the private connection.
                Cn.Close()
            End If
        End Try

        ' No table exists only when the query failed before Fill, so callers never receive
        ' Nothing.
        If Ds.Tables.Count = 0 Then
            ' An empty table stands for a failed read.
            Return New DataTable()
        End If
        ' Returns the first table filled by the adapter.
        Return (Ds.Tables(0))

    End Function

#End Region

    ''' <summary>
    ''' Returns the customer's image bytes as a MemoryStream, or an empty stream when the customer
    ''' has no photo or any step fails.
    ''' </summary>
    Public Function GetImage(ByVal BN_Customer_ID_ As Int64) As System.IO.MemoryStream
        ' A private connection for the second query.
        Dim Cn As New SqlConnection(PublicVariables.CnStringFileDB)
        ' Set by the lookup below.
        Dim RowID_ As Int64
        ' The empty default returned on any failure.
        Dim Stream_ As New System.IO.MemoryStream()
        Try
            ' -1 when the customer has no photo row or the lookup failed.
            RowID_ = Get_RowID_By_BN_Customer_ID(BN_Customer_ID_)

            ' Holds the image bytes read below.
            Dim Photo_() As Byte
            ' The adapter for the BinaryData query.
            Dim DA As SqlDataAdapter
            ' The DataSet filled by that adapter.
            Dim DS As DataSet

            ' Opened here and closed after the read or in Finally.
            Cn.Open()
            ' Reads only BinaryData, not the full row.
            DA = New SqlDataAdapter("SELECT BinaryData FROM BN_Customer_Photo WHERE RowID = @RowID", Cn)
            ' The query runs as plain SQL text.
            DA.SelectCommand.CommandType = CommandType.Text
            ' With RowID_ = -1 the query returns no rows.
            DA.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)
            ' A fresh DataSet for this read.
            DS = New DataSet()
            ' Fills one table with the BinaryData column.
            DA.Fill(DS)

            ' With no row, Rows(0) throws; the general catch records it and the empty stream is
            ' returned.
            Photo_ = DS.Tables(0).Rows(0).Item(BinaryData)
            ' The stream wraps the byte array, and its position starts at 0.
            Stream_ = New System.IO.MemoryStream(Photo_)
            ' Closed on success, before Finally checks the state again.
            Cn.Close()
        Catch SqlExc As SqlException
            ' Uses the same error recording as the other methods.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors, including the missing-row case.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Finally
            ' Closes the connection if an error left it open.
            If (Cn.State = ConnectionState.Open) Then
                ' Closes the private connection.
                Cn.Close()
            End If
        End Try
        ' Either the wrapped image or the empty default.
        Return (Stream_)
    End Function

    ''' <summary>
    ''' Finds the photo RowID for a customer, or -1 when there is none or the query fails.
    ''' </summary>
    Public Function Get_RowID_By_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64) As Int64
        ' The -1 default survives any exception.
        Get_RowID_By_BN_Customer_ID = -1
        ' A private connection for this lookup.
        Dim Cn As New SqlConnection(PublicVariables.CnStringFileDB)
        ' Set to Nothing in Finally.
        Dim Cmd As New SqlCommand
        Try
            ' The SQL text built below.
            Dim SQLstr As String = ""

            'Modifications_____________________________________________
            SQLstr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            ' ExecuteScalar keeps only the first row; with several photos per customer and no
            ' ORDER BY, which RowID comes back is not fixed.
            SQLstr &= "SELECT A.RowID " & ControlChars.CrLf
            ' The A alias is used in the select list and the filter.
            SQLstr &= "FROM BN_Customer_Photo A" & ControlChars.CrLf
            ' Filters by customer rather than by RowID.
            SQLstr &= "WHERE (A.BN_Customer_ID = @BN_Customer_ID)" & ControlChars.CrLf
            ' Appends an empty line, which does not change the command.
            SQLstr &= "" & ControlChars.CrLf

            ' Opened here and closed in Finally.
            Cn.Open()
            ' Runs on the private connection.
            Cmd.Connection = Cn
            ' The timeout is in seconds, so this waits up to 2000 s.
            Cmd.CommandTimeout = 2000
            ' The command runs as plain SQL text.
            Cmd.CommandType = CommandType.Text
            ' Sets the SELECT text built above.
            Cmd.CommandText = SQLstr

            ' The customer key is passed as a 64-bit integer.
            Cmd.Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            ' ExecuteScalar returns Nothing when no row matches, and -1 is passed to
            ' GetNumericValue as the default.
            Get_RowID_By_BN_Customer_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))


        Catch SqlExc As SqlException
            ' Uses the same error recording as the other methods.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_Customer_ID"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors from the Err object.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_Customer_ID"
            End With
        Finally
            ' Clears the reference to the command.
            Cmd = Nothing
            ' The connection is closed only if it was opened.
            If (Cn.State = ConnectionState.Open) Then
                ' Closes the private connection.
                Cn.Close()
            End If
        End Try
        ' The found RowID or -1.
        Return (Get_RowID_By_BN_Customer_ID)
    End Function

    ''' <summary>
    ''' Reads the customer's stored file extension with the same read pattern as the RowID lookup,
    ''' returning "" when there is none or the query fails.
    ''' </summary>
    Public Function Get_FileExtension_By_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64) As String
        ' The "" default survives any exception.
        Get_FileExtension_By_BN_Customer_ID = ""
        ' A private connection for this lookup.
        Dim Cn As New SqlConnection(PublicVariables.CnStringFileDB)
        ' Set to Nothing in Finally.
        Dim Cmd As New SqlCommand
        Try
            ' The SQL text built below.
            Dim SQLstr As String = ""

            'Modifications_____________________________________________
            SQLstr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            ' Returns the first matching row's extension, which is not fixed when several rows
            ' match.
            SQLstr &= "SELECT A.FileExtension " & ControlChars.CrLf
            ' The A alias is used in the select list and the filter.
            SQLstr &= "FROM BN_Customer_Photo A" & ControlChars.CrLf
            ' Filters by customer rather than by RowID.
            SQLstr &= "WHERE (A.BN_Customer_ID = @BN_Customer_ID)" & ControlChars.CrLf
            ' Appends an empty line, which does not change the command.
            SQLstr &= "" & ControlChars.CrLf

            ' Opened here and closed in Finally.
            Cn.Open()
            ' Runs on the private connection.
            Cmd.Connection = Cn
            ' The same 2000-second timeout as the RowID lookup.
            Cmd.CommandTimeout = 2000
            ' The command runs as plain SQL text.
            Cmd.CommandType = CommandType.Text
            ' Sets the SELECT text built above.
            Cmd.CommandText = SQLstr

            ' The customer key is passed as a 64-bit integer.
            Cmd.Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            ' "" is passed to GetStringValue as the default for the no-row case.
            Get_FileExtension_By_BN_Customer_ID = WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar, "")


        Catch SqlExc As SqlException
            ' Uses the same error recording as the other methods.
            With PublicVariables.Err_
                ' The server message.
                .ErrDesc = SqlExc.Message
                ' The combined "VB error number/ErrorCode" value.
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_Customer_ID"
            End With
        Catch Exc As Exception
            ' Records non-SQL errors from the Err object.
            With PublicVariables.Err_
                ' The message from the Err object.
                .ErrDesc = Err.Description
                ' The number from the Err object.
                .ErrNumber = Err.Number
                ' Tags the error with this method name.
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_Customer_ID"
            End With
        Finally
            ' Clears the reference to the command.
            Cmd = Nothing
            ' The connection is closed only if it was opened.
            If (Cn.State = ConnectionState.Open) Then
                ' Closes the private connection.
                Cn.Close()
            End If
        End Try
        ' The found extension or "".
        Return (Get_FileExtension_By_BN_Customer_ID)
    End Function


End Class
End Namespace
