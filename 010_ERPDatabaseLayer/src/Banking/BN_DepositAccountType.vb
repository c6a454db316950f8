Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums

Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder


Namespace Banking

    ''' <summary>
    ''' Reads and writes deposit account type rows of BN_DepositAccountType, each owned by the
    ''' current company and stamped with the current user and a Farsi date and time. Insert_,
    ''' Update_ and Delete_ run on the caller's Connection and Transaction, so several writes can
    ''' share one transaction. The read methods instead open and close their own connection from
    ''' CnString, outside that transaction. CanEdit and CanDelete use Select_By_RowID to confirm a
    ''' row exists. Failures inside each data method's Try block are recorded in Err_ with the
    ''' routine name, and the method returns its starting value: False, an empty table, 0 or -1.
    ''' </summary>
    Public Class BN_DepositAccountType
        '---------------------------------------------------------------------------------------------------------------------------------------------------
        Private Const ClassFullName_ = "ERP_DatabaseLayer.Banking.BN_DepositAccountType."
        '---------------------------------------------------------------------------------------------------------------------------------------------------
        Public Const TableName_ As String = "BN_DepositAccountType"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
        Public Const DefaultInterest As String = "DefaultInterest"
        Public Const LimitDaysCount As String = "LimitDaysCount"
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
        '---------------------------------------------------------------------------------------------------------------------------------------------------
        ' Prop Variables

        '---------------------------------------------------------------------------------------------------------------------------------------------------
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Connection_ and Transaction_ are used only by the write methods. The caller opens,
        ''' commits and closes them; this class never opens the connection.
        ''' </summary>
        Private Connection_ As SqlConnection
        Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property


        Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Binds the write methods to the caller's open connection. If a transaction is passed,
        ''' ADO.NET requires it to belong to that same connection.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' With this constructor, Connection must be set before Insert_, Update_ or Delete_ is
        ''' called. The read methods do not need it.
        ''' </summary>
        Sub New()

        End Sub
        '------------------------------------------------------------------------------------------Sp_Insert_BN_DepositAccountType()
        Public Function Insert_(ByVal RowName_ As String _
                                , ByVal DefaultInterest_ As Decimal _
                                , ByVal LimitDaysCount_ As Long _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean
            ' Stays False unless ExecuteNonQuery completes, so any caught failure reports False.
            Insert_ = False
            Dim cmd As New SqlCommand
            Try
                ' Company and user come from the global current-session objects, not from
                ' parameters. A row is therefore always created under whoever is logged in.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()
                ' Columns_ and Values_ are parallel arrays: the nth column receives the nth value,
                ' so an entry added to one must go at the same position in the other.
                Dim Columns_ As Object() = _
          {GN_Company_ID _
          , RowName _
          , DefaultInterest _
          , LimitDaysCount _
          , RowDesc _
          , InsertedBy _
          , FDateInsert _
          , FTimeInsert _
          , UniqueIdentifierValue _
}
                Dim Values_ As Object() = _
            {GN_Company_ID_ _
        , RowName_ _
        , DefaultInterest_ _
        , LimitDaysCount_ _
        , RowDesc_ _
        , InsertedBy_ _
        , FDateInsert_ _
        , FTimeInsert_ _
        , UniqueIdentifierValue_ _
}
                cmd = Build_Insert_Command(TableName_, Columns_, Values_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' 5 * 60 gives a 300-second timeout.
                cmd.CommandTimeout = 5 * 60
                cmd.ExecuteNonQuery()
                ' True means the statement ran. The affected-row count from ExecuteNonQuery is not
                ' checked.
                Insert_ = True
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                ' Stored as the VB error number and the exception's ErrorCode joined by a slash,
                ' so the number field is text here but a plain number in the general catch.
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                cmd.Dispose()
            End Try
        End Function


        '------------------------------------------------------------------------------------------Sp_Update_BN_DepositAccountType()
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal RowName_ As String _
                                , ByVal DefaultInterest_ As Decimal _
                                , ByVal LimitDaysCount_ As Long _
                                , ByVal RowDesc_ As String _
                                , ByVal IsActive_ As Boolean _
                                ) As Boolean
            Update_ = False
            Dim cmd As New SqlCommand
            Try
                ' Only the update audit fields are stamped here. Company, InsertedBy and the
                ' insert date and time are not in the column list, so an update never changes
                ' them.
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two values are strings holding SQL expressions tagged with the
                ' <<Sql_Keyword>> marker, GETDATE() and RowUpdateVersion + 1, rather than literal
                ' data. They are handed to Build_Update_Command like the plain values.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                ' Same parallel-array rule as in Insert_. Here the column list adds IsActive and
                ' the update audit columns, in the same order as Values_.
                Dim Columns_ As Object() = _
                        {RowName _
                        , DefaultInterest _
                        , LimitDaysCount _
                        , IsActive _
                        , RowDesc _
                        , UpdatedBy _
                        , FDateUpdate _
                        , FTimeUpdate _
                        , UpdateServerDateTime _
                        , RowUpdateVersion}
                Dim Values_ As Object() = _
{RowName_ _
        , DefaultInterest_ _
        , LimitDaysCount_ _
        , IsActive_ _
        , RowDesc_ _
        , UpdatedBy_ _
        , FDateUpdate_ _
        , FTimeUpdate_ _
        , UpdateServerDateTime_ _
        , RowUpdateVersion_}
                ' The filter text refers to @RowID, which is added to the built command two lines
                ' below. Without that parameter the statement fails at execution.
                Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"
                cmd = Build_Update_Command(TableName_, Columns_, Values_, Where_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' A Long argument makes AddWithValue type the parameter as bigint.
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                cmd.ExecuteNonQuery()
                ' Set even when no row matched RowID_, because ExecuteNonQuery's row count is
                ' ignored.
                Update_ = True
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                cmd.Dispose()
            End Try
        End Function
        '------------------------------------------------------------------------------------------Sp_Delete_BN_DepositAccountType()
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False
            Dim cmd As New SqlCommand
            Try
                ' The row to delete is identified only by RowID. No company filter is added here.
                Dim Columns_ As Object() = {RowID}
                Dim Values_ As Object() = {RowID_}
                cmd = Build_Delete_Command(TableName_, Columns_, Values_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.CommandTimeout = 5 * 60
                cmd.ExecuteNonQuery()
                ' As with Update_, True only means the delete statement ran without error.
                Delete_ = True
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                cmd.Dispose()
            End Try
        End Function
        '-------------------------------------------------------------------------------------Sp_Select_BN_DepositAccountType_By_RowID()
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            ' This read opens its own connection from CnString and does not enlist Transaction_,
            ' so it runs independently of any pending writes made through this object.
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                cn.Open()
                ' Builds a select of all columns filtered by @RowID, which is supplied just below.
                cmd = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                cmd.Connection = cn
                ' 5 * 2000 gives a 10000-second timeout, far longer than the 300 seconds used by
                ' the writes.
                cmd.CommandTimeout = 5 * 2000
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                Da.SelectCommand = cmd
                Da.Fill(Ds)
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                cmd.Dispose()
                Da.Dispose()
                ' The connection is closed only if Open succeeded, so a failed Open does not raise
                ' a second error in Finally.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            ' When Fill never ran, for example after a caught failure, the DataSet has no tables
            ' and an empty DataTable is returned. Callers see zero rows rather than Nothing.
            Return If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function
        '------------------------------------------------------------------------------------------Sp_Select_BN_DepositAccountType_All()
        Public Function Select_All(Optional ByVal IsActive_ As Enums.IsActive = Enums.IsActive.All _
                                   , Optional ByVal TableWhere_ As String = "" _
                                   , Optional ByVal Where_ As String = "" _
                                   ) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try

                ' Maps the IsActive option to an extra condition on the inner query. All, and any
                ' value not listed, adds nothing. IsActive adds A.IsActive=1 and IsNotActive adds
                ' A.IsActive=0.
                Dim IsActiveWhr As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveWhr = ""
                    Case Enums.IsActive.IsActive
                        IsActiveWhr = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsNotActive
                        IsActiveWhr = "and (A.IsActive=0)"
                End Select

                Dim strSelect_ As String = ""
                ' The inner query returns every table column plus the inserting and updating user
                ' names, taken from SC_UserInfo. LEFT JOIN keeps a row even when its user id has
                ' no matching SC_UserInfo row, leaving the name NULL.
                strSelect_ &= "SELECT A.*" & vbCrLf
                strSelect_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                strSelect_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                strSelect_ &= "FROM " & TableName_ & " A " & vbCrLf
                strSelect_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                strSelect_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                strSelect_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSelect_ &= IsActiveWhr & vbCrLf
                ' TableWhere_ is appended after the company condition inside the inner query. It
                ' must therefore start with AND or OR and use the A. alias, for example "AND
                ' (A.LimitDaysCount > 30)".
                strSelect_ &= TableWhere_ & vbCrLf
                Dim str As String = ""
                ' READ UNCOMMITTED lets this read return rows from other sessions' uncommitted
                ' transactions instead of waiting on their locks.
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT * FROM " & vbCrLf
                ' Wrapping the select as derived table Q lets Where_ filter on the computed
                ' InsertedBy_N and UpdatedBy_N columns, which cannot be referenced inside the
                ' inner query's own WHERE clause.
                str &= "(" & strSelect_ & ")Q" & vbCrLf
                ' WHERE (1=1) lets Where_ be empty or begin with AND. A Where_ such as "AND
                ' InsertedBy_N = N'x'" yields a valid clause.
                str &= "WHERE (1=1) " & vbCrLf
                str &= Where_ & vbCrLf
                str &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = str
                ' Restricts results to the logged-in company. The only parameter is the company
                ' id; every other filter arrives as text inside TableWhere_ or Where_.
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Da.SelectCommand = cmd
                Da.Fill(Ds)
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                cmd.Dispose()
                Da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return If(Ds.Tables.Count > 0, Ds.Tables(0), New DataTable)
        End Function
        '-------------------------------------------------------------------------------------Sp_BN_DepositAccountType_Get_DefaultInterest()
        Public Function Get_DefaultInterest(ByVal RowID_ As Long) As Decimal
            ' Nothing assigned to a Decimal result is 0. A failed query and a missing row
            ' therefore both return 0, and only Err_ tells them apart.
            Get_DefaultInterest = Nothing
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT A.DefaultInterest " & vbCrLf
                str &= "FROM " & TableName_ & " A" & vbCrLf
                str &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
                str &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                ' A 2000-second timeout, shared by the single-value lookups below.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = str
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                ' ExecuteScalar returns Nothing when no row has this RowID. GetNumericValue is
                ' called with 0 as its fallback argument.
                Get_DefaultInterest = GetNumericValue(cmd.ExecuteScalar, 0)
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_DefaultInterest"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_DefaultInterest"
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

        End Function
        '-------------------------------------------------------------------------------------Sp_BN_DepositAccountType_Get_LimitDaysCount()
        Public Function Get_LimitDaysCount(ByVal RowID_ As Long) As Long
            ' Starts at -1, and -1 is also the fallback passed to GetNumericValue. A caught
            ' failure and a missing row both return -1.
            Get_LimitDaysCount = -1
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT A.LimitDaysCount " & vbCrLf
                str &= "FROM " & TableName_ & " A" & vbCrLf
                str &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
                str &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = str
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                Get_LimitDaysCount = GetNumericValue(cmd.ExecuteScalar, -1)
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_LimitDaysCount"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_LimitDaysCount"
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

        End Function
        '---------------------------------------------------------------------------------------IsUnique_RowName
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            ' Stays False on any caught failure, so an error is reported as "not unique".
            IsUnique_RowName = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try

                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT COUNT(*) " & vbCrLf
                str &= "FROM " & TableName_ & " A" & vbCrLf
                ' Counts rows in the current company whose name matches the given text, its
                ' GetFarsi form or its GetArabic form, excluding RowID_. Two spellings that
                ' GetFarsi or GetArabic turn into the same text therefore count as duplicates.
                str &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                str &= "AND ((A." & RowName & " = @" & RowName & ")" & vbCrLf
                str &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbCrLf
                str &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & ")" & ")" & vbCrLf
                ' Excluding RowID_ keeps a row being edited from clashing with its own stored
                ' name. When checking a new name, pass a RowID_ that matches no existing row.
                str &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
                str &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = str
                With cmd
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & RowName, RowName_)
                    .Parameters.AddWithValue("@" & RowName & "_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@" & RowName & "_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    ' For example, one other row in the company with the same name gives a count
                    ' of 1, so the result is False. A count of 0 gives True.
                    If CLng(GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                        IsUnique_RowName = True
                    Else
                        IsUnique_RowName = False
                    End If
                End With

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex2 As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

        End Function
        '---------------------------------------------------------------------------------------CanEdit_
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            ' Clears Err_ first, so after a False result Err_ holds only this check's message or
            ' the error recorded by Select_By_RowID.
            Err_.ClearErr()
            '------------
            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                ' Records a Persian message saying the selected row was not found and cannot be
                ' edited. It is shown only when IsShowErrMsg_ is True.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If
            '------------
            If (Not CanEdit) And IsShowErrMsg_ Then
                ' Shows the message only when the check failed and the caller asked for it.
                ' Otherwise the caller can read Err_ itself.
                Err_.MsgErr()
            End If
        End Function
        '---------------------------------------------------------------------------------------CanDelete_
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            ' Follows the same steps as CanEdit, with a delete-specific message. It checks only
            ' that the row exists and does not look for rows in other tables that may depend on
            ' it.
            Err_.ClearErr()
            '------------
            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If
            '------------
            If (Not CanDelete) And IsShowErrMsg_ Then
                Err_.MsgErr()
            End If
        End Function

    End Class

End Namespace
