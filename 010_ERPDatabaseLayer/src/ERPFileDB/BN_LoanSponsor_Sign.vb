' Stores and reads file blobs (binary data plus a file extension) in the BN_LoanSponsor_Sign
' table, where each row has its own RowID and points to a loan sponsor through BN_LoanSponsor_ID.
' Insert_, Update_BinaryData and Delete_ run on the Connection and Transaction held by the
' instance, so the caller must open that connection (and start any transaction) before calling
' them. The read methods ignore that pair and each open and close their own connection from
' PublicVariables.CnStringFileDB. GetImage first resolves a sponsor ID to a RowID through
' Get_RowID_By_BN_LoanSponsor_ID, then loads the blob for that RowID. No method lets an exception
' escape: each one records the failure in PublicVariables.Err_ and returns a default value (False,
' an empty table or stream, -1 or "").
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports WelmeviaLibrary
Imports ERP_Common
Imports System.IO

Namespace ERPFileDB
Public Class BN_LoanSponsor_Sign

    ''' <summary>
    ''' Prefix for ErrRutine in every error handler, so a failure in Insert_ is reported as
    ''' "ERP_DatabaseLayer.ERPFileDB.BN_LoanSponsor_Sign.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.ERPFileDB.BN_LoanSponsor_Sign."
    ''' <summary>
    ''' Table and column names; Delete_ passes RowID as the key column name, and GetImage reads the
    ''' blob by the BinaryData name.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanSponsor_Sign"
    Public Const RowID As String = "RowID"
    Public Const BN_LoanSponsor_ID As String = "BN_LoanSponsor_ID"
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
    ''' Used only by the three write methods; the read methods never touch these fields.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor for writes. The parameterless one is enough for reads, or the
    ''' properties can be set afterwards.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one row and returns True only when the server reports at least one affected row. The
    ''' update audit columns, the server datetime columns and RowUpdateVersion are not supplied
    ''' here, so their values come from the table definition.
    ''' </summary>
    Public Function Insert_(ByVal BN_LoanSponsor_ID_ As Long, ByVal BinaryData_ As Byte(), ByVal RowDesc_ As String, ByVal FileExtension_ As String) As Boolean
        ' Set first so that any exception caught below leaves the result False.
        Insert_ = False

        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Audit stamp for the insert: the current user's RowID plus a Farsi date string and a
            ' formatted time string. A RowID that CInt cannot convert raises an error, which the
            ' general handler catches.
            Dim UserID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim strFarsiDate As String = FarsiDate.strFarsiDate
            Dim strTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim strSQL As String = ""
            strSQL &= "INSERT INTO BN_LoanSponsor_Sign" & vbCrLf
            strSQL &= "(BN_LoanSponsor_ID, BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & vbCrLf
            strSQL &= "VALUES" & vbCrLf
            strSQL &= "(@BN_LoanSponsor_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & vbCrLf
            strSQL &= vbCrLf

            ' The command joins the caller's connection and transaction. If that connection has a
            ' pending local transaction but Transaction_ is Nothing, ADO.NET refuses to execute
            ' the command.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            With cmd
                ' Parameters are matched by name, so their order here does not have to follow the
                ' column list. AddWithValue infers each SQL type from the .NET value.
                .Parameters.AddWithValue("@BN_LoanSponsor_ID", BN_LoanSponsor_ID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@InsertedBy", UserID)
                .Parameters.AddWithValue("@FDateInsert", strFarsiDate)
                .Parameters.AddWithValue("@FTimeInsert", strTime)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With

            ' ExecuteNonQuery returns the number of rows affected, so True means the row was
            ' written.
            If cmd.ExecuteNonQuery > 0 Then Insert_ = True

        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Insert_"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the blob and extension of the row whose RowID matches and stamps the update audit
    ''' columns. It returns False when no row has that RowID, because zero rows are then affected.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Long, ByVal BinaryData_ As Byte(), ByVal FileExtension_ As String) As Boolean
        Update_BinaryData = False

        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim UserID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim strFarsiDate As String = FarsiDate.strFarsiDate
            Dim strTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim strSQL As String = ""
            strSQL &= "UPDATE BN_LoanSponsor_Sign" & vbCrLf
            strSQL &= "SET BinaryData = @BinaryData" & vbCrLf
            strSQL &= ",FileExtension = @FileExtension" & vbCrLf
            strSQL &= ",UpdatedBy = @UpdatedBy" & vbCrLf
            strSQL &= ",FDateUpdate = @FDateUpdate" & vbCrLf
            strSQL &= ",FTimeUpdate = @FTimeUpdate" & vbCrLf
            ' Server time comes from GETDATE(), while FDateUpdate and FTimeUpdate come from the
            ' client clock.
            strSQL &= ",UpdateServerDateTime = GETDATE()" & vbCrLf
            ' Incremented on every successful update, for example 3 becomes 4, so readers can tell
            ' that the row has changed.
            strSQL &= ",RowUpdateVersion = (RowUpdateVersion + 1)" & vbCrLf
            strSQL &= "WHERE (RowID = @RowID)" & vbCrLf
            strSQL &= vbCrLf

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                .Parameters.AddWithValue("@UpdatedBy", UserID)
                .Parameters.AddWithValue("@FDateUpdate", strFarsiDate)
                .Parameters.AddWithValue("@FTimeUpdate", strTime)
            End With

            If cmd.ExecuteNonQuery > 0 Then Update_BinaryData = True

        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Update_BinaryData"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Update_BinaryData"
            End With

        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Unlike Insert_ and Update_BinaryData, this returns True whenever the command runs without an
    ''' exception, even when no row matched RowID_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' The builder receives parallel arrays of column names and values. Here there is a
            ' single pair, which matches on RowID.
            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()
            Delete_ = True

        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Delete_"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads all columns of one row on a private connection, outside any caller transaction, so it
    ''' does not see uncommitted writes made through Connection_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable

        Dim st As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn_server As New SqlClient.SqlConnection(PublicVariables.CnStringFileDB)
        Dim cmd As New SqlCommand
        Try
            cn_server.Open()
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn_server
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(st)
        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Select_By_RowID"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn_server.State = ConnectionState.Open Then cn_server.Close()
        End Try
        ' If Fill never ran because an exception was caught, the DataSet has no tables. Callers
        ' then get an empty DataTable instead of Nothing.
        If st.Tables.Count = 0 Then Return New DataTable
        Return st.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the blob of the sponsor's sign row wrapped in a MemoryStream, or an empty stream
    ''' when anything fails.
    ''' </summary>
    Public Function GetImage(ByVal BN_LoanSponsor_ID_ As Long) As MemoryStream

        Dim cnServer As New SqlClient.SqlConnection(PublicVariables.CnStringFileDB)
        Dim imageStream As New MemoryStream

        Try
            ' This lookup uses its own connection and finishes before cnServer is opened. When no
            ' row exists it yields -1, so the next query returns no rows.
            Dim P_RowID As Long = Get_RowID_By_BN_LoanSponsor_ID(BN_LoanSponsor_ID_)

            cnServer.Open()
            Dim dad As New SqlDataAdapter("SELECT BinaryData FROM BN_LoanSponsor_Sign WHERE RowID = @RowID", cnServer)
            dad.SelectCommand.CommandType = CommandType.Text
            dad.SelectCommand.Parameters.AddWithValue("@RowID", P_RowID)

            Dim dadSet As New DataSet
            dad.Fill(dadSet)

            ' With no matching row, Rows(0) throws, and a DBNull blob fails the cast. Either error
            ' is caught by the general handler, so the empty stream created above is returned.
            Dim imageByte() As Byte = CType(dadSet.Tables(0).Rows(0)(BinaryData), Byte())
            ' The stream wraps the byte array starting at position 0, ready to be read.
            imageStream = New MemoryStream(imageByte)

            cnServer.Close()

        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "GetImage"
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "GetImage"
            End With
        Finally
            ' Closes the connection when an exception skipped the Close call in the Try block.
            If cnServer.State = ConnectionState.Open Then cnServer.Close()
        End Try

        Return imageStream
    End Function

    ''' <summary>
    ''' Returns the RowID of the sign row for a sponsor, or -1 when none is found or the query
    ''' fails. If several rows share the sponsor ID, ExecuteScalar takes the first row the server
    ''' returns, since there is no ORDER BY.
    ''' </summary>
    Public Function Get_RowID_By_BN_LoanSponsor_ID(ByVal BN_LoanSponsor_ID_ As Long) As Long
        Get_RowID_By_BN_LoanSponsor_ID = -1

        Dim cnServer As New SqlClient.SqlConnection(PublicVariables.CnStringFileDB)
        Dim cmd As New SqlCommand

        Try

            Dim strSQL As String = ""
            ' Dirty reads mean this query does not wait on locks held by other transactions,
            ' including one open on Connection_. It can therefore see rows that are not yet
            ' committed.
            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT A.RowID " & vbCrLf
            strSQL &= "FROM BN_LoanSponsor_Sign A" & vbCrLf
            strSQL &= "WHERE (A.BN_LoanSponsor_ID = @BN_LoanSponsor_ID)" & vbCrLf
            strSQL &= vbCrLf

            cnServer.Open()
            cmd.Connection = cnServer
            ' The timeout is in seconds, so this query may run for up to 2000 seconds.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("@BN_LoanSponsor_ID", BN_LoanSponsor_ID_)
            ' ExecuteScalar returns Nothing when no row matches. -1D is passed to GetNumericValue
            ' as its fallback, and the result is converted to Long.
            Get_RowID_By_BN_LoanSponsor_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), -1D))
        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Get_RowID_By_BN_LoanSponsor_ID"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Get_RowID_By_BN_LoanSponsor_ID"
            End With
        Finally
            cmd = Nothing
            If cnServer.State = ConnectionState.Open Then cnServer.Close()
        End Try

        Return Get_RowID_By_BN_LoanSponsor_ID
    End Function

    ''' <summary>
    ''' Same lookup as Get_RowID_By_BN_LoanSponsor_ID, but it returns the FileExtension column and
    ''' uses "" as the default.
    ''' </summary>
    Public Function Get_FileExtension_By_BN_LoanSponsor_ID(ByVal BN_LoanSponsor_ID_ As Long) As String
        Get_FileExtension_By_BN_LoanSponsor_ID = ""

        Dim cnServer As New SqlClient.SqlConnection(PublicVariables.CnStringFileDB)
        Dim cmd As New SqlCommand

        Try

            Dim strSQL As String = ""
            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL &= "SELECT A.FileExtension " & vbCrLf
            strSQL &= "FROM BN_LoanSponsor_Sign A" & vbCrLf
            strSQL &= "WHERE (A.BN_LoanSponsor_ID = @BN_LoanSponsor_ID)" & vbCrLf
            strSQL &= vbCrLf

            cnServer.Open()
            cmd.Connection = cnServer
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("@BN_LoanSponsor_ID", BN_LoanSponsor_ID_)
            ' The empty-string fallback keeps the result at "" when no row matches or the stored
            ' extension is NULL.
            Get_FileExtension_By_BN_LoanSponsor_ID = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar(), "")
        Catch Exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = Exp.Message
                .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Get_FileExtension_By_BN_LoanSponsor_ID"
            End With

        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ERPFileDB.BN_LoanSponsor_Sign.ClassFullName_ & "Get_FileExtension_By_BN_LoanSponsor_ID"
            End With
        Finally
            cmd = Nothing
            If cnServer.State = ConnectionState.Open Then cnServer.Close()
        End Try

        Return Get_FileExtension_By_BN_LoanSponsor_ID
    End Function

End Class
End Namespace
