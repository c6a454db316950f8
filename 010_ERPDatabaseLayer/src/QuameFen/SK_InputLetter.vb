Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace QuameFen
''' <summary>
''' Stores, reads and numbers the letter rows of the SK_InputLetter table. Insert_, Update_ and
''' Delete_ get their commands from SQL_Builder and run them on the Connection and Transaction the
''' caller supplies. Every read opens and closes its own connection from PublicVariables.CnString.
''' Company and user identity come from PublicVariables rather than from parameters, and each
''' failure is recorded in PublicVariables.Err_ under ClassFullName_ plus the method name. Insert_,
''' Update_, Delete_, IsUnique_LetterNo and Get_New_LetterNo swallow errors and return False or a
''' default, while the two Select methods, and through them CanEdit and CanDelete, rethrow.
''' </summary>
Public Class SK_InputLetter
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; it is joined directly to the method name, so the trailing dot is
    ''' what separates them.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_InputLetter."
    ''' <summary>
    ''' Passed to SQL_Builder; the hand-written queries in Select_All, IsUnique_LetterNo and
    ''' Get_New_LetterNo spell the table name out themselves, so renaming the table means changing
    ''' those too.
    ''' </summary>
    Public Const TableName_ As String = "SK_InputLetter"
    '--------------------------------------------------------------------------
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants serve both as column lists for SQL_Builder and as the base of
    ''' parameter names such as "@" &amp; RowID, so each must match the database column exactly.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
    Public Const LetterSubject As String = "LetterSubject"
    Public Const FDate As String = "FDate"
    Public Const LetterNo As String = "LetterNo"
    Public Const ReferenceNo As String = "ReferenceNo"
    Public Const LetterSummary As String = "LetterSummary"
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
    ''' Used only by Insert_, Update_ and Delete_; may be Nothing when Connection_ has no pending
    ''' local transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Connection for the write methods; it must already be open, since those methods never open or
    ''' close it.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Binds the write methods to an existing connection and transaction, so several writes can be
    ''' committed or rolled back together by the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; that is enough for the Select and check
    ''' methods, but the write methods need both properties set first.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one letter and returns True when at least one row is affected. GN_Company_ID and
    ''' InsertedBy come from the current company and user, and the insert date and time come from
    ''' FarsiDate.strFarsiDate and MyFormatTime. On any exception the error is recorded in Err_ and
    ''' False is returned, so callers check the result and Err_ instead of catching.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Object,
                            ByVal SC_UserInfo_ID_ As Object,
                            ByVal LetterSubject_ As String,
                            ByVal FDate_ As String,
                            ByVal LetterNo_ As String,
                            ByVal ReferenceNo_ As String,
                            ByVal LetterSummary_ As String,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand
        Try

            ' -1 is the "no value" sentinel: passing -1 for the person-type ID stores NULL in that
            ' column, while any other value is stored as given.
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            If SC_UserInfo_ID_ = -1 Then SC_UserInfo_ID_ = DBNull.Value

            Dim CurrentCompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Columns and values are paired by position, so adding or reordering a column means
            ' changing both arrays in step. IsActive, RowUpdateVersion and the server date-time
            ' columns are not supplied here.
            Dim ColumnNames_() As Object = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID, SC_UserInfo_ID, LetterSubject, FDate, LetterNo, ReferenceNo, LetterSummary, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values_() As Object = {CurrentCompanyID_, GN_Person_GN_Fix_PersonType_ID_, SC_UserInfo_ID_, LetterSubject_, FDate_, LetterNo_, ReferenceNo_, LetterSummary_, RowDesc_, CurrentUserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            ' Comm_ now holds the command returned by the builder, and that is the one the Finally
            ' block disposes.
            Comm_ = SQL_Builder.Build_Insert_Command(TableName_, ColumnNames_, Values_)

            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_

            ' Zero affected rows counts as failure even when no exception occurs.
            If Comm_.ExecuteNonQuery > 0 Then Ret = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Comm_.Dispose()
        End Try

        Return Ret

    End Function

    ''' <summary>
    ''' Updates the letter with RowID_ and also sets UpdatedBy, the update date and time, the server
    ''' time and an incremented RowUpdateVersion. GN_Company_ID, InsertedBy and
    ''' UniqueIdentifierValue are left untouched. Returns False both when no row matches and when an
    ''' error has been recorded in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long,
                            ByVal GN_Person_GN_Fix_PersonType_ID_ As Object,
                            ByVal SC_UserInfo_ID_ As Object,
                            ByVal LetterSubject_ As String,
                            ByVal FDate_ As String,
                            ByVal LetterNo_ As String,
                            ByVal ReferenceNo_ As String,
                            ByVal LetterSummary_ As String,
                            ByVal RowDesc_ As String) As Boolean
        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand
        Try

            ' Same -1 to NULL rule as Insert_.
            If GN_Person_GN_Fix_PersonType_ID_ = -1 Then GN_Person_GN_Fix_PersonType_ID_ = DBNull.Value
            If SC_UserInfo_ID_ = -1 Then SC_UserInfo_ID_ = DBNull.Value

            Dim CurrentUserID_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expressions written after a <<Sql_Keyword>> marker: the
            ' server's GETDATE() and the stored RowUpdateVersion plus one (version 3 becomes 4).
            ' The marker reaches SQL_Builder inside the value, so its spelling must stay exact.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnNames_() As Object = {GN_Person_GN_Fix_PersonType_ID, SC_UserInfo_ID, LetterSubject, FDate, LetterNo, ReferenceNo, LetterSummary, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_() As Object = {GN_Person_GN_Fix_PersonType_ID_, SC_UserInfo_ID_, LetterSubject_, FDate_, LetterNo_, ReferenceNo_, LetterSummary_, RowDesc_, CurrentUserID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


            ' The WHERE text names @RowID, so the parameter added below must carry the same name;
            ' "@" & RowID gives "@RowID".
            Comm_ = SQL_Builder.Build_Update_Command(TableName_, ColumnNames_, Values_, "(" & RowID & " = @RowID)")

            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_
            Comm_.Parameters.AddWithValue("@" & RowID, RowID_)
            If Comm_.ExecuteNonQuery > 0 Then Ret = True

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Comm_.Dispose()
        End Try

        Return Ret

    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_, with the key passed through the column and value
    ''' arrays to SQL_Builder. There is no company condition here, and True means at least one row
    ''' was affected.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Ret As Boolean = False
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            Dim ColumnNames_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}

            Comm_ = SQL_Builder.Build_Delete_Command(TableName_, ColumnNames_, Values_)

            Comm_.Connection = Connection_
            Comm_.Transaction = Transaction_

            If Comm_.ExecuteNonQuery > 0 Then Ret = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Comm_.Dispose()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Returns every column of the row with the given RowID as a DataTable, which is empty when no
    ''' row matches. It uses a new connection, so it runs outside Transaction_. Errors are recorded
    ''' in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet

        Dim DA As New SqlClient.SqlDataAdapter
        Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try
            CN.Open()

            Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @RowID")
            Comm_.Connection = CN
            Comm_.Parameters.AddWithValue("@" & RowID, RowID_)
            DA.SelectCommand = Comm_
            DA.Fill(DS)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Comm_.Dispose()
            DA.Dispose()
            ' Finally runs even after Throw, and the connection is closed only if Open succeeded.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' The single SELECT fills exactly one table, so Tables(0) holds the result.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's letters together with display columns from joined tables. Rows
    ''' are filtered by active state, optional person-type and user IDs, and one search mode. Where_
    ''' is appended to the outer query and can test any column of the inner result, including the _C
    ''' and _N aliases, so it must begin with a connector such as "AND". Errors are recorded and
    ''' rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive,
                               ByVal IsFilterTop100_ As Boolean,
                               ByVal GN_Person_GN_Fix_PersonType_ID_ As Long,
                               ByVal SC_UserInfo_ID_ As Long,
                               ByVal FDate_1_ As String, ByVal FDate_2_ As String,
                               ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long,
                               ByVal SearchDocs_ As Enums.SearchDocs,
                               ByVal Where_ As String) As DataTable
        Dim DS As New DataSet

        Dim DA As New SqlClient.SqlDataAdapter
        Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            '------------------create IsActive sub query
            Dim SubQuery1 As String = ""
            ' Any IsActive_ value other than Yes or No leaves SubQuery1 empty, which means no
            ' active filter is applied.
            Select Case IsActive_
                Case Enums.IsActive.All
                    SubQuery1 = ""
                Case Enums.IsActive.Yes
                    SubQuery1 = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    SubQuery1 = "and (A.IsActive=0)"
            End Select

            '------------------create Main sub query
            Dim SubQuery2 As String = ""
            SubQuery2 += "SELECT " & vbCrLf
            ' Combined with ORDER BY A.RowID DESC below, TOP(100) returns the 100 rows with the
            ' highest RowID.
            If IsFilterTop100_ Then
                SubQuery2 += "TOP(100)" & vbCrLf
            End If
            SubQuery2 += "A.*" & vbCrLf
            ' _C columns carry a RowCode and _N columns a RowName. The LEFT JOINs keep letters
            ' whose referenced IDs are NULL or missing and return NULL in these columns.
            SubQuery2 += ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            SubQuery2 += ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
            SubQuery2 += ",U3.RowName AS SC_UserInfo_ID_N" & vbCrLf
            SubQuery2 += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SubQuery2 += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SubQuery2 += "FROM SK_InputLetter A " & vbCrLf
            SubQuery2 += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            SubQuery2 += "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            SubQuery2 += "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID = U3.RowID" & vbCrLf
            SubQuery2 += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SubQuery2 += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SubQuery2 += "WHERE (1=1)" & vbCrLf
            ' Rows are always limited to the current company, whatever Where_ adds.
            SubQuery2 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' -1 means "do not filter": SC_UserInfo_ID_ = 5 adds the user condition, while -1
            ' leaves it out.
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SubQuery2 += "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            End If
            If SC_UserInfo_ID_ <> -1 Then
                SubQuery2 += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            End If


            ' SearchDocsBySearchBox adds no condition here, so any text search has to arrive
            ' through Where_. The FDate and LetterNo ranges include both ends, because BETWEEN is
            ' inclusive.
            Select Case SearchDocs_
                Case Enums.SearchDocs.SearchDocsByFDate
                    SubQuery2 += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.SearchDocsByDocNo
                    SubQuery2 += "AND (A.LetterNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.SearchDocsBySearchBox
            End Select
            SubQuery2 += SubQuery1 & vbCrLf


            ' SQL Server rejects ORDER BY inside a derived table unless TOP is present, so the
            ' ordering is added only together with TOP(100).
            If IsFilterTop100_ Then
                SubQuery2 += "ORDER BY A.RowID DESC" & vbCrLf
            End If
            SubQuery2 += "" & vbCrLf

            '------------------add main sub query to main query
            Dim Query2 As String = ""
            ' READ UNCOMMITTED lets the read skip shared locks, but it may then see rows other
            ' sessions have not committed.
            Query2 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query2 += "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so that Where_ can refer to its alias columns, which
            ' a WHERE inside the inner query could not.
            Query2 += "(" & SubQuery2 & ")Q" & vbCrLf
            Query2 += "WHERE (1=1) " & vbCrLf
            Query2 += "" & Where_ & vbCrLf
            Query2 += "" & vbCrLf

            CN.Open()

            Comm_.Connection = CN
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = Query2
            With Comm_
                ' All seven parameters are added even when their conditions were left out; SQL
                ' Server accepts parameters the text does not use.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DA.SelectCommand = Comm_

            DA.Fill(DS)

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Comm_.Dispose()
            DA.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has a LetterNo equal to LetterNo_ as
    ''' given, or to its forms returned by GetFarsi and GetArabic. RowID_ is excluded from the count
    ''' so an edited row does not clash with itself; for a new letter, pass a RowID that matches no
    ''' row. On error it returns False, which reads as "not unique".
    ''' </summary>
    Public Function IsUnique_LetterNo(ByVal LetterNo_ As String, ByVal RowID_ As Long) As Boolean
        Dim Ret As Boolean = False
        Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand

        Try

            Dim Query1 As String = ""
            Query1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query1 += "SELECT COUNT(*) " & vbCrLf
            Query1 += "FROM SK_InputLetter A" & vbCrLf
            Query1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query1 += "AND ((A.LetterNo = @RowName)" & vbCrLf
            Query1 += "OR (A.LetterNo = @RowName_Farsi)" & vbCrLf
            Query1 += "OR (A.LetterNo = @RowName_Arabic))" & vbCrLf
            Query1 += "AND (A.RowID <> @RowID)" & vbCrLf
            Query1 += "" & vbCrLf

            CN.Open()

            Comm_.Connection = CN
            ' CommandTimeout is in seconds.
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = Query1
            With Comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", LetterNo_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(LetterNo_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(LetterNo_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' The COUNT goes through GetNumericValue with 0 as the default; a count of 1 means a
            ' clash and gives False.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar, 0)) = 0 Then
                Ret = True
            Else
                Ret = False
            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_LetterNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_LetterNo"
        Finally
            Comm_ = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Proposes the next letter number for the current company within the current year. That is the
    ''' highest LetterNo whose zero-padded first two characters equal the year digits, plus one.
    ''' When no such letter exists, it is the year digits followed by "0001". If an error is
    ''' recorded, the result stays 1.
    ''' </summary>
    Public Function Get_New_LetterNo() As Long
        Dim Ret As Long = 1
        Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Comm_ As New SqlClient.SqlCommand
        Try
            ' Takes the characters at index 2 and 3 of FDate_Server. For example, if it begins
            ' "1402", currentYear_ is "02" and lastDocNo_ is "020001", which is six characters
            ' long.
            Dim currentYear_ As String = PublicVariables.FDate_Server.Substring(2, 2)
            Dim currentMonth_ As String = "0001"
            Dim lastDocNo_ As String = currentYear_ & currentMonth_

            Dim Query1 As String = ""
            Query1 += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query1 += "SELECT ISNULL(MAX(A.LetterNo),0)" & vbCrLf
            Query1 += "FROM SK_InputLetter A" & vbCrLf
            Query1 += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' LetterNo is left-padded with zeros to the length of lastDocNo_ before its first two
            ' characters are compared, so "20005" becomes "020005" and matches the prefix "02".
            ' For longer numbers REPLICATE gets a negative count and returns NULL, ISNULL turns
            ' that into '', and such numbers are compared unpadded.
            Query1 += "AND (SUBSTRING(ISNULL(REPLICATE('0', " & lastDocNo_.Length & " - LEN(ISNULL(A.LetterNo,''))),'') + ISNULL(A.LetterNo,''),1,2) = @currentYear)" & vbCrLf
            Query1 += "" & vbCrLf

            CN.Open()

            Comm_.Connection = CN
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = Query1
            With Comm_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@currentYear", currentYear_)
            End With

            ' MAXLetterNo_ holds the numeric result as a String, so the comparison and addition
            ' below rely on VB's implicit conversions.
            Dim MAXLetterNo_ As String = WelmeviaValidation.Validating.GetNumericValue(Comm_.ExecuteScalar, 0)

            ' With no matching row the maximum is 0, and CLng("020001") drops the leading zero to
            ' give 20001. Otherwise a maximum of 20005 gives 20006.
            If MAXLetterNo_ = 0 Then
                Ret = CLng(lastDocNo_)
            Else
                Ret = MAXLetterNo_ + 1
            End If

        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_LetterNo"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_LetterNo"
        Finally
            Comm_ = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Returns True when a row with RowID_ still exists. Otherwise it puts a Persian not-found
    ''' message into Err_ saying editing is not possible, and shows it through MsgErr when
    ''' IsShowErrMsg_ is True. ClearErr runs first so that no earlier error is shown. An exception
    ''' from Select_By_RowID passes straight to the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret As Boolean = False
        PublicVariables.Err_.ClearErr()
        '------------------------------------------------
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Ret = True
        End If
        '------------------------------------------------
        If Not Ret And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return Ret
    End Function

    ''' <summary>
    ''' Works like CanEdit, but the message says deletion is not possible; the only thing checked is
    ''' that the row exists.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret As Boolean = False
        PublicVariables.Err_.ClearErr()
        '------------------------------------------------
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Ret = True
        End If
        '------------------------------------------------
        If Not Ret And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return Ret
    End Function

End Class
End Namespace
