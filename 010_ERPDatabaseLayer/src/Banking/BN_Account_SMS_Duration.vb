Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.Constants

Namespace Banking

    ''' <summary>
    ''' Data-access class for the BN_Account_SMS_Duration table. Insert_ and Delete_ run on the
    ''' Connection_ and Transaction_ the caller supplies, while the select and lookup methods each
    ''' open their own connection from CnString. Every method records failures in the shared Err_
    ''' object instead of throwing.
    ''' </summary>
    Public Class BN_Account_SMS_Duration

#Region "Constants"
        ''' <summary>
        ''' Prefix joined with the method name in ErrRutine, so a logged error names both the class
        ''' and the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Account_SMS_Duration."

        Public Const TableName_ As String = "BN_Account_SMS_Duration"

        ''' <summary>
        ''' Column-name constants. Insert_ and Delete_ pass them to SQL_Builder as the column lists
        ''' that pair, position by position, with the value arrays.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_Account_ID As String = "BN_Account_ID"
        ''' <summary>
        ''' Each F/M pair holds the same date twice: the text as given and the Date that Insert_
        ''' derives from it.
        ''' </summary>
        Public Const FDateStart As String = "FDateStart"
        Public Const MDateStart As String = "MDateStart"
        Public Const FDateEnd As String = "FDateEnd"
        Public Const MDateEnd As String = "MDateEnd"
        Public Const Price As String = "Price"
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

#Region "Constructors"

        ''' <summary>
        ''' Use this constructor, or set the Connection and Transaction properties, before calling
        ''' Insert_ or Delete_; those two methods only use these fields.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the select methods.
        ''' Insert_ or Delete_ would then fail inside their Try and return False.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Insert Update Delete Functions"

        ''' <summary>
        ''' Returns True once ExecuteNonQuery completes without an exception; the affected-row count
        ''' is not checked. On failure it returns False and fills Err_.
        ''' </summary>
        Public Function Insert_( _
             ByVal BN_Account_ID_ As Int64, ByVal FDateStart_ As String, ByVal FDateEnd_ As String, ByVal Price_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) _
        As Boolean

            Dim Result_ As Boolean = False

            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                ' Both Date values come from the text dates through FarsiDate.En_Date. An input it
                ' cannot convert throws here, before any SQL runs, and ends up in the general
                ' Catch.
                Dim MDateStart_ As Date = FarsiDate.En_Date(FDateStart_)
                Dim MDateEnd_ As Date = FarsiDate.En_Date(FDateEnd_)

                ' The company and the inserting user are taken from the session-wide
                ' CurrentCompanyInfo_ and CurrentUserInfo_, not from the parameters, so rows are
                ' stamped for whoever is logged in.
                Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = Common.Common.MyFormatTime()

                ' The column array and the value array below must keep the same order and length,
                ' because the builder pairs them by index. Adding a column means adding it to both
                ' arrays at the same position.
                Dim AddDic_ As Object() = _
                New Object() _
                {GN_Company_ID, BN_Account_ID, FDateStart, MDateStart, FDateEnd, MDateEnd, Price, RowDesc, UniqueIdentifierValue, _
                InsertedBy, FDateInsert, FTimeInsert}

                Dim AddValues_ As Object() = _
                New Object() _
                {GN_Company_ID_, BN_Account_ID_, FDateStart_, MDateStart_, FDateEnd_, MDateEnd_, Price_, RowDesc_, UniqueIdentifierValue_, _
                InsertedBy_, FDateInsert_, FTimeInsert_}

                Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, AddDic_, AddValues_)
                ' Attaching Transaction_ lets the insert commit or roll back with the caller's
                ' other work. The caller owns the transaction and the connection, and this method
                ' never closes them.
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.ExecuteNonQuery()

                Result_ = True

            Catch SqlExp As SqlClient.SqlException
                ' Err.Number is set by VB's error object for the exception being caught; it is
                ' combined with the SQL error code as "number/code".
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Disposes whichever command Cmd_ refers to at this point: the builder's command,
                ' or the initial empty one if the builder threw.
                Cmd_.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' Deletes by RowID alone, with no company filter. It returns True only when at least one
        ''' row was removed, so a missing RowID gives False with Err_ left untouched by this method.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) _
        As Boolean

            Dim Result_ As Boolean = False

            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                If Cmd_.ExecuteNonQuery() > 0 Then
                    Result_ = True
                End If

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Result_

        End Function

#End Region

#Region "Select Functions"

        ''' <summary>
        ''' Reads through its own connection from CnString, outside any transaction held in
        ''' Transaction_. The result has every column of the table, and the table has no rows when
        ''' nothing matches.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim ApplyTo_ As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter

            Dim Cn_ As New SqlClient.SqlConnection(CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Cn_.Open()
                ' The filter is passed as "RowID = @RowID", and the matching parameter is added
                ' just below; the two names must stay in step.
                Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd_.Connection = Cn_
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Da.SelectCommand = Cmd_
                Da.Fill(ApplyTo_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                Cmd_.Dispose()
                Da.Dispose()
                ' Close only when Open succeeded, so a failed Open does not cause a second
                ' exception inside Finally.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' When Fill never ran because of an error, callers still get an empty table named
            ' after TableName_, never Nothing. CanEdit and CanDelete rely on this when they check
            ' Rows.Count.
            If ApplyTo_.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return ApplyTo_.Tables(0)

        End Function
        ''' <summary>
        ''' Returns the durations for one account of the current company, newest first. IsActive_
        ''' adds an optional filter, and Where_ is appended to the outer query exactly as given.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Account_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim ApplyTo_ As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter

            Dim Cn_ As New SqlClient.SqlConnection(CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim IsActiveStatement_ As String = ""
                ' ALL adds no condition. An enum value outside the three cases also leaves the
                ' string empty, so it behaves like ALL.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.ALL
                        IsActiveStatement_ = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        IsActiveStatement_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActiveStatement_ = "and (A.IsActive=0)"
                End Select

                Dim CMDT_ As String = ""

                CMDT_ = "" & vbNewLine
                CMDT_ &= "SELECT A.*" & vbNewLine
                ' The LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching
                ' SC_UserInfo row; InsertedBy_N and UpdatedBy_N are then NULL.
                CMDT_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                CMDT_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                CMDT_ &= "FROM BN_Account_SMS_Duration A " & vbNewLine
                CMDT_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                CMDT_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                CMDT_ &= "WHERE (1=1)" & vbNewLine
                CMDT_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                CMDT_ &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                CMDT_ &= IsActiveStatement_ & vbNewLine

                Dim QUERY_ As String = ""

                ' READ UNCOMMITTED applies to this connection's session, so results can include
                ' rows other sessions have not yet committed.
                QUERY_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                QUERY_ &= "SELECT * FROM " & vbNewLine
                ' Wrapping the inner select as derived table Q lets Where_ filter on the joined
                ' aliases such as InsertedBy_N. Because it follows "WHERE (1=1)", Where_ must be
                ' empty or begin with AND/OR, for example "AND (Price > 0)".
                QUERY_ &= "(" & CMDT_ & ")Q" & vbNewLine
                QUERY_ &= "WHERE (1=1) " & vbNewLine
                QUERY_ &= Where_ & vbNewLine
                ' RowID DESC puts the highest RowID first, for example rows 12, 9 and 4 come back
                ' in that order.
                QUERY_ &= "ORDER BY RowID DESC" & vbNewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = QUERY_

                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With

                Da.SelectCommand = Cmd_
                Da.Fill(ApplyTo_)

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = "" & Err.Number & "/" & SqlExp.ErrorCode & ""
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                Cmd_.Dispose()
                Da.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If ApplyTo_.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return ApplyTo_.Tables(0)

        End Function
        ''' <summary>
        ''' The result starts at -1 and stays -1 when the lookup fails. ExecuteScalar's result is
        ''' also read with -1 as the fallback, since MAX over an account with no rows yields NULL.
        ''' </summary>
        Public Function Get_MAX_RowID( _
        ByVal BN_Account_ID_ As Int64) _
        As Int64

            Dim Result_ As Int64 = -1
            Dim Cn_ As New SqlClient.SqlConnection(CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim QUERY_ As String = ""

                QUERY_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' This lookup filters on BN_Account_ID only, unlike Select_All, which also filters
                ' on GN_Company_ID.
                QUERY_ &= "SELECT MAX(A.RowID) " & vbNewLine
                QUERY_ &= "FROM BN_Account_SMS_Duration A" & vbNewLine
                QUERY_ &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
                QUERY_ &= "" & vbNewLine

                Cn_.Open()

                With Cmd_
                    .Connection = Cn_
                    ' CommandTimeout is in seconds, so 2000 allows a little over half an hour
                    ' before the query times out.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = QUERY_
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

                    Result_ = CLng(Validating.GetNumericValue(.ExecuteScalar(), -1))
                End With

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
                End With
            Finally
                ' Only the reference is cleared here; closing the connection below is what
                ' releases the database resources.
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Result_

        End Function
        ''' <summary>
        ''' Returns the stored text end date of one row in the current company. The result is ""
        ''' when no row matches or the query fails, so "" cannot tell those two cases apart.
        ''' </summary>
        Public Function Get_FDateEnd( _
        ByVal RowID_ As Int64) _
        As String

            Dim Result_ As String = ""
            Dim Cn_ As New SqlClient.SqlConnection(CnString)
            Dim Cmd_ As New SqlClient.SqlCommand

            Try

                Dim QUERY_ As String = ""

                QUERY_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                QUERY_ &= "SELECT A.FDateEnd " & vbNewLine
                QUERY_ &= "FROM BN_Account_SMS_Duration A" & vbNewLine
                QUERY_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                QUERY_ &= "AND (A.RowID = @RowID)" & vbNewLine
                QUERY_ &= "" & vbNewLine

                Cn_.Open()

                With Cmd_
                    .Connection = Cn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = QUERY_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' The fallback of "" covers both no row (ExecuteScalar returns Nothing) and a
                    ' NULL FDateEnd.
                    Result_ = CStr(Validating.GetStringValue(.ExecuteScalar(), ""))
                End With

            Catch SqlExp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_FDateEnd"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_FDateEnd"
                End With
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Result_

        End Function
#End Region

#Region "Validation Functions"

        ''' <summary>
        ''' Confirms the row still exists by fetching it with Select_By_RowID. When IsShowErrMsg_ is
        ''' True, a failure is shown through Err_.MsgErr.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False

            ' Clearing first keeps an error left by an earlier call from being reported as this
            ' check's failure.
            Err_.ClearErr()

            ' A query error inside Select_By_RowID also yields zero rows, so it is reported here
            ' with the same message as a missing row, which overwrites ErrDesc.
            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else

                Result_ = True
            End If

            ' VB's And evaluates both sides. The message is shown only for a failed check when the
            ' caller asked for it.
            If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()

            Return Result_

        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a delete-specific message, so a row that vanished
        ''' between listing and deleting is caught before Delete_ runs.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False

            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else

                Result_ = True
            End If

            If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()

            Return Result_

        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Supplied by the caller and shared by Insert_ and Delete_. The class never commits, rolls
        ''' back or disposes it.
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
        ''' Connection used only by Insert_ and Delete_. It must already be open and, when
        ''' Transaction_ is set, must be the connection that owns that transaction.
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

#End Region

    End Class

End Namespace
