Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Treasury


''' <summary>
''' Data-access class for the TR_RecPayH table. Insert_, Update_ and Delete_ run on the caller's
''' Connection and Transaction. The Select and Get methods each open their own connection from
''' PublicVariables.CnString, so they ignore that transaction. Failures are written into the shared
''' PublicVariables.Err_ object. Write and Get methods then return a default value, while Select
''' methods rethrow.
''' </summary>
Public Class TR_RecPayH

    ''' <summary>
    ''' Prefix for ErrRutine, so each recorded error names the class plus the routine, for example
    ''' "ERP_DatabaseLayer.Treasury.TR_RecPayH.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_RecPayH."
    ''' <summary>
    ''' Table name handed to every SQL_Builder call; the hand-written queries below spell the table
    ''' name out literally instead.
    ''' </summary>
    Public Const TableName_ As String = "TR_RecPayH"

#Region "Fields"
    ''' <summary>
    ''' Column-name constants, used as the column list in the builder arrays and usable by callers
    ''' to read columns from the returned DataTables.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_Fix_RecPayType_ID As String = "TR_Fix_RecPayType_ID"
    Public Const TR_Fix_RecPayHType_ID As String = "TR_Fix_RecPayHType_ID"
    Public Const TR_Coffer_ID_From As String = "TR_Coffer_ID_From"
    Public Const TR_BankAccount_ID_From As String = "TR_BankAccount_ID_From"
    Public Const GN_Person_ID_To As String = "GN_Person_ID_To"
    Public Const TR_Coffer_ID_To As String = "TR_Coffer_ID_To"
    Public Const TR_BankAccount_ID_To As String = "TR_BankAccount_ID_To"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const PersonName As String = "PersonName"
    Public Const Babat As String = "Babat"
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

    ''' <summary>
    ''' Transaction that Insert_, Update_ and Delete_ attach to their commands; it must belong to
    ''' Connection_ when both are set.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by Insert_, Update_ and Delete_; it must be set and open before those
    ''' are called, as none of them opens it.
    ''' </summary>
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
    ''' Sets the connection and transaction in one step, so the three write methods can be used
    ''' straight away.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; the Select and Get methods still work
    ''' because they open their own connections, but the write methods need the properties set
    ''' first.
    ''' </summary>
    Sub New()

    End Sub

#Region "Insert"
    ''' <summary>
    ''' Inserts one header row built from the arguments plus the current company, the current user
    ''' and the client's date and time. Returns True only when the command reports at least one
    ''' affected row. Any exception is recorded in PublicVariables.Err_ and yields False instead of
    ''' propagating.
    ''' </summary>
    Public Function Insert_(ByVal TR_Fix_RecPayType_ID_ As TR_Fix_RecPayType _
                             , ByVal TR_Fix_RecPayHType_ID_ As TR_Fix_RecPayHType _
                             , ByVal GN_Person_ID_To_ As Object _
                             , ByVal TR_Coffer_ID_From_ As Object _
                             , ByVal TR_BankAccount_ID_From_ As Object _
                             , ByVal TR_BankAccount_ID_To_ As Object _
                             , ByVal TR_Coffer_ID_To_ As Object _
                             , ByVal PersonName_ As String _
                             , ByVal Babat_ As String _
                             , ByVal FDate_ As String _
                             , ByVal DocNo_ As Long _
                             , ByVal RowDesc_ As String _
                             , ByVal UniqueIdentifierValue_ As String _
                             ) As Boolean
        ' Default result, kept if the insert affects no rows or any exception is caught below.
        Insert_ = False
        Dim Command As New SqlCommand

        Try

            ' A value of -1 in any of these optional reference arguments means "none". It is
            ' swapped for DBNull.Value so the column is stored as NULL. For example, passing -1
            ' for both bank accounts leaves only the coffer and person columns filled.
            If (GN_Person_ID_To_ = -1) Then GN_Person_ID_To_ = DBNull.Value
            If (TR_Coffer_ID_From_ = -1) Then TR_Coffer_ID_From_ = DBNull.Value
            If (TR_BankAccount_ID_From_ = -1) Then TR_BankAccount_ID_From_ = DBNull.Value
            If (TR_BankAccount_ID_To_ = -1) Then TR_BankAccount_ID_To_ = DBNull.Value
            If (TR_Coffer_ID_To_ = -1) Then TR_Coffer_ID_To_ = DBNull.Value

            '-------------------
            Dim InsertedBy_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            ' InsertedBy_ on the line above takes the current company's RowID and is paired with
            ' GN_Company_ID in slot 0. This current user's RowID is paired with the InsertedBy
            ' column in slot 14.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            ' Insert date and time come from the client machine as strings, not from the database
            ' server.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Column names and values travel as two parallel arrays. Slot i of InsertFields names
            ' the column that receives slot i of ValueFields. Dim X(16) gives 17 slots, 0 through
            ' 16, so both arrays must keep the same size and order when a column is added.
            Dim InsertFields(16) As Object
            InsertFields(00) = GN_Company_ID
            InsertFields(01) = GN_Person_ID_To
            InsertFields(02) = TR_Coffer_ID_From
            InsertFields(03) = TR_Fix_RecPayType_ID
            InsertFields(04) = PersonName
            InsertFields(05) = Babat
            InsertFields(06) = FDate
            InsertFields(07) = TR_BankAccount_ID_From
            InsertFields(08) = TR_BankAccount_ID_To
            InsertFields(09) = TR_Coffer_ID_To
            InsertFields(10) = TR_Fix_RecPayHType_ID
            InsertFields(11) = DocNo
            InsertFields(12) = RowDesc
            InsertFields(13) = UniqueIdentifierValue
            InsertFields(14) = InsertedBy
            InsertFields(15) = FDateInsert
            InsertFields(16) = FTimeInsert

            ' Values in the same order as InsertFields; a mismatch here would write a value into
            ' the wrong column rather than raise an error.
            Dim ValueFields(16) As Object
            ValueFields(00) = InsertedBy_
            ValueFields(01) = GN_Person_ID_To_
            ValueFields(02) = TR_Coffer_ID_From_
            ValueFields(03) = TR_Fix_RecPayType_ID_
            ValueFields(04) = PersonName_
            ValueFields(05) = Babat_
            ValueFields(06) = FDate_
            ValueFields(07) = TR_BankAccount_ID_From_
            ValueFields(08) = TR_BankAccount_ID_To_
            ValueFields(09) = TR_Coffer_ID_To_
            ValueFields(10) = TR_Fix_RecPayHType_ID_
            ValueFields(11) = DocNo_
            ValueFields(12) = RowDesc_
            ValueFields(13) = UniqueIdentifierValue_
            ValueFields(14) = UpdatedBy_
            ValueFields(15) = FDateInsert_
            ValueFields(16) = FTimeInsert_

            ' The builder returns a fresh command, replacing the one created above. Connection and
            ' transaction are attached only afterwards, so they must be set on this returned
            ' object.
            Command = SQL_Builder.Build_Insert_Command(TableName_, InsertFields, ValueFields)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected-row count; a single-row insert gives 1, so True
            ' means the row was written.
            If Command.ExecuteNonQuery() > 0 Then
                Insert_ = True
            End If

        Catch ex As SqlException
            ' SQL errors are recorded, not rethrown. ErrNumber combines the VB Err number with the
            ' SqlException ErrorCode as "number/code". The caller must check the False result and
            ' Err_ to notice the failure.
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            ' Any other exception is recorded the same way using the VB Err object's description
            ' and number, and also not rethrown.
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on success and on failure alike, releasing the command; the connection itself
            ' stays open for the caller's transaction.
            Command.Dispose()
        End Try

    End Function

#End Region


#Region "Update"
    ''' <summary>
    ''' Rewrites the editable columns of the row identified by RowID_. It stamps the current user,
    ''' the client date and time, and the server time, and increments RowUpdateVersion.
    ''' TR_Fix_RecPayType_ID, GN_Company_ID and the insert columns are not in the update list, so
    ''' they keep their stored values. Returns True only when a row matched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                                , ByVal TR_Fix_RecPayHType_ID_ As TR_Fix_RecPayHType _
                                , ByVal GN_Person_ID_To_ As Object _
                                , ByVal TR_Coffer_ID_From_ As Object _
                                , ByVal TR_BankAccount_ID_From_ As Object _
                                , ByVal TR_BankAccount_ID_To_ As Object _
                                , ByVal TR_Coffer_ID_To_ As Object _
                                , ByVal PersonName_ As String _
                                , ByVal Babat_ As String _
                                , ByVal FDate_ As String _
                                , ByVal DocNo_ As Long _
                                , ByVal RowDesc_ As String _
                                ) As Boolean
        Update_ = False
        Dim Command As New SqlCommand

        Try

            ' Same -1-to-NULL convention as Insert_, so an edit can clear a coffer, bank account
            ' or person reference by passing -1.
            If (GN_Person_ID_To_ = -1) Then GN_Person_ID_To_ = DBNull.Value
            If (TR_Coffer_ID_From_ = -1) Then TR_Coffer_ID_From_ = DBNull.Value
            If (TR_BankAccount_ID_From_ = -1) Then TR_BankAccount_ID_From_ = DBNull.Value
            If (TR_BankAccount_ID_To_ = -1) Then TR_BankAccount_ID_To_ = DBNull.Value
            If (TR_Coffer_ID_To_ = -1) Then TR_Coffer_ID_To_ = DBNull.Value

            '-------------------
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            ' Update date and time are client-side strings, while UpdateServerDateTime below is
            ' taken from the database server.
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' This value is SQL text carrying the <<Sql_Keyword>> prefix rather than a date value,
            ' so the stored time comes from the server's GETDATE().
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Expression text that raises the stored version by one on each successful update, for
            ' example from 3 to 4.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Parallel to ValueFields below; 16 slots, 0 through 15, each naming the column for
            ' the value at the same index.
            Dim UpdateFields(15) As Object
            UpdateFields(00) = GN_Person_ID_To
            UpdateFields(01) = TR_Coffer_ID_From
            UpdateFields(02) = PersonName
            UpdateFields(03) = Babat
            UpdateFields(04) = FDate
            UpdateFields(05) = TR_BankAccount_ID_From
            UpdateFields(06) = TR_BankAccount_ID_To
            UpdateFields(07) = TR_Coffer_ID_To
            UpdateFields(08) = TR_Fix_RecPayHType_ID
            UpdateFields(09) = DocNo
            UpdateFields(10) = RowDesc
            UpdateFields(11) = UpdatedBy
            UpdateFields(12) = FDateUpdate
            UpdateFields(13) = FTimeUpdate
            UpdateFields(14) = UpdateServerDateTime
            UpdateFields(15) = RowUpdateVersion

            Dim ValueFields(15) As Object
            ValueFields(00) = GN_Person_ID_To_
            ValueFields(01) = TR_Coffer_ID_From_
            ValueFields(02) = PersonName_
            ValueFields(03) = Babat_
            ValueFields(04) = FDate_
            ValueFields(05) = TR_BankAccount_ID_From_
            ValueFields(06) = TR_BankAccount_ID_To_
            ValueFields(07) = TR_Coffer_ID_To_
            ValueFields(08) = TR_Fix_RecPayHType_ID_
            ValueFields(09) = DocNo_
            ValueFields(10) = RowDesc_
            ValueFields(11) = UpdatedBy_
            ValueFields(12) = FDateUpdate_
            ValueFields(13) = FTimeUpdate_
            ValueFields(14) = UpdateServerDateTime_
            ValueFields(15) = RowUpdateVersion_

            ' The WHERE clause names @RowID, but the builder is not given its value. The parameter
            ' is added separately on the next lines.
            Command = SQL_Builder.Build_Update_Command(TableName_, UpdateFields, ValueFields, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            ' Supplies the @RowID referenced in the WHERE text; without it the command would fail
            ' with a missing-parameter error.
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ' Zero rows affected, which happens when no row has this RowID, leaves the result
            ' False without any error being recorded.
            If Command.ExecuteNonQuery() > 0 Then
                Update_ = True
            End If

        Catch ex As SqlException
            ' Errors are recorded in Err_ and swallowed, exactly as in Insert_, so False can mean
            ' either "no such row" or "failed".
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Command.Dispose()
        End Try
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes the row whose RowID column matches RowID_, on the caller's connection and
    ''' transaction. Returns True when at least one row was removed; errors are recorded in Err_ and
    ''' yield False.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Command As New SqlCommand

        Try

            ' One-slot parallel arrays: the RowID column name and its value, used by the builder
            ' to select the rows to delete.
            Dim DeleteFields(0) As Object
            DeleteFields(00) = RowID

            Dim ValueFields(0) As Object
            ValueFields(00) = RowID_

            ' Connection and transaction are attached after building, as in the other write
            ' methods.
            Command = SQL_Builder.Build_Delete_Command(TableName_, DeleteFields, ValueFields)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            ' A RowID that matches nothing gives 0 affected rows and a False result with no error
            ' recorded.
            If Command.ExecuteNonQuery() > 0 Then
                Delete_ = True
            End If

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Delete_"


        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Command.Dispose()
        End Try
    End Function
#End Region

#Region "Select"

    ''' <summary>
    ''' Returns every column of the row with the given RowID, as a table with one row, or an empty
    ''' table when none matches. Runs on its own short-lived connection, outside any transaction
    ''' held by this object.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        ' New connection from the shared connection string, closed in Finally regardless of
        ' outcome.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Cn.Open()
            ' The builder produces a SELECT over all columns filtered by the given text; the
            ' @RowID it mentions is supplied two lines below.
            Com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Com.Connection = Cn
            Com.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Com
            ' Fill puts the result into the DataSet's first table, which is what the method
            ' returns.
            Da.Fill(Ds)

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write and Get methods, Select methods record the error and then rethrow
            ' it, so callers receive the exception.
            Throw
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Com.Dispose()
            Da.Dispose()
            ' Closes the connection only if Open succeeded; an exception from Open leaves it
            ' closed already.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Reached only when no exception was thrown, since both catch blocks rethrow.
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists headers of one receive/pay type for the current company within an inclusive FDate
    ''' range. Optionally filters by person, and Where_ applies further conditions to the outer
    ''' query. Each row adds coffer, bank account, type, person and user names, a count of detail
    ''' rows, and the linked accounting document header and financial year when one exists.
    ''' </summary>
    Public Function Select_All(ByVal TR_Fix_RecPayType_ID_ As TR_Fix_RecPayType _
                               , ByVal GN_Person_ID_ As Long _
                               , ByVal FDate1_ As String _
                               , ByVal FDate2_ As String _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            ' QE is the inner query. Wrapping it later as a derived table lets Where_ filter on
            ' the computed alias columns such as GN_Person_ID_N or CountDetail.
            Dim QE As String = ""
            QE += "SELECT A.*" & vbCrLf
            QE += ",C_1.RowName AS TR_Coffer_ID_From_N" & vbCrLf
            QE += ",C_2.RowName AS TR_Coffer_ID_To_N" & vbCrLf
            QE += ",BA_1.RowCode AS TR_BankAccount_ID_From_C" & vbCrLf
            QE += ",BA_1.RowName AS TR_BankAccount_ID_From_N" & vbCrLf
            QE += ",BA_2.RowCode AS TR_BankAccount_ID_To_C" & vbCrLf
            QE += ",BA_2.RowName AS TR_BankAccount_ID_To_N" & vbCrLf
            QE += ",FRPHT.RowName AS TR_Fix_RecPayHType_ID_N" & vbCrLf
            QE += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            QE += ",P.RowName AS GN_Person_ID_N" & vbCrLf
            ' Correlated count of TR_RecPayD rows whose TR_RecPayH_ID is this header's RowID; 0
            ' when the header has no details.
            QE += ",(SELECT COUNT(*) FROM TR_RecPayD RPD WHERE (RPD.TR_RecPayH_ID = A.RowID)) AS CountDetail" & vbCrLf
            QE += "" & vbCrLf
            ' Columns from the accounting tables; they come out NULL for headers that have no
            ' matching AC_DocD row.
            QE += ",DD.AC_DocH_ID " & vbCrLf
            QE += ",DH.DocNo AS DocH_DocNo" & vbCrLf
            QE += ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            QE += ",DH.AC_FinancialYear_ID" & vbCrLf
            QE += ",U1.RowName AS InsertedBy_N" & vbCrLf
            QE += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            QE += "FROM TR_RecPayH A " & vbCrLf
            ' All joins are LEFT, so a header with a NULL coffer, bank account or person still
            ' appears, with NULL in the matching name columns.
            QE += "LEFT JOIN TR_Coffer C_1 ON A.TR_Coffer_ID_From = C_1.RowID" & vbCrLf
            QE += "LEFT JOIN TR_Coffer C_2 ON A.TR_Coffer_ID_To = C_2.RowID" & vbCrLf
            QE += "LEFT JOIN TR_BankAccount BA_1 ON A.TR_BankAccount_ID_From = BA_1.RowID" & vbCrLf
            QE += "LEFT JOIN TR_BankAccount BA_2 ON A.TR_BankAccount_ID_To = BA_2.RowID" & vbCrLf
            QE += "LEFT JOIN TR_Fix_RecPayHType FRPHT ON A.TR_Fix_RecPayHType_ID = FRPHT.RowID" & vbCrLf
            QE += "LEFT JOIN GN_Person P ON A.GN_Person_ID_To = P.RowID" & vbCrLf
            QE += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QE += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' The AC_DocD join, aliased DD, is added only for RecCoffer and PayCoffer. Each uses
            ' its own AC_Fix_AutoDoc_ID, 22 or 21, together with AutoDoc_Recognition = 1. These
            ' are the same numbers Get_AC_Fix_AutoDoc returns for those types.
            Select Case TR_Fix_RecPayType_ID_
                Case TR_Fix_RecPayType.RecCoffer
                    QE += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 22 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Case TR_Fix_RecPayType.PayCoffer
                    QE += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 21 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            End Select

            ' Joins through DD to the document header and then to its financial year, so these
            ' columns depend on the DD join above.
            QE += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            QE += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            ' Company and type are always fixed; the company comes from
            ' PublicVariables.CurrentCompanyInfo_, not from an argument.
            QE += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QE += "AND (A.TR_Fix_RecPayType_ID = @TR_Fix_RecPayType_ID)" & vbCrLf
            ' BETWEEN includes both ends, so passing the same value for FDate1_ and FDate2_
            ' returns that single date. The values are compared as FDate is stored, with no
            ' conversion here.
            QE += "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' A person id of -1 or below skips the person filter and lists all persons; 0 or above
            ' keeps only headers whose GN_Person_ID_To equals it.
            If GN_Person_ID_ > -1 Then
                QE += "AND (A.GN_Person_ID_To = @GN_Person_ID_To)" & vbCrLf
            End If
            QE += "" & vbCrLf

            ' Outer query over the derived table Q, where the caller's extra conditions are
            ' applied.
            Dim Q As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on locks. It can then also
            ' return rows from transactions that have not committed yet, including ones begun on
            ' this object's Connection.
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT * FROM " & vbCrLf
            Q += "(" & QE & ")Q" & vbCrLf
            ' The constant true condition lets Where_ be empty or start with "AND ..." without
            ' breaking the SQL.
            Q += "WHERE (1=1) " & vbCrLf
            ' Appended verbatim after WHERE (1=1), so Where_ must be empty or begin with AND/OR
            ' and use the outer column names.
            Q += Where_ & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            With Com

                ' Parameters are matched by name, so their order here does not matter.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)
                ' Added even when the person condition is absent; an unused parameter is accepted
                ' by SQL Server.
                .Parameters.AddWithValue("@GN_Person_ID_To", GN_Person_ID_)
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)

            End With

            Da.SelectCommand = Com
            Da.Fill(Ds)

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Select_All"
            ' Error is recorded in Err_ and then rethrown to the caller.
            Throw
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Com.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' The first table of the filled DataSet holds the query's single result set.
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's headers of the given type that have at least one detail row but
    ''' no matching AC_DocD row. These are headers that no accounting document line is yet tied to.
    ''' Where_ narrows the list further in the outer query.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal TR_Fix_RecPayType_ID_ As TR_Fix_RecPayType _
                               , ByVal Where_ As String _
                               ) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim QE As String = ""
            QE += "SELECT A.*" & vbCrLf
            QE += ",FRPHT.RowName AS TR_Fix_RecPayHType_ID_N" & vbCrLf
            QE += "" & vbCrLf
            QE += ",DD.AC_DocH_ID " & vbCrLf
            QE += ",DH.DocNo AS DocH_DocNo" & vbCrLf
            QE += ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            QE += ",DH.AC_FinancialYear_ID" & vbCrLf
            QE += ",U1.RowName AS InsertedBy_N" & vbCrLf
            QE += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            QE += "FROM TR_RecPayH A " & vbCrLf
            QE += "LEFT JOIN TR_Fix_RecPayHType FRPHT ON A.TR_Fix_RecPayHType_ID = FRPHT.RowID" & vbCrLf
            QE += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QE += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Same per-type AC_DocD join as Select_All, with 22 for RecCoffer and 21 for
            ' PayCoffer.
            Select Case TR_Fix_RecPayType_ID_
                Case TR_Fix_RecPayType.RecCoffer
                    QE += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 22 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Case TR_Fix_RecPayType.PayCoffer
                    QE += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 21 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            End Select

            QE += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            QE += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
            ' With a LEFT JOIN, DD.RowID IS NULL keeps only headers for which no DD row matched
            ' the join conditions.
            QE += "WHERE (DD.RowID IS NULL)" & vbCrLf
            QE += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QE += "AND (A.TR_Fix_RecPayType_ID = @TR_Fix_RecPayType_ID)" & vbCrLf
            ' Excludes headers whose detail count is 0, so empty headers are never offered here.
            QE += "AND ( (SELECT COUNT(*) FROM TR_RecPayD RPD WHERE (RPD.TR_RecPayH_ID = A.RowID)) > 0 )" & vbCrLf
            QE += "" & vbCrLf

            Dim Q As String = ""
            ' Same READ UNCOMMITTED setting and outer wrapping as Select_All, so Where_ follows
            ' the same "AND ..." form.
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT * FROM " & vbCrLf
            Q += "(" & QE & ")Q" & vbCrLf
            Q += "WHERE (1=1) " & vbCrLf
            Q += Where_ & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            With Com

                ' Only company and type are parameters here; there is no date or person filter.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)

            End With

            Da.SelectCommand = Com
            Da.Fill(Ds)

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            Throw
        Finally
            Com.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Returns the first table; an empty result gives a table with columns but no rows.
        Return Ds.Tables(0)
    End Function
#End Region

#Region "Get Data"
    ''' <summary>
    ''' Reads the stored TR_Fix_RecPayType_ID of one header. Returns 0 when the value cannot be
    ''' read, and records any error in Err_ without rethrowing.
    ''' </summary>
    Public Function Get_TR_Fix_RecPayType_ID(ByVal RowID_ As Long) As Integer
        Dim RetVal As Long = 0
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim Q As String = ""
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT A.TR_Fix_RecPayType_ID " & vbCrLf
            Q += "FROM TR_RecPayH A" & vbCrLf
            Q += "WHERE (A.RowID = @RowID)" & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            Com.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. It goes through Validating.GetNumericValue with 0 as the fallback.
            RetVal = Convert.ToInt64(Validating.GetNumericValue(Com.ExecuteScalar, 0))

        Catch ex As SqlException
            ' Errors are swallowed after being recorded, so 0 is returned. ErrRutine here is built
            ' with the text Get_TR_Fix_CashType_ID.
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Get_TR_Fix_CashType_ID"
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Get_TR_Fix_CashType_ID"
        Finally
            ' Drops the reference to the command; the connection is closed on the next line if it
            ' was opened.
            Com = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Maps a header's stored type to the AC_Fix_AutoDoc_ID used in the AC_DocD joins of Select_All
    ''' and Select_For_AutoDoc. The result is 22 for RecCoffer, 21 for PayCoffer and 0 for any other
    ''' type, a missing row or an error.
    ''' </summary>
    Public Function Get_AC_Fix_AutoDoc(ByVal RowID_ As Long) As Integer
        Dim RetVal As Integer = 0
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim Q As String = ""
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT A.TR_Fix_RecPayType_ID " & vbCrLf
            Q += "FROM TR_RecPayH A" & vbCrLf
            Q += "WHERE (A.RowID = @RowID)" & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            Com.Parameters.AddWithValue("@RowID", RowID_)

            ' The stored type read as an integer is matched against the two enum values; any other
            ' value leaves RetVal at 0.
            Select Case Convert.ToInt32(Validating.GetNumericValue(Com.ExecuteScalar, 0))
                Case TR_Fix_RecPayType.RecCoffer : RetVal = 22
                Case TR_Fix_RecPayType.PayCoffer : RetVal = 21
            End Select

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Get_AC_Fix_AutoDoc"
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Get_AC_Fix_AutoDoc"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the stored FDate of one header as a string, or an empty string when the row is
    ''' missing or an error was recorded.
    ''' </summary>
    Public Function Get_FDate(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim Q As String = ""
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT A.FDate " & vbCrLf
            Q += "FROM TR_RecPayH A" & vbCrLf
            Q += "WHERE (A.RowID = @RowID)" & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            Com.Parameters.AddWithValue("@RowID", RowID_)

            ' A missing row makes ExecuteScalar return Nothing, which goes to GetStringValue with
            ' "" as the fallback.
            RetVal = Validating.GetStringValue(Com.ExecuteScalar, "")

        Catch ex As SqlException
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Get_FDate"
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Get_FDate"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Proposes the next document number for one type within the current company: one more than the
    ''' highest stored DocNo. Numbers are counted separately per type and per company.
    ''' </summary>
    Public Function Get_New_DocNo(ByVal TR_Fix_RecPayType_ID_ As TR_Fix_RecPayType) As Long
        Dim RetVal As Long = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim Q As String = ""
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Example: if the highest DocNo for this type and company is 57 the result is 58; with
            ' no rows MAX is NULL, ISNULL makes it 0, and the result is 1.
            Q += "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            Q += "FROM TR_RecPayH A" & vbCrLf
            Q += "WHERE (A.TR_Fix_RecPayType_ID = @TR_Fix_RecPayType_ID)" & vbCrLf
            Q += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            With Com
                .Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            ' The scalar, with 1 as the fallback value, becomes the result.
            RetVal = Convert.ToInt64(Validating.GetNumericValue(Com.ExecuteScalar, 1))

        Catch ex As SqlException
            ' Errors are recorded and swallowed, and RetVal keeps its initial -1, so callers can
            ' detect failure by that value.
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Checks whether DocNo_ is free for this type in the current company. Any other row, one whose
    ''' RowID differs from RowID_, that already holds the number makes it not unique. Returns False
    ''' when an error is recorded, so a failure reads as "not unique".
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal TR_Fix_RecPayType_ID_ As TR_Fix_RecPayType _
                                   , ByVal DocNo_ As Long _
                                   , ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlCommand

        Try

            Dim Q As String = ""
            Q += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Q += "SELECT COUNT(*) " & vbCrLf
            Q += "FROM TR_RecPayH A" & vbCrLf
            Q += "WHERE (A.TR_Fix_RecPayType_ID = @TR_Fix_RecPayType_ID)" & vbCrLf
            Q += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Q += "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excluding RowID_ lets an edited header keep its own number. For a new header, pass a
            ' RowID that no row has, so every existing row is counted.
            Q += "AND (A.RowID <> @RowID)" & vbCrLf
            Q += "" & vbCrLf

            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = Q

            With Com
                .Parameters.AddWithValue("@TR_Fix_RecPayType_ID", TR_Fix_RecPayType_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Only a count of exactly 0 means unique; for example, a count of 1 means another
            ' header already uses the number.
            If Convert.ToInt64(Validating.GetNumericValue(Com.ExecuteScalar, 0)) = 0 Then
                RetVal = True
            Else
                RetVal = False
            End If

        Catch ex As SqlException
            ' Errors are recorded in Err_ and RetVal stays False.
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = ex.Message
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Catch ex As Exception
            Dim Err As AppErrors
            Err = PublicVariables.Err_
            Err.ErrDesc = Microsoft.VisualBasic.Err.Description
            Err.ErrNumber = CStr(Microsoft.VisualBasic.Err.Number)
            Err.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Finally
            Com = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return RetVal
    End Function

#End Region

End Class

End Namespace
