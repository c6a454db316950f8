Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports ERP_Common.DatabaseHelper
Imports ERP_Common
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary

Namespace Purchase

''' <summary>
''' Reads and writes rows of the PR_AccDocPatternType_InvoiceH table, always for the current company
''' taken from PublicVariables.CurrentCompanyInfo_. Insert_, Update_ and Delete_ run on the caller's
''' Connection and Transaction, so the caller must supply an open connection through the constructor
''' or the properties before calling them. The two selects and IsUnique_RowName open and close their
''' own connection from PublicVariables.CnString and ignore those properties. Every method records
''' failures in PublicVariables.Err_. The write methods and IsUnique_RowName then return False,
''' while the selects rethrow the exception.
''' </summary>
Public Class PR_AccDocPatternType_InvoiceH

    ''' <summary>
    ''' Prefix for the routine name stored in PublicVariables.Err_.ErrRutine; each method appends
    ''' its own name to it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_AccDocPatternType_InvoiceH."

    ''' <summary>
    ''' Column-name constants fill the column arrays handed to SQL_Builder, so a renamed column only
    ''' needs changing here.
    ''' </summary>
    Public Const TableName_ As String = "PR_AccDocPatternType_InvoiceH"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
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
    ''' Insert_, Update_ and Delete_ attach this to every command. SqlClient rejects a command on a
    ''' connection with a pending transaction unless the command carries that transaction, so it
    ''' must match the one open on Connection.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the write methods use this connection. They neither open nor close it, so its lifetime
    ''' belongs to the caller.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Use this constructor when the instance will run writes inside an existing connection and
    ''' transaction.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Enough for the select and uniqueness methods, which build their own connection; writes need
    ''' Connection set afterwards.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Stamps the row with the current company, the current user and the Farsi date and time from
    ''' the helpers; other columns are not written by this command. Returns True once
    ''' ExecuteNonQuery completes and False after any exception, with details in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = Nothing
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' The column and value arrays are paired by position: column i receives value i. A new
            ' column must go into both arrays at the same index, or values land in the wrong
            ' columns.
            Dim SqlCCs_ As Object() = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim SqlVCs_ As Object() = {GN_Company_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}
            Sql_Command_ = SQL_Builder.Build_Insert_Command(TableName_, SqlCCs_, SqlVCs_)
            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_
            ' Write commands wait up to 300 seconds; reads below allow 2000.
            Sql_Command_.CommandTimeout = 300
            Sql_Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            ' ErrNumber joins the VB Err.Number and the SqlException.ErrorCode with a slash, e.g.
            ' "5/-2146232060".
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Sql_Command_.Dispose()
        End Try
        ' Result_ starts as Nothing, which for Boolean is False, so a caught exception makes the
        ' method return False.
        Return Result_
    End Function

    ''' <summary>
    ''' Overwrites name, active flag, description and the update audit columns of the row matched by
    ''' RowID_ alone, and returns True or False like Insert_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Result_ As Boolean = Nothing
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expressions rather than data. They are tagged with the
            ' marker string that SQL_Builder receives, so the server computes the update time and
            ' increments RowUpdateVersion from its current value (e.g. 3 becomes 4).
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim SqlCCs_ As Object() = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim SqlVCs_ As Object() = {RowName_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The where text names @RowID, which is added at the parameter step after the command
            ' is built; the two names must stay identical.
            Dim WhereClause_ As String = "(RowID = @RowID)"
            Sql_Command_ = SQL_Builder.Build_Update_Command(TableName_, SqlCCs_, SqlVCs_, WhereClause_)
            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_
            Sql_Command_.CommandTimeout = 300
            Sql_Command_.Parameters.AddWithValue("@RowID", RowID_)
            Sql_Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Sql_Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Deletes by RowID through SQL_Builder's column/value pair arrays, on the caller's connection
    ''' and transaction. Returns True when the command runs even if no row matched, and False after
    ''' an exception.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = Nothing
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try
            Dim SqlCCs_ As Object() = {RowID}
            Dim SqlVCs_ As Object() = {RowID_}
            Sql_Command_ = SQL_Builder.Build_Delete_Command(TableName_, SqlCCs_, SqlVCs_)
            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_
            Sql_Command_.CommandTimeout = 300
            Sql_Command_.ExecuteNonQuery()
            Result_ = True
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sql_Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Returns the row with the given RowID as a one-table result on a fresh connection, outside
    ''' any caller transaction. When no row matches, the returned table has no rows. Errors are
    ''' recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Result_ As New DataSet
        Dim Sql_Adapter_ As New SqlClient.SqlDataAdapter
        Dim Sql_Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try
            Sql_Connection_.Open()

            Sql_Command_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Sql_Command_.Connection = Sql_Connection_
            Sql_Command_.CommandTimeout = 2000
            Sql_Command_.Parameters.AddWithValue("@RowID", RowID_)

            Sql_Adapter_.SelectCommand = Sql_Command_
            Sql_Adapter_.Fill(Result_)
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Sql_Command_.Dispose()
            Sql_Adapter_.Dispose()
            ' The connection is closed only when Open succeeded, so a failed Open does not cause a
            ' second exception here.
            If Sql_Connection_.State = ConnectionState.Open Then Sql_Connection_.Close()
        End Try
        ' Fill of a single SELECT yields exactly one table, which is the one returned.
        Return Result_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's rows with the inserting and updating user names, filtered by
    ''' active state. Where_ is appended verbatim after "WHERE (1=1)", so it must be empty or begin
    ''' with AND/OR. It may refer to any column of Q, for example "AND (InsertedBy_N = N'x')".
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As IsActive, ByVal Where_ As String) As DataTable
        Dim Result_ As New DataSet
        Dim Sql_Adapter_ As New SqlClient.SqlDataAdapter
        Dim Sql_Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try
            Dim Sql_IsActive_ As String = ""
            ' A value other than the three listed leaves Sql_IsActive_ empty, which behaves like
            ' All.
            Select Case IsActive_
                Case Enums.IsActive.All : Sql_IsActive_ = ""
                Case Enums.IsActive.Actives : Sql_IsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActives : Sql_IsActive_ = "and (A.IsActive=0)"
            End Select

            Dim Sql_Str_FROM_WHERE_ As String = ""
            ' SC_UserInfo is joined twice to name both users. LEFT JOIN keeps rows whose
            ' InsertedBy or UpdatedBy has no matching user, such as an UpdatedBy never set; the
            ' name is then NULL.
            Sql_Str_FROM_WHERE_ &= "SELECT A.*" & vbNewLine
            Sql_Str_FROM_WHERE_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Sql_Str_FROM_WHERE_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Sql_Str_FROM_WHERE_ &= "FROM " & TableName_ & " A " & vbNewLine
            Sql_Str_FROM_WHERE_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Sql_Str_FROM_WHERE_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Sql_Str_FROM_WHERE_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str_FROM_WHERE_ &= Sql_IsActive_ & vbNewLine

            Dim Sql_Str_ As String = ""
            ' READ UNCOMMITTED lets the query read without waiting on other transactions' locks,
            ' at the cost of possibly seeing their uncommitted rows.
            Sql_Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str_ &= "SELECT * FROM " & vbNewLine
            ' Wrapping the inner query as the derived table Q lets Where_ filter on the computed
            ' columns InsertedBy_N and UpdatedBy_N, which the inner WHERE could not see.
            Sql_Str_ &= "(" & Sql_Str_FROM_WHERE_ & ")Q" & vbNewLine
            ' The constant true condition lets Where_ always start with AND, and an empty Where_
            ' leaves a valid query.
            Sql_Str_ &= "WHERE (1=1) " & vbNewLine
            Sql_Str_ &= Where_ & vbNewLine
            Sql_Str_ &= "" & vbNewLine


            Sql_Connection_.Open()
            Sql_Command_.Connection = Sql_Connection_
            Sql_Command_.CommandTimeout = 2000
            Sql_Command_.CommandType = CommandType.Text
            Sql_Command_.CommandText = Sql_Str_
            Sql_Command_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Sql_Adapter_.SelectCommand = Sql_Command_
            Sql_Adapter_.Fill(Result_)
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Sql_Command_.Dispose()
            Sql_Adapter_.Dispose()
            If Sql_Connection_.State = ConnectionState.Open Then Sql_Connection_.Close()
        End Try
        Return Result_.Tables(0)
    End Function

    ''' <summary>
    ''' Counts other rows of the current company whose RowName equals RowName_ or its forms from
    ''' Validating.GetFarsi and Validating.GetArabic, excluding RowID_. For a new record, pass a
    ''' RowID that no row has, so nothing is excluded. Returns True only when the count is zero. On
    ''' error it returns False, so a failure reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = Nothing
        Dim Sql_Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command_ As New SqlClient.SqlCommand
        Try

            Dim Sql_Str_ As String = ""
            Sql_Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_Str_ &= "SELECT COUNT(*) " & vbNewLine
            Sql_Str_ &= "FROM " & TableName_ & " A" & vbNewLine
            Sql_Str_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Sql_Str_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            Sql_Str_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            Sql_Str_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            Sql_Str_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            Sql_Str_ &= "" & vbNewLine


            Sql_Connection_.Open()
            Sql_Command_.Connection = Sql_Connection_
            Sql_Command_.CommandTimeout = 2000
            Sql_Command_.CommandType = CommandType.Text
            Sql_Command_.CommandText = Sql_Str_
            With Sql_Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' Trace: a row with RowID 7 is named "X". Calling ("X", 7) excludes that row, the
                ' count is 0 and the result is True. Calling ("X", 8) counts it, giving 1 and
                ' False. GetNumericValue returns the default 0 when the scalar cannot be read as a
                ' number.
                Dim ExRet_ As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Sql_Command_.ExecuteScalar, 0)
                If ExRet_ = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If

            End With
        Catch ex_SqlClient As SqlException
            PublicVariables.Err_.ErrDesc = ex_SqlClient.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex_SqlClient.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' The command is released by dropping the reference rather than by Dispose; the
            ' connection is closed only if it reached Open.
            Sql_Command_ = Nothing
            If Sql_Connection_.State = ConnectionState.Open Then Sql_Connection_.Close()
        End Try
        Return Result_
    End Function

End Class

End Namespace
