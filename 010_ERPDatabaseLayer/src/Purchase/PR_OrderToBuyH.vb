Imports System.Data.SqlClient
Imports ERP_Common

Namespace Purchase
''' <summary>
''' Data access for the PR_OrderToBuyH table, in two modes. Insert_, Update_,
''' Update_PR_BeforeInvoiceH_ID and Delete_ run on the connection and transaction held in this
''' object, so the caller owns opening, committing and rolling back. Every read opens its own
''' connection from PublicVariables.CnString. Write methods and the scalar getters never throw: they
''' record the error in PublicVariables.Err_ and return False or a default value. Select_By_RowID,
''' Select_All and Select_For_PR_InvoiceH record the error and then rethrow it.
''' </summary>
Public Class PR_OrderToBuyH
#Region "Constants"
    ''' <summary>
    ''' Each catch block appends the method name to this prefix to build ErrRutine, so callers can
    ''' tell which routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_OrderToBuyH."
    ''' <summary>
    ''' Passed to the shared SQL builder as the target table of the insert, update, delete and
    ''' select-by-RowID commands; the hand-written queries spell the table name out instead.
    ''' </summary>
    Public Const TableName_ As String = "PR_OrderToBuyH"

#Region " Columns "
    ''' <summary>
    ''' Column names used to build the Column_ arrays; each name is paired by position with a value
    ''' in the matching Value_ array.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Vendor As String = "GN_Person_GN_Fix_PersonType_ID_Vendor"
    Public Const PR_BeforeInvoiceH_ID As String = "PR_BeforeInvoiceH_ID"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const Conditions As String = "Conditions"
    Public Const CountDetail As String = "CountDetail"
    Public Const SumItemTot As String = "SumItemTot"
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
#End Region

#End Region

#Region "Variables"
    ''' <summary>
    ''' Only the four write methods use these fields; every select method declares a local
    ''' Connection_ that hides the field and never touches Transaction_.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

#Region " Constractors & Destructors "
    ''' <summary>
    ''' Use this constructor before calling any write method. Pass an open connection and, when a
    ''' transaction is wanted, a transaction started on that same connection, because SqlClient
    ''' rejects a command whose transaction belongs to another connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves both fields Nothing, which is enough for the select methods. A write method called on
    ''' such an instance fails in ExecuteNonQuery, and that failure is caught and reported as False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Insert Update Delete Functions"
    ''' <summary>
    ''' Adds one header row. The company and the inserting user come from the session in
    ''' PublicVariables, not from the arguments. RowID, PR_BeforeInvoiceH_ID and the update audit
    ''' columns are left out of the column list. Returns True once ExecuteNonQuery completes without
    ''' an exception; the new RowID is not returned.
    ''' </summary>
    Public Function Insert_( _
                               ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, _
                               ByVal DocNo_ As Int64, _
                               ByVal FDate_ As String, _
                               ByVal Conditions_ As String, _
                               ByVal RowDesc_ As String, _
                               ByVal UniqueIdentifierValue_ As String _
                              ) As Boolean

        Dim IsSuccess As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            ' Stamping the session's company here is what makes the row visible to Select_All,
            ' IsUnique_DocNo and Get_New_DocNo, which all filter on @GN_Company_ID.
            Dim GN_Company_ID_C As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_C As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are strings produced on the client by library helpers, not
            ' server values.
            Dim FDateInsert_C As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_C As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' A new header starts with no detail count and a zero total; nothing in this class
            ' writes these two columns after the insert.
            Dim CountDetail_C As Int32 = 0
            Dim SumItemTot_C As Decimal = 0

            ' Column_ and Value_ must keep the same length and order, because the builder pairs
            ' them by index. For example, index 5 pairs CountDetail with CountDetail_C, so
            ' inserting a column in only one array shifts every later value into the wrong column.
            Dim Column_() As Object = {GN_Company_ID, _
                                       GN_Person_GN_Fix_PersonType_ID_Vendor, _
                                       DocNo, _
                                       FDate, _
                                       Conditions, _
                                       CountDetail, _
                                       SumItemTot, _
                                       RowDesc, _
                                       InsertedBy, _
                                       FDateInsert, _
                                       FTimeInsert, _
                                       UniqueIdentifierValue}

            Dim Value_() As Object = {GN_Company_ID_C, _
                                      GN_Person_GN_Fix_PersonType_ID_Vendor_, _
                                      DocNo_, _
                                      FDate_, _
                                      Conditions_, _
                                      CountDetail_C, _
                                      SumItemTot_C, _
                                      RowDesc_, _
                                      InsertedBy_C, _
                                      FDateInsert_C, _
                                      FTimeInsert_C, _
                                      UniqueIdentifierValue_}

            ' The builder returns a new command that replaces Command_. Connection, transaction
            ' and timeout must be set after this call, because setting them earlier would
            ' configure the discarded object.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Column_, Value_)

            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' Writes get a 300-second timeout; the reads below use 2000.
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()
            ' The affected-row count from ExecuteNonQuery is not checked, so success means only
            ' that no exception was raised.
            IsSuccess = True

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Insert_"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Insert_"
        Finally
            ' Disposes whichever command Command_ holds at that point, either the builder's
            ' command or the initial empty one if the builder threw.
            Command_.Dispose()
        End Try
        ' False means the error details are in PublicVariables.Err_; the transaction is left for
        ' the caller to roll back.
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Rewrites the editable fields and the update audit of the row with RowID_. Company, the
    ''' insert audit, CountDetail, SumItemTot and PR_BeforeInvoiceH_ID are not in the column list
    ''' and keep their stored values. A RowID_ that matches no row still returns True, because the
    ''' row count is not checked.
    ''' </summary>
    Public Function Update_( _
                               ByVal RowID_ As Int64, _
                               ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, _
                               ByVal DocNo_ As Int64, _
                               ByVal FDate_ As String, _
                               ByVal Conditions_ As String, _
                               ByVal RowDesc_ As String _
                               ) As Boolean

        Dim IsSuccess As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            Dim UpdatedBy_C As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_C As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_C As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expression text carrying a marker prefix rather than data.
            ' The builder receives them paired with UpdateServerDateTime and RowUpdateVersion like
            ' any other value.
            Dim UpdateServerDateTime_C As String = "<<Sql_Keyword>> GETDATE() "
            ' The increment reads the stored value when the statement runs, so a row at version 4
            ' becomes 5 even if this object never read it.
            Dim RowUpdateVersion_C As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Same positional pairing rule as in Insert_: Column_ and Values_ must stay aligned
            ' entry for entry.
            Dim Column_() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor, _
                                       DocNo, _
                                       FDate, _
                                       Conditions, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}

            Dim Values_() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor_, _
                                       DocNo_, _
                                       FDate_, _
                                       Conditions_, _
                                       RowDesc_, _
                                       UpdatedBy_C, _
                                       FDateUpdate_C, _
                                       FTimeUpdate_C, _
                                       UpdateServerDateTime_C, _
                                       RowUpdateVersion_C}

            ' The WHERE text names @RowID but does not supply it; the parameter is added to the
            ' returned command a few lines below.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                             Column_, _
                                                                             Values_, _
                                                                             "(RowID = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            ' The parameter name must match the placeholder in the WHERE text exactly, or the
            ' command fails with an undeclared-variable error.
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            Command_.ExecuteNonQuery()
            IsSuccess = True

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_"
        Finally
            Command_.Dispose()
        End Try
        Return IsSuccess
    End Function

    ''' <summary>
    ''' The argument is typed Object so that it can carry DBNull.Value into the column. Besides the
    ''' link column, only the update audit columns and RowUpdateVersion change. Like Update_, it
    ''' returns True even when no row matches.
    ''' </summary>
    Public Function Update_PR_BeforeInvoiceH_ID(ByVal RowID_ As Int64, ByVal PR_BeforeInvoiceH_ID_ As Object) As Boolean

        Dim IsSuccess As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            ' -1 is the "no link" value: it is turned into DBNull so the column becomes NULL. For
            ' example, 17 stores 17 and -1 clears the link. This matches Get_PR_BeforeInvoiceH_ID,
            ' which returns -1 for a NULL column.
            If PR_BeforeInvoiceH_ID_ = -1 Then
                PR_BeforeInvoiceH_ID_ = DBNull.Value
            End If

            Dim UpdatedBy_C As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_C As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_C As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_C As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_C As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' A single data column followed by the same five audit columns as Update_, paired by
            ' position with Values_.
            Dim Column_() As Object = {PR_BeforeInvoiceH_ID, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}

            Dim Values_() As Object = {PR_BeforeInvoiceH_ID_, _
                                       UpdatedBy_C, _
                                       FDateUpdate_C, _
                                       FTimeUpdate_C, _
                                       UpdateServerDateTime_C, _
                                       RowUpdateVersion_C}

            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                             Column_, _
                                                                             Values_, _
                                                                             "(RowID = @RowID)")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            Command_.Parameters.AddWithValue("@RowID", RowID_)

            Command_.ExecuteNonQuery()
            IsSuccess = True

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_PR_BeforeInvoiceH_ID"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_PR_BeforeInvoiceH_ID"
        Finally
            Command_.Dispose()
        End Try
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Removes a header in three steps on the shared transaction: appendix rows of type
    ''' PR_OrderToInvoice for this RowID, then PR_OrderToBuyD rows through Delete_4, then the header
    ''' itself. If an earlier step has already executed and a later one fails, its changes remain in
    ''' the transaction, so the caller must roll back when False is returned.
    ''' </summary>
    Public Function Delete_( _
                               ByVal RowID_ As Int64 _
                               ) As Boolean

        Dim IsSuccess As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            ' Built with this object's transaction and connection so that its delete joins the
            ' same unit of work.
            Dim GN_Appendix_ As New ERP_DatabaseLayer.General.GN_Appendix(Transaction_, Connection_)
            ' Exit Try jumps straight to Finally, so the header delete is skipped and False is
            ' returned. Err_ is not written by this method in that case.
            If GN_Appendix_.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.PR_OrderToInvoice, RowID_) = False Then
                Exit Try
            End If

            ' The detail delete must succeed before the header delete is attempted; it is given
            ' the header RowID.
            Dim PR_OrderToBuyD_ As New PR_OrderToBuyD(Transaction_, Connection_)
            If PR_OrderToBuyD_.Delete_4(RowID_) = False Then
                Exit Try
            End If

            ' The delete condition is on RowID alone, so it does not check the company.
            Dim Column_() As Object = {RowID}

            Dim Value_() As Object = {RowID_}

            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Column_, Value_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.CommandTimeout = 300

            Command_.ExecuteNonQuery()
            IsSuccess = True

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Delete_"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Delete_"
        Finally
            Command_.Dispose()
        End Try
        Return IsSuccess
    End Function

#End Region

#Region "Select Functions"
    ''' <summary>
    ''' Reads one header row with all its columns into a DataTable; a RowID with no match gives an
    ''' empty table rather than an error. It runs on its own connection outside this object's
    ''' transaction, under the server's default isolation level.
    ''' </summary>
    Public Function Select_By_RowID( _
                               ByVal RowID_ As Int64 _
                               ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        ' Local connection, separate from the field of the same name, opened and closed inside
        ' this call.
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand

        Try
            Connection_.Open()

            ' The WHERE text has no "A." alias, unlike the hand-written queries, because the
            ' builder's SELECT supplies its own FROM.
            Command_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_ _
                                                                                , "RowID = @RowID")
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000

            Command_.Parameters.AddWithValue("@RowID", RowID_)

            DA_.SelectCommand = Command_
            DA_.Fill(DataSet_)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Rethrows the original exception after recording it, so callers of the select methods
            ' must handle exceptions, unlike callers of the write methods.
            Throw
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Command_.Dispose()
            DA_.Dispose()
            ' The connection is closed only when Open succeeded; a failed Open leaves nothing to
            ' close.
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Reached only when Fill succeeded, because both catch blocks rethrow, so Tables(0) exists
        ' here.
        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists headers of the session's company joined with the vendor code and name and the
    ''' inserting and updating user names. The optional filters are vendor, a date or number range
    ''' chosen by SearchDocs_, and the raw SQL text in Where_.
    ''' </summary>
    Public Function Select_All( _
                                ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, _
                                ByVal FDate_1_ As String, _
                                ByVal FDate_2_ As String, _
                                ByVal DocNo_1_ As Int64, _
                                ByVal DocNo_2_ As Int64, _
                                ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                                ByVal Where_ As String _
                               ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand

        Try
            Dim SQLSelect_ As String = ""
            SQLSelect_ += "SELECT A.*" & vbCrLf
            SQLSelect_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
            SQLSelect_ += ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
            SQLSelect_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLSelect_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLSelect_ += "FROM PR_OrderToBuyH A " & vbCrLf
            SQLSelect_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SQLSelect_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' -1 means "any vendor": the condition is left out. The parameter is still added
            ' below, and the server ignores it when unused.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                SQLSelect_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
            End If
            ' ByDate compares FDate between the two strings and ByNo compares DocNo between the
            ' two numbers; both bounds are inclusive. All adds no condition. Only the range
            ' parameters for the chosen branch take effect, though all four are always sent.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ByDate
                    SQLSelect_ += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.ByNo
                    SQLSelect_ += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            SQLSelect_ += vbCrLf

            Dim SQL_ As String = ""
            ' READ UNCOMMITTED lets the query run without waiting on rows locked by open write
            ' transactions, at the cost of possibly seeing changes that are later rolled back.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ refer to the computed columns by
            ' their aliases, such as GN_Person_ID_Vendor_N or InsertedBy_N. WHERE (1=1) lets
            ' Where_ be empty or begin with AND, for example "AND (DocNo > 100)". Where_ is
            ' appended to the command text unchanged.
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            SQL_ += Where_ & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()

            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_

            With Command_
                ' The company always comes from the session, so this method cannot list another
                ' company's rows.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA_.SelectCommand = Command_
            DA_.Fill(DataSet_)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Throw
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Throw
        Finally
            Command_.Dispose()
            DA_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the session's company has DocNo_. When editing, pass the
    ''' row's own RowID so that it is excluded from the count. On any exception the initial False is
    ''' returned, so a failed check reads as "not unique".
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean
        Dim IsUnique_DocNo_ As Boolean = False
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT COUNT(*) " & vbCrLf
            SQL_ += "FROM PR_OrderToBuyH A" & vbCrLf
            SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_ += "AND (A.DocNo = @DocNo)" & vbCrLf
            SQL_ += "AND (A.RowID <> @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_

            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) always yields one number; the fallback 0 applies only if the library cannot
            ' read a numeric value from the result.
            Dim Result_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 0)

            ' Any count above zero, for example 1 when another row already holds DocNo 42, makes
            ' the number not unique.
            If Result_ = 0 Then
                IsUnique_DocNo_ = True
            Else
                IsUnique_DocNo_ = False
            End If
        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "IsUnique_DocNo"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "IsUnique_DocNo"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return IsUnique_DocNo_
    End Function

    ''' <summary>
    ''' Proposes the next document number for the session's company as the highest existing DocNo
    ''' plus one, or 1 when the company has no rows. For example, a maximum of 41 gives 42. The
    ''' number is only computed, not stored, and IsUnique_DocNo checks it against existing rows at
    ''' save time. Returns -1 if the query fails.
    ''' </summary>
    Public Function Get_New_DocNo() As Int64
        Dim New_DocNo As Int64 = -1
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            SQL_ += "FROM PR_OrderToBuyH A" & vbCrLf
            SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_
            Command_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' ISNULL in the SQL already turns an empty table into 0 + 1. The fallback 1 applies
            ' only if the library cannot read the scalar.
            Dim Result_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 1)

            New_DocNo = Result_
        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_New_DocNo"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_New_DocNo"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return New_DocNo
    End Function

    ''' <summary>
    ''' Returns the stored SumItemTot column of one header as it is, without totalling detail rows.
    ''' The result is 0 when the row does not exist, when the column is NULL, or when the query
    ''' fails.
    ''' </summary>
    Public Function Get_SumItemTot(ByVal RowID_ As Int64) As Decimal
        Dim SumItemTot_ As Decimal = 0
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT SumItemTot " & vbCrLf
            SQL_ += "FROM PR_OrderToBuyH A" & vbCrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar returns Nothing when no row matches, so the fallback 0 is also the
            ' value for a missing RowID.
            SumItemTot_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), 0)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_SumItemTot"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_SumItemTot"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return SumItemTot_
    End Function

    ''' <summary>
    ''' Returns the vendor key of one header, or -1 when the row is missing, the column is NULL or
    ''' the query fails. The three cases cannot be told apart from the result.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Vendor(ByVal RowID_ As Int64) As Int64
        Dim GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64 = -1
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT GN_Person_GN_Fix_PersonType_ID_Vendor " & vbCrLf
            SQL_ += "FROM PR_OrderToBuyH A" & vbCrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' The -1 fallback matches the "any vendor" value that Select_All accepts, so passing a
            ' failed lookup straight on to Select_All removes the vendor filter.
            GN_Person_GN_Fix_PersonType_ID_Vendor_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), -1)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return GN_Person_GN_Fix_PersonType_ID_Vendor_
    End Function

    ''' <summary>
    ''' Returns the linked PR_BeforeInvoiceH_ID, or -1 when the column is NULL, the row is missing
    ''' or the query fails. That is the same -1 that Update_PR_BeforeInvoiceH_ID turns back into
    ''' NULL.
    ''' </summary>
    Public Function Get_PR_BeforeInvoiceH_ID(ByVal RowID_ As Int64) As Int64
        Dim PR_BeforeInvoiceH_ID_ As Int64 = -1
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT PR_BeforeInvoiceH_ID " & vbCrLf
            SQL_ += "FROM PR_OrderToBuyH A" & vbCrLf
            SQL_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' A NULL column comes back from ExecuteScalar as DBNull, which the -1 fallback covers
            ' along with a missing row.
            PR_BeforeInvoiceH_ID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar(), -1)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_PR_BeforeInvoiceH_ID"
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_PR_BeforeInvoiceH_ID"
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return PR_BeforeInvoiceH_ID_
    End Function

#Region "Report Functions"
    ''' <summary>
    ''' Same query shape and parameters as Select_All, with two differences: the vendor filter is
    ''' always applied, and only headers not yet referenced by any PR_InvoiceH row are returned. The
    ''' error text in its catch blocks names Select_All.
    ''' </summary>
    Public Function Select_For_PR_InvoiceH( _
                                            ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, _
                                            ByVal FDate_1_ As String, _
                                            ByVal FDate_2_ As String, _
                                            ByVal DocNo_1_ As Int64, _
                                            ByVal DocNo_2_ As Int64, _
                                            ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                                            ByVal Where_ As String _
                                          ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand

        Try
            Dim SQLSelect_ As String = ""
            SQLSelect_ += "SELECT A.*" & vbCrLf
            SQLSelect_ += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
            SQLSelect_ += ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
            SQLSelect_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLSelect_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLSelect_ += "FROM PR_OrderToBuyH A " & vbCrLf
            SQLSelect_ += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            ' The LEFT JOIN, together with the IS NULL test below, keeps a header only when no
            ' invoice header points at it. Headers with one or more invoices drop out entirely, so
            ' the join adds no duplicate rows.
            SQLSelect_ += "LEFT JOIN PR_InvoiceH IH ON A.RowID = IH.PR_OrderToBuyH_ID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SQLSelect_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' This condition has no -1 check, so passing -1 returns no rows instead of all
            ' vendors.
            SQLSelect_ += "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
            ' IH.RowID is NULL only when the LEFT JOIN found no matching invoice.
            SQLSelect_ += "AND (IH.RowID IS NULL)" & vbCrLf
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ByDate
                    SQLSelect_ += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.ByNo
                    SQLSelect_ += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.All
            End Select
            SQLSelect_ += vbCrLf

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            SQL_ += Where_ & vbCrLf
            SQL_ += "" & vbCrLf

            Connection_.Open()

            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = SQL_

            With Command_
                ' The company comes from the session, and the vendor parameter is always used
                ' because the vendor condition above is unconditional.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA_.SelectCommand = Command_
            DA_.Fill(DataSet_)

        Catch SqlExcep As SqlException
            PublicVariables.Err_.ErrDesc = SqlExcep.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcep.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Throw
        Catch Excep As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Throw
        Finally
            Command_.Dispose()
            DA_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function
#End Region

#End Region

End Class
End Namespace
