Option Strict On
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common

Namespace Banking
''' <summary>
''' Data-access class for the BN_Customer table. Insert_, Update_ and Delete_ run on the Connection
''' and Transaction held by the instance, and this class never opens, commits or closes them. Every
''' read opens its own connection from PublicVariables.CnString and closes it in Finally, so reads
''' run outside that transaction. Failures are recorded in PublicVariables.Err_ along with the
''' routine name. Write, Get and IsExist methods then return False, "" or -1, while the Select
''' methods rethrow.
''' </summary>
Public Class BN_Customer
#Region "Fields"
    ''' <summary>
    ''' Prefix joined with each method name to form the routine name stored in
    ''' PublicVariables.Err_.ErrRutine, for example the prefix followed by "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Customer."
    'Constant values for Table Name and Fields of Records
    Public Const TableName_ As String = "BN_Customer"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_ID As String = "GN_Person_ID"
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
#End Region

#Region "Properties"
    ''' <summary>
    ''' Transaction used by the write methods. It has to belong to Connection_, because a command on
    ''' a connection with an open local transaction must carry that transaction.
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
    ''' Connection used only by the write methods. It must already be open when Insert_, Update_ or
    ''' Delete_ runs, since none of them opens it.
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
#End Region

#Region "Sub New"
    ''' <summary>
    ''' Binds the instance to a caller-owned connection and transaction, so several writes can join
    ''' one unit of work that the caller commits or rolls back.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The write methods then fail on ExecuteNonQuery
    ''' and return False unless the properties are set first; the read methods do not need them.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Insert - Update - Delete"
    ''' <summary>
    ''' Adds one customer row for the given person in the current company and returns True on
    ''' success. Company and inserting user come from PublicVariables, and date and time from
    ''' FarsiDate.strFarsiDate and MyFormatTime, so the caller supplies only the person and the
    ''' unique identifier value.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_ID_ As Long _
                           , ByVal UniqueIdentifierValue_ As String _
                           ) As Boolean
        Const rutine_v As String = ClassFullName_ & "Insert_"
        Dim return_v As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' CInt throws an OverflowException if the stored RowID exceeds the Integer range. The
            ' general Catch records it and the method returns False.
            Dim GN_Company_ID_v As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_v As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_v As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_v As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim RowDesc_v As String = ""
            ' ColNames_v and Values_v are paired by index, so a column added to one array must go
            ' in the same position in the other.
            Dim ColNames_v() As Object = {GN_Company_ID, GN_Person_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_v() As Object = {GN_Company_ID_v, GN_Person_ID_, RowDesc_v, UniqueIdentifierValue_, InsertedBy_v, FDateInsert_v, FTimeInsert_v}
            ' cmd now holds the builder's command, and Finally disposes that one.
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColNames_v, Values_v)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' 300 seconds, well above the default 30-second timeout that Update_ keeps.
            cmd.CommandTimeout = 300
            ' The affected-row count is not read, so True means only that the statement ran
            ' without an exception.
            cmd.ExecuteNonQuery()
            return_v = True
        Catch ex As SqlClient.SqlException
            ' ErrorCode is the HRESULT of the SqlException, joined after the VB error number with
            ' a slash.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            ' Inside a Catch the VB Err object reflects the caught exception, so Err.Description
            ' carries its message.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd.Dispose()
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Stamps audit columns on one row (updating user, date, time and server time) and increments
    ''' RowUpdateVersion; no other column changes here. It returns True even when no row has the
    ''' given RowID, since the row count is not read.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                           ) As Boolean
        Const rutine_v As String = ClassFullName_ & "Update_"
        Dim return_v As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_v As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_v As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_v As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL text after the "<<Sql_Keyword>>" marker rather than plain
            ' data, so the time and the increment are taken on the server. How the marker is
            ' handled is decided by Build_Update_Command.
            Dim UpdateServerDateTime_v As String = "<<Sql_Keyword>> GETDATE() "
            ' With RowUpdateVersion = "RowUpdateVersion" this yields "<<Sql_Keyword>>
            ' (RowUpdateVersion + 1) ", so a row at version 3 becomes 4.
            Dim RowUpdateVersion_v As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
            Dim ColNames_v() As Object = {UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_v() As Object = {UpdatedBy_v, FDateUpdate_v, FTimeUpdate_v, UpdateServerDateTime_v, RowUpdateVersion_v}
            ' The WHERE text names @RowID, which is bound just below. The parameter must be added
            ' before ExecuteNonQuery, or the server rejects the undeclared variable.
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColNames_v, Values_v, "(" & RowID & " = @" & RowID & ")")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' AddWithValue infers a bigint parameter from the Long RowID_.
            cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            cmd.ExecuteNonQuery()
            return_v = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd.Dispose()
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Removes the row whose RowID matches. Like Update_, it returns True even when nothing
    ''' matched; any SqlException comes back as False with the message in PublicVariables.Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long _
                           ) As Boolean
        Const rutine_v As String = ClassFullName_ & "Delete_"
        Dim return_v As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim ColNames_v() As Object = {RowID}
            Dim Values_v() As Object = {RowID_}
            ' The single pair RowID = RowID_ is handed to the builder to identify the row to
            ' delete.
            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColNames_v, Values_v)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            return_v = True
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd.Dispose()
        End Try
        Return return_v
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Returns all columns of one BN_Customer row, or an empty table when the RowID is unknown.
    ''' Unlike the other Selects it sets no isolation level, so it reads with the connection's
    ''' default.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long _
                                   ) As DataTable
        Const rutine_v As String = ClassFullName_ & "Select_By_RowID"
        Dim Records_v As New DataSet
        Dim Adapter_v As New SqlClient.SqlDataAdapter()
        ' A new connection per call, so this read never uses the instance's Connection or
        ' Transaction.
        Dim cnSQL As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cnSQL.Open()
            'Build Command
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            cmd.Connection = cnSQL
            ' 2000 seconds, the same long timeout the Get and IsExist queries use.
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Adapter_v.SelectCommand = cmd
            ' Fill creates the first table in Records_v from the result set, so Tables(0) exists
            ' even when no row matched.
            Adapter_v.Fill(Records_v)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
            ' The bare Throw rethrows the original exception with its stack after recording it, so
            ' callers still see the failure.
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Finally
            ' Runs on success and on failure. The close is guarded because Open itself may be the
            ' step that failed.
            cmd.Dispose()
            Adapter_v.Dispose()
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
        End Try
        Return Records_v.Tables(0)
    End Function

    ''' <summary>
    ''' Lists customers of the current company joined with their person data and lookup names,
    ''' optionally filtered by active state and by free text. Each space-separated word of
    ''' SearchValue_ must appear in at least one searched column. Where_ is then applied to the
    ''' combined result.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                              , ByVal SearchValue_ As String _
                              , ByVal Where_ As String _
                              ) As DataTable
        Const rutine_v As String = ClassFullName_ & "Select_All"
        Dim Records_v As New DataSet
        Dim Adapter_v As New SqlClient.SqlDataAdapter()
        Dim cnSQL As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try

            ' A Nothing SearchValue_ throws here, and the exception is rethrown to the caller.
            SearchValue_ = SearchValue_.Trim()
            SearchValue_ = WelmeviaValidation.Validating.GetRemoveExtraBlank(SearchValue_)
            ' Split of an empty string gives one empty element, so SearchValueArray_v always has
            ' at least one entry. For example, "abc 123" gives {"abc","123"}.
            Dim SearchValueArray_v() As String = Split(SearchValue_, " ")
            Dim Filter_IsActive_v As String = ""
            ' Any other enum value leaves the filter empty, the same as All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    Filter_IsActive_v = ""
                Case Enums.IsActive.What
                    Filter_IsActive_v = "and (A.IsActive=1)"
                Case Enums.IsActive.[Not]
                    Filter_IsActive_v = "and (A.IsActive=0)"
            End Select

            Dim Fields_v As String = ""
            ' P.* brings the person's own RowID, so the customer key is returned separately as
            ' BN_Customer_ID. Callers must use that column, not RowID, to address BN_Customer
            ' rows.
            Fields_v += "SELECT P.*" + vbNewLine
            Fields_v += ",A.RowID AS BN_Customer_ID" + vbNewLine
            Fields_v += ",FPOC.RowName AS GN_Fix_PersonOrCompany_ID_N" + vbNewLine
            Fields_v += ",RT.RowName AS AC_Fix_RemainedType_ID_N" + vbNewLine
            Fields_v += ",AF.RowCode AS AC_AccountFloat_ID_C" + vbNewLine
            Fields_v += ",AF.RowName AS AC_AccountFloat_ID_N" + vbNewLine
            Fields_v += ",AFG.RowName AS AC_AccountFloatGroup_ID_N" + vbNewLine
            Fields_v += ",E.RowName AS GN_Education_ID_N" + vbNewLine
            Fields_v += ",FMS.RowName AS GN_Fix_MaritalStatus_ID_N" + vbNewLine
            Fields_v += ",FS.RowName AS GN_Fix_Sex_ID_N" + vbNewLine
            Fields_v += ",PRA.RowCode AS GN_Person_ID_Reagent_C" + vbNewLine
            Fields_v += ",PRA.RowName AS GN_Person_ID_Reagent_N" + vbNewLine
            Fields_v += ",FHOT.RowName AS GN_Fix_HomeOwnershipType_ID_N" + vbNewLine
            Fields_v += ",J.RowName AS GN_Jobs_ID_N" + vbNewLine
            Fields_v += ",FMIS.RowName AS GN_Fix_MilitaryStatus_ID_N" + vbNewLine
            Fields_v += ",U1.RowName AS InsertedBy_N" + vbNewLine
            Fields_v += ",U2.RowName AS UpdatedBy_N" + vbNewLine
            Fields_v += "FROM BN_Customer A " + vbNewLine
            ' LEFT JOINs keep a customer row even when a linked person or lookup row is missing;
            ' the missing columns come back as NULL.
            Fields_v += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" + vbNewLine
            Fields_v += "LEFT JOIN AC_Fix_RemainedType RT ON P.AC_Fix_RemainedType_ID = RT.RowID" + vbNewLine
            Fields_v += "LEFT JOIN AC_AccountFloat AF ON P.AC_AccountFloat_ID = AF.RowID" + vbNewLine
            Fields_v += "LEFT JOIN AC_AccountFloatGroup AFG ON AF.AC_AccountFloatGroup_ID = AFG.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Education E ON P.GN_Education_ID = E.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Fix_MaritalStatus FMS ON P.GN_Fix_MaritalStatus_ID = FMS.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" + vbNewLine
            ' GN_Person is joined a second time as PRA to get the code and name of the person that
            ' P.GN_Person_ID_Reagent points to.
            Fields_v += "LEFT JOIN GN_Person PRA ON P.GN_Person_ID_Reagent = PRA.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Fix_HomeOwnershipType FHOT ON P.GN_Fix_HomeOwnershipType_ID = FHOT.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Jobs J ON P.GN_Jobs_ID = J.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Fix_MilitaryStatus FMIS ON P.GN_Fix_MilitaryStatus_ID = FMIS.RowID" + vbNewLine
            Fields_v += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbNewLine
            Fields_v += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbNewLine
            Fields_v += "LEFT JOIN GN_Fix_PersonOrCompany FPOC ON P.GN_Fix_PersonOrCompany_ID = FPOC.RowID" + vbNewLine
            ' "WHERE (1=1)" lets every later condition start with AND without tracking which one
            ' comes first.
            Fields_v += "WHERE (1=1)" + vbNewLine
            Fields_v += "AND (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine

            ' Skipped when the search is empty, so no text filter is applied.
            If SearchValue_.Trim.Length > 0 Then
                Dim i As Integer
                ' Adds one AND group per word, each an OR over all columns. For "abc 123" a row
                ' passes only if some column contains "abc" and some column, possibly another,
                ' contains "123".
                For i = LBound(SearchValueArray_v) To UBound(SearchValueArray_v)
                    Dim SearchValueItem_v As String = SearchValueArray_v(i)
                    Fields_v += "AND ( " & vbNewLine
                    ' RowID is numeric, so it is cast to text before the LIKE. The word itself
                    ' stays a parameter, and the leading and trailing % make it a contains match.
                    Fields_v += "(CAST(A.RowID AS NVARCHAR(50))  LIKE '%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.RowCode LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.NationalNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.DateOfBirth LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.FatherName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.HomeAddress LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.HomeMobileNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.IdNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.IdSerial LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.IdSeri LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.ReagentRowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.MobileForSMS LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.PlaceOfBirth LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.EmailAddress LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.WebSiteAddress LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.BlogAddress LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.HomePhoneNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.WorkPhoneNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.FaxNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.WorkAddress LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.WorkMobileNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.InLatinName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.HomePostalCode LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.EconomicNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.NationalIdLegal LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.RegistrationNumber LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (P.RowDesc LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (E.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (FMS.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (FS.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (PRA.RowCode LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (PRA.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (FHOT.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (J.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (FMIS.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (U1.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += "OR (U2.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbNewLine
                    Fields_v += ") " & vbNewLine
                Next
            End If

            ' The active filter is placed inside the subquery because it refers to alias A, which
            ' exists only there.
            Fields_v += Filter_IsActive_v + vbNewLine
            'Create Where
            Dim SqlStr_v As String = ""
            ' Sets the session to dirty reads for this batch, so the query does not wait on locks
            ' held by other transactions and may see uncommitted rows.
            SqlStr_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SqlStr_v += "SELECT * FROM " + vbNewLine
            ' The inner query is wrapped as Q so Where_ can filter on its output column names.
            SqlStr_v += "(" + Fields_v + ")Q" & vbNewLine
            SqlStr_v += "WHERE (1=1) " + vbNewLine
            ' Where_ is appended as raw SQL after "WHERE (1=1)". It must start with AND or OR and
            ' refer to Q's columns, such as BN_Customer_ID; an empty string adds no condition.
            SqlStr_v += Where_ & vbNewLine
            SqlStr_v += vbNewLine
            cnSQL.Open()
            'Build Command
            With cmd
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = SqlStr_v
                ' The company is read from PublicVariables at call time, so results belong to
                ' whichever company is current then.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                Dim j As Integer
                ' Uses the same bounds as the text loop, so @SearchValue0, @SearchValue1 and so on
                ' match the names written into the query. For an empty search the single empty
                ' parameter is added but not referenced, which the server accepts.
                For j = LBound(SearchValueArray_v) To UBound(SearchValueArray_v)
                    .Parameters.AddWithValue("@SearchValue" & j.ToString, SearchValueArray_v(j))
                Next
            End With
            'Retrive Data & Fill DataSet
            Adapter_v.SelectCommand = cmd
            Adapter_v.Fill(Records_v)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Finally
            cmd.Dispose()
            Adapter_v.Dispose()
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
        End Try
        Return Records_v.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's customers, filtered by active state, whose birth month and day
    ''' equal those in Today_ and whose DateOfBirth_LastSendSMSYear is below the year in Today_. A
    ''' person whose stored year already equals the current year is left out. Today_ must use the
    ''' same 10-character layout as DateOfBirth.
    ''' </summary>
    Public Function Select_For_DateOfBirth_SMS(ByVal IsActive_ As Enums.IsActive _
                                              , ByVal Today_ As String _
                                              , ByVal Where_ As String _
                                              ) As DataTable
        Const rutine_v As String = ClassFullName_ & "Select_For_DateOfBirth_SMS"
        Dim Records_v As New DataSet
        Dim Adapter_v As New SqlClient.SqlDataAdapter()
        Dim cnSQL As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Filter_IsActive_v As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    Filter_IsActive_v = ""
                Case Enums.IsActive.What
                    Filter_IsActive_v = "and (A.IsActive=1)"
                Case Enums.IsActive.[Not]
                    Filter_IsActive_v = "and (A.IsActive=0)"
            End Select

            Dim Fields_v As String = ""
            Fields_v += "SELECT V.GN_Person_ID" + vbNewLine
            Fields_v += ",V.RowCode" + vbNewLine
            Fields_v += ",V.RowName" + vbNewLine
            ' SQL SUBSTRING is 1-based: characters 6 to 10 of a value shaped AAAA/BB/CC are
            ' "BB/CC".
            Fields_v += ",SUBSTRING(V.DateOfBirth,6,5) AS DateOfBirth" + vbNewLine
            Fields_v += ",V.DateOfBirth_LastSendSMSYear" + vbNewLine
            Fields_v += ",V.MobileForSMS" + vbNewLine
            Fields_v += "FROM" + vbNewLine
            Fields_v += "(" + vbNewLine
            Fields_v += "SELECT A.GN_Person_ID" + vbNewLine
            Fields_v += ",P.RowCode" + vbNewLine
            Fields_v += ",P.RowName" + vbNewLine
            Fields_v += ",P.DateOfBirth" + vbNewLine
            ' A NULL year becomes an empty string, which sorts before any four-digit year, so
            ' people with no stored year pass the year test.
            Fields_v += ",ISNULL(P.DateOfBirth_LastSendSMSYear,'') AS DateOfBirth_LastSendSMSYear" + vbNewLine
            Fields_v += ",P.MobileForSMS" + vbNewLine
            Fields_v += "FROM BN_Customer A " + vbNewLine
            Fields_v += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" + vbNewLine
            Fields_v += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
            Fields_v += Filter_IsActive_v + vbNewLine
            ' Only 10-character dates are kept, so the substring above always holds a full
            ' month-and-day part.
            Fields_v += "AND (LEN(RTRIM(LTRIM(P.DateOfBirth))) = 10)" + vbNewLine
            Fields_v += ")V" + vbNewLine
            ' The comparison sits on the outer query V because the substring is computed there;
            ' the inner filters narrow the rows first.
            Fields_v += "WHERE (SUBSTRING(V.DateOfBirth,6,5) = @CurrentMonthAndDay)" + vbNewLine
            ' This is a string comparison, which orders correctly only while both sides are
            ' four-digit years.
            Fields_v += "AND (V.DateOfBirth_LastSendSMSYear < @CurrentYear)" + vbNewLine

            'Create Where
            Dim SqlStr_v As String = ""
            ' Same dirty-read setting and wrapper as Select_All. Where_ follows the same rules:
            ' start with AND or OR and name Q's columns, such as GN_Person_ID or MobileForSMS.
            SqlStr_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SqlStr_v += "SELECT * FROM " + vbNewLine
            SqlStr_v += "(" + Fields_v + ")Q" & vbNewLine
            SqlStr_v += "WHERE (1=1) " + vbNewLine
            SqlStr_v += Where_ & vbNewLine
            SqlStr_v += vbNewLine
            cnSQL.Open()
            'Build Command
            With cmd
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = SqlStr_v
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' .NET Substring is 0-based, so Substring(5, 5) of AAAA/BB/CC is "BB/CC",
                    ' matching SUBSTRING(...,6,5), and Substring(0, 4) is "AAAA". A Today_ shorter
                    ' than 10 characters throws here, and the exception is rethrown.
                    .AddWithValue("@CurrentMonthAndDay", Today_.Substring(5, 5))
                    .AddWithValue("@CurrentYear", Today_.Substring(0, 4))
                End With
            End With
            'Retrive Data & Fill DataSet
            Adapter_v.SelectCommand = cmd
            Adapter_v.Fill(Records_v)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Finally
            cmd.Dispose()
            Adapter_v.Dispose()
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
        End Try
        Return Records_v.Tables(0)
    End Function

    ''' <summary>
    ''' Numbers the current company's customers by RowID and returns RowNumber with RowID, so
    ''' callers can step through records or pick one by position.
    ''' </summary>
    Public Function Select_With_RowNumber(ByVal IsActive_ As Enums.IsActive _
                                         , ByVal Where_ As String _
                                         ) As DataTable
        Const rutine_v As String = ClassFullName_ & "Select_With_RowNumber"
        Dim Records_v As New DataSet
        Dim Adapter_v As New SqlClient.SqlDataAdapter()
        Dim cnSQL As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try

            Dim Filter_IsActive_v As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    Filter_IsActive_v = ""
                Case Enums.IsActive.What
                    Filter_IsActive_v = "and (A.IsActive=1)"
                Case Enums.IsActive.[Not]
                    Filter_IsActive_v = "and (A.IsActive=0)"
            End Select

            Dim Fields_v As String = ""
            ' RowNumber is computed inside Q before Where_ runs. For example, RowIDs 5, 9 and 12
            ' get RowNumber 1, 2 and 3, and Where_ "AND RowNumber = 2" returns RowID 9. Numbering
            ' follows the active filter, so it shifts when that filter changes.
            Fields_v += "SELECT ROW_NUMBER() OVER(ORDER BY A.RowID ASC) AS RowNumber" + vbNewLine
            Fields_v += ", A.RowID " + vbNewLine
            Fields_v += "FROM BN_Customer A " + vbNewLine
            Fields_v += "WHERE (1=1)" + vbNewLine
            Fields_v += "AND (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
            Fields_v += Filter_IsActive_v + vbNewLine

            'Create Where
            Dim SqlStr_v As String = ""
            ' Same wrapper as the other Selects; Where_ can refer to RowNumber and RowID.
            SqlStr_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SqlStr_v += "SELECT * FROM " + vbNewLine
            SqlStr_v += "(" + Fields_v + ")Q" & vbNewLine
            SqlStr_v += "WHERE (1=1) " + vbNewLine
            SqlStr_v += Where_ & vbNewLine
            ' Q's own row order is not guaranteed, so the outer query orders by RowNumber.
            SqlStr_v += "ORDER BY RowNumber ASC" + vbNewLine
            cnSQL.Open()
            'Build Command
            With cmd
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = SqlStr_v
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            'Retrive Data & Fill DataSet
            Adapter_v.SelectCommand = cmd
            Adapter_v.Fill(Records_v)
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
            Throw
        Finally
            cmd.Dispose()
            Adapter_v.Dispose()
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
        End Try
        Return Records_v.Tables(0)
    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Returns the RowCode of the person linked to the customer RowID. It returns "" when the
    ''' customer or its person does not exist or the query fails; on failure the details are in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Function Get_GN_Person_ID_C(ByVal RowID_ As Long _
                                      ) As String
        Const rutine_v As String = ClassFullName_ & "Get_GN_Person_ID_C"
        Dim return_v As String = ""
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SQL_cmd_v += "SELECT P.RowCode " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            ' INNER JOIN means a customer without a matching person yields no row. ExecuteScalar
            ' then returns Nothing, which is passed to GetStringValue with the "" fallback.
            SQL_cmd_v += "INNER JOIN GN_Person P ON A.GN_Person_ID = P.RowID " + vbNewLine
            SQL_cmd_v += "WHERE (A.RowID = @RowID)" + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar reads only the first column of the first row.
                return_v = WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            ' Finally drops the reference and closes the connection only if Open succeeded.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Same as Get_GN_Person_ID_C but returns the person's RowName.
    ''' </summary>
    Public Function Get_GN_Person_ID_N(ByVal RowID_ As Long _
                                      ) As String
        Const rutine_v As String = ClassFullName_ & "Get_GN_Person_ID_N"
        Dim return_v As String = ""
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SQL_cmd_v += "SELECT P.RowName " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "INNER JOIN GN_Person P ON A.GN_Person_ID = P.RowID " + vbNewLine
            SQL_cmd_v += "WHERE (A.RowID = @RowID)" + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                .Parameters.AddWithValue("@RowID", RowID_)
                return_v = WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Reads the GN_Person_ID stored on the customer row. It returns -1 when there is no row or the
    ''' query fails, with failure details left in PublicVariables.Err_.
    ''' </summary>
    Public Function Get_GN_Person_ID(ByVal RowID_ As Long _
                                      ) As Long
        Const rutine_v As String = ClassFullName_ & "Get_GN_Person_ID"
        Dim return_v As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SQL_cmd_v += "SELECT A.GN_Person_ID " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "WHERE (A.RowID = @RowID)" + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                .Parameters.AddWithValue("@RowID", RowID_)
                ' GetNumericValue is given -1 as the fallback, and CLng turns its result into the
                ' Long return value.
                return_v = CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Reverse lookup from a person to the customer RowID, returning -1 when the person has no
    ''' customer row. It filters by GN_Person_ID alone; when several rows match, ExecuteScalar takes
    ''' whichever the server returns first.
    ''' </summary>
    Public Function Get_RowID_By_GN_Person_ID(ByVal GN_Person_ID_ As Long _
                                             ) As Long
        Const rutine_v As String = ClassFullName_ & "Get_RowID_By_GN_Person_ID"
        Dim return_v As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SQL_cmd_v += "SELECT A.RowID " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "WHERE (A.GN_Person_ID = @GN_Person_ID)" + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                .Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
                return_v = CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Finds a customer through the Transfer_RowCode of its linked person, returning -1 when none
    ''' matches.
    ''' </summary>
    Public Function Get_RowID_By_Transfer_RowCode(ByVal Transfer_RowCode_ As String _
                                                 ) As Long
        Const rutine_v As String = ClassFullName_ & "Get_RowID_By_Transfer_RowCode"
        Dim return_v As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            ' TOP(1) has no ORDER BY, so if several persons share the code, which customer is
            ' returned is not defined.
            SQL_cmd_v += "SELECT TOP(1) A.RowID " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" + vbNewLine
            ' The WHERE on a P column drops rows with no person, so the LEFT JOIN acts like an
            ' inner join here.
            SQL_cmd_v += "WHERE (P.Transfer_RowCode = @Transfer_RowCode)" + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                .Parameters.AddWithValue("@Transfer_RowCode", Transfer_RowCode_)
                return_v = CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

#End Region

#Region "IsExist"
    ''' <summary>
    ''' Returns True when at least one customer of the current company is linked to a person with
    ''' the given AC_AccountFloat_ID. It returns False when none is, and also when the query fails.
    ''' </summary>
    Public Function IsExist_AC_AccountFloat_ID(ByVal AC_AccountFloat_ID_ As Long _
                                              ) As Boolean
        Const rutine_v As String = ClassFullName_ & "IsExist_AC_AccountFloat_ID"
        Dim return_v As Boolean = False
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            ' COUNT(*) returns one row even when nothing matches, so ExecuteScalar yields 0 rather
            ' than no row.
            SQL_cmd_v += "SELECT COUNT(*) " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" + vbNewLine
            SQL_cmd_v += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
            SQL_cmd_v += "AND (P.AC_AccountFloat_ID = @AC_AccountFloat_ID) " + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                With .Parameters
                    ' The company comes from PublicVariables, so only customers of the currently
                    ' selected company are counted.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AC_AccountFloat_ID", AC_AccountFloat_ID_)
                End With
                ' Any count above zero gives True, so several matching customers still give True.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) > 0 Then
                    return_v = True
                Else
                    return_v = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function

    ''' <summary>
    ''' Returns True when the person already has a customer row in the current company. A customer
    ''' row for the same person under another company does not count.
    ''' </summary>
    Public Function IsExist_GN_Person_ID(ByVal GN_Person_ID_ As Long _
                                        ) As Boolean
        Const rutine_v As String = ClassFullName_ & "IsExist_GN_Person_ID"
        Dim return_v As Boolean = False
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim SQL_cmd_v As String = ""
            SQL_cmd_v += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SQL_cmd_v += "SELECT COUNT(*) " + vbNewLine
            SQL_cmd_v += "FROM BN_Customer A" + vbNewLine
            SQL_cmd_v += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + vbNewLine
            SQL_cmd_v += "AND (A.GN_Person_ID = @GN_Person_ID) " + vbNewLine
            SQL_cmd_v += vbNewLine
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SQL_cmd_v
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@GN_Person_ID", GN_Person_ID_)
                End With
                ' The count is compared with zero, so duplicate rows for the person still give
                ' True.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) > 0 Then
                    return_v = True
                Else
                    return_v = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            PublicVariables.Err_.ErrRutine = rutine_v
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = rutine_v
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return return_v
    End Function
#End Region

End Class
End Namespace
