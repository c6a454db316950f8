Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary
Imports ERP_Common
Namespace General
    Public Class Functions
        ''' <summary>
        ''' Prefix for the routine name stored in PublicVariables.Err_.ErrRutine; every handler
        ''' appends its own method name to it, so the recorded routine reads as namespace, class and
        ''' method together.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.Functions."
        ''' <summary>
        ''' Asks SQL Server for a new GUID through NEWID(). If the round trip fails for any reason,
        ''' the error is recorded in PublicVariables.Err_ and a GUID generated locally by
        ''' System.Guid.NewGuid is returned instead, so the caller gets a value either way and must
        ''' inspect Err_ to learn which path was taken.
        ''' </summary>
        Public Shared Function Get_UniqueIdentifier() As System.Guid
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                Dim SqlStr_ As String = ""
                ' READ UNCOMMITTED lets the statement run without waiting on locks held by other
                ' transactions, at the cost of possibly seeing uncommitted rows; every standalone
                ' query in this class opens with the same line.
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT NEWID() " & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_
                    ' NEWID() comes back as a boxed Guid, so DirectCast is enough. Returning from
                    ' inside Try still runs the Finally block, so the connection is closed on the
                    ' success path too.
                    Return DirectCast(cmd_.ExecuteScalar(), Guid)
                End With
            Catch exSQL As SqlClient.SqlException
                ' The SqlException handler must stay ahead of the general Exception handler.
                ' SqlException derives from Exception, so the general handler would otherwise
                ' catch it first and the SQL error code would not be recorded.
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    ' Records the VB Err.Number and the SqlException.ErrorCode joined by a slash
                    ' into one string, so both codes survive in a single field.
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_UniqueIdentifier"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    ' For non-SQL failures only the VB Err object is used; Err is populated when a
                    ' Catch block is entered, so Err.Description matches ex.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_UniqueIdentifier"
                End With
            Finally
                cmd_ = Nothing
                ' The connection is closed only if Open succeeded. If Open itself threw, the state
                ' is not Open and Close is skipped.
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            ' Reached only when the Try block did not return, that is, after a caught exception.
            Return System.Guid.NewGuid()
        End Function
        ''' <summary>
        ''' Looks up the RowID of the row in TableName_ whose UniqueIdentifierValue equals the given
        ''' value, on a connection of its own. The result starts at -1 and is never reassigned in
        ''' the handlers, so -1 means either no match or a failure recorded in Err_.
        ''' </summary>
        Public Shared Function Get_RowID_By_UniqueIdentifier(ByVal TableName_ As String, ByVal UniqueIdentifierValue_ As String) As Double
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Get_RowID_By_UniqueIdentifier = -1
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT A.RowID " & vbCrLf
                ' The table name is concatenated into the SQL text and cannot be a parameter; only
                ' the identifier value is passed as @UniqueIdentifierValue. The alias A is what
                ' the SELECT and WHERE clauses refer to.
                SqlStr_ &= "FROM " & TableName_ & " A" & vbCrLf
                SqlStr_ &= "WHERE (A.UniqueIdentifierValue = @UniqueIdentifierValue) " & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_
                    .Parameters.AddWithValue("@UniqueIdentifierValue", UniqueIdentifierValue_)
                    ' ExecuteScalar yields Nothing when no row matches. -1 is handed to
                    ' GetNumericValue as its second argument, the same -1 the function already
                    ' holds as its no-match result. If several rows share the value, ExecuteScalar
                    ' takes the first column of the first row returned.
                    Get_RowID_By_UniqueIdentifier = GetNumericValue(.ExecuteScalar(), -1)
                End With
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_UniqueIdentifier"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_UniqueIdentifier"
                End With
            Finally
                cmd_ = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
        End Function
        ''' <summary>
        ''' Same lookup as the overload above, but it runs on the caller's connection and
        ''' transaction. It never opens or closes cn_, so the caller must pass an open connection
        ''' and keeps ownership of it. This lets the lookup see rows written earlier in the same
        ''' uncommitted transaction.
        ''' </summary>
        Public Shared Function Get_RowID_By_UniqueIdentifier(ByVal TableName_ As String, _
                                                             ByVal UniqueIdentifierValue_ As String, _
                                                             ByVal cn_ As SqlClient.SqlConnection, _
                                                             ByVal tran_ As SqlClient.SqlTransaction) As Double
            Dim cmd_ As New SqlClient.SqlCommand
            Dim Result_ As Double = -1
            Try
                Dim SqlStr_ As String = ""
                ' No isolation-level line here: the command runs under whatever isolation the
                ' caller's transaction already has, so it does not change that transaction's
                ' setting.
                SqlStr_ &= "SELECT A.RowID " & vbCrLf
                SqlStr_ &= "FROM " & TableName_ & " A" & vbCrLf
                SqlStr_ &= "WHERE (A.UniqueIdentifierValue = @UniqueIdentifierValue) " & vbCrLf
                SqlStr_ &= "" & vbCrLf

                With cmd_
                    .Connection = cn_
                    ' SqlClient rejects a command on a connection with a pending local transaction
                    ' unless Transaction is set to that transaction, so tran_ must be the
                    ' transaction open on cn_.
                    .Transaction = tran_
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_
                    .Parameters.AddWithValue("@UniqueIdentifierValue", UniqueIdentifierValue_)
                    ' Result_ is assigned only after ExecuteScalar succeeds, so any exception
                    ' leaves it at -1, which the final Return hands back.
                    Result_ = CDbl(GetNumericValue(.ExecuteScalar(), -1))
                End With
                Get_RowID_By_UniqueIdentifier = Result_
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_UniqueIdentifier"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_UniqueIdentifier"
                End With
            Finally
                ' Only the command reference is dropped; the connection stays open for the
                ' caller's transaction to continue.
                cmd_ = Nothing
            End Try
            Return Result_
        End Function
        ''' <summary>
        ''' Reports whether a record of the given lock type is present in GN_LockedRecords for the
        ''' current company. Any failure is treated as locked, so callers block editing when the
        ''' check cannot be made. By default a message is shown whenever the answer is True,
        ''' including after an error.
        ''' </summary>
        Public Shared Function IsLocked(ByVal GN_Fix_LockedRecordsType_ As Enums.GN_Fix_LockedRecordsType, _
                                        ByVal Record_RowID_ As Double, _
                                        Optional ByVal IsShowMsg_ As Boolean = True) As Boolean

            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Dim Result_ As Boolean = False
            Try
                Dim sqlStr_ As String = ""
                sqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlStr_ &= "SELECT COUNT(*) " & vbCrLf
                sqlStr_ &= "FROM GN_LockedRecords A" & vbCrLf
                sqlStr_ &= "WHERE (A.GN_Fix_LockedRecordsType_ID = @GN_Fix_LockedRecordsType_ID) " & vbCrLf
                sqlStr_ &= "AND (A.Record_RowID = @Record_RowID)" & vbCrLf
                ' The company filter uses PublicVariables.CurrentCompanyInfo_.RowID. A lock row
                ' held under another company is not counted, so the same Record_RowID can be
                ' locked in one company and free in another.
                sqlStr_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandText = sqlStr_
                    With .Parameters
                        .AddWithValue("@GN_Fix_LockedRecordsType_ID", GN_Fix_LockedRecordsType_)
                        .AddWithValue("@Record_RowID", Record_RowID_)
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    End With
                    ' COUNT(*) always returns one row. Any count of 1 or more means locked; for
                    ' example, two lock rows for the same record still give True.
                    If CInt(GetNumericValue(.ExecuteScalar(), 0)) > 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsLocked"
                End With
                ' A database error sets the result to True, so a failed check behaves as if the
                ' record were locked.
                Result_ = True
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsLocked"
                End With
                Result_ = True
            Finally
                cmd_ = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            ' The message shown here is a single fixed text. Unlike IsAccess, it does not vary
            ' with PublicVariables.CurrentLanguage.
            If IsShowMsg_ = True Then
                If Result_ = True Then
                    Msg.Err("رکورد انتخاب شده در حال ویرایش می باشد ، امکان ویرایش وجود ندارد", "خطا")
                End If
            End If

            Return Result_
        End Function
        ''' <summary>
        ''' Reports whether the current user may use the given application object. Admin users pass
        ''' without touching the database. Everyone else needs at least one SC_RolesFix_AppObject
        ''' row for that object whose role is assigned to them and is active. IsAccess starts False
        ''' and the handlers leave it unchanged, so any error denies access.
        ''' </summary>
        Public Shared Function IsAccess(ByVal Fix_AppObject_ID_ As Integer, _
                                        Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
            IsAccess = False
            Dim IsAdmin_ As Boolean = PublicVariables.CurrentUserInfo_.IsAdmin
            Dim AccessStrCnt_ As Long = 0
            ' The admin shortcut returns before the message block, so an admin never sees the
            ' denial message.
            If IsAdmin_ = True Then
                Return True
            End If
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*)" & vbCrLf
                SqlStr_ &= "FROM SC_RolesFix_AppObject A" & vbCrLf
                ' The subquery collects the roles linked to the current user in SC_UserInfoRoles.
                ' The join ties R to the outer row's role, A.SC_Roles_ID, and the IsActive = 1
                ' test drops rows whose role is inactive.
                SqlStr_ &= "WHERE (A.SC_Roles_ID IN " & vbCrLf
                SqlStr_ &= "	(SELECT UIR.SC_Roles_ID FROM SC_UserInfoRoles UIR " & vbCrLf
                SqlStr_ &= "	INNER JOIN SC_Roles R ON A.SC_Roles_ID = R.RowID" & vbCrLf
                SqlStr_ &= "	WHERE (UIR.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "	AND (R.IsActive = 1)))" & vbCrLf
                SqlStr_ &= "AND (A.SC_Fix_AppObject_ID = @SC_Fix_AppObject_ID)	" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    ' CommandTimeout is in seconds, so this check waits far longer than the
                    ' 30-second SqlCommand default before failing.
                    .CommandTimeout = 2000
                    .CommandText = SqlStr_
                    With .Parameters
                        .AddWithValue("@SC_UserInfo_ID", PublicVariables.CurrentUserInfo_.RowID)
                        .AddWithValue("@SC_Fix_AppObject_ID", Fix_AppObject_ID_)
                    End With
                    ' A count of 0 leaves access denied. For example, a user holding two active
                    ' roles that both grant the object gives a count of 2, which still only means
                    ' True.
                    AccessStrCnt_ = CLng(GetNumericValue(.ExecuteScalar(), 0))
                End With

                If AccessStrCnt_ > 0 Then
                    IsAccess = True
                Else
                    IsAccess = False
                End If
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsAccess"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsAccess"
                End With
            Finally
                ' This method disposes the command, while the lookups above only drop the
                ' reference.
                cmd_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            If IsShowMessage_ = True Then
                If IsAccess = False Then
                    ' The message follows PublicVariables.CurrentLanguage. A language value other
                    ' than the three handled cases shows no message even though access is denied.
                    Select Case PublicVariables.CurrentLanguage
                        Case Enums.Language.Farsi
                            Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
                        Case Enums.Language.English
                            Msg.Err("You do not have permission to use this section", "Lack of access permissions")
                        Case Enums.Language.Arabic
                            Msg.Err("لم يكن لديك إذن لاستخدام هذا القسم", "عدم وجود أذونات الوصول")
                    End Select
                End If
            End If
        End Function
        ''' <summary>
        ''' Same role-based check as IsAccess, keyed on A.GN_Menue_ID instead of the application
        ''' object. Admins pass without a query, and errors leave the result False.
        ''' </summary>
        Public Shared Function IsAccessMenue(ByVal GN_Menue_ID_ As Long, _
                                             Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
            IsAccessMenue = False
            Dim IsAdmin_ As Boolean = PublicVariables.CurrentUserInfo_.IsAdmin
            Dim AccessStrCnt_ As Long = 0
            If IsAdmin_ = True Then
                Return True
            End If
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*)" & vbCrLf
                SqlStr_ &= "FROM SC_RolesFix_AppObject A" & vbCrLf
                SqlStr_ &= "WHERE (A.SC_Roles_ID IN " & vbCrLf
                SqlStr_ &= "	(SELECT UIR.SC_Roles_ID FROM SC_UserInfoRoles UIR " & vbCrLf
                SqlStr_ &= "	INNER JOIN SC_Roles R ON A.SC_Roles_ID = R.RowID" & vbCrLf
                SqlStr_ &= "	WHERE (UIR.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "	AND (R.IsActive = 1)))" & vbCrLf
                ' Only the final filter differs from IsAccess: the row must grant the menu entry.
                ' The user and active-role conditions are identical.
                SqlStr_ &= "AND (A.GN_Menue_ID = @GN_Menue_ID)	" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = SqlStr_
                    With .Parameters
                        .AddWithValue("@SC_UserInfo_ID", PublicVariables.CurrentUserInfo_.RowID)
                        .AddWithValue("@GN_Menue_ID", GN_Menue_ID_)
                    End With
                    AccessStrCnt_ = CLng(GetNumericValue(.ExecuteScalar(), 0))
                End With

                If AccessStrCnt_ > 0 Then
                    IsAccessMenue = True
                Else
                    IsAccessMenue = False
                End If
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsAccessMenue"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsAccessMenue"
                End With
            Finally
                cmd_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            If IsShowMessage_ = True Then
                If IsAccessMenue = False Then
                    ' The menu denial always uses one fixed text and ignores
                    ' PublicVariables.CurrentLanguage.
                    Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
                End If
            End If
        End Function
        ''' <summary>
        ''' The inverse kind of check: True means the current user has a matching row in
        ''' SC_UserInfoRestrictions and is barred. Admins are never restricted, and any failure
        ''' counts as restricted, so both error paths deny.
        ''' </summary>
        Public Shared Function IsRestricted(ByVal SC_Fix_Restriction_ID_ As Long, _
                                            Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
            IsRestricted = False
            Dim IsAdmin_ As Boolean = PublicVariables.CurrentUserInfo_.IsAdmin
            Dim AccessStrCnt_ As Long = 0
            If IsAdmin_ = True Then
                ' Returns False here, the opposite of IsAccess, because for this method False is
                ' the permissive answer.
                Return False
            End If
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*)" & vbCrLf
                ' Restrictions are looked up per user directly, with no role or active flag
                ' involved, unlike IsAccess.
                SqlStr_ &= "FROM SC_UserInfoRestrictions A" & vbCrLf
                SqlStr_ &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SqlStr_ &= "AND (A.SC_Fix_Restriction_ID = @SC_Fix_Restriction_ID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()

                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = SqlStr_
                    With .Parameters
                        .AddWithValue("@SC_UserInfo_ID", PublicVariables.CurrentUserInfo_.RowID)
                        .AddWithValue("@SC_Fix_Restriction_ID", SC_Fix_Restriction_ID_)
                    End With
                    AccessStrCnt_ = CLng(GetNumericValue(.ExecuteScalar(), 0))
                End With

                If AccessStrCnt_ > 0 Then
                    IsRestricted = True
                Else
                    IsRestricted = False
                End If
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsRestricted"
                End With
                ' On error the result is forced to True. Because of this, a failed check also
                ' triggers the message below when IsShowMessage_ is True.
                IsRestricted = True
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsRestricted"
                End With
                IsRestricted = True
            Finally
                cmd_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            If IsShowMessage_ = True Then
                If IsRestricted = True Then
                    Select Case PublicVariables.CurrentLanguage
                        Case Enums.Language.Farsi
                            Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
                        Case Enums.Language.English
                            Msg.Err("You do not have permission to use this section", "Lack of access permissions")
                        Case Enums.Language.Arabic
                            Msg.Err("لم يكن لديك إذن لاستخدام هذا القسم", "عدم وجود أذونات الوصول")
                    End Select
                End If
            End If
        End Function
        ''' <summary>
        ''' Builds the server's current date as an MM/DD/YYYY string inside one batch and returns
        ''' it. Any failure gives an empty string, since the function value starts as "" and the
        ''' handlers leave it so.
        ''' </summary>
        Public Shared Function Get_ServerDate_MMDDYYYY() As String
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Get_ServerDate_MMDDYYYY = ""
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "DECLARE @YEAR AS NVARCHAR(4)" & vbCrLf
                SqlStr_ &= "DECLARE @MONTH AS NVARCHAR(2)" & vbCrLf
                SqlStr_ &= "DECLARE @DAY AS NVARCHAR(2)" & vbCrLf
                SqlStr_ &= "" & vbCrLf
                ' The integer parts are converted implicitly to the NVARCHAR variables, so LEN can
                ' be used on them next.
                SqlStr_ &= "SELECT @YEAR = YEAR(GETDATE())" & vbCrLf
                SqlStr_ &= ",@MONTH = MONTH(GETDATE())" & vbCrLf
                SqlStr_ &= ",@DAY = DAY(GETDATE())" & vbCrLf
                SqlStr_ &= "" & vbCrLf
                ' Pads single-digit parts with a zero. For example, month 3 gives '3', LEN is 1,
                ' so it becomes '03'; month 11 stays '11'.
                SqlStr_ &= "IF (LEN(@MONTH) < 2)" & vbCrLf
                SqlStr_ &= "BEGIN" & vbCrLf
                SqlStr_ &= "	SET @MONTH = '0' + @MONTH" & vbCrLf
                SqlStr_ &= "END" & vbCrLf
                SqlStr_ &= "IF (LEN(@DAY) < 2)" & vbCrLf
                SqlStr_ &= "BEGIN" & vbCrLf
                SqlStr_ &= "	SET @DAY = '0' + @DAY" & vbCrLf
                SqlStr_ &= "END" & vbCrLf
                SqlStr_ &= "" & vbCrLf
                ' Only this last SELECT returns a row, so ExecuteScalar picks up the assembled
                ' string.
                SqlStr_ &= "SELECT (@MONTH + '/' + @DAY + '/' + @YEAR) AS [ServerDate]" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()
                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_
                    Get_ServerDate_MMDDYYYY = GetStringValue(.ExecuteScalar(), "")
                End With
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_ServerDate_MMDDYYYY"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_ServerDate_MMDDYYYY"
                End With
            Finally
                cmd_ = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
        End Function
        ''' <summary>
        ''' Gets the server date from Get_ServerDate_MMDDYYYY and converts it with
        ''' FarsiDate.Fa_Date. An empty or unparseable server string gives "", because the
        ''' conversion runs only when parsing succeeds.
        ''' </summary>
        Public Shared Function Get_ServerFDate() As String
            Get_ServerFDate = ""
            Try
                Dim ServerDate_ As String = Get_ServerDate_MMDDYYYY()
                Dim ParsedDate_ As Date
                ' The exact format MM/dd/yyyy relies on the zero padding done in
                ' Get_ServerDate_MMDDYYYY: MM needs two digits, so an unpadded '3' would fail the
                ' parse. InvariantCulture keeps the slash from being replaced by a local date
                ' separator.
                If Date.TryParseExact(ServerDate_, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, ParsedDate_) Then
                    ' The result is empty whenever TryParseExact fails, including when the server
                    ' call failed and returned "".
                    Get_ServerFDate = FarsiDate.Fa_Date(ParsedDate_)
                End If
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_ServerFDate"
                End With
            End Try
        End Function
        ''' <summary>
        ''' Returns the server's current time as a 24-hour HH:MM string built inside the batch, or
        ''' "" on any failure.
        ''' </summary>
        Public Shared Function Get_ServerTime_Hour_Minute() As String
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Get_ServerTime_Hour_Minute = ""
            Try
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "DECLARE @Hour as varchar(2)  " & vbCrLf
                SqlStr_ &= "DECLARE @Minute as varchar(2)  " & vbCrLf
                ' Casting to CHAR(2) pads a one-digit value with a trailing space, so hour 7
                ' becomes '7 ' in the varchar(2) variable.
                SqlStr_ &= "SELECT @Hour = CAST(DATEPART(HOUR, GETDATE()) AS CHAR(2))" & vbCrLf
                SqlStr_ &= ",@Minute = CAST(DATEPART(MINUTE, GETDATE()) AS CHAR(2))" & vbCrLf
                ' LEN ignores trailing spaces, so '7 ' has length 1 and gets the zero. '0' + '7 '
                ' is three characters, but assigning it to varchar(2) truncates it to '07'.
                SqlStr_ &= "IF len(@Hour) = 1 set @Hour = '0' + @Hour" & vbCrLf
                SqlStr_ &= "IF len(@Minute) = 1 set @Minute = '0' + @Minute" & vbCrLf
                ' With both parts padded, hour 7 and minute 5 come out as '07:05'. DATEPART HOUR
                ' runs from 0 to 23, so there is no AM/PM marker.
                SqlStr_ &= "SELECT @Hour + ':' + @Minute AS [ServerTime]" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                cn_.Open()
                With cmd_

                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_
                    Get_ServerTime_Hour_Minute = GetStringValue(.ExecuteScalar(), "")
                End With
            Catch exSQL As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = exSQL.Message
                    .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_ServerTime_Hour_Minute"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_ServerTime_Hour_Minute"
                End With
            Finally
                cmd_ = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
        End Function
        ''' <summary>
        ''' Returns a DataTable of distinct values of one column, drawn from the newest rows of a
        ''' table, to feed auto-complete lists. FieldName_, TableName_, TopN_ and Where_ are all
        ''' concatenated straight into the SQL text. On failure it returns an empty table.
        ''' </summary>
        Public Shared Function Get_AutoComplete(ByVal FieldName_ As String, _
                                              ByVal TableName_ As String, _
                                              ByVal Where_ As String, _
                                              ByVal TopN_ As String) As DataTable
            Dim DT As New DataTable
            Dim DA As New SqlClient.SqlDataAdapter
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand
            Try
                Dim sqlSubSelect As String = ""
                ' TopN_ is used twice: once to cap the number of distinct values returned and once
                ' to pick how many of the latest rows are examined.
                sqlSubSelect &= "SELECT TOP " & TopN_ & " A." & FieldName_ & " FROM " & TableName_ & " A" & vbCrLf
                ' The newest rows are taken as the highest RowIDs. With TopN_ = "50", only the
                ' last 50 rows by RowID are considered, so older values never appear.
                sqlSubSelect &= "WHERE A.RowID IN (SELECT TOP " & TopN_ & " RowID FROM " & TableName_ & " ORDER BY RowID DESC)" & vbCrLf
                ' GROUP BY on the single selected column removes duplicates. If those 50 rows hold
                ' 12 distinct values, at most 12 rows come back.
                sqlSubSelect &= "GROUP BY A." & FieldName_ & vbCrLf
                sqlSubSelect &= "ORDER BY A." & FieldName_ & " ASC" & vbCrLf
                sqlSubSelect &= "" & vbCrLf

                Dim sqlStr_ As String = ""
                sqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlStr_ &= "SELECT * FROM " & vbCrLf
                ' The inner query becomes a derived table aliased Q. SQL Server allows its ORDER
                ' BY only because the inner SELECT has TOP.
                sqlStr_ &= "(" & sqlSubSelect & ")Q" & vbCrLf
                ' WHERE (1=1) lets Where_ be appended as-is. Where_ must be empty or start with
                ' AND or OR, and it can only reference Q's one column.
                sqlStr_ &= "WHERE (1=1) " & vbCrLf
                sqlStr_ &= Where_ & vbCrLf
                sqlStr_ &= "" & vbCrLf
                cn_.Open()
                With cmd_
                    .Connection = cn_
                    .CommandType = CommandType.Text
                    .CommandTimeout = 2000
                    .CommandText = sqlStr_
                    DA.SelectCommand = cmd_
                    ' Fill opens nothing here, because the connection is already open, and it
                    ' leaves the connection open; Finally closes it.
                    DA.Fill(DT)
                End With
            Catch exSql As SqlClient.SqlException
                ' SQL errors are both shown to the user through Msg.ErrSql and stored in Err_.
                ' Only ErrDesc is set here, unlike the other methods, which also set ErrNumber and
                ' ErrRutine.
                Msg.ErrSql(Msg.GetFarsiException(exSql))
                PublicVariables.Err_.ErrDesc = Msg.GetFarsiException(exSql)
            Catch ex As Exception
                ' Non-SQL errors are recorded silently, with no message shown.
                PublicVariables.Err_.ErrDesc = Err.Description
            Finally
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            ' DT is created before the Try, so callers always receive a table: empty on failure or
            ' when nothing matches, never Nothing.
            Return DT
        End Function
    End Class

End Namespace
