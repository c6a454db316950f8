Imports WelmeviaLibrary
Imports ERP_Common

Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_TicketStatusType table, limited to the current company held in
''' ERP_Common.PublicVariables. The write methods (Insert_, Update_, Update_SortIndex, Delete_) run
''' on the caller's Connection_ and Transaction_, so those must be set, through the first
''' constructor or the properties, before any write. The read methods instead open and close their
''' own connection from PublicVariables.CnString and read at READ UNCOMMITTED. No method throws:
''' each catches every exception, records the message, number and routine name in
''' PublicVariables.Err_, and returns False, an empty DataTable or a fallback value. CanEdit and
''' CanDelete check that a row exists through Select_By_RowID before a caller edits or deletes it.
''' </summary>
Public Class CR_TicketStatusType

#Region "Constructor"

    ''' <summary>
    ''' Prefix for ErrRutine; each catch appends its method name so Err_ shows which routine failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketStatusType."
    ''' <summary>
    ''' Table name passed to the SQL_Builder calls; the hand-written queries below spell
    ''' CR_TicketStatusType literally, so a rename must change both.
    ''' </summary>
    Public Const TableName_ As String = "CR_TicketStatusType"

    ''' <summary>
    ''' Used only by the four write methods; the reads never touch them. Whoever creates this object
    ''' owns the connection and transaction and must open, commit and dispose them, since this class
    ''' only attaches them to commands.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods,
    ''' CanEdit and CanDelete; set Connection, and Transaction if one is used, before calling a
    ''' write method, or the command fails and the method returns False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Column names of the table, used as field lists for the builder and as keys when reading the
    ''' returned DataTables.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
    Public Const SortIndex As String = "SortIndex"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Insert_ fills InsertedBy, FDateInsert, FTimeInsert and UniqueIdentifierValue; Update_ fills
    ''' UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion;
    ''' InsertServerDateTime is never written by this class.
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
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Insert , Update , Delete"

    ''' <summary>
    ''' Inserts one row for the current company and user and returns True only when ExecuteNonQuery
    ''' completed without an exception. IsActive, RowUpdateVersion and InsertServerDateTime are not
    ''' in the column list, so the statement leaves them to the table. The new RowID is not
    ''' returned; UniqueIdentifierValue_ is the caller-supplied value that identifies the row
    ''' afterwards.
    ''' </summary>
    Public Function Insert_(
                            ByVal RowName_ As String,
                            ByVal RowNameEn_ As String,
                            ByVal SortIndex_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String
                            ) As Boolean

        Insert_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Both ids are read from shared session state at call time and narrowed to Integer; a
            ' value outside the Int32 range throws OverflowException, which the general catch
            ' turns into a False return.
            Dim CurrentCompanyId As Integer = CType(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID, Integer)
            Dim CurrentUserId As Integer = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Integer)
            Dim UDate As String = FarsiDate.strFarsiDate
            Dim UTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Names and values are paired by position: the nine entries of Fn_c match the nine of
            ' Fv_c, so adding a column means adding it at the same index in both arrays.
            Dim Fn_c As Object() = New Object() {
                                      GN_Company_ID, RowName, RowNameEn, SortIndex,
                                      RowDesc, InsertedBy, FDateInsert, FTimeInsert,
                                      UniqueIdentifierValue
                                     }

            Dim Fv_c As Object() = New Object() {
                                      CurrentCompanyId, RowName_, RowNameEn_, SortIndex_,
                                      RowDesc_, CurrentUserId, UDate, UTime,
                                      UniqueIdentifierValue_
                                     }

            ' The builder returns a new command that replaces the one created above; the Finally
            ' block disposes whichever command Cmd refers to at that point.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fn_c, Fv_c)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlClient.SqlException
            ' Err.Number and the SqlException error code are joined as text in the form
            ' Err.Number/ErrorCode, so ErrNumber holds a string here and a plain number in the
            ' general catch.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns and the update audit columns of the row whose RowID equals
    ''' RowID_. The WHERE clause has no company filter, so the RowID alone selects the row. The row
    ''' count from ExecuteNonQuery is ignored: True means the statement ran, and a RowID_ that
    ''' matches no row still yields True, which is why CanEdit exists as a prior check.
    ''' </summary>
    Public Function Update_(
                            ByVal RowID_ As Int64,
                            ByVal RowName_ As String,
                            ByVal RowNameEn_ As String,
                            ByVal SortIndex_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal IsActive_ As Boolean
                            ) As Boolean
        Update_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim CurrentUserId As Integer = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Integer)

            Dim UDate As String = FarsiDate.strFarsiDate
            Dim UTime As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL text with the <<Sql_Keyword>> prefix, passed to
            ' Build_Update_Command alongside the literal values; UpdateServerDateTime gets
            ' GETDATE() from the database server, while FDateUpdate and FTimeUpdate hold the
            ' strings built in the two lines above, and the text (RowUpdateVersion + 1) refers to
            ' the version already stored in the row.
            Dim UpdateServerDateTime_SqlKeyWord As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_SqlKeyWord As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Ten names paired by index with the ten values in FV_c; keep both arrays in the same
            ' order and length.
            Dim FN_c() As Object = New Object() {
                                                   IsActive, RowName, RowNameEn, SortIndex,
                                                   RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate,
                                                   UpdateServerDateTime, RowUpdateVersion
                                                 }

            Dim FV_c() As Object = New Object() {
                                                    IsActive_, RowName_, RowNameEn_, SortIndex_,
                                                    RowDesc_, CurrentUserId, UDate, UTime,
                                                    UpdateServerDateTime_SqlKeyWord, RowUpdateVersion_SqlKeyWord
                                                }
            ' @RowID is referenced in the WHERE text and supplied by AddWithValue after the
            ' builder returns, so the name here and in the parameter call must match.
            Dim where As String = "(RowID = @RowID)"
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FN_c, FV_c, where)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            Update_ = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only SortIndex: no audit columns are set and RowUpdateVersion is not incremented, so
    ''' reordering leaves the update history as it was. As in Update_, True only means the statement
    ''' ran.
    ''' </summary>
    Public Function Update_SortIndex(
                                        ByVal RowID_ As Int64,
                                        ByVal SortIndex_ As Decimal
                                    ) As Boolean
        Update_SortIndex = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim FN_c() As Object = New Object() {SortIndex}
            Dim FV_c() As Object = New Object() {SortIndex_}
            Dim where As String = "(RowID = @RowID)"
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FN_c, FV_c, where)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            Update_SortIndex = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Update_SortIndex"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Update_SortIndex"
        Finally
            Cmd.Dispose()
        End Try
    End Function

    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Delete_ = False
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim FN_c() As Object = New Object() {RowID}
            Dim FV_c() As Object = New Object() {RowID_}

            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FN_c, FV_c)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Delete_ = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every column of one row by RowID through a SELECT built by Build_SelectAll_Command,
    ''' with no company or IsActive filter. A missing row gives a table with no rows, while a
    ''' failure before Fill creates any table gives a new empty DataTable.
    ''' </summary>
    Public Function Select_By_RowID(
                                        ByVal RowID_ As Int64
                                    ) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        ' Opens its own connection instead of Connection_, so this read does not join the caller's
        ' transaction.
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_By_RowID"
        Finally
            cmd.Dispose()
            da.Dispose()
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        ' Fill adds a table even for zero rows, so Tables.Count is 0 only when the query never
        ' completed; returning a fresh DataTable keeps callers from indexing into an empty
        ' collection.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows with the names of the inserting and updating users joined
    ''' in as InsertedBy_N and UpdatedBy_N. The inner query is wrapped as Q, so Where_ and
    ''' SortFileds_ refer to Q's column names without the A. prefix. Where_ is appended after WHERE
    ''' (1=1), so it must be empty or start with AND, for example AND (RowName LIKE N'a%'); pass an
    ''' empty string, not Nothing, in SortFileds_ for the default order.
    ''' </summary>
    Public Function Select_All(
                    ByVal IsActive_ As ERP_Common.Enums.IsActive,
                    ByVal Where_ As String,
                    ByVal SortFileds_ As String
                    ) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr As String = ""
            ' All adds no filter, while Active and InActive add a condition on IsActive. A value
            ' outside these three cases also leaves the string empty and returns rows in every
            ' state.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.Active
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    IsActiveStr = "and (A.IsActive=0)"
            End Select


            Dim fn As String = ""
            fn += "SELECT A.*" + vbCrLf
            fn += ",U1.RowName AS InsertedBy_N" + vbCrLf
            fn += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            fn += "FROM CR_TicketStatusType A " + vbCrLf
            fn += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            fn += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            ' WHERE (1=1) lets each following condition start with AND, whether or not it is the
            ' first.
            fn += "WHERE (1=1)" + vbCrLf
            fn += "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            fn += IsActiveStr & vbCrLf

            Dim Str As String = ""
            ' READ UNCOMMITTED avoids waiting on locks held by other sessions, so the result may
            ' include rows from transactions that later roll back.
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Str += "SELECT * FROM " + vbCrLf
            Str += "(" + fn + ")Q" + vbCrLf
            Str += "WHERE (1=1) " + vbCrLf
            Str += Where_ + vbCrLf
            ' A blank or whitespace-only SortFileds_ falls back to SortIndex ASC; otherwise the
            ' text is used as the ORDER BY list exactly as given.
            If SortFileds_.Trim.Length > 0 Then
                Str += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str += "ORDER BY SortIndex ASC" + vbCrLf
            End If
            Str += vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            ' The company filter sits inside the inner query, so rows outside the current company
            ' are gone before Where_ is applied, whatever Where_ contains.
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_All"
        Finally
            cmd.Dispose()
            da.Dispose()
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Uses the same filtering and ordering as Select_All, but Q exposes only RowID and SortIndex,
    ''' so Where_ and SortFileds_ may name only those two columns. Its ordered rows give each RowID
    ''' with its current SortIndex, the pair that Update_SortIndex takes per row. Errors are
    ''' recorded under the routine name Select_RowIDs.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(
                            ByVal IsActive_ As ERP_Common.Enums.IsActive,
                            ByVal Where_ As String,
                            ByVal SortFileds_ As String
                            ) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.Active
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    IsActiveStr = "and (A.IsActive=0)"
            End Select


            Dim fn As String = ""
            fn += "SELECT A.RowID, A.SortIndex " + vbCrLf
            fn += "FROM CR_TicketStatusType A " + vbCrLf
            fn += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            fn += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            fn += "WHERE (1=1)" + vbCrLf
            fn += "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            fn += IsActiveStr & vbCrLf

            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Str += "SELECT * FROM " + vbCrLf
            Str += "(" + fn + ")Q" + vbCrLf
            Str += "WHERE (1=1) " + vbCrLf
            Str += Where_ + vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                Str += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str += "ORDER BY SortIndex ASC" + vbCrLf
            End If
            Str += vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            da.SelectCommand = cmd
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_RowIDs"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Select_RowIDs"
        Finally
            cmd.Dispose()
            da.Dispose()
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one more than the highest SortIndex in the current company, or 1 when the company
    ''' has no rows, because ISNULL turns the empty MAX into 0. For indexes 1, 2 and 5 the result is
    ''' 6. Count_ starts at 1, so a failed query also returns 1.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        Dim Count_ As Int64 = 1
        Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Str += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" + vbCrLf
            Str += "FROM CR_TicketStatusType A" + vbCrLf
            Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Str += vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ' The value passes through Int64 before becoming Decimal, so a fractional maximum
            ' loses its fraction: a maximum of 2.5 gives 3.5, which converts to 4. Nothing
            ' reserves the number, so two callers asking before either inserts receive the same
            ' value.
            Count_ = CType(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1), Int64)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Get_New_SortIndex"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "Get_New_SortIndex"
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
        Return CType(Count_, Decimal)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has a RowName equal to RowName_ or to
    ''' the variants produced by GetFarsi and GetArabic. The row with RowID_ is excluded so an
    ''' edited row does not clash with itself; for a new row, pass a RowID_ that matches no row. Any
    ''' failure returns False, so an error reads as not unique.
    ''' </summary>
    Public Function IsUnique_RowName(
                                ByVal RowName_ As String,
                                ByVal RowID_ As Int64
                                ) As Boolean
        IsUnique_RowName = False
        Dim cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Str As String = ""
            Str += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            Str += "SELECT COUNT(*) " + vbCrLf
            Str += "FROM CR_TicketStatusType A" + vbCrLf
            Str += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            Str += "AND ((A.RowName = @RowName)" + vbCrLf
            Str += "OR (A.RowName = @RowName_Farsi)" + vbCrLf
            Str += "OR (A.RowName = @RowName_Arabic))" + vbCrLf
            Str += "AND (A.RowID <> @RowID)" + vbCrLf
            Str += vbCrLf
            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds before it
            ' times out.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' A count of zero means unique; any count of 1 or more, for example one other row with
            ' the same name, returns False.
            If CType(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0), Int64) = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ERP_DatabaseLayer.CRM.CR_TicketStatusType.ClassFullName_ & "IsUnique_RowName"
        Finally
            cmd = Nothing
            If (cn.State = ConnectionState.Open) Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears Err_ first so a stale message from an earlier call is not shown, then treats the row
    ''' as editable only if Select_By_RowID finds it. A query failure inside Select_By_RowID also
    ''' yields no rows, so it is reported with the same not-found message, while ErrNumber and
    ''' ErrRutine keep what the select recorded. MsgErr runs only when the result is False and
    ''' IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64,
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Mirrors CanEdit with a delete-specific message; it checks only that the row exists, not
    ''' whether other tables still refer to it.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64,
                                ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

#End Region

End Class
End Namespace
