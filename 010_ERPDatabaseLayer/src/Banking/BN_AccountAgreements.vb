Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data
Imports ERP_Common

Namespace Banking
Public Class BN_AccountAgreements
    ''' <summary>
    ''' Prefix written to Err_.ErrRutine together with the method name, so a recorded error shows
    ''' which routine of this class raised it, for example
    ''' "ERP_DatabaseLayer.Banking.BN_AccountAgreements.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountAgreements."

#Region "Table Cols Name"
    ''' <summary>
    ''' The table and column names below are used both in the column arrays passed to SQL_Builder
    ''' and as text inside hand-written SQL, so renaming a column means changing the constant and
    ''' also checking the literal SQL in Select_All, Get_MAX_RowID and Get_Agreement_Text.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountAgreements"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"

    Public Const BN_Account_ID As String = "BN_Account_ID"

    Public Const Agreement_Text As String = "Agreement_Text"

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
    ''' Shared by Insert_, Update_ and Delete_, which only attach these to their command and never
    ''' open, commit, roll back or close them. The caller owns that whole lifecycle. The select
    ''' methods ignore both fields and open their own connection from PublicVariables.CnString.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Use this overload when writes must join a caller's open connection and transaction, so that
    ''' several writes can commit or roll back together.
    ''' </summary>
    Public Sub New( _
            ByVal _Transaction As SqlTransaction, _
            ByVal _Connection As SqlConnection _
            )

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select and check
    ''' methods, but the Connection and Transaction properties must be set before calling Insert_,
    ''' Update_ or Delete_.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "CRUD"

    ''' <summary>
    ''' Returns True only when the INSERT reports at least one affected row. On any exception it
    ''' returns False and leaves the details in PublicVariables.Err_ instead of throwing, so callers
    ''' must test the result.
    ''' </summary>
    Public Function Insert_( _
        ByVal BN_Account_ID_ As Int64, _
        ByVal Agreement_Text_ As String, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String _
    ) As Boolean
        ' با این تابع یک قرارداد همراه با متن قرارداد داریم که با با توجه به کد حساب بانکی وارد مشود
        ' بنابراین در این جدول بدون حساب بانکی نمی‌توان انگاهی داشت
        Dim RetVal As Boolean = False
        Dim Cmd_ As New SqlCommand
        Try
            ' The company, user and date come from shared session state rather than parameters, so
            ' the new row is stamped with whoever is logged in when the call runs.
            Dim CompanyRowID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim userID As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' The Farsi date and the formatted time are stored as strings in FDateInsert and
            ' FTimeInsert. IsActive and the server-side timestamp and version columns are not in
            ' the column list, so a new row gets whatever values the table supplies for them.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' cols_ and vals_ are parallel arrays matched by position. Adding a column means
            ' inserting its name and its value at the same index in both, or values land in the
            ' wrong columns.
            Dim cols_ As Object() = { _
                GN_Company_ID, _
                BN_Account_ID, _
                Agreement_Text, _
                RowDesc, _
                UniqueIdentifierValue, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert}

            Dim vals_ As Object() = { _
                CompanyRowID, _
                BN_Account_ID_, _
                Agreement_Text_, _
                RowDesc_, _
                UniqueIdentifierValue_, _
                userID, _
                FDateInsert_, _
                FTimeInsert_}

            ' The builder returns a new command that replaces the one created at declaration, so
            ' the connection and transaction must be attached after this line.
            Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, cols_, vals_)

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected row count. A successful single-row insert gives
            ' 1, so True here means exactly what the database reported.
            If Cmd_.ExecuteNonQuery > 0 Then
                RetVal = True
            End If
        Catch SQLExp As SqlException
            ' Err.Number comes from the Visual Basic Err object, which is filled when an exception
            ' is caught. It is joined with the SqlException ErrorCode as "number/code" text.
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Rows are matched by RowID alone. A RowID that matches nothing makes ExecuteNonQuery return
    ''' 0, so the method returns False without writing anything to Err_.
    ''' </summary>
    Public Function Update_( _
            ByVal RowID_ As Int64, _
            ByVal Agreement_Text_ As String, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean _
    ) As Boolean
        Dim RetVal As Boolean = False
        Dim Cmd_ As New SqlCommand
        Try
            Dim userID As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            ' These two values are SQL expressions marked with <<Sql_Keyword>>, not plain data:
            ' the server's current time, and the stored version plus one. How the marker is turned
            ' into SQL is decided inside SQL_Builder.Build_Update_Command.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim cols_ As Object() = { _
                Agreement_Text, _
                IsActive, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}

            Dim vals_ As Object() = { _
                Agreement_Text_, _
                IsActive_, _
                RowDesc_, _
                userID, _
                FDateUpdate_, _
                FTimeUpdate_, _
                UpdateServerDateTime_, _
                RowUpdateVersion_}

            ' The WHERE text is passed as a literal clause holding the @RowID placeholder, so the
            ' matching parameter has to be added to the returned command afterwards.
            Cmd_ = SQL_Builder.Build_Update_Command(TableName_, cols_, vals_, "(RowID = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            ' This is the only parameter added here. The builder is relied on to create the
            ' parameters for the SET values.
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)


            ' True means at least one row changed. Because RowUpdateVersion is incremented on
            ' every call, a row is touched even when the text, description and IsActive are
            ' unchanged.
            If Cmd_.ExecuteNonQuery > 0 Then
                RetVal = True
            End If
        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Deletes by RowID only, using the shared connection and transaction. A missing row returns
    ''' False without setting Err_, so callers that need a message should call CanDelete first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim RetVal As Boolean = False
        Dim Cmd_ As New SqlCommand
        Try
            Dim cols_ As Object() = { _
                                    RowID}

            Dim vals_ As Object() = { _
                                    RowID_}

            ' The single-element arrays become the delete condition RowID = value.
            Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, cols_, vals_)

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            If Cmd_.ExecuteNonQuery > 0 Then
                RetVal = True
            End If
        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Runs on its own connection, opened from PublicVariables.CnString and closed in Finally, so
    ''' it does not take part in any transaction held in Transaction_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds As New DataSet
        Dim Da_ As New SqlDataAdapter
        ' A fresh connection per call means repeated calls, such as one from CanEdit followed by
        ' one from CanDelete, each open and close their own connection.
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Cn_.Open()

            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds)
        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' When the query fails, Fill never runs and the DataSet has no tables. An empty DataTable
        ' is returned instead of Nothing so callers such as CanEdit can read Rows.Count directly.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the agreements of one bank account in the current company, plus the names of the
    ''' users who inserted and last updated each one. Where_ is appended as raw SQL after "WHERE
    ''' (1=1)" on the outer query, so it must begin with AND and may use any column of Q, including
    ''' InsertedBy_N and UpdatedBy_N. Example: "AND (RowDesc LIKE N'%loan%')". Pass "" for no extra
    ''' filter.
    ''' </summary>
    Public Function Select_All( _
        ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                ByVal BN_Account_ID_ As Int64, _
                ByVal Where_ As String _
        ) As DataTable
        Dim Ds As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim WhIsActive_ As String = ""
            ' Active adds "and (A.IsActive=1)" and UnActive adds "=0". All, or any other value,
            ' adds nothing, so every row is returned whatever its IsActive state.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WhIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Active
                    WhIsActive_ = "and (A." & IsActive & "=1)"
                Case ERP_Common.Enums.IsActive.UnActive
                    WhIsActive_ = "and (A." & IsActive & "=0)"
            End Select

            Dim innerSQL As String = ""
            innerSQL &= "SELECT A." & "*" & vbNewLine
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no user; for example a row
            ' never updated gets NULL in UpdatedBy_N instead of being dropped.
            innerSQL &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            innerSQL &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            innerSQL &= "FROM BN_AccountAgreements A " & vbNewLine
            innerSQL &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            innerSQL &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            ' "WHERE (1=1)" lets each later condition start with AND, whether or not optional
            ' filters are added.
            innerSQL &= "WHERE (1=1)" & vbNewLine
            innerSQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            innerSQL &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine

            innerSQL &= WhIsActive_ & vbNewLine
            '---------------------------------------------------------------------
            Dim SQLTxt_ As String = ""
            ' READ UNCOMMITTED lets this read run without waiting on other transactions' locks,
            ' and the rows may include changes those transactions have not yet committed.
            SQLTxt_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLTxt_ &= "SELECT * FROM " & vbNewLine
            SQLTxt_ &= "(" & innerSQL & ")Q" & vbNewLine
            SQLTxt_ &= "WHERE (1=1) " & vbNewLine
            ' Wrapping the join in subquery Q lets Where_ and the ORDER BY refer to the computed
            ' name columns as if they were table columns.
            SQLTxt_ &= Where_ & vbNewLine
            ' RowID DESC puts the highest RowID first.
            SQLTxt_ &= "ORDER BY RowID DESC" & vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SQLTxt_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With

            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds)
        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the highest RowID for the account, filtered only by BN_Account_ID, not by company.
    ''' RetVal starts at -1 and GetNumericValue is given -1 as its fallback. An account with no
    ''' agreements makes MAX return NULL, which is expected to come back as -1, and any error also
    ''' leaves -1.
    ''' </summary>
    Public Function Get_MAX_RowID( _
        ByVal BN_Account_ID_ As Int64 _
        ) As Int64
        Dim RetVal As Int64 = -1
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            '---------------------------------------------------------------------
            Dim SQLTxt_ As String = ""
            SQLTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLTxt_ &= "SELECT MAX(A.RowID) " & vbNewLine
            SQLTxt_ &= "FROM BN_AccountAgreements A" & vbNewLine
            ' The command timeout is set to 2000 seconds, far above the 30-second SqlCommand
            ' default.
            SQLTxt_ &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbNewLine
            SQLTxt_ &= "" & vbNewLine
            '---------------------------------------------------------------------

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000

            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SQLTxt_

            Cmd_.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

            ' ExecuteScalar reads the first column of the first row, the single MAX value.
            RetVal = WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1D)

        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowID"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up one agreement's text by RowID within the current company. It returns "" when the
    ''' row is missing, belongs to another company, or the query fails, so an empty result cannot be
    ''' told apart from an empty stored text.
    ''' </summary>
    Public Function Get_Agreement_Text( _
        ByVal RowID_ As Int64 _
        ) As String
        Dim RetVal As String = ""
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            '---------------------------------------------------------------------
            Dim SQLTxt_ As String = ""
            SQLTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLTxt_ &= "SELECT A.Agreement_Text " & vbNewLine
            SQLTxt_ &= "FROM BN_AccountAgreements A" & vbNewLine
            ' The company filter means a RowID from another company yields "" instead of that
            ' company's text.
            SQLTxt_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            SQLTxt_ &= "AND (A.RowID = @RowID)" & vbNewLine

            SQLTxt_ &= "" & vbNewLine
            '---------------------------------------------------------------------

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000

            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SQLTxt_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' GetStringValue is given "" as its fallback value for the scalar result.
            RetVal = WelmeviaValidation.Validating.GetStringValue(Cmd_.ExecuteScalar, "")

        Catch SQLExp As SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Agreement_Text"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Agreement_Text"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Checks only that the row still exists, and when asked, shows the error to the user. It opens
    ''' no transaction, so a row found here can still be changed or removed by another session
    ''' before Update_ runs.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        ' Clearing Err_ first stops a message left by an earlier call from being shown. If
        ' Select_By_RowID fails, its recorded error is then replaced by the not-found text below.
        PublicVariables.Err_.ClearErr()

        ' A failed query also returns an empty table, so a database error is reported the same way
        ' as a missing row.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo EndProc
        End If

        RetVal = True

EndProc:
        ' MsgErr runs only when the check failed and the caller asked for a message. With
        ' IsShowErrMsg_ False, the reason stays in Err_.ErrDesc for the caller to read.
        If RetVal = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a message that says deletion is not possible. It looks
    ''' only for the row and does not check anything that might refer to it.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        PublicVariables.Err_.ClearErr()

        ' An empty result, from either a missing row or a failed query, is reported as "record not
        ' found".
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo EndProc
        End If

        RetVal = True

EndProc:
        If RetVal = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return RetVal
    End Function

#End Region

End Class
End Namespace
