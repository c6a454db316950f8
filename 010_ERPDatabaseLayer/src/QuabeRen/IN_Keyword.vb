Imports ERP_Common

Namespace QuabeRen
''' <summary>
''' Data access for the IN_Keyword table. Writes use commands from the shared SQL builder and run on
''' the caller's Connection and Transaction. Reads open their own connection from
''' PublicVariables.CnString and return a disconnected DataTable. Company, user and error state come
''' from PublicVariables. Write methods record failures in PublicVariables.Err_ and return False,
''' Select methods record them and rethrow, and the Get_ lookups record them and return their
''' default.
''' </summary>
Public Class IN_Keyword

    ''' <summary>
    ''' Prefix for ErrRutine; each catch block appends its method name so the stored error names the
    ''' routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.IN_Keyword."
    ''' <summary>
    ''' Column names used in the arrays handed to the SQL builder; the Select and Get_ methods spell
    ''' the same names out literally in SQL text, so renaming a column means editing both places.
    ''' </summary>
    Public Const TableName_ As String = "IN_Keyword"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const IN_KeywordType_ID As String = "IN_KeywordType_ID"
    Public Const IN_Keyword_ID As String = "IN_Keyword_ID"
    Public Const RowCode As String = "RowCode"
    Public Const RowName As String = "RowName"
    Public Const Alter_Col As String = "Alter_Col"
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

#Region " [ Properties ] "

    ''' <summary>
    ''' Only Insert_, Update_, Update_IN_Keyword_ID and Delete_ read Transaction and Connection, so
    ''' set both before calling them. The transaction must belong to that connection, since
    ''' SqlClient rejects a command whose transaction comes from another connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region


#Region " [ New ] "

    ''' <summary>
    ''' Binds the instance to a caller-owned open connection and its transaction so several writes
    ''' can commit or roll back together; this class never opens, commits or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
                   ByVal _Connection As SqlClient.SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Enough for the Select, Get_ and Can methods, which build their own connection and never read
    ''' Transaction or Connection.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region


#Region " [ Insert_ , Update_ , Delete_  ] "

    ''' <summary>
    ''' Inserts one row for the logged-in company and user, stamped with the current Farsi date and
    ''' formatted time; True only when at least one row is written, so callers must check the result
    ''' rather than expect an exception.
    ''' </summary>
    Public Function Insert_(ByVal IN_KeywordType_ID_ As Long, _
                            ByVal IN_Keyword_ID_ As Object, _
                            ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal Alter_Col_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim R As Boolean = False
        Dim CMD As New SqlClient.SqlCommand
        Try

            ' -1 means no parent keyword: it becomes DBNull so IN_Keyword_ID is stored as NULL,
            ' while any other value is written as given.
            If IN_Keyword_ID_ = -1 Then IN_Keyword_ID_ = DBNull.Value
            ' Taken from session globals, not parameters, so a row always lands under whoever is
            ' logged in.
            Dim CurrentCompanyID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Names and values are paired by position; adding or reordering a column means
            ' changing both arrays at the same index.
            Dim ColumnsNames() As Object = {GN_Company_ID, _
                                            IN_KeywordType_ID, _
                                            IN_Keyword_ID, _
                                            RowCode, _
                                            RowName, _
                                            Alter_Col, _
                                            RowDesc, _
                                            InsertedBy, _
                                            FDateInsert, _
                                            FTimeInsert, _
                                            UniqueIdentifierValue}

            Dim ColumnsValues() As Object = {CurrentCompanyID, _
                                             IN_KeywordType_ID_, _
                                             IN_Keyword_ID_, _
                                             RowCode_, _
                                             RowName_, _
                                             Alter_Col_, _
                                             RowDesc_, _
                                             CurrentUserID, _
                                             FDateInsert_, _
                                             FTimeInsert_, _
                                             UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created above, and it
            ' receives only the table name and arrays, so Connection and Transaction are attached
            ' afterward.
            CMD = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsNames, ColumnsValues)
            CMD.Connection = Connection_
            CMD.Transaction = Transaction_

            ' A zero count leaves R False without touching PublicVariables.Err_, so False alone
            ' does not prove an exception occurred.
            If CMD.ExecuteNonQuery() > 0 Then R = True

        Catch Sq As SqlClient.SqlException

            ' SQL errors keep the server message and store the VB Err.Number and
            ' SqlException.ErrorCode joined as "number/code" text.
            With PublicVariables.Err_
                .ErrDesc = Sq.Message
                .ErrNumber = Err.Number & "/" & Sq.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception

            ' VB fills the legacy Err object from the caught exception, so Err.Description carries
            ' the same message as ex.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally

            ' Runs on success and failure alike; it disposes only the command, and the caller's
            ' connection stays open.
            CMD.Dispose()

        End Try

        Return R

    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row with RowID_, including IsActive, and stamps the
    ''' updating user, Farsi date and time, server time and version. GN_Company_ID, InsertedBy and
    ''' the insert stamps are not listed, so they keep their original values. False when no row
    ''' matches or an error is recorded.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal IN_KeywordType_ID_ As Long, _
                            ByVal IN_Keyword_ID_ As Object, _
                            ByVal RowCode_ As String, _
                            ByVal RowName_ As String, _
                            ByVal Alter_Col_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim R As Boolean = False
        Dim CMD As New SqlClient.SqlCommand
        Try

            If IN_Keyword_ID_ = -1 Then IN_Keyword_ID_ = DBNull.Value
            Dim CurrentUserID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values carry the <<Sql_Keyword>> marker followed by SQL text rather than a
            ' plain value: GETDATE() for the server clock and (RowUpdateVersion + 1), which turns
            ' a stored version of 3 into 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsNames() As Object = {IsActive, _
                                            IN_KeywordType_ID, _
                                            IN_Keyword_ID, _
                                            RowCode, _
                                            RowName, _
                                            Alter_Col, _
                                            RowDesc, _
                                            UpdatedBy, _
                                            FDateUpdate, _
                                            FTimeUpdate, _
                                            UpdateServerDateTime, _
                                            RowUpdateVersion}

            Dim ColumnsValues() As Object = {IsActive_, _
                                             IN_KeywordType_ID_, _
                                             IN_Keyword_ID_, _
                                             RowCode_, _
                                             RowName_, _
                                             Alter_Col_, _
                                             RowDesc_, _
                                             CurrentUserID, _
                                             FDateUpdate_, _
                                             FTimeUpdate_, _
                                             UpdateServerDateTime_, _
                                             RowUpdateVersion_}

            ' The WHERE clause goes to the builder as text with an @RowID placeholder, so the
            ' matching parameter has to be added to the returned command before it executes.
            CMD = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                            ColumnsNames, _
                                                            ColumnsValues, _
                                                            "(RowID = @RowID)")
            CMD.Connection = Connection_
            CMD.Transaction = Transaction_
            CMD.Parameters.AddWithValue("@RowID", RowID_)
            If CMD.ExecuteNonQuery() > 0 Then R = True

        Catch Sq As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = Sq.Message
                .ErrNumber = Err.Number & "/" & Sq.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally

            CMD.Dispose()

        End Try

        Return R

    End Function

    ''' <summary>
    ''' Changes only the parent keyword of one row; unlike Update_, it leaves UpdatedBy, the update
    ''' stamps and RowUpdateVersion untouched, and -1 clears the parent to NULL as in Insert_.
    ''' </summary>
    Public Function Update_IN_Keyword_ID(ByVal RowID_ As Long, _
                                         ByVal IN_Keyword_ID_ As Object) As Boolean

        Dim R As Boolean = False
        Dim CMD As New SqlClient.SqlCommand
        Try
            If IN_Keyword_ID_ = -1 Then IN_Keyword_ID_ = DBNull.Value

            Dim ColumnsNames() As Object = {IN_Keyword_ID}
            Dim ColumnsValues() As Object = {IN_Keyword_ID_}

            CMD = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                            ColumnsNames, _
                                                            ColumnsValues, _
                                                            "(RowID = @RowID)")
            CMD.Connection = Connection_
            CMD.Transaction = Transaction_
            CMD.Parameters.AddWithValue("@RowID", RowID_)
            If CMD.ExecuteNonQuery() > 0 Then R = True

        Catch Sq As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = Sq.Message
                .ErrNumber = Err.Number & "/" & Sq.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IN_Keyword_ID"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IN_Keyword_ID"
            End With

        Finally

            CMD.Dispose()

        End Try

        Return R

    End Function

    ''' <summary>
    ''' Passes RowID as the single key column to the delete builder; False when no row has that
    ''' RowID or the command throws.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim R As Boolean = False
        Dim CMD As New SqlClient.SqlCommand
        Try

            Dim ColumnsNames() As Object = {RowID}
            Dim ColumnsValues() As Object = {RowID_}

            CMD = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsNames, ColumnsValues)
            CMD.Connection = Connection_
            CMD.Transaction = Transaction_
            If CMD.ExecuteNonQuery() > 0 Then R = True

        Catch Sq As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = Sq.Message
                .ErrNumber = Err.Number & "/" & Sq.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally

            CMD.Dispose()

        End Try

        Return R

    End Function

#End Region


#Region " [ Select_ ] "

    ''' <summary>
    ''' Reads every column of one row on a fresh connection and returns the first table of the
    ''' filled DataSet; a missing RowID gives an empty table, not Nothing. Unlike Select_All and
    ''' Search_1, it matches on RowID alone, with no company filter.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Cn.Open()

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrowing after recording lets callers such as CanEdit see the failure; the Return
            ' below runs only on success.
            Throw

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally

            Cmd.Dispose()
            Da.Dispose()
            ' Closes only if Open succeeded, so a failed Cn.Open does not trigger a second error
            ' here.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the company's keywords with parent and type code and name and the inserting and
    ''' updating user names, all through LEFT JOIN so rows with missing references still appear with
    ''' NULLs. TableWhere_ is inserted inside the inner query, where columns go through aliases A,
    ''' K, KT, U1 and U2; Where_ goes into the outer query, where only output names such as
    ''' InsertedBy_N exist. Both are raw SQL and must be empty or start with AND.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal TableWhere_ As String, _
                               ByVal Where_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim strIsActive As String = ""
            ' An IsActive value outside these three cases leaves strIsActive empty, which behaves
            ' like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""

                Case Enums.IsActive.True_Only
                    strIsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.False_Only
                    strIsActive = "and (A.IsActive=0)"

            End Select

            Dim Query As String = ""
            Query &= "SELECT A.*" & vbNewLine
            Query &= ",K.RowCode AS IN_Keyword_ID_C" & vbNewLine
            Query &= ",K.RowName AS IN_Keyword_ID_N" & vbNewLine
            Query &= ",KT.RowCode AS IN_KeywordType_ID_C" & vbNewLine
            Query &= ",KT.RowName AS IN_KeywordType_ID_N" & vbNewLine
            Query &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Query &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Query &= "FROM IN_Keyword A " & vbNewLine
            Query &= "LEFT JOIN IN_KeywordType KT ON A.IN_KeywordType_ID = KT.RowID" & vbNewLine
            ' K is a self-join: IN_Keyword_ID points to another IN_Keyword row, whose code and
            ' name come back as IN_Keyword_ID_C and IN_Keyword_ID_N.
            Query &= "LEFT JOIN IN_Keyword K ON A.IN_Keyword_ID = K.RowID" & vbNewLine
            Query &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Query &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' WHERE (1=1) lets every following condition, including the caller's text, begin
            ' uniformly with AND.
            Query &= "WHERE (1=1)" & vbNewLine
            Query &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query &= strIsActive & vbNewLine
            Query &= TableWhere_ & vbNewLine

            Dim Q As String = ""
            ' Wrapping the query as derived table Q lets Where_ filter on the computed aliases.
            ' READ UNCOMMITTED takes no shared locks, so the read can return rows from
            ' transactions not yet committed.
            Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Q &= "SELECT * FROM " & vbNewLine
            Q &= "(" & Query & ")Q" & vbNewLine
            Q &= "WHERE (1=1) " & vbNewLine
            Q &= Where_ & vbNewLine
            Q &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Q
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Searches the company's keywords by optional filters: codes match exactly, names and
    ''' Alter_Col match as substrings, and a blank or whitespace-only argument adds no condition.
    ''' Results are sorted by RowCode. Every string argument must be non-Nothing, since .Trim on
    ''' Nothing throws and the error is recorded and rethrown.
    ''' </summary>
    Public Function Search_1(ByVal IsActive_ As Enums.IsActive, _
                             ByVal RowCode_ As String, _
                             ByVal RowName_ As String, _
                             ByVal IN_Keyword_ID_C_ As String, _
                             ByVal IN_Keyword_ID_N_ As String, _
                             ByVal Alter_Col_ As String, _
                             ByVal IN_KeywordType_ID_C_ As String, _
                             ByVal IN_KeywordType_ID_N_ As String, _
                             ByVal Where_ As String) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim strIsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""

                Case Enums.IsActive.True_Only
                    strIsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.False_Only
                    strIsActive = "and (A.IsActive=0)"

            End Select

            Dim Query As String = ""
            ' TOP(99999) is what lets the ORDER BY below stand inside derived table Q, which SQL
            ' Server otherwise rejects; it also caps the search at 99999 rows.
            Query &= "SELECT TOP(99999) A.RowID" & vbNewLine
            Query &= ",A.RowCode" & vbNewLine
            Query &= ",A.RowName" & vbNewLine
            Query &= ",A.Alter_Col" & vbNewLine
            Query &= ",K.RowCode AS IN_Keyword_ID_C" & vbNewLine
            Query &= ",K.RowName AS IN_Keyword_ID_N" & vbNewLine
            Query &= ",KT.RowCode AS IN_KeywordType_ID_C" & vbNewLine
            Query &= ",KT.RowName AS IN_KeywordType_ID_N" & vbNewLine
            Query &= "FROM IN_Keyword A " & vbNewLine
            Query &= "LEFT JOIN IN_KeywordType KT ON A.IN_KeywordType_ID = KT.RowID" & vbNewLine
            Query &= "LEFT JOIN IN_Keyword K ON A.IN_Keyword_ID = K.RowID" & vbNewLine
            Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Query &= strIsActive & vbNewLine

            If RowCode_.Trim.Length > 0 Then
                Query &= "AND (A.RowCode = @RowCode)" & vbNewLine
            End If

            If RowName_.Trim.Length > 0 Then
                ' Each text filter tries the input as typed and as converted by GetFarsi and
                ' GetArabic, matching when any of the three appears in the column; the parentheses
                ' make the three ORs act as one AND condition.
                Query &= "AND ((A.RowName LIKE N'%' + @RowName + '%')" & vbNewLine
                Query &= "OR (A.RowName LIKE N'%' + @RowName_Farsi + '%')" & vbNewLine
                Query &= "OR (A.RowName LIKE N'%' + @RowName_Arabic + '%'))" & vbNewLine
            End If

            If IN_Keyword_ID_C_.Trim.Length > 0 Then
                Query &= "AND (K.RowCode = @IN_Keyword_ID_C)" & vbNewLine
            End If

            If IN_Keyword_ID_N_.Trim.Length > 0 Then
                Query &= "AND ((K.RowName LIKE N'%' + @IN_Keyword_ID_N + '%')" & vbNewLine
                Query &= "OR (K.RowName LIKE N'%' + @IN_Keyword_ID_N_Farsi + '%')" & vbNewLine
                Query &= "OR (K.RowName LIKE N'%' + @IN_Keyword_ID_N_Arabic + '%'))" & vbNewLine
            End If

            If Alter_Col_.Trim.Length > 0 Then
                Query &= "AND ((A.Alter_Col LIKE N'%' + @Alter_Col + '%')" & vbNewLine
                Query &= "OR (A.Alter_Col LIKE N'%' + @Alter_Col_Farsi + '%')" & vbNewLine
                Query &= "OR (A.Alter_Col LIKE N'%' + @Alter_Col_Arabic + '%'))" & vbNewLine
            End If

            If IN_KeywordType_ID_C_.Trim.Length > 0 Then
                Query &= "AND (KT.RowCode = @IN_KeywordType_ID_C)" & vbNewLine
            End If

            If IN_KeywordType_ID_N_.Trim.Length > 0 Then
                Query &= "AND ((KT.RowName LIKE N'%' + @IN_KeywordType_ID_N + '%')" & vbNewLine
                Query &= "OR (KT.RowName LIKE N'%' + @IN_KeywordType_ID_N_Farsi + '%')" & vbNewLine
                Query &= "OR (KT.RowName LIKE N'%' + @IN_KeywordType_ID_N_Arabic + '%'))" & vbNewLine
            End If

            Query &= "ORDER BY A.RowCode ASC " & vbNewLine
            Query &= vbNewLine

            Dim Q As String = ""
            Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Q &= "SELECT * FROM " & vbNewLine
            Q &= "(" & Query & ")Q" & vbNewLine
            Q &= "WHERE (1=1) " & vbNewLine
            Q &= Where_ & vbNewLine
            Q &= vbNewLine

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Q

            ' Every parameter is added whether or not its filter was appended; SQL Server accepts
            ' parameters the text never uses, so skipped filters cause no error.
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@IN_Keyword_ID_C", IN_Keyword_ID_C_)
                .Parameters.AddWithValue("@IN_Keyword_ID_N", IN_Keyword_ID_N_)
                .Parameters.AddWithValue("@IN_Keyword_ID_N_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(IN_Keyword_ID_N_))
                .Parameters.AddWithValue("@IN_Keyword_ID_N_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(IN_Keyword_ID_N_))
                .Parameters.AddWithValue("@Alter_Col", Alter_Col_)
                .Parameters.AddWithValue("@Alter_Col_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(Alter_Col_))
                .Parameters.AddWithValue("@Alter_Col_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(Alter_Col_))
                .Parameters.AddWithValue("@IN_KeywordType_ID_N", IN_KeywordType_ID_N_)
                .Parameters.AddWithValue("@IN_KeywordType_ID_N_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(IN_KeywordType_ID_N_))
                .Parameters.AddWithValue("@IN_KeywordType_ID_N_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(IN_KeywordType_ID_N_))
                .Parameters.AddWithValue("@IN_KeywordType_ID_C", IN_KeywordType_ID_C_)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Search_1"
            End With
            Throw

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Search_1"
            End With
            Throw

        Finally

            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the keyword type id of one row, or -1. -1 is both the result kept when the query
    ''' throws and the fallback handed to GetNumericValue. ExecuteScalar yields Nothing when no row
    ''' matches and DBNull when the column is NULL. Errors are recorded, not rethrown.
    ''' </summary>
    Public Function Get_IN_KeywordType_ID(ByVal RowID_ As Long) As Long
        Dim R As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Q As String = ""
            Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Q &= "SELECT A.IN_KeywordType_ID " & vbNewLine
            Q &= "FROM IN_Keyword A" & vbNewLine
            Q &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Q &= vbNewLine

            Cn.Open()

            With Cmd
                .Connection = Cn
                ' CommandTimeout counts seconds, so 2000 allows over half an hour before the
                ' client gives up.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Q
                .Parameters.AddWithValue("@RowID", RowID_)
                R = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1)
            End With

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IN_KeywordType_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IN_KeywordType_ID"
            End With

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try
        Return R
    End Function

    ''' <summary>
    ''' Same lookup as Get_IN_KeywordType_ID for the parent keyword id; a NULL parent and a missing
    ''' row both pass through GetNumericValue with -1 as the fallback.
    ''' </summary>
    Public Function Get_IN_Keyword_ID(ByVal RowID_ As Long) As Long
        Dim R As Long = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Q As String = ""
            Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Q &= "SELECT A.IN_Keyword_ID " & vbNewLine
            Q &= "FROM IN_Keyword A" & vbNewLine
            Q &= "WHERE (A.RowID = @RowID)" & vbNewLine
            Q &= vbNewLine

            Cn.Open()

            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Q
                .Parameters.AddWithValue("@RowID", RowID_)
                R = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1)
            End With

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IN_Keyword_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IN_Keyword_ID"
            End With

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try
        Return R
    End Function

    ''' <summary>
    ''' Proposes the next code for the current company: the largest all-digit RowCode plus one, as
    ''' text. With codes "7", "12" and "A3" it returns "13". With no all-digit codes, ISNULL turns
    ''' the empty MAX into 0 and it returns "1". If the query throws, the initial empty string is
    ''' returned.
    ''' </summary>
    Public Function Get_New_RowCode() As String

        Dim R As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim Q As String = ""
            Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNUMERIC also accepts text such as "1e5" or "-3", so the CASE keeps only strings
            ' with no non-digit before casting to BIGINT; the rest become NULL, which MAX ignores.
            Q &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbNewLine
            Q &= "FROM" & vbNewLine
            Q &= "(" & vbNewLine
            Q &= "SELECT A.RowCode" & vbNewLine
            Q &= "FROM IN_Keyword A" & vbNewLine
            Q &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbNewLine
            Q &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Q &= ")V" & vbNewLine
            Q &= vbNewLine

            Cn.Open()

            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Q
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The number from GetNumericValue reaches the String result through VB's implicit
                ' conversion.
                R = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1)
            End With

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_RowCode"
            End With

        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try
        Return R

    End Function

#End Region


#Region " [ CanEdit , CanDelete ] "

    ''' <summary>
    ''' Allows editing only while the row still exists. It clears PublicVariables.Err_ and looks the
    ''' row up through Select_By_RowID. If nothing is found, it leaves a not-found message in
    ''' ErrDesc, shows it through MsgErr when IsShowErrMsg_ is True, and returns False. A database
    ''' error in the lookup is not caught here and reaches the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim R As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            With PublicVariables.Err_
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            End With
        Else
            R = True
        End If

        If (R = False) And (IsShowErrMsg_ = True) Then
            PublicVariables.Err_.MsgErr()
        End If

        Return R

    End Function

    ''' <summary>
    ''' Same existence check and message handling as CanEdit, with delete wording; nothing beyond
    ''' the row's presence is examined.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim R As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            With PublicVariables.Err_
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            End With
        Else
            R = True
        End If

        If (R = False) And (IsShowErrMsg_ = True) Then
            PublicVariables.Err_.MsgErr()
        End If

        Return R

    End Function

#End Region

End Class
End Namespace
