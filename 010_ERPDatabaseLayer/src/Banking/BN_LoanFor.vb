Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Banking
''' <summary>
''' Stores and reads BN_LoanFor rows for the current company, using column-name constants,
''' builder-made commands and hand-written SQL. Writes run on a connection and transaction supplied
''' by the caller, while every read opens and closes its own connection from
''' PublicVariables.CnString. Company and user ids come from PublicVariables on each call, so those
''' must be set before any write or company-filtered read. Failures are not thrown to the caller,
''' except in Select_With_RowNumber; they are recorded in PublicVariables.Err_ and the method
''' returns False, an empty string or an empty table. CanEdit and CanDelete build on Select_By_RowID
''' to check that a row exists before a change.
''' </summary>
Public Class BN_LoanFor

#Region "Const"
    '************************************************************* 
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanFor."
    '************************************************************* 
#End Region

#Region "Fields"
    '************************************************************* 
    Public Const TableName_ As String = "BN_LoanFor"
    ''' <summary>
    ''' These constants are the table's column names; the write methods put them in their name
    ''' arrays, and callers can use them to address columns in the returned tables.
    ''' </summary>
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
    '************************************************************* 
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Insert_, Update_ and Delete_ run on this connection and transaction, so the connection must
    ''' be open before any of them is called; commit and rollback stay with the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor the Connection and Transaction properties must be set before a write,
    ''' while the select methods need neither of them.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Backs the Transaction property and is assigned to each write command, so several writes made
    ''' through one instance share one transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return (Transaction_)
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property


    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return (Connection_)
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property


#End Region


#Region "Insert Update Delete"
    ''' <summary>
    ''' Insert a record
    ''' </summary>
    ''' <returns>If success true, else false</returns>
    Public Function Insert_(ByVal RowName_ As String _
                        , ByVal RowDesc_ As String _
                        , ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean

        ' r stays False unless the insert reports an affected row, so any exception also yields
        ' False.
        Dim r As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            ' The company and user come from the session in PublicVariables; if either info object
            ' is Nothing, the NullReferenceException is caught below and the insert returns False.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are stored as separate strings formatted on the client, not as server
            ' values.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' FN and FV are paired by position, so a new column needs its name and its value at
            ' the same index in both arrays; IsActive and the update fields are not part of the
            ' insert.
            Dim FN() As Object = {GN_Company_ID _
                , RowName _
                , RowDesc _
                , UniqueIdentifierValue _
                , InsertedBy _
                , FDateInsert _
                , FTimeInsert _
                }

            Dim FV() As Object = {GN_Company_ID_ _
                , RowName_ _
                , RowDesc_ _
                , UniqueIdentifierValue_ _
                , InsertedBy_ _
                , FDateInsert_ _
                , FTimeInsert_ _
                }

            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FN, FV)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            ' ExecuteNonQuery returns the affected-row count; for a single-row insert, 1 gives
            ' True.
            If Cmd.ExecuteNonQuery() > 0 Then
                r = True
            End If

        Catch SqlExp As SqlException
            ' A SqlException is recorded in the shared error holder as text in the form VB error
            ' number, slash, ErrorCode, and the routine name is added so the message shows where
            ' it came from.
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                ' In a Catch block, Err.Description and Err.Number describe the exception just
                ' caught, so these reflect ex.
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Finally disposes the command on every path, including after an exception.
            Cmd.Dispose()
        End Try
        Return r

    End Function


    ''' <summary>
    ''' Update a record
    ''' </summary>
    ''' <returns>If success true, else false</returns>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean

        Dim r As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            ' The update stamps the current user and the client date and time on each call,
            ' whatever changed.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are not data but the marker followed by a server expression:
            ' GETDATE() takes the server time, and (RowUpdateVersion + 1) raises the stored
            ' version by one on each update, for example 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FN() As Object = {RowName _
                        , IsActive _
                        , RowDesc _
                        , UpdatedBy _
                        , FDateUpdate _
                        , FTimeUpdate _
                        , UpdateServerDateTime _
                        , RowUpdateVersion _
                        }

            Dim FV() As Object = {RowName_ _
                        , IsActive_ _
                        , RowDesc_ _
                        , UpdatedBy_ _
                        , FDateUpdate_ _
                        , FTimeUpdate_ _
                        , UpdateServerDateTime_ _
                        , RowUpdateVersion_ _
                        }

            ' The WHERE clause refers to @RowID, which is added after the command is built;
            ' without that parameter the command would fail on execution. Only RowID is matched,
            ' not the company.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' A RowID that matches no row affects 0 rows, so the result is False without any error
            ' being recorded.
            If Cmd.ExecuteNonQuery() > 0 Then
                r = True
            End If

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return r

    End Function

    ''' <summary>
    ''' Delete a record
    ''' </summary>
    ''' <returns>If success true, else false</returns>
    Public Function Delete_(ByVal RowID_ As Long _
                            ) As Boolean

        Dim r As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            ' The delete matches on RowID alone; a missing row gives 0 affected rows and False.
            Dim FN() As Object = {RowID}
            Dim FV() As Object = {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FN, FV)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery() > 0 Then
                r = True
            End If

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return r

    End Function
#End Region

    ''' <summary>
    ''' Select a record
    ''' </summary>
    Function Select_By_RowID(ByVal RowID_ As Long _
                            ) As DataTable

        ' Unlike the writes, this read opens its own connection, so it does not run inside the
        ' caller's transaction.
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Cn.Open()

            ' The row is found by RowID alone, without the company filter that Select_All applies.
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = Cmd
            da.Fill(ds)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd.Dispose()
            da.Dispose()
            ' The connection is closed only if it is open, because Open itself may have thrown.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' After a failure the DataSet has no tables, so a new empty table is returned and callers
        ' such as CanEdit can read Rows.Count without a null check.
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)

    End Function

    ''' <summary>
    ''' Select all records
    ''' </summary>
    Function Select_All(ByVal IsActive_ As Enums.IsActive _
                        , ByVal Where_ As String _
                        ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim AddItemSql As String = ""

            ' IsActive_ picks an extra condition: All adds nothing, Active keeps IsActive=1 and
            ' InActive keeps IsActive=0.
            Select Case IsActive_
                Case Enums.IsActive.All
                    AddItemSql = ""
                Case Enums.IsActive.Active
                    AddItemSql = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    AddItemSql = "and (A.IsActive=0)"
            End Select

            ' The inner query joins the user table twice, as U1 for the inserting user and U2 for
            ' the updating user, and LEFT JOIN keeps rows whose user ids have no match, with null
            ' names.
            Dim SqlStr_Core_ As String = ""
            SqlStr_Core_ += "SELECT A.*" & vbNewLine
            SqlStr_Core_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlStr_Core_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlStr_Core_ += "FROM BN_LoanFor A " & vbNewLine
            SqlStr_Core_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlStr_Core_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SqlStr_Core_ += "WHERE (1=1)" & vbNewLine
            SqlStr_Core_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr_Core_ += AddItemSql & vbNewLine


            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED lets the list read rows still held by another open transaction,
            ' including uncommitted ones.
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ += "SELECT * FROM " & vbNewLine
            SqlStr_ += "(" & SqlStr_Core_ & ")Q" & vbNewLine
            SqlStr_ += "WHERE (1=1) " & vbNewLine
            ' Where_ is placed after WHERE (1=1) in the outer query, so it must begin with AND and
            ' may use the alias columns, for example "AND (InsertedBy_N = 'x')"; an empty string
            ' applies no filter.
            SqlStr_ += Where_ & vbNewLine
            SqlStr_ += "" & vbNewLine

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_
            ' Only the company id is passed as a parameter; Where_ goes into the SQL text as
            ' written.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            da.SelectCommand = Cmd
            da.Fill(ds)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)

    End Function

    ''' <summary>
    ''' Select all records with Row Number
    ''' </summary>
    Function Select_With_RowNumber(ByVal IsActive_ As Enums.IsActive _
                                    , ByVal Where_ As String _
                                    ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim AddItemSql As String = ""

            Select Case IsActive_
                Case Enums.IsActive.All
                    AddItemSql = ""
                Case Enums.IsActive.Active
                    AddItemSql = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    AddItemSql = "and (A.IsActive=0)"
            End Select


            Dim SqlStr_Core_ As String = ""
            ' ROW_NUMBER is computed in the inner query before Where_ is applied, so numbers
            ' reflect position by RowID among the company's rows in the chosen active state:
            ' RowIDs 3, 7 and 9 get 1, 2 and 3, and a Where_ of "AND (RowNumber BETWEEN 2 AND 3)"
            ' returns RowIDs 7 and 9.
            SqlStr_Core_ += "SELECT ROW_NUMBER() OVER(ORDER BY A.RowID ASC) AS RowNumber" & vbNewLine
            ' Only RowNumber and RowID are returned; a caller needing other columns loads each row
            ' by its RowID.
            SqlStr_Core_ += ", A.RowID " & vbNewLine
            SqlStr_Core_ += "FROM BN_LoanFor A " & vbNewLine
            SqlStr_Core_ += "WHERE (1=1)" & vbNewLine
            SqlStr_Core_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr_Core_ += AddItemSql & vbNewLine

            Dim SqlStr_ As String = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_ += "SELECT * FROM " & vbNewLine
            SqlStr_ += "(" & SqlStr_Core_ & ")Q" & vbNewLine
            SqlStr_ += "WHERE (1=1) " & vbNewLine
            SqlStr_ += Where_ & vbNewLine
            ' The outer ORDER BY is needed because ordering inside a derived table does not fix
            ' the order of the result.
            SqlStr_ += "ORDER BY RowNumber ASC" & vbNewLine

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            da.SelectCommand = Cmd
            da.Fill(ds)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Select_With_RowNumber"
            End With
            ' Unlike the other selects, this one rethrows after recording the error, so the caller
            ' sees the exception and the Return below runs only on success.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Select_With_RowNumber"
            End With
            Throw
        Finally
            Cmd.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Is Unique RowName
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String _
                                , ByVal RowID_ As Long _
                                ) As Boolean
        ' r starts False, so a failed check reports the name as not unique and blocks the save
        ' instead of letting it through.
        Dim r As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim SqlStr_Core_ As String = ""
            SqlStr_Core_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_Core_ += "SELECT COUNT(*) " & vbNewLine
            SqlStr_Core_ += "FROM BN_LoanFor A" & vbNewLine
            ' The name counts as taken when, in the same company, a row matches it as given or in
            ' its GetFarsi or GetArabic form, so spellings that differ only in how those helpers
            ' convert it still clash.
            SqlStr_Core_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr_Core_ += "AND ((A.RowName = @RowName)" & vbNewLine
            SqlStr_Core_ += "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlStr_Core_ += "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            ' Excluding RowID_ keeps a record that is being edited from matching its own name; for
            ' a new record, a RowID that no row has makes every row count.
            SqlStr_Core_ += "AND (A.RowID <> @RowID)" & vbNewLine
            SqlStr_Core_ += "" & vbNewLine

            Dim SqlStr_ = SqlStr_Core_


            Cn.Open()
            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) comes back as one scalar, and GetNumericValue falls back to 0 here; a count
            ' of 0 means no other row uses the name, so r becomes True.
            If CType(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0D), Long) = 0 Then
                r = True
            Else
                r = False
            End If

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Get_RowName
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long _
                                ) As String
        ' r starts as an empty string, which is also what the caller gets after a failure.
        Dim r As String = ""
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim SqlStr_Core_ As String = ""
            SqlStr_Core_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr_Core_ += "SELECT A.RowName " & vbNewLine
            SqlStr_Core_ += "FROM BN_LoanFor A" & vbNewLine
            ' RowID is the only filter, so this returns the name regardless of company or active
            ' state.
            SqlStr_Core_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr_Core_ += "" & vbNewLine

            Dim SqlStr_ = SqlStr_Core_


            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar gives Nothing when no row matches, and GetStringValue is given "" as
            ' the fallback for that case.
            r = WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number() & "/" & SqlExp.ErrorCode()
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number()
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return r
    End Function


    ''' <summary>
    ''' Can Edit
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
                               , ByVal IsShowErrMsg_ As Boolean _
                               ) As Boolean

        Dim r As Boolean = False

        ' Clearing first keeps an earlier error from being shown or read as if this check had
        ' produced it.
        PublicVariables.Err_.ClearErr()

        ' A row that is missing and a failed query both give an empty table here, and in both
        ' cases ErrDesc is then set to the fixed not-found message, which replaces any query error
        ' text.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            r = True
        End If

        ' The message is shown only when asked for, so a caller can check silently and read Err_
        ' itself.
        If r = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return r
    End Function

    ''' <summary>
    ''' Can Delete
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long _
                                , ByVal IsShowErrMsg_ As Boolean _
                                ) As Boolean

        Dim r As Boolean = False

        ' As in CanEdit, the error holder is cleared before the check so that only this check's
        ' message remains.
        PublicVariables.Err_.ClearErr()

        ' The only test is that the row exists; no other table is checked for rows that refer to
        ' this one before the delete is allowed.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            r = True
        End If


        ' The message is shown only when the check fails and the caller asked for it; on success
        ' nothing is shown.
        If r = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return r
    End Function

End Class
End Namespace
