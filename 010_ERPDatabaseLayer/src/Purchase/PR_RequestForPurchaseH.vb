Namespace Purchase
''' <summary>
''' Data access for purchase-request header rows. Insert_, Update_ and Delete_ run on the connection
''' and transaction handed in by the caller, while every read method opens and closes its own
''' connection from the shared connection string. The write methods and the scalar lookups report
''' failure only through their return value and the shared error object. Select_By_RowID and
''' Select_All record the error and then rethrow it.
''' </summary>
Public Class PR_RequestForPurchaseH


#Region "Variables & Constants"

#Region "Variables"

#End Region


#Region "Constants"

    ''' <summary>
    ''' Prefix for ErrRutine in every catch block, so the routine written to the shared error object
    ''' is this full class name followed by the method name.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_RequestForPurchaseH."

#End Region

#End Region


#Region "Properties"

#Region "Public Properties"
    ''' <summary>
    ''' Table name passed to the SQL builder calls. Select_All, IsUnique_DocNo and the lookups spell
    ''' the table name literally in their SQL, so a rename must touch both places.
    ''' </summary>
    Public Const TableName_ As String = "PR_RequestForPurchaseH"

    ''' <summary>
    ''' Column-name constants. The write methods place them in field arrays whose positions must
    ''' match the value arrays built beside them one for one. CanDelete also uses RowID to read the
    ''' key from detail rows.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
    Public Const WH_StockClerk_ID As String = "WH_StockClerk_ID"
    Public Const HO_OrganizationChart_ID As String = "HO_OrganizationChart_ID"

    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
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

#Region "Private Properties"

    ''' <summary>
    ''' Set by the two-argument constructor or by the properties below. Only Insert_, Update_ and
    ''' Delete_ use this pair, and Delete_ passes it on to the appendix and detail objects; the read
    ''' methods never touch it.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property [Transaction]() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property [Connection]() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

#End Region


#Region "Methods"

    '========================================
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        ' The caller keeps ownership: nothing in this class opens, commits, rolls back or closes
        ' this pair, so the connection must already be open before a write method runs.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '========================================
    Public Sub New()
    End Sub
    '========================================
    Public Function Insert_( _
                                ByVal WH_Warehouse_ID_ As Int64, _
                                ByVal WH_StockClerk_ID_ As Int64, _
                                ByVal HO_OrganizationChart_ID_ As Object, _
                                ByVal DocNo_ As Int64, _
                                ByVal FDate_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean

        ' False is the failure result. It turns True only after ExecuteNonQuery returns, because
        ' both catch blocks swallow the exception.
        Insert_ = False

        Dim Comm As New SqlClient.SqlCommand

        Try

            ' -1 is the caller's marker for "no organization unit". It is replaced by DBNull so
            ' the column is stored as NULL; the parameter is Object so it can hold either value.
            If HO_OrganizationChart_ID_ = -1 Then
                HO_OrganizationChart_ID_ = DBNull.Value
            End If

            ' The company and the inserting user come from shared session state, not from
            ' parameters, so each row is stamped with whatever company and user are current when
            ' Insert_ runs.
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' The insert date and time are built as strings from the client machine's clock
            ' through library helpers.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Eleven columns in this order, and ValuesArray_ must keep the same order and length.
            ' RowID, UpdatedBy, the update stamps, InsertServerDateTime and RowUpdateVersion are
            ' not set by this insert.
            Dim FieldsArray_() As Object = {GN_Company_ID, WH_Warehouse_ID, WH_StockClerk_ID, DocNo, FDate, _
                    HO_OrganizationChart_ID, RowDesc, _
                    UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}

            Dim ValuesArray_() As Object = {GN_Company_ID_, WH_Warehouse_ID_, WH_StockClerk_ID_, DocNo_, FDate_, _
                    HO_OrganizationChart_ID_, RowDesc_, _
                    UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' Replaces the SqlCommand created above with the one the builder returns, so the
            ' Finally block disposes the builder's command.
            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsArray_, ValuesArray_)

            Comm.Connection = Connection_
            ' Binding to the caller's transaction lets this insert commit or roll back together
            ' with the caller's other writes.
            Comm.Transaction = Transaction_
            ' Seconds. Writes get 300, while the read methods use 2000.
            Comm.CommandTimeout = 300

            '-------------------------------------
            Comm.ExecuteNonQuery()

            Insert_ = True

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                ' Joins the Visual Basic error number with the SQL error code using a slash, so
                ' ErrNumber holds a combined string in this branch only.
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally

            Comm.Dispose()

        End Try

    End Function
    '========================================
    Public Function Update_(ByVal RowID_ As Int64, _
                                ByVal WH_Warehouse_ID_ As Int64, _
                                ByVal WH_StockClerk_ID_ As Int64, _
                                ByVal HO_OrganizationChart_ID_ As Object, _
                                ByVal DocNo_ As Int64, _
                                ByVal FDate_ As String, _
                                ByVal RowDesc_ As String) As Boolean

        ' Same convention as Insert_: the result is False unless the command ran without throwing.
        ' A RowID that matches no row still returns True, because the affected-row count is not
        ' checked.
        Update_ = False

        Dim Comm As New SqlClient.SqlCommand

        Try

            ' Same -1 to NULL mapping as in Insert_.
            If HO_OrganizationChart_ID_ = -1 Then
                HO_OrganizationChart_ID_ = DBNull.Value
            End If

            ' Only the update stamps are refreshed. The company, the inserting user and the insert
            ' stamps keep their stored values because they are not in the field list.
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Unlike the other values, these two hold SQL expressions behind a marker prefix: the
            ' server clock for UpdateServerDateTime, and the stored RowUpdateVersion plus one (for
            ' example, 3 becomes 4).
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eleven fields paired by position with ValuesArray_. GN_Company_ID is not among them,
            ' so an update never moves a request to another company.
            Dim FieldsArray_() As Object = {WH_Warehouse_ID, WH_StockClerk_ID, DocNo, FDate, _
                    HO_OrganizationChart_ID, RowDesc, _
                    UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesArray_() As Object = {WH_Warehouse_ID_, WH_StockClerk_ID_, DocNo_, FDate_, _
                    HO_OrganizationChart_ID_, RowDesc_, _
                    UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text names @RowID, and that parameter is added to the returned command
            ' below. Renaming it in one place requires renaming it in the other.
            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(RowID = @RowID)")

            Comm.Connection = Connection_
            Comm.Transaction = Transaction_
            Comm.CommandTimeout = 300

            Comm.Parameters.AddWithValue("@RowID", RowID_)
            '-------------------------------------
            Comm.ExecuteNonQuery()
            Update_ = True

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally

            Comm.Dispose()

        End Try

    End Function
    '========================================
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        ' Returns True only when the appendix delete, the detail delete and the header delete all
        ' succeed.
        Delete_ = False

        Dim Comm As New SqlClient.SqlCommand

        Try

            ' Child rows are removed first, all on this object's connection and transaction: first
            ' the appendix entries of type PR_RequestForPurchaseH for this RowID, then the detail
            ' rows through Delete_4. If either step returns False, the function exits at once with
            ' False and the header row stays. Anything already deleted is undone only if the
            ' caller rolls back its transaction.
            Dim GN_AppendixDA As New General.GN_Appendix(Transaction_, Connection_)
            If GN_AppendixDA.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.PR_RequestForPurchaseH, RowID_) = False Then
                Exit Function
            End If

            Dim PR_RequestForPurchaseDDA As New PR_RequestForPurchaseD(Transaction_, Connection_)
            If PR_RequestForPurchaseDDA.Delete_4(RowID_) = False Then
                Exit Function
            End If

            ' The key column and its value form a one-entry pair for the builder's delete command,
            ' so only the row with this RowID is targeted.
            Dim FieldsArray_() As Object = {RowID}
            Dim ValuesArray_() As Object = {RowID_}

            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsArray_, ValuesArray_)

            Comm.Connection = Connection_
            Comm.Transaction = Transaction_
            Comm.CommandTimeout = 300
            '-------------------------------------
            Comm.ExecuteNonQuery()
            Delete_ = True

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally

            Comm.Dispose()

        End Try

    End Function
    '========================================
    '========================================
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        ' Opens a fresh connection from the shared connection string instead of using Connection_
        ' or Transaction_, so it also works on an instance built with the empty constructor.
        Dim myDataSet As New DataSet
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try
            Cn_.Open()

            ' The filter text and the AddWithValue name below must both say @RowID.
            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Comm.Connection = Cn_
            Comm.CommandTimeout = 2000

            Comm.Parameters.AddWithValue("@RowID", RowID_)

            myDataAdapter.SelectCommand = Comm
            myDataAdapter.Fill(myDataSet)

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, the read methods rethrow after recording the error, so
            ' callers get the exception as well as the shared error details.
            Throw

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally

            Comm.Dispose()
            myDataAdapter.Dispose()
            ' Closes the connection only when it is open, which covers failures that occur before
            ' or during Open.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        ' Returns the first filled table; an unknown RowID yields an empty table. This line is
        ' reached only when no exception was rethrown.
        Return myDataSet.Tables(0)
    End Function
    '========================================
    Public Function Select_All(ByVal WH_Warehouse_ID_ As Int64, _
                                ByVal HO_OrganizationChart_ID_ As Int64, _
                                ByVal FDate_1_ As String, _
                                ByVal FDate_2_ As String, _
                                ByVal DocNo_1_ As Int64, _
                                ByVal DocNo_2_ As Int64, _
                                ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                                ByVal Where_ As String) As DataTable

        ' Builds the SQL in two layers. An inner query gathers the header columns, detail totals
        ' and display names; an outer SELECT wraps it so Where_ can filter on the computed
        ' aliases.
        Dim myDataSet As New DataSet
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim sqlSelect_ As String = ""
            sqlSelect_ &= "SELECT A.*" & vbCrLf
            ' ISNULL gives headers with no matching detail rows a total of 0 and a count of 0
            ' instead of NULL, since the aggregate is attached with a LEFT JOIN.
            sqlSelect_ &= ",ISNULL(DD.TotalPrice,0) AS Sum_TotalPrice" & vbCrLf
            sqlSelect_ &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            sqlSelect_ &= ",WH.RowName AS WH_Warehouse_ID_N" & vbCrLf
            sqlSelect_ &= ",P_SC.RowName AS WH_StockClerk_ID_N" & vbCrLf
            sqlSelect_ &= ",OC.FullRowCode AS HO_OrganizationChart_ID_C" & vbCrLf
            sqlSelect_ &= ",OC.FullRowName AS HO_OrganizationChart_ID_N" & vbCrLf
            sqlSelect_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            sqlSelect_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            sqlSelect_ &= "FROM PR_RequestForPurchaseH A " & vbCrLf
            sqlSelect_ &= "LEFT JOIN " & vbCrLf
            sqlSelect_ &= "(" & vbCrLf
            ' Aggregates, per header, only the current company's detail rows whose
            ' PR_RequestForPurchaseD_ID is NULL. For example, detail rows priced 100, 200 and 50,
            ' where the 50 row points at another detail, give Sum_TotalPrice 300 and Count_DocD 2.
            sqlSelect_ &= "SELECT A.PR_RequestForPurchaseH_ID" & vbCrLf
            sqlSelect_ &= ",SUM(A.TotalPrice) AS TotalPrice" & vbCrLf
            sqlSelect_ &= ",COUNT(*) AS Count_DocD" & vbCrLf
            sqlSelect_ &= "FROM dbo.PR_RequestForPurchaseD A" & vbCrLf
            sqlSelect_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sqlSelect_ &= "AND (A.PR_RequestForPurchaseD_ID IS NULL)" & vbCrLf
            sqlSelect_ &= "GROUP BY A.PR_RequestForPurchaseH_ID" & vbCrLf
            sqlSelect_ &= ")DD" & vbCrLf
            sqlSelect_ &= "ON A.RowID = DD.PR_RequestForPurchaseH_ID" & vbCrLf
            ' The remaining LEFT JOINs add display names and codes; the stock clerk's name is
            ' reached through the clerk and then the person table. A missing lookup leaves NULL
            ' columns but keeps the header row.
            sqlSelect_ &= "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbCrLf
            sqlSelect_ &= "LEFT JOIN WH_StockClerk SC ON A.WH_StockClerk_ID = SC.RowID" & vbCrLf
            sqlSelect_ &= "LEFT JOIN GN_Person P_SC ON SC.GN_Person_ID = P_SC.RowID" & vbCrLf
            sqlSelect_ &= "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID = OC.RowID" & vbCrLf
            sqlSelect_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sqlSelect_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company filter always applies, with the value taken from session state below.
            sqlSelect_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A value of -1 in either ID argument means no filter on that column; any other value
            ' adds an equality condition. For example, warehouse 5 with chart -1 adds only the
            ' warehouse clause.
            If WH_Warehouse_ID_ <> -1 Then
                sqlSelect_ &= "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbCrLf
            End If

            If HO_OrganizationChart_ID_ <> -1 Then
                sqlSelect_ &= "AND (A.HO_OrganizationChart_ID = @HO_OrganizationChart_ID)" & vbCrLf
            End If

            ' SearchDocs chooses at most one inclusive range: document dates, compared as strings
            ' so the bounds must match FDate's format, or document numbers. Any other value adds
            ' no range. For example, BetweenDocNo with 10 and 20 keeps DocNo 10 through 20.
            Select Case SearchDocs_

                Case ERP_Common.Enums.SearchDocs.BetweenDocDate
                    sqlSelect_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf

                Case ERP_Common.Enums.SearchDocs.BetweenDocNo
                    sqlSelect_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                Case Else
            End Select
            sqlSelect_ &= vbCrLf

            Dim Sql_ As String = ""
            ' This isolation level applies to the session, so the read does not wait on locks held
            ' by open writes and may return rows that are not yet committed.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT * FROM " & vbCrLf
            Sql_ &= "(" & sqlSelect_ & ")Q" + vbCrLf
            ' WHERE (1=1) lets Where_ be appended as it is, so Where_ must be empty or begin with
            ' AND or OR. It may use any column of Q, including aliases such as Sum_TotalPrice or
            ' WH_Warehouse_ID_N.
            Sql_ &= "WHERE (1=1) " + vbCrLf
            Sql_ &= Where_ & vbCrLf
            Sql_ &= vbCrLf

            Cn_.Open()

            With Comm
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_
            End With

            ' Every parameter is added whether or not its clause was emitted; the ones the text
            ' does not reference go unused. @GN_Company_ID serves both the inner and the outer
            ' company filter.
            With Comm
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
                .Parameters.AddWithValue("@HO_OrganizationChart_ID", HO_OrganizationChart_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            myDataAdapter.SelectCommand = Comm
            myDataAdapter.Fill(myDataSet)

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Finally

            Comm.Dispose()
            myDataAdapter.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return myDataSet.Tables(0)
    End Function
    '========================================
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean

        ' The result stays False unless the count is 0. An error also leaves False, so a failure
        ' reads the same as "not unique".
        IsUnique_DocNo = False
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT COUNT(*) " & vbCrLf
            Sql_ &= "FROM PR_RequestForPurchaseH A" & vbCrLf
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_ &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excluding RowID_ lets an edited row keep its own number. For example, if DocNo 7 is
            ' held only by row 12, the call (7, 12) counts 0 and returns True, while (7, -1)
            ' counts row 12 and returns False.
            Sql_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql_ &= vbCrLf

            Cn_.Open()

            With Comm
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_
            End With

            With Comm
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' The default argument 0 is used when the scalar cannot be read as a number.
            Dim Count_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar(), 0)
            If Count_ = 0 Then
                IsUnique_DocNo = True
            Else
                IsUnique_DocNo = False
            End If

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Finally

            Comm = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

    End Function
    '========================================
    Public Function Get_New_DocNo() As Int64

        ' -1 signals failure.
        Get_New_DocNo = -1
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The next number is the company's highest DocNo plus one. A company with no requests
            ' gets 0 + 1 = 1, and DocNos 1, 2 and 5 give 6, so gaps are not reused. Nothing here
            ' reserves the returned number.
            Sql_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            Sql_ &= "FROM PR_RequestForPurchaseH A" & vbCrLf
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_ &= vbCrLf

            Cn_.Open()

            With Comm
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_
            End With

            With Comm
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            ' Falls back to 1 when the scalar cannot be read as a number.
            Get_New_DocNo = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar(), 1)

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Finally

            Comm = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

    End Function
    '========================================
    Public Function Get_WH_Warehouse_ID(ByVal RowID_ As Int64) As Int64

        ' -1 covers no matching row, an unreadable value or an error. This lookup filters by RowID
        ' only, without the company condition used in the other queries.
        Get_WH_Warehouse_ID = -1
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT WH_Warehouse_ID " & vbCrLf
            Sql_ &= "FROM PR_RequestForPurchaseH A" & vbCrLf
            Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_ &= vbCrLf

            Cn_.Open()

            With Comm
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_
            End With

            With Comm
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_WH_Warehouse_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar(), -1)

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_WH_Warehouse_ID"
            End With

        Finally

            Comm = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

    End Function
    '========================================
    Public Function Get_HO_OrganizationChart_ID(ByVal RowID_ As Int64) As Int64

        ' Works like Get_WH_Warehouse_ID, with the same -1 default for a missing row, an
        ' unreadable value or an error.
        Get_HO_OrganizationChart_ID = -1
        Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT HO_OrganizationChart_ID " & vbCrLf
            Sql_ &= "FROM PR_RequestForPurchaseH A" & vbCrLf
            Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql_ &= vbCrLf

            Cn_.Open()

            With Comm
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = System.Data.CommandType.Text
                .CommandText = Sql_
            End With

            With Comm
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_HO_OrganizationChart_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar(), -1)

        Catch SQLExc As SqlClient.SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SQLExc.Message
                .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
            End With

        Catch Exc As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_HO_OrganizationChart_ID"
            End With

        Finally

            Comm = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

    End Function
    '========================================
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowMsg_ As Boolean) As Boolean

        ' Clears the shared error first, so any message shown later belongs to this check.
        CanDelete = False
        ERP_Common.PublicVariables.Err_.ClearErr()

        ' Loads this header's detail rows through the detail class's Select_All, using an instance
        ' built with the empty constructor.
        Dim PR_RequestForPurchaseD_ As New PR_RequestForPurchaseD
        Dim PR_RequestForPurchaseD_DT As DataTable = PR_RequestForPurchaseD_.Select_All(RowID_, "")

        ' Stops at the first detail row reported as accepted or canceled. With no detail rows, or
        ' none in that state, the loop finishes and CanDelete becomes True.
        For i As Int32 = 0 To PR_RequestForPurchaseD_DT.Rows.Count - 1
            ' Reads each detail key through the RowID column constant, with -1 when the value
            ' cannot be read.
            Dim PR_RequestForPurchaseD_ID As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(PR_RequestForPurchaseD_DT.Rows(i)(RowID), -1)
            Dim IsAcceptedOrCanceled_ As Boolean = PR_RequestForPurchaseD_.IsAcceptedOrCanceled(PR_RequestForPurchaseD_ID)

            If IsAcceptedOrCanceled_ = True Then

                ' Sets a fixed user-facing description of why deletion is refused, then jumps past
                ' the True assignment.
                ERP_Common.PublicVariables.Err_.ErrDesc = "برخی از اقلام این درخواست توسط واحد تدارکات بررسی شده و مورد تایید یا رد تایید واقع شده است" & vbCrLf &
                                                                "امکان حذف وجود ندارد"
                GoTo CheckResult
            End If
        Next

        CanDelete = True

CheckResult:
        ' The message is shown only when IsShowMsg_ is True; otherwise the caller reads Err_
        ' itself. CanDelete only checks and does not call Delete_.
        If CanDelete = False Then
            If IsShowMsg_ = True Then
                ERP_Common.PublicVariables.Err_.MsgErr()
            End If
        End If

    End Function
    '========================================

#End Region


End Class
End Namespace
