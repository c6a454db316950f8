Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports System.Data.DataSet

Namespace Purchase
''' <summary>
''' Data-access class for the PR_PurchaseOrderH table. Insert_, Update_ and Delete_ run on the
''' Connection_ and Transaction_ the caller supplies, so the two-argument constructor or the two
''' properties must be set first, and commit or rollback stays with the caller. The select and
''' numbering methods ignore those and open and close their own connection from
''' PublicVariables.CnString. Every method records failures in the shared Err_ object; the Boolean
''' and numeric methods then return a failure value, while the DataTable methods rethrow.
''' </summary>
Public Class PR_PurchaseOrderH

    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so each recorded error names both this class and the method that
    ''' failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_PurchaseOrderH."
    ''' <summary>
    ''' The table name and the column-name constants below are handed to SQL_Builder as column
    ''' lists, so each must match a database column exactly.
    ''' </summary>
    Public Const TableName_ As String = "PR_PurchaseOrderH"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Vendor As String = "GN_Person_GN_Fix_PersonType_ID_Vendor"
    Public Const GN_Person_GN_Fix_PersonType_ID_Supplier As String = "GN_Person_GN_Fix_PersonType_ID_Supplier"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const Conditions As String = "Conditions"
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

    '------------------------------------------------------------------------------------------
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get

        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Transaction the write commands are enlisted in; if the connection has a pending local
    ''' transaction, ADO.NET requires the command to carry that same transaction or execution
    ''' throws.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    '------------------------------------------------------------------------------------------
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get

        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Connection used by Insert_, Update_ and Delete_; it is never opened or closed here, so it
    ''' must already be open when those methods run.
    ''' </summary>
    Private Connection_ As SqlConnection
    '------------------------------------------------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Both objects are kept by reference; this class never disposes them, so their lifetime
        ' belongs to the caller.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    '------------------------------------------------------------------------------------------
    Sub New()
        'Nothing to do
    End Sub
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal DocNo_ As Int64, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' True is returned only after ExecuteNonQuery completes without an exception; any error
        ' leaves False and fills Err_.
        Dim result_ As Boolean = False
        Dim Cm_ As New SqlCommand
        '------------------
        Try
            ' The company and the inserting user come from the current session globals rather than
            ' from parameters, so every row is stamped with the logged-in company and user.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            ' The insert date comes from WelmeviaLibrary.FarsiDate.strFarsiDate and the time from
            ' Common.MyFormatTime, both formatted strings built from the client machine's clock,
            ' not the database server's.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' Names and values are parallel arrays, paired by position, so a new column must go
            ' into both at the same index. RowID, the update audit columns, InsertServerDateTime
            ' and RowUpdateVersion are not written here.
            Dim ColumnsName_() As Object = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, Conditions, DocNo, FDate, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim ColumnsValue_() As Object = {GN_Company_ID_, GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, Conditions_, DocNo_, FDate_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}
            ' The builder hands back a new command that replaces Cm_; the connection, transaction
            ' and timeout are attached to it only afterwards.
            Cm_ = SQL_Builder.Build_Insert_Command(TableName_, ColumnsName_, ColumnsValue_)
            Cm_.Connection = Connection_
            Cm_.Transaction = Transaction_
            ' Timeout is in seconds; the select methods use 2000 instead.
            Cm_.CommandTimeout = 300
            Cm_.ExecuteNonQuery()
            result_ = True
        Catch ex_AS As SqlException
            ' SqlException gets its own branch so ErrNumber carries both the VB Err.Number and the
            ' provider's ErrorCode, joined by a slash.
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"


        Finally
            ' Runs on success and failure alike; only the command is disposed, and the shared
            ' connection stays open for the caller.
            Cm_.Dispose()
        End Try
        '------------------
        Return result_
    End Function
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Update_(ByVal RowID_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal DocNo_ As Int64, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String) As Boolean
        ' Same success rule as Insert_. The affected-row count is not read, so a RowID that
        ' matches no row still yields True.
        Dim result_ As Boolean = False
        Dim Cm_ As New SqlCommand
        '------------------
        Try
            ' GN_Company_ID, UniqueIdentifierValue and the insert audit columns are absent from
            ' the update list, so they keep the values Insert_ wrote.
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()

            ' These two values are SQL text tagged with <<Sql_Keyword>> rather than data: the
            ' server clock for UpdateServerDateTime and the stored version plus one, so a row at
            ' RowUpdateVersion 3 holds 4 after this update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsName_() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, Conditions, DocNo, FDate, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ColumnsValue_() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, Conditions_, DocNo_, FDate_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The filter is passed as literal text with a @RowID placeholder; the matching
            ' parameter is added after the builder returns and must keep the same name.
            Cm_ = SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, ColumnsValue_, "(RowID = @RowID)")

            Cm_.Connection = Connection_
            Cm_.Transaction = Transaction_
            Cm_.CommandTimeout = 300
            Cm_.Parameters.AddWithValue("@RowID", RowID_)
            Cm_.ExecuteNonQuery()
            result_ = True
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"


        Finally
            Cm_.Dispose()
        End Try
        '------------------
        Return result_
    End Function
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        ' Deletes a header together with its dependants. Every step receives the same Transaction_
        ' and Connection_, so a caller rollback also undoes the appendix and detail deletions.
        Dim result_ As Boolean = False
        Dim Cm_ As New SqlCommand
        '------------------

        Try
            '---
            Dim GN_Appendix_ As New General.GN_Appendix(Transaction_, Connection_)
            ' Appendices of the PR_PurchaseOrderH appendix type for this RowID go first. A False
            ' result triggers Exit Try, which skips the later steps, still runs Finally, and
            ' returns False.
            If GN_Appendix_.Delete_(Enums.GN_Fix_AppendixType.PR_PurchaseOrderH, RowID_) = False Then Exit Try
            '---
            Dim PR_PurchaseOrderD_ As New PR_PurchaseOrderD(Transaction_, Connection_)
            ' Next, PR_PurchaseOrderD.Delete_4 is called with the header's RowID. A False result
            ' likewise stops the method before the header row is touched.
            If PR_PurchaseOrderD_.Delete_4(RowID_) = False Then Exit Try
            '---
            Dim ColumnsName_() As Object = {RowID}
            Dim ColumnsValue_() As Object = {RowID_}
            Cm_ = SQL_Builder.Build_Delete_Command(TableName_, ColumnsName_, ColumnsValue_)
            Cm_.Connection = Connection_
            Cm_.Transaction = Transaction_
            Cm_.CommandTimeout = 300
            Cm_.ExecuteNonQuery()
            result_ = True
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"


        Finally
            Cm_.Dispose()
        End Try
        '------------------
        Return result_
    End Function
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        ' Reads every column of one header on a private connection, outside any caller
        ' transaction; a RowID with no row yields an empty table.
        Dim DS_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        ' Own connection from the global connection string; no select method here uses Connection_
        ' or Transaction_.
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlCommand
        '-------------------
        Try
            '---------------------------------------------
            Cn_.Open()
            '---------------------------------------------
            Cm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cm_.Connection = Cn_
            ' Read timeout is 2000 seconds.
            Cm_.CommandTimeout = 2000
            Cm_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Cm_
            Da_.Fill(DS_)
            '---------------------------------------------
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Throw rethrows the original exception after logging, so the Return below is reached
            ' only after a successful Fill.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            ' The connection is closed in Finally whether Fill succeeded or threw.
            Cm_.Dispose()
            Da_.Dispose()
            '---------------------------------------------
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
            '---------------------------------------------
        End Try
        '-------------------
        Return DS_.Tables(0)
    End Function
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        ' Lists the current company's purchase order headers with display columns from related
        ' tables. The vendor and supplier filters apply only when their argument is not -1;
        ' SearchDocs_ picks a date range, a DocNo range or no range; Where_ then adds any extra
        ' conditions.
        Dim DS_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlCommand
        '-------------------
        Try
            '---------------------------------------------
            Dim _SqlText As String = ""
            ' A.* is followed by computed columns: the detail count, the vendor's and supplier's
            ' RowCode and RowName, and the names of the inserting and updating users.
            _SqlText &= "SELECT A.*" & vbCrLf
            _SqlText &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            _SqlText &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
            _SqlText &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
            _SqlText &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
            _SqlText &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
            _SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            _SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _SqlText &= "FROM PR_PurchaseOrderH A " & vbCrLf

            ' Derived table DD counts, per header, the company's PR_PurchaseOrderD rows whose
            ' PR_PurchaseOrderD_ID is NULL. A header with three such rows shows Count_DocD = 3; a
            ' header with none gets no DD match, and ISNULL above turns that into 0.
            _SqlText &= "LEFT JOIN " & vbCrLf
            _SqlText &= "(" & vbCrLf
            _SqlText &= "SELECT A.PR_PurchaseOrderH_ID" & vbCrLf
            _SqlText &= ",COUNT(*) AS Count_DocD" & vbCrLf
            _SqlText &= "FROM dbo.PR_PurchaseOrderD A" & vbCrLf
            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SqlText &= "AND (A.PR_PurchaseOrderD_ID IS NULL)" & vbCrLf
            _SqlText &= "GROUP BY A.PR_PurchaseOrderH_ID" & vbCrLf
            _SqlText &= ")DD" & vbCrLf
            _SqlText &= "ON A.RowID = DD.PR_PurchaseOrderH_ID" & vbCrLf

            ' Two-step joins: the header stores a GN_Person_GN_Fix_PersonType RowID, whose RowCode
            ' is shown, and that row's GN_Person_ID leads to the person's RowName. LEFT JOIN keeps
            ' the header when either link is missing, leaving NULL in those columns.
            _SqlText &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf

            ' User names come from SC_UserInfo; LEFT JOIN keeps headers whose InsertedBy or
            ' UpdatedBy matches no user.
            _SqlText &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' -1 means any value: for example, Vendor = -1 with Supplier = 42 filters on the
            ' supplier only.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                _SqlText &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
            End If

            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                _SqlText &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf
            End If

            ' SearchDocs.All, or any other value, adds no range condition; the range arguments are
            ' still sent as parameters below but go unused.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.FDate
                    _SqlText &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.DocNo
                    _SqlText &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.All

            End Select
            _SqlText &= vbCrLf
            '---------------------
            Dim SqlText_ As String = ""
            ' The filtered query is wrapped as subquery Q so Where_ can refer to computed aliases
            ' such as Count_DocD or GN_Person_ID_Vendor_N, which the inner WHERE cannot see. READ
            ' UNCOMMITTED lets the read proceed without waiting on locks, so it may return
            ' uncommitted rows.
            SqlText_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ = SqlText_ & "SELECT * FROM " & vbCrLf
            SqlText_ = SqlText_ & "(" & _SqlText & ")Q" & vbCrLf
            SqlText_ = SqlText_ & "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted verbatim after WHERE (1=1), so it must be empty or begin with a
            ' connector such as AND; the 1=1 keeps both cases valid SQL.
            SqlText_ = SqlText_ & Where_ & vbCrLf
            SqlText_ = SqlText_ & vbCrLf
            '---------------------------------------------
            Cn_.Open()
            '---------------------------------------------
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlText_
            With Cm_
                ' All seven parameters are always added, even those the chosen branches left out
                ' of the text; SQL Server accepts parameters that the statement does not
                ' reference.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            Da_.SelectCommand = Cm_
            Da_.Fill(DS_)


            '---------------------------------------------
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cm_.Dispose()
            Da_.Dispose()
            '---------------------------------------------
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
            '---------------------------------------------
        End Try
        '-------------------
        Return DS_.Tables(0)
    End Function
    '-----------------------------------------------------
    '-----------------------------------------------------
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean
        ' True means no other header of the current company has DocNo_. The row RowID_ is ignored,
        ' so a record being edited does not collide with itself. Any exception leaves Result_
        ' False, so a failed check reads as a duplicate.
        Dim Result_ As Boolean = False
        '--------------------------
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlCommand
        '-------------------
        Try
            '---------------------------------------------
            Dim _SqlText As String = ""
            _SqlText = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SqlText &= "SELECT COUNT(*) " & vbCrLf
            _SqlText &= "FROM PR_PurchaseOrderH A" & vbCrLf
            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SqlText &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Example: DocNo 12 stored on RowID 5; checking (12, 5) counts 0 and returns True,
            ' while checking (12, 7) counts 1 and returns False.
            _SqlText &= "AND (A.RowID <> @RowID)" & vbCrLf
            _SqlText &= vbCrLf
            '---------------------------------------------
            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SqlText
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
                '---
                If Convert.ToInt64(Validating.GetNumericValue(.ExecuteScalar, 0D)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            End With
            '---------------------------------------------
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Finally
            ' The command is released only by clearing the reference; the connection is closed
            ' below whatever the outcome.
            Cm_ = Nothing
            '---------------------------------------------
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-------------------
        Return Result_
    End Function
    '-----------------------------------------------------
    '-----------------------------------------------------
    '-----------------------------------------------------
    Public Function Get_New_DocNo() As Int64
        ' Stays -1 if an exception occurs, so callers can tell that outcome apart from a number
        ' read from the table.
        Dim Result_ As Int64 = -1
        '--------------------------
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlCommand
        '-------------------
        Try
            '---------------------------------------------
            Dim _SqlText As String = ""
            _SqlText = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The next number is the company's highest DocNo plus one, with ISNULL giving 1 to a
            ' company's first order. Existing numbers 1, 2 and 7 give 8, so gaps are not refilled.
            ' The value is only read, not stored, so nothing holds it until a row using it is
            ' inserted.
            _SqlText &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            _SqlText &= "FROM PR_PurchaseOrderH A" & vbCrLf
            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SqlText &= vbCrLf
            '---------------------------------------------
            Cn_.Open()
            With Cm_
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SqlText
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' GetNumericValue gets 1 as its second argument, the same number a company without
                ' orders receives from the query.
                Result_ = Convert.ToInt64(Validating.GetNumericValue(.ExecuteScalar, 1D))
            End With
            '---------------------------------------------
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Finally
            Cm_ = Nothing
            '---------------------------------------------
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-------------------
        Return Result_
    End Function
    '-----------------------------------------------------
    '------------------------------------------------------------------------------------------
    Public Function Select_For_PR_BeforeInvoiceH(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        ' Uses the same columns and range handling as Select_All, but returns only orders with
        ' exactly the given vendor and supplier that no PR_BeforeInvoiceH row references.
        Dim DS_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cm_ As New SqlCommand
        '-------------------
        Try
            '---------------------------------------------
            Dim _SqlText As String = ""
            _SqlText &= "SELECT A.*" & vbCrLf
            _SqlText &= ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
            _SqlText &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
            _SqlText &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
            _SqlText &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
            _SqlText &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
            _SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            _SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _SqlText &= "FROM PR_PurchaseOrderH A " & vbCrLf
            _SqlText &= "LEFT JOIN " & vbCrLf
            _SqlText &= "(" & vbCrLf
            _SqlText &= "SELECT A.PR_PurchaseOrderH_ID" & vbCrLf
            _SqlText &= ",COUNT(*) AS Count_DocD" & vbCrLf
            _SqlText &= "FROM dbo.PR_PurchaseOrderD A" & vbCrLf
            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _SqlText &= "AND (A.PR_PurchaseOrderD_ID IS NULL)" & vbCrLf
            _SqlText &= "GROUP BY A.PR_PurchaseOrderH_ID" & vbCrLf
            _SqlText &= ")DD" & vbCrLf
            _SqlText &= "ON A.RowID = DD.PR_PurchaseOrderH_ID" & vbCrLf

            _SqlText &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
            ' Anti-join: this LEFT JOIN, combined with BIH.RowID IS NULL below, keeps only headers
            ' with no PR_BeforeInvoiceH row. Headers referenced several times are dropped
            ' entirely, so the join adds no duplicate rows.
            _SqlText &= "LEFT JOIN PR_BeforeInvoiceH BIH ON A.RowID = BIH.PR_PurchaseOrderH_ID" & vbCrLf

            _SqlText &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _SqlText &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            _SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Unlike Select_All there is no -1 shortcut: both IDs are always compared, so -1
            ' matches only rows actually stored with -1.
            _SqlText &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
            _SqlText &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf
            _SqlText &= "AND (BIH.RowID IS NULL)" & vbCrLf
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.FDate
                    _SqlText &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.DocNo
                    _SqlText &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.All

            End Select
            _SqlText &= vbCrLf
            '---------------------
            Dim SqlText_ As String = ""
            ' Wrapped as Q for the same reason as in Select_All: Where_ is appended verbatim and
            ' may use the computed aliases.
            SqlText_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ = SqlText_ & "SELECT * FROM " & vbCrLf
            SqlText_ = SqlText_ & "(" & _SqlText & ")Q" & vbCrLf
            SqlText_ = SqlText_ & "WHERE (1=1) " & vbCrLf
            SqlText_ = SqlText_ & Where_ & vbCrLf
            SqlText_ = SqlText_ & vbCrLf
            '---------------------------------------------
            Cn_.Open()
            '---------------------------------------------
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlText_
            With Cm_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            Da_.SelectCommand = Cm_
            Da_.Fill(DS_)


            '---------------------------------------------
        Catch ex_AS As SqlException
            Err_.ErrDesc = ex_AS.Message
            Err_.ErrNumber = Err.Number & "/" & ex_AS.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_PR_BeforeInvoiceH"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_PR_BeforeInvoiceH"
            Throw
        Finally
            ' The command and adapter are disposed and the connection closed on every path; any
            ' exception still reaches the caller after this block.
            Cm_.Dispose()
            Da_.Dispose()
            '---------------------------------------------
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
            '---------------------------------------------
        End Try
        '-------------------
        Return DS_.Tables(0)
    End Function
    '------------------------------------------------------------------------------------------
End Class
End Namespace
