' Stores and reads binary files, each held as bytes plus a file extension and tied to a
' BN_IntroductionLetterForLoan_ID, in the BN_IntroductionLetterForLoan_Sign table. Insert_,
' Update_BinaryData and Delete_ run on the connection and transaction handed to the class, so the
' caller owns opening, committing and closing them. Every read method opens and closes its own
' connection from CnStringFileDB. GetImage chains two reads: it resolves the row key from the
' letter id, then loads the bytes for that key. No method rethrows: failures are recorded in Err_
' and the method returns its default (False, -1, an empty string, table or stream).
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.DateOpration
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO


Namespace ERPFileDB
Public Class BN_IntroductionLetterForLoan_Sign

#Region "Definitions"
    ''' <summary>
    ''' Prefix for ErrRutine, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.ERPFileDB.BN_IntroductionLetterForLoan_Sign.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = _
   "ERP_DatabaseLayer.ERPFileDB.BN_IntroductionLetterForLoan_Sign."

    ''' <summary>
    ''' Delete_ builds its WHERE clause from TableName_ and RowID, and GetImage reads the byte
    ''' column through BinaryData, while the hand-written SQL elsewhere spells the names out, so a
    ''' rename must touch both places.
    ''' </summary>
    Public Const TableName_ As String = "BN_IntroductionLetterForLoan_Sign"
    Public Const RowID As String = "RowID"
    Public Const BN_IntroductionLetterForLoan_ID As String = "BN_IntroductionLetterForLoan_ID"
    Public Const BinaryData As String = "BinaryData"
    Public Const FileExtension As String = "FileExtension"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_BinaryData fills the Update
    ''' columns, stamps UpdateServerDateTime with the server's GETDATE() and adds one to
    ''' RowUpdateVersion. No method here writes InsertServerDateTime.
    ''' </summary>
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
    ''' Constructor for write use: Insert_, Update_BinaryData and Delete_ run on exactly this
    ''' connection and transaction, so the caller must open the connection and later commit or roll
    ''' back.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods, which
    ''' open their own connections, but the properties must be set before any write method is
    ''' called.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Adds one row for the given letter id and returns True only when the server reports at least
    ''' one row inserted. Nothing checks for an existing row with the same letter id, so calling it
    ''' twice yields two rows, and the lookups below then take whichever row the server returns
    ''' first.
    ''' </summary>
    Public Function Insert_(ByVal BN_IntroductionLetterForLoan_ID_ As Int64, ByVal BinaryData_ As Byte(), ByVal RowDesc_ As String, ByVal FileExtension_ As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' Converting the current user's RowID to Integer throws OverflowException if the value
            ' is beyond Integer range; that lands in the general Catch and the insert returns
            ' False.
            Dim myInsertedBy As Integer = CType(CurrentUserInfo_.RowID, Integer)
            Dim myFDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim myFTimeInsert As String = Common.MyFormatTime()
            Dim sql As String = ""
            sql &= "INSERT INTO BN_IntroductionLetterForLoan_Sign" & vbCrLf
            sql &= "(BN_IntroductionLetterForLoan_ID, BinaryData ,FileExtension ,RowDesc, InsertedBy, FDateInsert, FTimeInsert)" & vbCrLf
            sql &= "VALUES" & vbCrLf
            sql &= "(@BN_IntroductionLetterForLoan_ID, @BinaryData ,@FileExtension , @RowDesc, @InsertedBy, @FDateInsert, @FTimeInsert)" & vbCrLf
            sql &= vbCrLf

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql

            With cmd
                ' Parameters bind by name, so their order here need not follow the column list in
                ' the SQL text.
                .Parameters.AddWithValue("@BN_IntroductionLetterForLoan_ID", BN_IntroductionLetterForLoan_ID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@RowDesc", RowDesc_)

                .Parameters.AddWithValue("@InsertedBy", myInsertedBy)
                .Parameters.AddWithValue("@FDateInsert", myFDateInsert)
                .Parameters.AddWithValue("@FTimeInsert", myFTimeInsert)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
            End With
            If cmd.ExecuteNonQuery() > 0 Then
                blnReturn = True
            End If
        Catch ex As SqlException
            ' SqlException is handled first so its ErrorCode can be appended to the VB error
            ' number after a slash; any other exception records only Err.Number and
            ' Err.Description.
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Replaces the bytes and extension of one row chosen by its RowID, not by letter id. Returns
    ''' False when no row has that RowID, as well as on error.
    ''' </summary>
    Public Function Update_BinaryData(ByVal RowID_ As Int64, ByVal BinaryData_ As Byte(), ByVal FileExtension_ As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim myUpdatedBy As Integer = CType(CurrentUserInfo_.RowID, Integer)
            Dim myFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim myFTimeUpdate As String = Common.MyFormatTime()
            Dim sql As String = ""
            sql &= "UPDATE BN_IntroductionLetterForLoan_Sign" & vbCrLf
            sql &= "SET BinaryData = @BinaryData" & vbCrLf
            sql &= ",FileExtension = @FileExtension" & vbCrLf
            sql &= ",UpdatedBy = @UpdatedBy" & vbCrLf
            sql &= ",FDateUpdate = @FDateUpdate" & vbCrLf
            sql &= ",FTimeUpdate = @FTimeUpdate" & vbCrLf
            sql &= ",UpdateServerDateTime = GETDATE()" & vbCrLf
            sql &= ",RowUpdateVersion = (RowUpdateVersion + 1)" & vbCrLf
            sql &= "WHERE (RowID = @RowID)" & vbCrLf
            sql &= vbCrLf


            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql

            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@BinaryData", BinaryData_)
                .Parameters.AddWithValue("@FileExtension", FileExtension_)
                .Parameters.AddWithValue("@UpdatedBy", myUpdatedBy)
                .Parameters.AddWithValue("@FDateUpdate", myFDateUpdate)
                .Parameters.AddWithValue("@FTimeUpdate", myFTimeUpdate)
            End With
            If cmd.ExecuteNonQuery() > 0 Then
                blnReturn = True
            End If

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_BinaryData"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns True whenever the delete command runs without throwing, even when no row had that
    ''' RowID, so a True result does not tell the caller whether anything was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim blnReturn As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' The builder takes parallel arrays of key column names and values; here a single pair
            ' matches the row on RowID.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                    New Object() {RowID}, New Object() {RowID_})
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()
            blnReturn = True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Reads the full row on a separate connection from CnStringFileDB, so it does not see
    ''' uncommitted changes made in the caller's transaction and may wait on that transaction's
    ''' locks.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnStringFileDB)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        ' A query matching nothing still yields a table with columns and zero rows. No table
        ' exists only when Fill never ran, for example because the connection failed; in that case
        ' a column-less table named after TableName_ is returned instead of Nothing.
        If ds.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the stored bytes for a letter id as a stream positioned at 0. It makes two round
    ''' trips: the RowID lookup on that method's own connection, then the byte read on cn. Any
    ''' failure returns the empty stream created at the start.
    ''' </summary>
    Public Function GetImage(ByVal BN_IntroductionLetterForLoan_ID_ As Int64) As MemoryStream
        Dim cn As New SqlConnection(CnStringFileDB)
        Dim Stream As New MemoryStream
        Try
            Dim RowID_ As Int64 = Get_RowID_By_BN_IntroductionLetterForLoan_ID(BN_IntroductionLetterForLoan_ID_)
            cn.Open()
            Dim da As New SqlDataAdapter("SELECT BinaryData FROM BN_IntroductionLetterForLoan_Sign WHERE RowID = @RowID", _
                  cn)
            da.SelectCommand.CommandType = CommandType.Text
            da.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)
            Dim ds As New DataSet
            da.Fill(ds)
            ' With no matching row, the lookup gave -1, the result has no rows and Rows(0) throws;
            ' a DBNull in BinaryData makes the cast fail. The general Catch handles both cases,
            ' leaving Stream empty.
            Dim strFile() As Byte = CType(ds.Tables(0).Rows(0)(BinaryData), Byte())
            Stream = New MemoryStream(strFile)
            cn.Close()
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "GetImage"
            End With
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return Stream
    End Function

    ''' <summary>
    ''' Returns the RowID of the row for a letter id, or -1 when there is none or the query fails.
    ''' If several rows share the letter id, ExecuteScalar takes the first column of the first row
    ''' returned, and no ORDER BY fixes which row that is.
    ''' </summary>
    Public Function Get_RowID_By_BN_IntroductionLetterForLoan_ID(ByVal BN_IntroductionLetterForLoan_ID_ As Int64) As Int64
        Dim Res As Int64 = -1
        Dim cn As New SqlConnection(CnStringFileDB)
        Dim cmd As New SqlCommand
        Try
            Dim Str As String = ""
            ' READ UNCOMMITTED lets this lookup read rows that other transactions have not
            ' committed, such as a row just added by Insert_ in a still-open transaction, instead
            ' of waiting on their locks.
            Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str &= "SELECT A.RowID " & vbCrLf
            Str &= "FROM BN_IntroductionLetterForLoan_Sign A" & vbCrLf
            Str &= "WHERE (A.BN_IntroductionLetterForLoan_ID = @BN_IntroductionLetterForLoan_ID)" & vbCrLf
            Str &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is measured in seconds, so 2000 allows about 33 minutes before a
            ' timeout exception is raised.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            cmd.Parameters.AddWithValue("@BN_IntroductionLetterForLoan_ID", BN_IntroductionLetterForLoan_ID_)
            ' ExecuteScalar returns Nothing when no row matches. Because -1 is passed to
            ' GetNumericValue as the fallback, a missing row gives the same result as the error
            ' path.
            Res = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1D), Int64)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_IntroductionLetterForLoan_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_IntroductionLetterForLoan_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Performs the same lookup as Get_RowID_By_BN_IntroductionLetterForLoan_ID but reads
    ''' FileExtension. It returns an empty string when no row matches or an error occurs. Callers
    ''' need this value alongside GetImage, because the stream itself carries no file type.
    ''' </summary>
    Public Function Get_FileExtension_By_BN_IntroductionLetterForLoan_ID(ByVal BN_IntroductionLetterForLoan_ID_ As Int64) As String
        Dim Res As String = ""
        Dim cn As New SqlConnection(CnStringFileDB)
        Dim cmd As New SqlCommand
        Try
            Dim Str As String = ""
            Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str &= "SELECT A.FileExtension " & vbCrLf
            Str &= "FROM BN_IntroductionLetterForLoan_Sign A" & vbCrLf
            Str &= "WHERE (A.BN_IntroductionLetterForLoan_ID = @BN_IntroductionLetterForLoan_ID)" & vbCrLf
            Str &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            cmd.Parameters.AddWithValue("@BN_IntroductionLetterForLoan_ID", BN_IntroductionLetterForLoan_ID_)
            ' An empty string is passed as the fallback, so a letter id with no row yields ""
            ' rather than Nothing.
            Res = CStr(Validating.GetStringValue(cmd.ExecuteScalar, ""))

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_IntroductionLetterForLoan_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_FileExtension_By_BN_IntroductionLetterForLoan_ID"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return Res
    End Function

End Class
End Namespace
