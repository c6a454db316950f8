' Stores and reads signature files, held as binary data with a file extension and a description,
' in the BN_AccountTransaction_Sign table, keyed by RowID and linked to an account transaction by
' BN_AccountTransaction_ID. Insert, update and delete run on a connection and transaction the
' caller supplies, so they can be part of a larger unit of work. Every read opens its own
' connection from ERP_Common.PublicVariables.CnStringFileDB instead. GetImage first resolves a
' transaction ID to a RowID with Get_RowID_By_BN_AccountTransaction_ID and then loads that row's
' bytes. Failures are never thrown: each method records the message, number and routine name in
' ERP_Common.PublicVariables.Err_ and returns its default value.
Imports System.Data.SqlClient

Namespace ERPFileDB
''' <summary>
''' Instances hold no cached data, only the connection and transaction that the write methods share.
''' </summary>
Public Class BN_AccountTransaction_Sign

    ''' <summary>
    ''' Prefixed to the method name stored in Err_.ErrRutine, so a recorded error points to the
    ''' exact routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.ERPFileDB.BN_AccountTransaction_Sign."

    ''' <summary>
    ''' With this constructor, Connection and Transaction must be set through the properties before
    ''' Insert_, Update_BinaryData or Delete_ is called, because those methods attach them to their
    ''' commands.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The caller owns the connection and transaction; this class never opens, commits or closes
    ''' them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

#Region "Public Variables DataBase"

    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Table and column names, kept as public constants so other code can refer to columns of this
    ''' table by name.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountTransaction_Sign"
    Public Const RowID As String = "RowID"
    Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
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

#End Region

    ''' <summary>
    ''' Returns True only when the INSERT reports at least one affected row; on any exception it
    ''' returns False and the details are left in Err_.
    ''' </summary>
    Public Function Insert_(
                            ByVal BN_AccountTransaction_ID_ As Int64,
                            ByVal BinaryData_ As Byte(),
                            ByVal RowDesc_ As String,
                            ByVal FileExtension_ As String
                            ) As Boolean

        ''#_001
        Insert_ = False

        Dim Command_ As New SqlCommand

        Try

            ' Audit values come from the current user's RowID and the shared date and time
            ' helpers, not from the caller's arguments.
            Dim InsertedBy_ As Int32 = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim SqlStr_ As String = ""
            SqlStr_ += "INSERT INTO BN_AccountTransaction_Sign" + vbCrLf
            SqlStr_ += "(BN_AccountTransaction_ID, BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" + vbCrLf
            SqlStr_ += "VALUES" + vbCrLf
            SqlStr_ += "(@BN_AccountTransaction_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" + vbCrLf
            SqlStr_ += "" + vbCrLf

            ' Joining the caller's transaction means the new row is committed or rolled back
            ' together with the caller's other work.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SqlStr_


            With Command_
                ' SqlClient binds parameters by name for text commands, so these can be added in a
                ' different order from the column list in the SQL.
                .Parameters.AddWithValue("@BN_AccountTransaction_ID", BN_AccountTransaction_ID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                .Parameters.AddWithValue("@FDateInsert", FDateInsert_)
                .Parameters.AddWithValue("@FTimeInsert", FTimeInsert_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With

            ' ExecuteNonQuery returns the number of rows affected, so a result of 0 leaves the
            ' function False.
            If Command_.ExecuteNonQuery() > 0 Then
                Insert_ = True
            End If

        Catch ex As SqlException
            ' Inside a Catch block the VB Err object also holds the exception, so ErrNumber
            ' combines Err.Number with the SQL error code, separated by "/".
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            ' Exit Function leaves the return value at the False set at the top.
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit Function
        Finally
            ' Only the command is disposed here; the shared connection stays open for the caller.
            Command_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces the file and its extension for one row and stamps the update audit columns; returns
    ''' True only if a row with RowID_ exists and was changed.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Int64, ByVal BinaryData_ As Byte(), ByVal FileExtension_ As String) As Boolean

        ''#_005 Update_BinaryData()
        Update_BinaryData = False

        Dim Command_ As New SqlCommand

        Try
            Dim UpdatedBy_ As Int32 = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim SqlStr_ As String = ""
            SqlStr_ += "UPDATE BN_AccountTransaction_Sign" + vbCrLf
            SqlStr_ += "SET BinaryData = @BinaryData" + vbCrLf
            SqlStr_ += ",FileExtension = @FileExtension" + vbCrLf
            SqlStr_ += ",UpdatedBy = @UpdatedBy" + vbCrLf
            SqlStr_ += ",FDateUpdate = @FDateUpdate" + vbCrLf
            SqlStr_ += ",FTimeUpdate = @FTimeUpdate" + vbCrLf
            ' The server clock is used for UpdateServerDateTime, while FDateUpdate and FTimeUpdate
            ' come from the client-side helpers.
            SqlStr_ += ",UpdateServerDateTime = GETDATE()" + vbCrLf
            ' Each successful update raises RowUpdateVersion by one, so a caller can detect that
            ' the row changed since it was read.
            SqlStr_ += ",RowUpdateVersion = (RowUpdateVersion + 1)" + vbCrLf
            SqlStr_ += "WHERE (RowID = @RowID)" + vbCrLf
            SqlStr_ += "" + vbCrLf

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SqlStr_

            With Command_
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                .Parameters.AddWithValue("@UpdatedBy", UpdatedBy_)
                .Parameters.AddWithValue("@FDateUpdate", FDateUpdate_)
                .Parameters.AddWithValue("@FTimeUpdate", FTimeUpdate_)
            End With

            ' A RowID that matches no row gives 0 affected rows and a False result, with nothing
            ' written to Err_.
            If Command_.ExecuteNonQuery() > 0 Then
                Update_BinaryData = True
            End If

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
            Exit Function
        Finally
            Command_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes by RowID through the shared SQL builder, which receives parallel arrays of column
    ''' names and values.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        ''#_009 Delete_()
        Delete_ = False

        Dim Command_ As New SqlCommand

        Try

            Dim FNames_() As Object = {RowID}
            Dim FValues_() As Object = {RowID_}

            ' The builder returns a new command, which replaces the one created above; the Finally
            ' block disposes that returned command.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FNames_, FValues_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()

            ' True is set whenever ExecuteNonQuery does not throw, even when no row matched
            ' RowID_.
            Delete_ = True

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit Function
        Finally
            Command_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the full row for RowID_ on a separate connection, outside the caller's transaction;
    ''' returns an empty table when no row matches and Nothing on error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        ''#_013
        Select_By_RowID = Nothing

        Dim DT_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        ' The connection is opened and closed within this call, so callers need not have a
        ' connection of their own.
        Dim CN_ As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim Command_ As New SqlCommand

        Try
            CN_.Open()

            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Command_.Connection = CN_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = Command_

            ' Fill puts the result in the DataSet's first table, which is the one returned below.
            DA_.Fill(DT_)

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Exit Function
        Finally
            Command_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' This is reached only when no exception occurred, so Tables(0) exists at this point.
        Return DT_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the stored bytes for a transaction ID as a MemoryStream positioned at the start;
    ''' returns Nothing if the lookup or the read fails.
    ''' </summary>
    Public Function GetImage(ByVal BN_AccountTransaction_ID_ As Int64) As System.IO.MemoryStream

        ''#_020
        Dim CN_ As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim Command_ As New SqlCommand
        Dim DA_ As SqlClient.SqlDataAdapter
        Dim Drow_() As DataRow
        Dim Mstream_ As New IO.MemoryStream
        Dim Data_() As Byte

        Try

            Dim RowID_ As Int64
            ' The RowID lookup runs on its own connection and yields -1 when no match is found or
            ' it fails; the select below then finds no row.
            RowID_ = Get_RowID_By_BN_AccountTransaction_ID(BN_AccountTransaction_ID_)

            '' Open connection for data access and execute the command
            CN_.Open()

            ''#_005
            DA_ = New SqlClient.SqlDataAdapter("SELECT BinaryData FROM BN_AccountTransaction_Sign WHERE RowID = @RowID", CN_)
            ' The @RowID parameter is added to the adapter's own SelectCommand, which the
            ' constructor built from the SQL text and CN_.
            DA_.SelectCommand.CommandType = CommandType.Text
            DA_.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)

            Dim DT_ As New DataSet
            DA_.Fill(DT_)

            ' Select() with no filter returns all rows of the table as an array, so Drow_(0) is
            ' the first row returned.
            Drow_ = DT_.Tables(0).Select()

            ''#_007 ''Then create memory stream for it.
            Data_ = Drow_(0)(BinaryData)
            ' When no row matched, Drow_(0) above throws, the general Catch records it, and the
            ' function returns Nothing instead of this stream.
            Mstream_ = New IO.MemoryStream(Data_) ' Convert the data into memory stream

            CN_.Close()

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
            Exit Function
        Finally
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' Reached only on success; the early exits return Nothing, not the empty stream created at
        ' the start.
        Return Mstream_

    End Function

    ''' <summary>
    ''' Returns the RowID of the sign row for a transaction ID, or -1 when nothing is found or an
    ''' error occurs; if several rows share the ID, ExecuteScalar takes the first one returned.
    ''' </summary>
    Function Get_RowID_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Int64) As Int64

        ''#_022
        Get_RowID_By_BN_AccountTransaction_ID = -1

        Dim CN_ As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim Command_ As New SqlCommand

        Try

            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED applies to this session, so the lookup does not wait on rows locked
            ' by other transactions and may see changes they have not yet committed.
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlStr_ += "SELECT A.RowID " + vbCrLf
            SqlStr_ += "FROM BN_AccountTransaction_Sign A" + vbCrLf
            SqlStr_ += "WHERE (A.BN_AccountTransaction_ID = @BN_AccountTransaction_ID)" + vbCrLf
            SqlStr_ += "" + vbCrLf

            CN_.Open()

            Command_.Connection = CN_
            ' CommandTimeout is given in seconds, so this query may run for up to 2000 seconds
            ' before SqlClient stops waiting.
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SqlStr_

            Command_.Parameters.AddWithValue("@BN_AccountTransaction_ID", BN_AccountTransaction_ID_)

            ' ExecuteScalar returns Nothing when there is no row, and -1 is supplied to the helper
            ' as the fallback value for that case.
            Get_RowID_By_BN_AccountTransaction_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, -1)


        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
            End With
            Exit Function
        Finally
            Command_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as the RowID lookup but reads FileExtension, with "" as the result
    ''' for no match or an error.
    ''' </summary>
    Function Get_FileExtension_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Int64) As String

        ''#_023
        Get_FileExtension_By_BN_AccountTransaction_ID = ""

        Dim CN_ As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim Command_ As New SqlCommand

        Try

            Dim SqlStr_ As String = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlStr_ += "SELECT A.FileExtension " + vbCrLf
            SqlStr_ += "FROM BN_AccountTransaction_Sign A" + vbCrLf
            SqlStr_ += "WHERE (A.BN_AccountTransaction_ID = @BN_AccountTransaction_ID)" + vbCrLf
            SqlStr_ += "" + vbCrLf

            CN_.Open()

            Command_.Connection = CN_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SqlStr_

            Command_.Parameters.AddWithValue("@BN_AccountTransaction_ID", BN_AccountTransaction_ID_)

            ' The "" argument is the fallback the helper gets when ExecuteScalar returns no value.
            Get_FileExtension_By_BN_AccountTransaction_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Command_.ExecuteScalar, "")


        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_AccountTransaction_ID"
            End With
            Exit Function
        Catch
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_AccountTransaction_ID"
            End With
            Exit Function
        Finally
            ' The connection is closed here; the command is only released by clearing the
            ' reference, not disposed.
            Command_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

    End Function

End Class
End Namespace
