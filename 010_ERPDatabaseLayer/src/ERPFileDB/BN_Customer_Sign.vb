Imports ERP_Common.PublicVariables


Namespace ERPFileDB
    Public Class BN_Customer_Sign
        ''' <summary>
        ''' Joined with each method name into Err_.ErrRutine, so a recorded error names the routine
        ''' that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.ERPFileDB.BN_Customer_Sign."

        ''' <summary>
        ''' Table and column names as constants. Delete_, Select_By_RowID and GetImage use
        ''' TableName_, RowID and BinaryData to build queries or to index result rows. The
        ''' hand-written SQL in the other methods repeats the names literally, so a rename must
        ''' change both places.
        ''' </summary>
        Public Const TableName_ As String = "BN_Customer_Sign"
        Public Const RowID As String = "RowID"
        Public Const BN_Customer_ID As String = "BN_Customer_ID"
        Public Const BN_Account_ID As String = "BN_Account_ID"
        Public Const BinaryData As String = "BinaryData"
        Public Const FileExtension As String = "FileExtension"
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

        ''' <summary>
        ''' Insert_, Update_BinaryData and Delete_ run on this connection and transaction. The
        ''' caller must open the connection, and begin the transaction if one is used, before
        ''' calling them. The read methods ignore both and open their own connection from
        ''' CnStringFileDB.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
        Public Property Transaction As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property
        ''' <summary>
        ''' Takes the caller's transaction and connection. The parameterless overload leaves both
        ''' Nothing, so before calling the write methods they must be assigned through the
        ''' properties.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Adds one signature row for a customer and account. InsertedBy comes from
        ''' CurrentUserInfo_.RowID, and the insert date and time strings come from the library
        ''' helpers. Returns True only when ExecuteNonQuery reports at least one affected row. Any
        ''' exception is recorded in Err_ and not rethrown, so the caller sees only False.
        ''' </summary>
        Public Function Insert_(ByVal BN_Customer_ID_ As Int64, ByVal BN_Account_ID_ As Int64, ByVal BinaryData_ As Byte(), ByVal RowDesc_ As String, ByVal FileExtension_ As String) As Boolean
            Dim Result_ As Boolean = False

            Dim myCommand As New SqlClient.SqlCommand

            Try
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                Dim myText As String = ""
                ' The column list leaves out RowID, InsertServerDateTime, UpdateServerDateTime and
                ' RowUpdateVersion, so this statement supplies no values for them.
                myText &= "INSERT INTO BN_Customer_Sign" & vbCrLf
                myText &= "(BN_Customer_ID, BN_Account_ID,  BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & vbCrLf
                myText &= "VALUES" & vbCrLf
                myText &= "(@BN_Customer_ID, @BN_Account_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & vbCrLf
                myText &= "" & vbCrLf

                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = myText
                With myCommand
                    ' Parameters are added in a different order from the VALUES list. SqlClient
                    ' binds them by name, so the order does not matter, but every @name in the
                    ' text needs a matching entry.
                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                    .Parameters.AddWithValue("@BinaryData", BinaryData_)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    .Parameters.AddWithValue("@RowDesc", RowDesc_)
                    .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                    .Parameters.AddWithValue("@FDateInsert", FDateInsert_)
                    .Parameters.AddWithValue("@FTimeInsert", FTimeInsert_)
                    .Parameters.AddWithValue("@FileExtension", FileExtension_)
                End With

                If (myCommand.ExecuteNonQuery() > 0) Then
                    Result_ = True
                End If
            Catch sqlExp As SqlClient.SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                myCommand.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Replaces the image bytes and extension of the row with RowID_, and stamps the updater
        ''' and the update date and time. Returns False when no row has that RowID (zero rows
        ''' affected) or when an exception was recorded in Err_.
        ''' </summary>
        Public Function Update_BinaryData(ByVal RowID_ As Int64, ByVal BinaryData_ As Byte(), ByVal FileExtension_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim sqlComm As New SqlClient.SqlCommand

            Try
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                Dim myText As String = ""
                myText &= "UPDATE BN_Customer_Sign" & vbCrLf
                myText &= "SET BinaryData = @BinaryData" & vbCrLf
                myText &= ",FileExtension = @FileExtension" & vbCrLf
                myText &= ",UpdatedBy = @UpdatedBy" & vbCrLf
                myText &= ",FDateUpdate = @FDateUpdate" & vbCrLf
                myText &= ",FTimeUpdate = @FTimeUpdate" & vbCrLf
                ' UpdateServerDateTime takes the server clock, while FDateUpdate and FTimeUpdate
                ' come from client-side helpers, so the two can differ.
                myText &= ",UpdateServerDateTime = GETDATE()" & vbCrLf
                ' Incremented in SQL on each successful update; for example, a row at version 3
                ' becomes 4 after this call.
                myText &= ",RowUpdateVersion = (RowUpdateVersion + 1)" & vbCrLf
                myText &= "WHERE (RowID = @RowID)" & vbCrLf
                myText &= "" & vbCrLf

                sqlComm.Connection = Connection_
                sqlComm.Transaction = Transaction_
                sqlComm.CommandType = CommandType.Text
                sqlComm.CommandText = myText
                With sqlComm
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@BinaryData", BinaryData_)
                    .Parameters.AddWithValue("@FileExtension", FileExtension_)
                    .Parameters.AddWithValue("@UpdatedBy", UpdatedBy_)
                    .Parameters.AddWithValue("@FDateUpdate", FDateUpdate_)
                    .Parameters.AddWithValue("@FTimeUpdate", FTimeUpdate_)
                End With

                If sqlComm.ExecuteNonQuery > 0 Then
                    Result_ = True
                End If
            Catch sqlExp As SqlClient.SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Update_BinaryData"
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_BinaryData"
            Finally
                sqlComm.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Deletes the row with RowID_ through a command that the library builds from the RowID
        ''' column name and the RowID_ value. Result_ becomes True as soon as ExecuteNonQuery
        ''' returns without an exception, whatever the affected-row count, so deleting a RowID that
        ''' does not exist also returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim Result_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})
                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.ExecuteNonQuery()
                Result_ = True
            Catch sqlExcp As SqlClient.SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                cmd_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Reads the full row with RowID_ on its own connection from CnStringFileDB, outside
        ''' Connection_ and Transaction_. Errors are recorded in Err_ and swallowed. If Fill never
        ''' ran, the DataSet has no table and an empty DataTable is returned. A RowID that does not
        ''' exist gives a table with columns but no rows.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim myDS_ As New DataSet
            Dim myDA_ As New SqlClient.SqlDataAdapter
            Dim myConn_ As New SqlClient.SqlConnection(CnStringFileDB)
            Dim myCommand As New SqlClient.SqlCommand
            Try
                myConn_.Open()
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
                myCommand.Connection = myConn_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                myDA_.SelectCommand = myCommand
                myDA_.Fill(myDS_)
            Catch sqlExcp As SqlClient.SqlException
                Err_.ErrDesc = sqlExcp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExcp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch excp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                myCommand.Dispose()
                myDA_.Dispose()
                ' Closes only if Open succeeded, so a failed Open does not raise a second
                ' exception here.
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try
            If myDS_.Tables.Count = 0 Then Return New DataTable
            Return myDS_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the signature bytes for a customer and account as a MemoryStream, in two steps:
        ''' Get_RowID_By_BN_Customer_ID finds the RowID, then a second query reads BinaryData for
        ''' it. When no row matches, the lookup gives -1 and the second query returns no rows.
        ''' Rows(0) then throws, the exception is recorded in Err_, and the caller gets the empty
        ''' stream created at the start.
        ''' </summary>
        Public Function GetImage(BN_Customer_ID_ As Int64, BN_Account_ID_ As Int64) As System.IO.MemoryStream
            Dim myConn_ As New SqlClient.SqlConnection(CnStringFileDB)
            Dim myMemory_ As New System.IO.MemoryStream
            Try
                Dim RowID_ As Int64 = Get_RowID_By_BN_Customer_ID(BN_Customer_ID_, BN_Account_ID_)
                myConn_.Open()
                Dim myDA_ As New SqlClient.SqlDataAdapter("SELECT BinaryData FROM BN_Customer_Sign WHERE RowID = @RowID", myConn_)
                myDA_.SelectCommand.CommandType = CommandType.Text
                myDA_.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)
                Dim myDS As New DataSet
                myDA_.Fill(myDS)
                ' The cell is assigned straight to a Byte array, so a NULL BinaryData (DBNull)
                ' throws here and also ends with the empty stream.
                Dim imgByte() As Byte = myDS.Tables(0).Rows(0)(BinaryData)
                ' The new stream wraps the array and is positioned at 0, ready for reading.
                myMemory_ = New System.IO.MemoryStream(imgByte)
                myConn_.Close()
            Catch sqlExp As SqlClient.SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "GetImage"
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "GetImage"
            Finally
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try
            Return myMemory_
        End Function

        ''' <summary>
        ''' Looks up the RowID for a customer and account pair on its own connection. Result_ starts
        ''' at -1, so an error returns -1. The scalar result also goes through GetNumericValue with
        ''' -1 as its default.
        ''' </summary>
        Public Function Get_RowID_By_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64, ByVal BN_Account_ID_ As Int64) As Int64
            Dim Result_ As Int64 = -1

            Dim myConn_ As New SqlClient.SqlConnection(CnStringFileDB)
            Dim myCommand As New SqlClient.SqlCommand
            Try
                Dim myText As String = ""
                ' READ UNCOMMITTED lets the lookup read rows that other transactions have not yet
                ' committed, instead of waiting for their locks. It can therefore return a RowID
                ' that is later rolled back.
                myText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                myText &= "SELECT A.RowID " & vbCrLf
                myText &= "FROM BN_Customer_Sign A" & vbCrLf
                ' There is no ORDER BY, so if several rows share the pair, ExecuteScalar returns
                ' the RowID of whichever row comes back first.
                myText &= "WHERE (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
                myText &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                myText &= "" & vbCrLf

                myConn_.Open()
                myCommand.Connection = myConn_
                ' CommandTimeout is in seconds, so 2000 lets the query run for over half an hour
                ' before it times out.
                myCommand.CommandTimeout = 2000
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = myText
                With myCommand
                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With

                Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, -1)
            Catch sqlExp As SqlClient.SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_Customer_ID"
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_Customer_ID"
            Finally
                myCommand = Nothing
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Does the same lookup as Get_RowID_By_BN_Customer_ID but reads FileExtension, with the
        ''' same dirty-read isolation and timeout. An error returns the empty string because of
        ''' Result_'s initial value, and the empty string is also the default passed to
        ''' GetStringValue for the scalar result.
        ''' </summary>
        Public Function Get_FileExtension_By_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64, ByVal BN_Account_ID_ As Int64) As String
            Dim Result_ As String = ""

            Dim myConn_ As New SqlClient.SqlConnection(CnStringFileDB)
            Dim myCommand As New SqlClient.SqlCommand
            Try
                Dim myText As String = ""
                myText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                myText &= "SELECT A.FileExtension " & vbCrLf
                myText &= "FROM BN_Customer_Sign A" & vbCrLf
                myText &= "WHERE (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
                myText &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                myText &= "" & vbCrLf

                myConn_.Open()
                myCommand.Connection = myConn_
                myCommand.CommandTimeout = 2000
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = myText
                With myCommand
                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With

                Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(myCommand.ExecuteScalar, "")
            Catch sqlExp As SqlClient.SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & CStr(sqlExp.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_Customer_ID"
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_Customer_ID"
            Finally
                myCommand = Nothing
                If myConn_.State = ConnectionState.Open Then myConn_.Close()
            End Try

            Return Result_
        End Function

    End Class
End Namespace
