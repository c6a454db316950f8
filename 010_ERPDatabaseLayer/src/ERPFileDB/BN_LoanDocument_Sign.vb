' Reads and writes rows of the BN_LoanDocument_Sign table, where each row holds a binary file and
' its extension for one loan document. Insert_, Update_BinaryData and Delete_ run on the
' connection and transaction the caller supplies, so the caller opens the connection and decides
' when to commit. The read methods open and close their own connection from CnStringFileDB and
' ignore Transaction_. Errors raised inside each Try are not rethrown: they are written to Err_
' (ErrDesc, ErrNumber, ErrRutine), and the method returns its default (False, -1, "", an empty
' table or an empty stream). GetImage first looks up the RowID by loan document ID, then reads
' BinaryData by that RowID.
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate

Imports System.Data.SqlClient
Imports System.IO

Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Forms

Namespace ERPFileDB
Public Class BN_LoanDocument_Sign

#Region " Members "

    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each catch appends the method name, giving for example
    ''' "ERP_DatabaseLayer.ERPFileDB.BN_LoanDocument_Sign.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.ERPFileDB.BN_LoanDocument_Sign."


    ''' <summary>
    ''' Used by the SQL_Builder calls and the GetImage query; Insert_, Update_BinaryData and the two
    ''' lookup functions write the table name literally, so a rename must touch both.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanDocument_Sign"

    ''' <summary>
    ''' Column names; RowID is used to build the WHERE clauses of Delete_, Select_By_RowID and
    ''' GetImage, and in the ErrRutine text of Select_By_RowID.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const BN_LoanDocument_ID As String = "BN_LoanDocument_ID"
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


#Region " Instance Members "

    ''' <summary>
    ''' Only the three write methods attach this transaction to their commands.
    ''' </summary>
    Private Transaction_ As SqlTransaction

    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property


#End Region


#Region " Constructors "

    ''' <summary>
    ''' Constructor for write use: the connection must already be open, and the transaction, if
    ''' given, must belong to that same connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' With this constructor Connection_ stays Nothing until the property is set, so the write
    ''' methods fail inside their Try and return False; the read methods still work.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region


    ''' <summary>
    ''' Returns True only when the INSERT reports at least one affected row. The insert user, date
    ''' and time are taken on the client, and RowID is not supplied here.
    ''' </summary>
    Public Function Insert_(ByVal BN_LoanDocument_ID_ As Int64, ByVal BinaryData_() As Byte, ByVal RowDesc_ As String, ByVal FileExtension_ As String) As Boolean

        Dim Bln_Insert As Boolean = False
        Dim S_S_S_Command As New SqlCommand

        Try
            ' CInt throws if the user RowID is outside the Int32 range; the general catch records
            ' this and the method returns False.
            Dim InsertedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            Dim CommandText_ As String = ""
            CommandText_ &= "INSERT INTO BN_LoanDocument_Sign" & vbCrLf
            CommandText_ &= "(BN_LoanDocument_ID, BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & vbCrLf
            CommandText_ &= "VALUES" & vbCrLf
            ' The VALUES order differs from the parameter additions below; SqlCommand binds
            ' parameters by name, so only the names must match.
            CommandText_ &= "(@BN_LoanDocument_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & vbCrLf
            CommandText_ &= "" & vbCrLf

            S_S_S_Command.Connection = Connection_
            S_S_S_Command.Transaction = Transaction_
            S_S_S_Command.CommandType = CommandType.Text
            S_S_S_Command.CommandText = CommandText_
            With S_S_S_Command

                .Parameters.AddWithValue("@BN_LoanDocument_ID", BN_LoanDocument_ID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                .Parameters.AddWithValue("@FDateInsert", FDateInsert_)
                .Parameters.AddWithValue("@FTimeInsert", FTimeInsert_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)

            End With

            ' ExecuteNonQuery returns the affected-row count; a trigger on the table could also
            ' change this count.
            If S_S_S_Command.ExecuteNonQuery() > 0 Then
                Bln_Insert = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' Combines the VB Err.Number with the SqlException ErrorCode, separated by "/".
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            S_S_S_Command.Dispose()
        End Try

        Return Bln_Insert

    End Function

    ''' <summary>
    ''' Replaces the file and extension of the row whose RowID matches. It returns False when no row
    ''' has that RowID. UpdatedBy, FDateUpdate and FTimeUpdate come from the client, while
    ''' UpdateServerDateTime comes from the server clock.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Int64, ByVal BinaryData_() As Byte, ByVal FileExtension_ As String) As Boolean

        '		W():   @RowID

        Dim Bln_Update As Boolean = False
        Dim S_S_S_Command As New SqlCommand

        Try
            Dim UpdatedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            Dim CommandText_ As String = ""
            CommandText_ &= "UPDATE BN_LoanDocument_Sign" & vbCrLf
            CommandText_ &= "SET BinaryData = @BinaryData" & vbCrLf
            CommandText_ &= ",FileExtension = @FileExtension" & vbCrLf
            CommandText_ &= ",UpdatedBy = @UpdatedBy" & vbCrLf
            CommandText_ &= ",FDateUpdate = @FDateUpdate" & vbCrLf
            CommandText_ &= ",FTimeUpdate = @FTimeUpdate" & vbCrLf
            CommandText_ &= ",UpdateServerDateTime = GETDATE()" & vbCrLf
            ' Incremented on the server, so each successful update raises RowUpdateVersion by one,
            ' e.g. 3 becomes 4.
            CommandText_ &= ",RowUpdateVersion = (RowUpdateVersion + 1)" & vbCrLf
            CommandText_ &= "WHERE (RowID = @RowID)" & vbCrLf
            CommandText_ &= "" & vbCrLf

            S_S_S_Command.Connection = Connection_
            S_S_S_Command.Transaction = Transaction_
            S_S_S_Command.CommandType = CommandType.Text
            S_S_S_Command.CommandText = CommandText_

            With S_S_S_Command
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                .Parameters.AddWithValue("@UpdatedBy", UpdatedBy_)
                .Parameters.AddWithValue("@FDateUpdate", FDateUpdate_)
                .Parameters.AddWithValue("@FTimeUpdate", FTimeUpdate_)
            End With

            If S_S_S_Command.ExecuteNonQuery() > 0 Then
                Bln_Update = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Update_BinaryData"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Update_BinaryData"
        Finally
            S_S_S_Command.Dispose()
        End Try

        Return Bln_Update

    End Function

    ''' <summary>
    ''' Unlike Insert_ and Update_BinaryData, this returns True as soon as ExecuteNonQuery
    ''' completes, even when no row had that RowID.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        '		W():   @RowID

        Dim Bln_Delete As Boolean = False
        Dim S_S_S_Command As New SqlCommand

        Try
            ' SQL_Builder pairs WhereFields and WhereValues by position, so both arrays must keep
            ' the same length and order.
            Dim WhereFields As Object() = {RowID}
            Dim WhereValues As Object() = {RowID_}

            ' The command built by SQL_Builder takes the place of the one created above, and the
            ' Finally block disposes this built command.
            S_S_S_Command = SQL_Builder.Build_Delete_Command(TableName_, WhereFields, WhereValues)
            S_S_S_Command.Connection = Connection_
            S_S_S_Command.Transaction = Transaction_

            S_S_S_Command.ExecuteNonQuery()
            Bln_Delete = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            S_S_S_Command.Dispose()
        End Try

        Return Bln_Delete

    End Function


    ''' <summary>
    ''' Returns the matching rows as a table, read through a separate connection outside any caller
    ''' transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim S_A_S_DataSet As New DataSet
        Dim S_A_S_DataAdapter As New SqlDataAdapter
        Dim S_S_S_Connection As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim S_S_S_Command As New SqlCommand

        '		W():   @RowID
        Try
            S_S_S_Connection.Open()

            ' Passes "RowID = @RowID" as the filter, and the line below supplies the matching
            ' parameter, so the two names must stay in step.
            S_S_S_Command = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            S_S_S_Command.Connection = S_S_S_Connection
            S_S_S_Command.Parameters.AddWithValue("@" & RowID, RowID_)

            S_A_S_DataAdapter.SelectCommand = S_S_S_Command
            S_A_S_DataAdapter.Fill(S_A_S_DataSet)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            ' Because RowID holds "RowID", this records "Select_By_RowID".
            Err_.ErrRutine = ClassFullName_ & "Select_By_" & RowID
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_By_" & RowID
        Finally
            S_S_S_Command.Dispose()
            S_A_S_DataAdapter.Dispose()
            If S_S_S_Connection.State = ConnectionState.Open Then
                S_S_S_Connection.Close()
            End If
        End Try

        ' Fill adds a table even when no row matches, so an empty DataTable named after the table
        ' is returned here mainly when the query failed before Fill.
        If S_A_S_DataSet.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return S_A_S_DataSet.Tables(0)

    End Function

    ''' <summary>
    ''' Two round trips: the RowID lookup, then a read of BinaryData by that RowID. When no sign row
    ''' exists, the lookup gives -1, the select returns no rows, Rows(0) throws, and the caller
    ''' receives the empty stream created above.
    ''' </summary>
    Public Function GetImage(ByVal BN_LoanDocument_ID_ As Int64) As MemoryStream

        Dim S_S_S_Connection As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim S_A_S_DataAdapter As SqlDataAdapter
        Dim S_A_S_DataSet As DataSet
        Dim Mem_S As New MemoryStream
        Dim logoData() As Byte


        Try
            ' This lookup opens and closes its own connection before the one here is opened, so
            ' both are never open at the same time.
            Dim RowID_ As Int64 = Get_RowID_By_BN_LoanDocument_ID(BN_LoanDocument_ID_)

            S_S_S_Connection.Open()

            S_A_S_DataAdapter = New SqlDataAdapter("SELECT " & BinaryData & " FROM " & TableName_ & " WHERE " & RowID & " = @" & RowID, S_S_S_Connection)
            S_A_S_DataAdapter.SelectCommand.CommandType = CommandType.Text
            S_A_S_DataAdapter.SelectCommand.Parameters.AddWithValue("@" & RowID, RowID_)
            S_A_S_DataSet = New DataSet()
            S_A_S_DataAdapter.Fill(S_A_S_DataSet)

            ' Takes the first row only; a DBNull BinaryData makes the CType throw, and that case
            ' also ends in the empty stream.
            logoData = CType(S_A_S_DataSet.Tables(0).Rows(0)(BinaryData), Byte())

            ' The stream wraps the fetched bytes and starts at position 0, ready for reading.
            Mem_S = New MemoryStream(logoData)
            S_S_S_Connection.Close()


        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "GetImage"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "GetImage"
        Finally
            If S_S_S_Connection.State = ConnectionState.Open Then
                S_S_S_Connection.Close()
            End If
        End Try


        Return Mem_S

    End Function

    ''' <summary>
    ''' Returns the RowID of the sign row for a loan document, or -1 when none is found or the query
    ''' fails. ExecuteScalar reads the first column of the first row, so if several rows share the
    ''' ID, the row the server returns first wins.
    ''' </summary>
    Public Function Get_RowID_By_BN_LoanDocument_ID(ByVal BN_LoanDocument_ID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim S_S_S_Connection As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim S_S_S_Command As New SqlCommand

        Try

            Dim CommandText_ As String = ""
            ' READ UNCOMMITTED lets the lookup see rows that other transactions have not yet
            ' committed.
            CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CommandText_ &= "SELECT A.RowID " & vbCrLf

            CommandText_ &= "FROM BN_LoanDocument_Sign A" & vbCrLf
            CommandText_ &= "WHERE (A.BN_LoanDocument_ID = @BN_LoanDocument_ID)" & vbCrLf
            CommandText_ &= "" & vbCrLf

            S_S_S_Connection.Open()
            S_S_S_Command.Connection = S_S_S_Connection
            ' CommandTimeout is in seconds.
            S_S_S_Command.CommandTimeout = 2000
            S_S_S_Command.CommandType = CommandType.Text
            S_S_S_Command.CommandText = CommandText_
            S_S_S_Command.Parameters.AddWithValue("@BN_LoanDocument_ID", BN_LoanDocument_ID_)

            ' -1D is given as the fallback value, and CLng converts the resulting Decimal to
            ' Int64.
            Result_ = CLng(GetNumericValue(S_S_S_Command.ExecuteScalar, -1D))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_LoanDocument_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_BN_LoanDocument_ID"
        Finally
            S_S_S_Command = Nothing
            If S_S_S_Connection.State = ConnectionState.Open Then
                S_S_S_Connection.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same lookup pattern as Get_RowID_By_BN_LoanDocument_ID, but returns FileExtension, with ""
    ''' as the fallback when nothing is found or the query fails.
    ''' </summary>
    Public Function Get_FileExtension_By_BN_LoanDocument_ID(ByVal BN_LoanDocument_ID_ As Int64) As String

        Dim Result_ As String = ""
        Dim S_S_S_Connection As New SqlConnection(ERP_Common.PublicVariables.CnStringFileDB)
        Dim S_S_S_Command As New SqlCommand

        Try

            Dim CommandText_ As String = ""
            CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CommandText_ &= "SELECT A.FileExtension " & vbCrLf

            CommandText_ &= "FROM BN_LoanDocument_Sign A" & vbCrLf
            CommandText_ &= "WHERE (A.BN_LoanDocument_ID = @BN_LoanDocument_ID)" & vbCrLf
            CommandText_ &= "" & vbCrLf

            S_S_S_Connection.Open()
            S_S_S_Command.Connection = S_S_S_Connection
            S_S_S_Command.CommandTimeout = 2000
            S_S_S_Command.CommandType = CommandType.Text
            S_S_S_Command.CommandText = CommandText_
            S_S_S_Command.Parameters.AddWithValue("@BN_LoanDocument_ID", BN_LoanDocument_ID_)

            ' Both a missing row and a failure give "", so callers cannot tell them apart without
            ' checking Err_.
            Result_ = GetStringValue(S_S_S_Command.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_LoanDocument_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_LoanDocument_ID"
        Finally
            S_S_S_Command = Nothing
            If S_S_S_Connection.State = ConnectionState.Open Then
                S_S_S_Connection.Close()
            End If
        End Try

        Return Result_

    End Function

End Class
End Namespace
