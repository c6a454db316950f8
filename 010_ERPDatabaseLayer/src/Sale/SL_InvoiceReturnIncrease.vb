Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common

Namespace Sale
''' <summary>
''' NAME:         Sale InvoiceReturn Increase Insert - Delete and Select
''' </summary>
Public Class SL_InvoiceReturnIncrease
    '  Declaration Constant -------------------------------------------------
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceReturnIncrease."
    ''' <summary>
    ''' Reads and writes rows of the SL_InvoiceReturnIncrease table, each tied to a parent row
    ''' through SL_InvoiceReturnH_ID. Insert_ and Delete_ run on the caller's connection and
    ''' transaction, then call SL_InvoiceReturnD.Update_SummurizeInHeader for that parent ID in the
    ''' same transaction so its totals are recalculated. The select and lookup methods each open
    ''' their own connection from PublicVariables.CnString and read with READ UNCOMMITTED. Failures
    ''' are recorded in the shared Err_ object: the write methods and scalar lookups return False or
    ''' -1 instead of throwing, while the two select methods rethrow.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceReturnIncrease"
    ''' <summary>
    ''' Column-name constants, passed to the command builders and usable by callers to read result
    ''' columns by name.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_InvoiceReturnH_ID As String = "SL_InvoiceReturnH_ID"
    Public Const SL_InvoiceIncreaseType_ID As String = "SL_InvoiceIncreaseType_ID"
    Public Const SL_Fix_PercentOrPrice_ID As String = "SL_Fix_PercentOrPrice_ID"
    Public Const IncreasePercent As String = "IncreasePercent"
    Public Const IncreaseTot As String = "IncreaseTot"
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
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#Region "Instance "
    ''' <summary>
    ''' Used only by Insert_ and Delete_, and handed on to SL_InvoiceReturnD so the header
    ''' recalculation joins the same transaction; the read methods ignore it.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    ''' <summary>
    ''' Must already be open before Insert_ or Delete_ is called, because ExecuteNonQuery fails on a
    ''' closed connection; with the parameterless constructor it stays Nothing and both write
    ''' methods return False.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ' Consructor for with Transaction calling.
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ' Consructor for none Transaction calling.
    Public Sub New()
    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' Returns True only if the insert and the parent summary update both succeed. Company,
    ''' inserting user, Farsi date and time are taken from session globals rather than from the
    ''' parameters.
    ''' </summary>
    Public Function Insert_( _
                            ByVal SL_InvoiceReturnH_ID_ As Long, _
                            ByVal SL_InvoiceIncreaseType_ID_ As Long, _
                            ByVal SL_Fix_PercentOrPrice_ID_ As Integer, _
                            ByVal IncreasePercent_ As Decimal, _
                            ByVal IncreaseTot_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Sql_cmd As New SqlCommand

        Try

            ' Rows are stamped with whichever company and user are current in PublicVariables at
            ' call time.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim UserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            '@1.CreateCommand
            Sql_cmd = Build_Insert_Command(TableName_, _
                           New Object() _
                           { _
                           GN_Company_ID, _
                           SL_InvoiceReturnH_ID, _
                           SL_InvoiceIncreaseType_ID, _
                           SL_Fix_PercentOrPrice_ID, _
                           IncreasePercent, _
                           IncreaseTot, _
                           RowDesc, _
                           InsertedBy, _
                           FDateInsert, _
                           FTimeInsert, _
                           UniqueIdentifierValue _
                           }, _
                           New Object() _
                           { _
                           GN_Company_ID_, _
                           SL_InvoiceReturnH_ID_, _
                           SL_InvoiceIncreaseType_ID_, _
                           SL_Fix_PercentOrPrice_ID_, _
                           IncreasePercent_, _
                           IncreaseTot_, _
                           RowDesc_, _
                           UserID_, _
                           FDateInsert_, _
                           FTimeInsert_, _
                           UniqueIdentifierValue_ _
                           } _
                           )

            ' The two arrays given to Build_Insert_Command are matched by position, so a new
            ' column needs its name and its value at the same index in both. The command is
            ' enlisted in Transaction_, which ADO.NET requires when the connection has a pending
            ' local transaction.
            Sql_cmd.Connection = Me.Connection_
            Sql_cmd.Transaction = Me.Transaction_
            ' Timeout is in seconds.
            Sql_cmd.CommandTimeout = 300
            ' Execute
            Sql_cmd.ExecuteNonQuery()

            Dim SL_InvoiceReturnD_ As SL_InvoiceReturnD
            ' Built on the same transaction and connection, so the header recalculation sees the
            ' row just inserted.
            SL_InvoiceReturnD_ = New SL_InvoiceReturnD(Transaction_, Me.Connection)


            ' If the summary update fails, the inserted row is not removed here; only rolling back
            ' the caller's transaction undoes it. GoTo out of the Try still runs the Finally
            ' block.
            If Not (SL_InvoiceReturnD_.Update_SummurizeInHeader(SL_InvoiceReturnH_ID_)) Then GoTo ExitProc
            Ret_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' Stored as "legacy Err number/ADO error code", for example "5/-2146232060".
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Sql_cmd.Dispose()
        End Try

ExitProc:

        Return Ret_

    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes one row by RowID and then recalculates its parent's summary. The parent ID has to be
    ''' read before the delete, because afterwards the row no longer exists.
    ''' </summary>
    Public Function Delete_( _
                            ByVal RowID_ As Long _
                            ) As Boolean
        Dim Ret_ As Boolean = False
        Dim Sql_cmd As New SqlCommand

        Try

            ' @1.CreateCommand
            Sql_cmd = Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})

            ' Assigned before the lookup, but the command is not executed until the lookup has
            ' succeeded.
            Sql_cmd.Connection = Me.Connection_
            Sql_cmd.Transaction = Me.Transaction_
            Sql_cmd.CommandTimeout = 300

            'Je dans la procedure where les ID's sont utilis‚s, il faut qu'on tienne le ID avant de le delete
            Dim SL_InvoiceReturnH_ID_ As Long = Get_SL_InvoiceReturnH_ID(RowID_)
            ' -1 means no row with this RowID was found or the lookup failed. Nothing is deleted
            ' and False is returned. The lookup uses its own connection with READ UNCOMMITTED, so
            ' it can see a row inserted earlier in the caller's still-uncommitted transaction.
            If SL_InvoiceReturnH_ID_ = -1 Then GoTo ExitProc

            ' @2.Execute
            Sql_cmd.ExecuteNonQuery()

            Dim SL_InvoiceReturnD_ As SL_InvoiceReturnD
            SL_InvoiceReturnD_ = New SL_InvoiceReturnD(Transaction_, Me.Connection)


            ' As in Insert_, a failed recalculation leaves the delete in place inside the
            ' transaction, and the method returns False.
            If Not (SL_InvoiceReturnD_.Update_SummurizeInHeader(SL_InvoiceReturnH_ID_)) Then GoTo ExitProc
            Ret_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sql_cmd.Dispose()
        End Try

ExitProc:
        Return Ret_

    End Function

#End Region

#Region "Select"
    ''' <summary>
    ''' Returns all columns of the matching row, or an empty table if none matches. Errors are
    ''' recorded in Err_ and then rethrown, so the return line is never reached on failure.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim Sql_DA As New SqlDataAdapter
        Dim Con_ As New SqlConnection(PublicVariables.CnString)
        Dim Sql_cmd As New SqlCommand

        Try


            Con_.Open()
            '@1.CreateCommand
            Sql_cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Sql_cmd.Connection = Con_
            ' Read timeout of 2000 seconds, much longer than the 300 used for writes.
            Sql_cmd.CommandTimeout = 2000
            '@2.Setpatrammter
            Sql_cmd.Parameters.AddWithValue("@RowID", RowID_)
            '@3.Execute
            Sql_DA.SelectCommand = Sql_cmd
            Sql_DA.Fill(DS_)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Sql_cmd.Dispose() : Sql_DA.Dispose()
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try

        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the rows for one parent ID, plus the display names of the increase type and the
    ''' percent-or-price choice. Where_ is inserted verbatim after WHERE (1=1), so it must be empty
    ''' or start with AND/OR. It may refer to any column of Q, including the _N name columns, for
    ''' example "AND IncreaseTot &gt; 0".
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceReturnH_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim Sql_DA As New SqlDataAdapter
        Dim Con_ As New SqlConnection(PublicVariables.CnString)
        Dim Sql_cmd As New SqlCommand

        Try

            Dim JoinText_ As String = ""
            Dim FldText_ As String = ""

            FldText_ += "SELECT A.*" & vbCrLf
            FldText_ += ",IIT.RowName AS SL_InvoiceIncreaseType_ID_N" & vbCrLf
            FldText_ += ",FPOP.RowName AS SL_Fix_PercentOrPrice_ID_N" & vbCrLf
            FldText_ += "FROM SL_InvoiceReturnIncrease A " & vbCrLf
            ' These INNER JOINs drop any row whose type ID or percent/price ID has no match in its
            ' lookup table, so such rows do not appear here even though Get_Sum_IncreaseTot still
            ' counts them.
            FldText_ += "INNER JOIN SL_InvoiceIncreaseType IIT ON A.SL_InvoiceIncreaseType_ID = IIT.RowID" & vbCrLf
            FldText_ += "INNER JOIN SL_Fix_PercentOrPrice FPOP ON A.SL_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
            FldText_ += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & vbCrLf
            FldText_ += "" & vbCrLf

            Dim sSql As String = ""
            ' Allows dirty reads, so rows from uncommitted transactions on other connections can
            ' appear in the result.
            sSql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sSql += JoinText_ & vbCrLf
            sSql += "SELECT * FROM " & vbCrLf
            ' The joined query is wrapped as derived table Q so that Where_ can filter on the
            ' computed _N columns by their aliases.
            sSql += "(" & FldText_ & ")Q" & vbCrLf
            sSql += "WHERE (1=1) " & vbCrLf
            sSql += Where_ & vbCrLf
            sSql += "" & vbCrLf

            Con_.Open()
            '1.CreateCommand
            Sql_cmd.Connection = Con_
            Sql_cmd.CommandTimeout = 2000
            Sql_cmd.CommandType = CommandType.Text
            Sql_cmd.CommandText = sSql

            '2.Setpatrammter
            Sql_cmd.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)

            '3.Execute
            Sql_DA.SelectCommand = Sql_cmd
            Sql_DA.Fill(DS_)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Sql_cmd.Dispose() : Sql_DA.Dispose()
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try

        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the parent ID of one row, or -1 when the row is missing or an error occurs; errors
    ''' are recorded but not rethrown. Delete_ relies on the -1 value.
    ''' </summary>
    Public Function Get_SL_InvoiceReturnH_ID(ByVal RowID_ As Long) As Long
        Dim Ret_ As Long = -1
        Dim Con_ As New SqlConnection(PublicVariables.CnString)
        Dim Sql_cmd As New SqlCommand
        Try
            Dim Sql_ As String = ""
            ' READ UNCOMMITTED lets this separate connection read rows held by another open
            ' transaction without waiting on its locks.
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT SL_InvoiceReturnH_ID " & vbCrLf
            Sql_ += "FROM SL_InvoiceReturnIncrease A" & vbCrLf
            Sql_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_ += "" & vbCrLf

            Con_.Open()
            ' @1.CreateCommand
            Sql_cmd.Connection = Con_
            Sql_cmd.CommandTimeout = 2000
            Sql_cmd.CommandType = CommandType.Text
            Sql_cmd.CommandText = Sql_
            '@2.Setpatrammter
            Sql_cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' @Execute
            Ret_ = GetNumericValue(Sql_cmd.ExecuteScalar, -1)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
        Finally
            Sql_cmd = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
        Return Ret_

    End Function

    ''' <summary>
    ''' Returns the total IncreaseTot for one parent. ISNULL turns the empty-set NULL into 0, so a
    ''' parent with no rows gives 0. For example, rows of 150.00 and 50.00 give 200.00. On a caught
    ''' error the initial -1 is returned, which callers can tell apart from the 0 for an empty set.
    ''' </summary>
    Public Function Get_Sum_IncreaseTot(ByVal SL_InvoiceReturnH_ID_ As Long) As Decimal
        Dim Ret_ As Decimal = -1
        Dim Con_ As New SqlConnection(PublicVariables.CnString)
        Dim Sql_cmd As New SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT ISNULL(SUM(A.IncreaseTot),0) " & vbCrLf
            Sql_ += "FROM SL_InvoiceReturnIncrease A" & vbCrLf
            Sql_ += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & vbCrLf
            Sql_ += "" & vbCrLf

            Con_.Open()
            ' @1.CreateCommand
            Sql_cmd.Connection = Con_
            ' No CommandTimeout is set here, so the ADO.NET default of 30 seconds applies, unlike
            ' the other reads.
            Sql_cmd.CommandType = CommandType.Text
            Sql_cmd.CommandText = Sql_
            '@2.Setpatrammter
            Sql_cmd.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)

            ' @Execute
            Ret_ = GetNumericValue(Sql_cmd.ExecuteScalar, 0)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
        Finally
            ' The connection is closed here; Ret_ keeps the value from before the error, either -1
            ' or the fetched sum.
            Sql_cmd = Nothing
            If Con_.State = ConnectionState.Open Then Con_.Close()
        End Try
        Return Ret_

    End Function

#End Region
End Class
End Namespace
