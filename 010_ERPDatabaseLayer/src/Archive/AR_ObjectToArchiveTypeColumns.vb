Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaMsgBox
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.PublicVariables
Imports ERP_Common.DB_Language

Namespace Archive
''' <summary>
''' Provides data access for the AR_ObjectToArchiveTypeColumns table: insert, update and delete by
''' RowID, reads by RowID or by archive type, a name-uniqueness check, a name lookup, and existence
''' checks before an edit or delete. The write methods build commands through SQL_Builder and run
''' them on the caller's Connection_ and Transaction_, so several writes can share one transaction
''' that the caller commits or rolls back. The read methods instead open a short-lived connection
''' from CnString and close it in Finally. No method throws: each one catches exceptions, records
''' the message, number and routine name in Err_, and signals failure through a False, empty-string
''' or empty-table result. Company and user identity come from CurrentCompanyInfo_ and
''' CurrentUserInfo_ rather than from parameters.
''' </summary>
Public Class AR_ObjectToArchiveTypeColumns


    ''' <summary>
    ''' Prefix for the ErrRutine value that every catch block writes, so a recorded error names this
    ''' class followed by the failing method, such as "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ObjectToArchiveTypeColumns."

    ''' <summary>
    ''' Table name used by every SQL_Builder call, and also the name of the empty DataTable that the
    ''' select methods return when nothing was filled.
    ''' </summary>
    Public Const TableName_ As String = "AR_ObjectToArchiveTypeColumns"

    ''' <summary>
    ''' Column-name constants. Insert_, Update_ and Delete_ pass them as field names, so each one
    ''' must match the database column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AR_ObjectToArchiveType_ID As String = "AR_ObjectToArchiveType_ID"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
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

    ''' <summary>
    ''' Transaction that the write methods attach to their commands; it has to belong to Connection
    ''' for the command to run.
    ''' </summary>
    Property Transaction() As SqlClient.SqlTransaction
        Get
            Transaction = Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlClient.SqlTransaction

    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_, which never open it, so it must already be open
    ''' before those calls.
    ''' </summary>
    Property Connection() As SqlClient.SqlConnection
        Get
            Connection = Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Constructor for writing; the pair is stored as given and used unchanged by every write
    ''' method.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. That suits the read methods, which open
    ''' their own connection, but writes need the properties set first.
    ''' </summary>
    Public Sub New()

    End Sub


#Region "Standard Functions"
    ''' <summary>
    ''' Adds one row for the given archive type. GN_Company_ID, InsertedBy and the insert date and
    ''' time come from the session and the clock, not from arguments. Returns True once
    ''' ExecuteNonQuery finishes without an exception; any failure leaves it False with the details
    ''' in Err_.
    ''' </summary>
    Public Function Insert_(ByVal AR_ObjectToArchiveType_ID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean


        Dim RetBoolean_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim GN_Company_ID_New_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_New_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_New_ As String = strFarsiDate
            Dim FTimeInsert_New_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' Fields_ and Values_ are paired by position: the nth field receives the nth value, so
            ' both arrays must be edited together and kept in the same order.
            Dim Fields_() As Object = {GN_Company_ID, _
                                       AR_ObjectToArchiveType_ID, _
                                       RowName, _
                                       RowDesc, _
                                       UniqueIdentifierValue, _
                                       InsertedBy, _
                                       FDateInsert, _
                                       FTimeInsert}


            Dim Values_() As Object = {GN_Company_ID_New_, _
                                       AR_ObjectToArchiveType_ID_, _
                                       RowName_, _
                                       RowDesc_, _
                                       UniqueIdentifierValue_, _
                                       InsertedBy_New_, _
                                       FDateInsert_New_, _
                                       FTimeInsert_New_}

            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
                                                                       Fields_, _
                                                                       Values_)

            ' The built command carries no connection of its own; both are set here, so the insert
            ' runs inside the caller's transaction.
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            Cmd_.ExecuteNonQuery()

            RetBoolean_ = True


        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            ' ErrNumber joins the VB error number and the SqlException ErrorCode with a slash
            ' between them.
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"


        Catch Except As Exception

            ' Non-SQL failures read the VB Err object, whose Number and Description reflect the
            ' exception caught here.
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Disposes whichever command Cmd_ refers to at this point, which is the built command
            ' once Build_Insert_Command has returned.
            Cmd_.Dispose()
        End Try

        Return RetBoolean_

    End Function

    ''' <summary>
    ''' Rewrites the name, description and active flag of the row with RowID_, and stamps the
    ''' updating user, date and time. Company and archive type are not touched. Returns True
    ''' whenever the statement runs, even if no row has that RowID_; CanEdit is the existence check.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim RetBoolean_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim UpdatedBy_New_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_New_ As String = strFarsiDate
            Dim FTimeUpdate_New_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values hold SQL expression text behind the <<Sql_Keyword>> marker,
            ' GETDATE() for the server time and RowUpdateVersion + 1 for the version, instead of
            ' values computed on the client.
            Dim UpdateServerDateTime_New_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_New_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fields_() As Object = {RowName, _
                                       IsActive, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}

            Dim Values_() As Object = {RowName_, _
                                       IsActive_, _
                                       RowDesc_, _
                                       UpdatedBy_New_, _
                                       FDateUpdate_New_, _
                                       FTimeUpdate_New_, _
                                       UpdateServerDateTime_New_, _
                                       RowUpdateVersion_New_}

            ' The WHERE text names @RowID, and the matching parameter is added below; the two
            ' names must stay identical.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                                        Fields_, _
                                                                        Values_, _
                                                                        "(RowID = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Cmd_.ExecuteNonQuery()
            RetBoolean_ = True


        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"


        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Cmd_.Dispose()
        End Try

        Return RetBoolean_

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ through a single field/value pair given to
    ''' Build_Delete_Command; a missing row still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim RetBoolean_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim WhereFields_() As Object = {RowID}
            Dim WhereValues_() As Object = {RowID_}

            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                                                                        WhereFields_, _
                                                                        WhereValues_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            Cmd_.ExecuteNonQuery()
            RetBoolean_ = True


        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"


        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Cmd_.Dispose()
        End Try

        Return RetBoolean_

    End Function

    ''' <summary>
    ''' Reads every column of the row with RowID_ on its own connection from CnString, outside
    ''' Transaction_. CanEdit and CanDelete test the row count of this result.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Cn_.Open()

            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                                           "RowID = @RowID")

            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Cmd_
            ' Fill runs the command on Cn_; a failure before or during Fill leaves Ds_ without
            ' tables.
            Da_.Fill(Ds_)

        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            ' Closes Cn_ only when Open succeeded, so a failed Open does not raise a second error
            ' here.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' An empty DataTable named after the table replaces a missing result, so callers can read
        ' Rows.Count without a null check.
        If Ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists rows for the current company and one archive type, with the names of the archive type,
    ''' inserting user and updating user joined in as AR_ObjectToArchiveType_ID_N, InsertedBy_N and
    ''' UpdatedBy_N. IsActive_ filters on the active flag, and Where_ adds conditions to the outer
    ''' query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal AR_ObjectToArchiveType_ID_ As Long, _
                               ByVal Where_ As String _
                               ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim IsNullStr_ As String = ""
            ' Active appends "and (A.IsActive=1)", Deactive appends "and (A.IsActive=0)", and All
            ' adds nothing. The text is placed after the fixed WHERE conditions.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : IsNullStr_ = ""
                Case ERP_Common.Enums.IsActive.Active : IsNullStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Deactive : IsNullStr_ = "and (A.IsActive=0)"
            End Select

            Dim QueryForSecCheck_ As String = ""
            QueryForSecCheck_ &= "SELECT A.*" & vbCrLf
            QueryForSecCheck_ &= ",OTAT.RowName AS AR_ObjectToArchiveType_ID_N" & vbCrLf
            QueryForSecCheck_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            QueryForSecCheck_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            QueryForSecCheck_ &= "FROM AR_ObjectToArchiveTypeColumns A " & vbCrLf
            ' The LEFT JOINs keep a row whose type or user row is missing; the joined name columns
            ' are then NULL.
            QueryForSecCheck_ &= "LEFT JOIN AR_ObjectToArchiveType OTAT ON A.AR_ObjectToArchiveType_ID = OTAT.RowID" & vbCrLf
            QueryForSecCheck_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QueryForSecCheck_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' WHERE (1=1) lets every following condition start with AND, including the optional
            ' active-flag filter.
            QueryForSecCheck_ &= "WHERE (1=1)" & vbCrLf
            QueryForSecCheck_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QueryForSecCheck_ &= "AND (A.AR_ObjectToArchiveType_ID = @AR_ObjectToArchiveType_ID)" & vbCrLf
            QueryForSecCheck_ &= IsNullStr_ & vbCrLf

            Dim Query_ As String = ""
            ' READ UNCOMMITTED lets the read go ahead without waiting on locks held by open
            ' transactions, at the cost of possibly seeing changes that are not yet committed.
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so that Where_ can refer to the joined name columns,
            ' which exist only as aliases. Where_ is inserted verbatim after WHERE (1=1), so it
            ' must be empty or begin with AND, for example "AND (Q.InsertedBy_N = ...)".
            Query_ &= "(" & QueryForSecCheck_ & ")Q" & vbCrLf
            Query_ &= "WHERE (1=1) " & vbCrLf
            Query_ &= Where_ & vbCrLf
            Query_ &= "" & vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Query_
            With Cmd_
                ' The company parameter comes from CurrentCompanyInfo_, not from the caller.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AR_ObjectToArchiveType_ID", AR_ObjectToArchiveType_ID_)
            End With
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        If Ds_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return Ds_.Tables(0)

    End Function

#End Region

#Region "Specific Functions"

    ''' <summary>
    ''' Returns True when no other row of the current company and the same archive type already uses
    ''' RowName_, compared in its given, GetFarsi and GetArabic forms. RowID_ excludes the row being
    ''' edited. If row 5 is named X, checking X with RowID_ 5 counts 0 and returns True, while
    ''' RowID_ 7 counts 1 and returns False. On error RetBoolean_ stays False, so a failure reads as
    ''' not unique.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                              ByVal AR_ObjectToArchiveType_ID_ As Long, _
                              ByVal RowID_ As Long) As Boolean
        Dim RetBoolean_ As Boolean = False

        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim Query_ As String = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT COUNT(*) " & vbCrLf
            Query_ &= "FROM AR_ObjectToArchiveTypeColumns A" & vbCrLf
            Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query_ &= "AND (A.AR_ObjectToArchiveType_ID = @AR_ObjectToArchiveType_ID)" & vbCrLf
            Query_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Query_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Query_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            Cn_.Open()

            Cmd_.Connection = Cn_
            ' CommandTimeout is measured in seconds, so 2000 allows a wait of over half an hour.
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Query_

            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@AR_ObjectToArchiveType_ID", AR_ObjectToArchiveType_ID_)
            End With

            ' ExecuteScalar returns the COUNT(*) value, and GetNumericValue is given 0D as its
            ' fallback. Only a count of zero makes the name unique.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0D)) = 0 Then
                RetBoolean_ = True
            Else
                RetBoolean_ = False
            End If

        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"

        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return RetBoolean_

    End Function


    ''' <summary>
    ''' Looks up RowName by RowID only; unlike the other reads it has no GN_Company_ID filter.
    ''' RetString stays "" when the query fails.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim RetString As String = ""

        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            Dim Query_ = ""
            Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query_ &= "SELECT A.RowName " & vbCrLf
            Query_ &= "FROM AR_ObjectToArchiveTypeColumns A" & vbCrLf
            Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query_ &= "" & vbCrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Query_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar yields the first column of the first row; GetStringValue receives ""
            ' as the fallback it is given for this call.
            RetString = Validating.GetStringValue(Cmd_.ExecuteScalar(), "")

        Catch SqlExcept As SqlClient.SqlException

            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err().Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"

        Catch Except As Exception

            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"

        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return RetString

    End Function

#End Region


    ''' <summary>
    ''' Clears Err_ first, then reports whether RowID_ still exists, using Select_By_RowID. A failed
    ''' lookup also yields zero rows, and its Err_ description is then replaced by the not-found
    ''' message. The message box appears only when the result is False and IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim RetBoolean_ As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            RetBoolean_ = True
        End If

        If RetBoolean_ = False And IsShowErrMsg_ Then Err_.MsgErr()

        Return RetBoolean_

    End Function


    ''' <summary>
    ''' Runs the same existence test as CanEdit, with a delete-specific message; it checks only that
    ''' the row exists.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim RetBoolean_ As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            RetBoolean_ = True
        End If

        If RetBoolean_ = False And IsShowErrMsg_ Then Err_.MsgErr()

        Return RetBoolean_

    End Function

End Class
End Namespace
