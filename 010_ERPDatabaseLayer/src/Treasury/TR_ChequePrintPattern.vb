Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Fields
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Treasury

    ''' <summary>
    ''' Data access for cheque print patterns, which are stored rows of page size, margins,
    ''' orientation, printer, paper size and an optional image. Each row belongs to the current
    ''' company. Insert, update, delete and image-write methods run on the Connection and
    ''' Transaction supplied by the caller, so several of them can share one transaction. The
    ''' select, uniqueness and image-read methods open their own connection from
    ''' PublicVariables.CnString and close it afterwards, so they never see that transaction. Every
    ''' method records failures in PublicVariables.Err_ under ClassFullName_ plus the method name.
    ''' Write methods, IsUnique_RowName and GetImage_ return False or Nothing on failure, while the
    ''' two select methods rethrow.
    ''' </summary>
    Public Class TR_ChequePrintPattern

        ''' <summary>
        ''' Prefix joined to a method name to fill PublicVariables.Err_.ErrRutine, so a logged error
        ''' shows which method of this class failed.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequePrintPattern."
        ''' <summary>
        ''' Passed to the SQL_Builder helpers. The hand-written queries further down spell out the
        ''' same table name literally, so renaming the table means changing both.
        ''' </summary>
        Public Const TableName_ = "TR_ChequePrintPattern"
        ''' <summary>
        ''' The column-name constants below are the Fields_ entries handed to the builders. They are
        ''' public so callers can read columns of returned DataTables by the same names.
        ''' </summary>
        Public Const RowID = "RowID"
        Public Const GN_Company_ID = "GN_Company_ID"
        Public Const RowName = "RowName"
        Public Const PageWidth = "PageWidth"
        Public Const PageHeight = "PageHeight"
        Public Const IsLandscape = "IsLandscape"
        Public Const MarginLeft = "MarginLeft"
        Public Const MarginRight = "MarginRight"
        Public Const MarginTop = "MarginTop"
        Public Const MarginBottom = "MarginBottom"
        Public Const IsColor = "IsColor"
        Public Const Img = "Img"
        Public Const PrinterName = "PrinterName"
        Public Const PaperSize = "PaperSize"
        Public Const IsActive = "IsActive"
        Public Const RowDesc = "RowDesc"
        Public Const InsertedBy = "InsertedBy"
        Public Const UpdatedBy = "UpdatedBy"
        Public Const FDateInsert = "FDateInsert"
        Public Const FDateUpdate = "FDateUpdate"
        Public Const FTimeInsert = "FTimeInsert"
        Public Const FTimeUpdate = "FTimeUpdate"
        Public Const InsertServerDateTime = "InsertServerDateTime"
        Public Const UpdateServerDateTime = "UpdateServerDateTime"
        Public Const RowUpdateVersion = "RowUpdateVersion"
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

#Region "Constructors"

        ''' <summary>
        ''' Both fields are Nothing after the parameterless constructor. Every write method assigns
        ''' them straight to its command, so callers must set Connection (and Transaction, if one is
        ''' used) before writing.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property [Transaction]() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Public Property [Connection]() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Use this overload when the caller already holds an open connection and a transaction
        ''' that the writes should join.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction unset. That is enough for the select, uniqueness and
        ''' GetImage_ methods, which build their own connections.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "Insert"

        Public Function Insert_( _
             ByVal RowName_ As String _
            , ByVal PageWidth_ As Int32 _
            , ByVal PageHeight_ As Int32 _
            , ByVal MarginLeft_ As Int32 _
            , ByVal MarginRight_ As Int32 _
            , ByVal MarginTop_ As Int32 _
            , ByVal MarginBottom_ As Int32 _
            , ByVal IsLandscape_ As Boolean _
            , ByVal IsColor_ As Boolean _
            , ByVal PrinterName_ As String _
            , ByVal PaperSize_ As String _
            , ByVal RowDesc_ As String _
            , ByVal UniqueIdentifierValue_ As String _
        ) As Boolean
            ' False unless ExecuteNonQuery completes, so a caught exception leaves the result
            ' False and the cause in PublicVariables.Err_.
            Dim ReturnValue As Boolean = False
            ' Replaced by the builder's command inside Try. The initial instance only guarantees
            ' that Finally has something to dispose if the builder throws.
            Dim myCommand As New SqlCommand
            Try
                ' The RowID of the current company, not of the user. Through the positional
                ' pairing below it fills GN_Company_ID.
                Dim InsertedBy_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                ' The current user's RowID. Through the positional pairing below it fills the
                ' InsertedBy column, not UpdatedBy.
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Fields_ and FieldsValues_ are matched by position, so adding a column means
                ' inserting its name and its value at the same index in both arrays. For example,
                ' index 0 pairs GN_Company_ID with the company RowID, and index 14 pairs
                ' InsertedBy with the user RowID.
                Dim Fields_() As Object = {GN_Company_ID, RowName, PageWidth, PageHeight, IsLandscape, MarginLeft, MarginRight, MarginTop, MarginBottom, IsColor, PrinterName, PaperSize, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
                Dim FieldsValues_() As Object = {InsertedBy_, RowName_, PageWidth_, PageHeight_, IsLandscape_, MarginLeft_, MarginRight_, MarginTop_, MarginBottom_, IsColor_, PrinterName_, PaperSize_, RowDesc_, UniqueIdentifierValue_, UpdatedBy_, FDateInsert_, FTimeInsert_}
                ' The builder creates the INSERT for TableName_ from the paired arrays. The
                ' connection, transaction and timeout are attached afterwards because the builder
                ' receives none of them.
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, FieldsValues_)
                ' Timeout in seconds. Write commands use 300, while reads in this class use 2000.
                myCommand.CommandTimeout = 300
                myCommand.Connection = Connection_
                ' Must match the transaction active on Connection_. If the connection has an open
                ' transaction, SqlClient refuses to execute a command without it.
                myCommand.Transaction = Transaction_
                myCommand.ExecuteNonQuery()
                ReturnValue = True
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                ' Combines the VB Err number and the SqlException error code as "number/code" in a
                ' single string.
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As System.Exception
                ' The general handler reads Err.Description and Err.Number, which VB fills from
                ' the caught exception, rather than reading ex directly.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Rewrites the layout and printer columns of row RowID_ and stamps the update audit
        ''' columns. RowDesc, IsActive and the image are left untouched; Update_2 and the image
        ''' methods change those.
        ''' </summary>
        Public Function Update_( _
             ByVal RowID_ As Int64 _
            , ByVal RowName_ As String _
            , ByVal PageWidth_ As Int32 _
            , ByVal PageHeight_ As Int32 _
            , ByVal MarginLeft_ As Int32 _
            , ByVal MarginRight_ As Int32 _
            , ByVal MarginTop_ As Int32 _
            , ByVal MarginBottom_ As Int32 _
            , ByVal IsLandscape_ As Boolean _
            , ByVal IsColor_ As Boolean _
            , ByVal PrinterName_ As String _
            , ByVal PaperSize_ As String) As Boolean

            Dim ReturnValue As Boolean = False
            Dim myCommand As New SqlCommand
            Try
                ' The current user's RowID goes into UpdatedBy. The date and time are formatted on
                ' the client, in the same way as in Insert_.
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are not computed here. They are strings that carry the SQL
                ' expressions GETDATE() and (RowUpdateVersion + 1) behind a marker prefix for the
                ' builder. They fill UpdateServerDateTime and bump RowUpdateVersion on every
                ' successful update.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                ' As in Insert_, names and values are paired by index. The last two entries pair
                ' the server-time and version columns with the marked expressions above.
                Dim Fields_() As Object = {RowName, PageWidth, PageHeight, IsLandscape, MarginLeft, MarginRight, MarginTop, MarginBottom, IsColor, PrinterName, PaperSize, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldsValues_() As Object = {RowName_, PageWidth_, PageHeight_, IsLandscape_, MarginLeft_, MarginRight_, MarginTop_, MarginBottom_, IsColor_, PrinterName_, PaperSize_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' The WHERE text refers to @RowID, but the builder does not define it, so the
                ' parameter must be added to the command before execution. If it is missing, the
                ' command fails and the method returns False.
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, FieldsValues_, "(RowID = @RowID)")
                myCommand.CommandTimeout = 300
                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                ' A RowID that matches no row still succeeds and returns True. The affected-row
                ' count is not checked.
                myCommand.ExecuteNonQuery()
                ReturnValue = True
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Narrow update used to rename, describe or activate/deactivate a pattern without touching
        ''' its layout. It also stamps UpdatedBy, the client date and time, server time and
        ''' RowUpdateVersion + 1, like Update_.
        ''' </summary>
        Public Function Update_2( _
             ByVal RowID_ As Int64, _
             ByVal RowName_ As String, _
             ByVal RowDesc_ As String, _
             ByVal IsActive_ As Boolean) As Boolean

            Dim ReturnValue As Boolean = False
            Dim myCommand As New SqlCommand
            Try
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                ' Eight names paired by index with the eight values on the next line.
                Dim Fields_() As Object = {RowName, RowDesc, IsActive, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldsValues_() As Object = {RowName_, RowDesc_, IsActive_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' As in Update_, @RowID is supplied after the builder returns, right before
                ' execution.
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, FieldsValues_, "(RowID = @RowID)")
                myCommand.CommandTimeout = 300
                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                myCommand.ExecuteNonQuery()
                ReturnValue = True
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Removes the row by RowID inside the caller's transaction. True means only that the
        ''' statement ran; a RowID with no row still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim ReturnValue As Boolean = False
            Dim myCommand As New SqlCommand
            Try
                ' The single-element arrays give the builder a WHERE on RowID with RowID_ as its
                ' value. More name/value pairs added at the same positions would narrow the match
                ' further.
                Dim WhereFields_() As Object = {RowID}
                Dim WhereFieldsValues_() As Object = {RowID_}
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, WhereFields_, WhereFieldsValues_)
                myCommand.CommandTimeout = 300
                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.ExecuteNonQuery()
                ReturnValue = True
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

#End Region

#Region "Select 1"

        ''' <summary>
        ''' Returns all columns of the row with this RowID, read on a fresh connection outside any
        ''' caller transaction.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim DtSet_ As New DataSet
            Dim DtAdp_ As New SqlDataAdapter
            ' A private connection per call means this read cannot see uncommitted rows written
            ' through this object's Transaction.
            Dim Sqlcnn_ As New SqlConnection(PublicVariables.CnString)
            Dim myCommand As New SqlCommand
            Try
                Sqlcnn_.Open()
                myCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                ' Reads allow 2000 seconds, longer than the 300 used for writes.
                myCommand.CommandTimeout = 2000
                myCommand.Connection = Sqlcnn_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                DtAdp_.SelectCommand = myCommand
                ' Fill creates Tables(0) even when no row matches, so the returned table is empty
                ' rather than Nothing when the RowID is unknown.
                DtAdp_.Fill(DtSet_)
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, errors are recorded and then rethrown. Callers
                ' therefore get an exception here, not a default value.
                Throw
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                myCommand.Dispose()
                DtAdp_.Dispose()
                ' The connection is closed only if Open succeeded. A failed Open leaves it closed
                ' and skips this step.
                If Sqlcnn_.State = ConnectionState.Open Then Sqlcnn_.Close()
            End Try
            Return DtSet_.Tables(0)
        End Function

#End Region

#Region "Select All"

        ''' <summary>
        ''' Lists the current company's patterns with the names of the inserting and updating users,
        ''' filtered by active state and by an optional caller-supplied condition.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable

            Dim DtSet_ As New DataSet
            Dim DtAdp_ As New SqlDataAdapter
            Dim Sqlcnn_ As New SqlConnection(PublicVariables.CnString)
            Dim myCommand As New SqlCommand

            Try

                ' Enums.IsActive.All, or any value not listed below, adds no active filter. Active
                ' and InActive add a condition on A.IsActive. Each fragment starts with "and"
                ' because it follows the company condition.
                Dim IsActiveWhere_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveWhere_ = ""
                    Case Enums.IsActive.Active
                        IsActiveWhere_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.InActive
                        IsActiveWhere_ = "and (A.IsActive=0)"
                End Select

                Dim Sql1 As String = ""
                Sql1 &= "SELECT A.*" & vbCrLf
                ' The LEFT JOINs keep a pattern whose InsertedBy or UpdatedBy has no SC_UserInfo
                ' row. In that case InsertedBy_N or UpdatedBy_N is NULL.
                Sql1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql1 &= "FROM TR_ChequePrintPattern A " & vbCrLf
                Sql1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' (1=1) lets each following condition begin with AND whether or not an earlier one
                ' exists.
                Sql1 &= "WHERE (1=1)" & vbCrLf
                Sql1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql1 &= IsActiveWhere_ & vbCrLf

                Dim Sql2 As String = ""
                ' Lets this batch read rows that other sessions have not committed, so results can
                ' include changes that are later rolled back.
                Sql2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql2 &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as derived table Q lets Where_ filter on the computed
                ' columns InsertedBy_N and UpdatedBy_N as well as the table's own columns.
                Sql2 &= "(" & Sql1 & ")Q" & vbCrLf
                Sql2 &= "WHERE (1=1) " & vbCrLf
                ' Where_ is pasted into the SQL text as-is, after WHERE (1=1), so it must be empty
                ' or start with AND. For example, "AND (Q.IsColor = 1)". Quote any values it
                ' contains correctly.
                Sql2 &= Where_ & vbCrLf
                Sql2 &= vbCrLf

                Sqlcnn_.Open()
                myCommand.CommandTimeout = 2000
                myCommand.Connection = Sqlcnn_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = Sql2
                ' The company filter is always applied through this parameter, so Where_ cannot
                ' widen the result to other companies' rows unless it adds an OR.
                myCommand.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                DtAdp_.SelectCommand = myCommand
                DtAdp_.Fill(DtSet_)
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                myCommand.Dispose()
                DtAdp_.Dispose()
                If Sqlcnn_.State = ConnectionState.Open Then Sqlcnn_.Close()
            End Try
            Return DtSet_.Tables(0)
        End Function

#End Region

#Region "Is"

        ''' <summary>
        ''' Returns True when no other row of the current company already has this name. The check
        ''' also counts the Farsi- and Arabic-normalised spellings of RowName_ as matches. Pass the
        ''' row's own RowID when editing, so the row does not clash with itself.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
            ' Left False if anything throws, so a failed check reports the name as not unique.
            Dim ReturnFunction As Boolean = False
            Dim Sqlcnn_ As New SqlConnection(PublicVariables.CnString)
            Dim myCommand As New SqlCommand
            Dim Change As Int64 = 0
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT COUNT(*) " & vbCrLf
                Sql &= "FROM TR_ChequePrintPattern A" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "AND ((A.RowName = @RowName)" & vbCrLf
                ' Matching the GetFarsi and GetArabic variants catches names that differ from an
                ' existing one only in which form of a character was typed.
                Sql &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                Sql &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' Excludes the row being edited. A new row is compared against every row whose
                ' RowID differs from the value passed.
                Sql &= "AND (A.RowID <> @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Sqlcnn_.Open()
                myCommand.CommandTimeout = 2000
                myCommand.Connection = Sqlcnn_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandText = Sql
                With myCommand
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' GetNumericValue turns a missing scalar into 0D before the conversion to
                    ' Int64, so COUNT(*) is read as a whole number.
                    Change = Convert.ToInt64(Validating.GetNumericValue(myCommand.ExecuteScalar, 0D))
                End With

                ' For example, a count of 0 gives True (name free), and a count of 2 gives False.
                If Change = 0 Then
                    ReturnFunction = True
                Else
                    ReturnFunction = False
                End If

            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                ' The command is released by dropping the reference; it is not disposed, unlike in
                ' the other methods.
                myCommand = Nothing
                If Sqlcnn_.State = ConnectionState.Open Then Sqlcnn_.Close()
            End Try
            Return ReturnFunction
        End Function

#End Region

#Region "Image Functions"

        ''' <summary>
        ''' Stores the whole content of Imag_ in the Img column of row RowID_, inside the caller's
        ''' transaction.
        ''' </summary>
        Public Function UPDATE_Image_(ByVal RowID_ As Int64, ByVal Imag_ As System.IO.MemoryStream) As Boolean
            Dim ReturnValue As Boolean = False
            Dim myCommand As New SqlCommand
            Try

                Dim Sql_ As String = ""
                ' Plain SQL instead of the builder. Only Img changes, so the audit columns and
                ' RowUpdateVersion are not stamped.
                Sql_ &= "UPDATE TR_ChequePrintPattern SET Img = @Img WHERE (RowID = @RowID) " & vbCrLf
                Sql_ &= "" & vbCrLf

                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandTimeout = 300
                myCommand.CommandText = Sql_
                With myCommand
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' MemoryStream.ToArray copies the entire buffer whatever the stream's Position
                    ' is, so the caller need not rewind. Passing Nothing throws; the general
                    ' handler then records the error and the method returns False.
                    .Parameters.AddWithValue("@IMG", Imag_.ToArray)
                    .ExecuteNonQuery()
                    ReturnValue = True
                End With
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "UPDATE_Image_"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "UPDATE_Image_"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Clears the stored image of row RowID_ inside the caller's transaction. As with
        ''' UPDATE_Image_, the audit columns and version stay unchanged.
        ''' </summary>
        Public Function UPDATE_Image_To_Null(ByVal RowID_ As Int64) As Boolean
            Dim ReturnValue As Boolean = False
            Dim myCommand As New SqlCommand
            Try

                Dim Sql_ As String = ""
                Sql_ &= "UPDATE TR_ChequePrintPattern SET IMG = null WHERE (RowID = @RowID) " & vbCrLf
                Sql_ &= "" & vbCrLf

                myCommand.Connection = Connection_
                myCommand.Transaction = Transaction_
                myCommand.CommandType = CommandType.Text
                myCommand.CommandTimeout = 300
                myCommand.CommandText = Sql_
                myCommand.Parameters.AddWithValue("@RowID", RowID_)
                myCommand.ExecuteNonQuery()
                ReturnValue = True
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "UPDATE_Image_To_Null"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "UPDATE_Image_To_Null"
            Finally
                myCommand.Dispose()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the Img bytes of row RowID_ on a private connection and wraps them in a new
        ''' MemoryStream positioned at 0.
        ''' </summary>
        Public Function GetImage_(ByVal RowID_ As Int64) As System.IO.MemoryStream
            Dim Sqlcnn_ As New SqlConnection(PublicVariables.CnString)
            ' Stays Nothing on every failure path, so callers must test for Nothing; this method
            ' records errors but does not rethrow them.
            Dim Ms_ As System.IO.MemoryStream = Nothing
            Try
                Sqlcnn_.Open()
                Dim sda As New SqlDataAdapter("SELECT IMG FROM TR_ChequePrintPattern WHERE RowID = @RowID", Sqlcnn_)
                sda.SelectCommand.CommandType = CommandType.Text
                sda.SelectCommand.CommandTimeout = 2000
                sda.SelectCommand.Parameters.AddWithValue("@RowID", RowID_)
                Dim ds As New DataSet
                sda.Fill(ds)
                ' If no row matches, Rows(0) throws. If IMG is NULL, the DBNull value cannot be
                ' cast to Byte(). Both cases end in the general handler and leave the result
                ' Nothing.
                Dim bmp As Byte() = ds.Tables(0).Rows(0).Item("IMG")
                Ms_ = New System.IO.MemoryStream(bmp)
                ' The explicit Close covers the success path. Finally closes the connection again
                ' only if an exception left it open.
                Sqlcnn_.Close()
            Catch PublicException As SqlException
                PublicVariables.Err_.ErrDesc = PublicException.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & PublicException.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GetImage_"
            Catch ex As System.Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "GetImage_"
            Finally
                If Sqlcnn_.State = ConnectionState.Open Then Sqlcnn_.Close()
            End Try
            Return Ms_
        End Function

#End Region

    End Class

End Namespace
